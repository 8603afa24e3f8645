' Pairs an image with a caption text for displaying an activity.
Imports System.Windows.Media.Imaging

Namespace albefen.Mappetizer4ArcGIS
Public Class ActivityIcon
    Public Property IconSource As BitmapImage
    Public Property IconText As String
End Class
End Namespace
