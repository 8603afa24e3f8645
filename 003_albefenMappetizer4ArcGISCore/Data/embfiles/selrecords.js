// Stand-in for selrecords.js of the web map's client, which is not part of this code.
