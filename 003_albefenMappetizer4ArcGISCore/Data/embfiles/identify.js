// Stand-in for identify.js of the web map's client, which is not part of this code.
