// Stand-in for greybox/AJS_fx.js of the web map's client, which is not part of this code.
