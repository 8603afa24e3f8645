// Stand-in for terms_json.js of the web map's client, which is not part of this code.
