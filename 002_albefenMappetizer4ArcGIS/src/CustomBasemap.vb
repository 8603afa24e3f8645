Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' A basemap server offered for a custom basemap (from basemaps.xml) or a sublayer of a basemap.
''' </summary>
Public Class CustomBasemap
    Public Property Name As String
    Public Property URL As String
    Public Property Subdomains As String
    Public Property Credits As String
End Class
End Namespace
