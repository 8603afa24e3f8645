// Stand-in for table.js of the web map's client, which is not part of this code.
