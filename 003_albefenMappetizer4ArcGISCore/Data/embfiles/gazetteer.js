// Stand-in for gazetteer.js of the web map's client, which is not part of this code.
