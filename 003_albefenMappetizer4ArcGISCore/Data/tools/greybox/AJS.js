// Stand-in for greybox/AJS.js of the web map's client, which is not part of this code.
