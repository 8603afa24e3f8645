Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' A named value from the design file, such as a highlight colour or a font family.
''' </summary>
Public Class DisplayListEntry
    Public Property DisplayName As String
    Public Property Value As String
End Class
End Namespace
