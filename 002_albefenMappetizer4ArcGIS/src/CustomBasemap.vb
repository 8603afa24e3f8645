Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' A basemap server offered for a custom basemap (from basemaps.xml) or a sublayer of a basemap.
''' </summary>
Public Class CustomBasemap
    Public Property Name As String
    Public Property URL As String
    Public Property Subdomains As String
    Public Property Credits As String

    ''' <summary>
    ''' The URL identifies a server, so the server list finds the copy that BasemapServer builds
    ''' on each read; name, subdomains and credits can be edited for the same server.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As CustomBasemap = TryCast(obj, CustomBasemap)
        Return other IsNot Nothing AndAlso String.Equals(URL, other.URL)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(URL, String.Empty).GetHashCode()
    End Function
End Class
End Namespace
