// Stand-in for greybox/gb_scripts.js of the web map's client, which is not part of this code.
