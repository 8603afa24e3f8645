1.1.0.0,Mappetizer4ArcGIS9.zip,Mappetizer4ArcGIS10.zip
