Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Represents a zoom-to choice as member of enumeration ZoomToTypeEnum
''' </summary>
Public Class ZoomToType

    Private _strName As String
    Private _intID As ZoomToTypeEnum

    Public Sub New(ByVal ID As ZoomToTypeEnum)
        _intID = ID
        ' The text is read from the resources in the current UI culture when the object is built;
        ' an ID other than the three listed leaves Name as Nothing.
        Select Case ID
            Case ZoomToTypeEnum.ZoomToTypeZoomAndHighlight
                _strName = My.Resources.Strings.LayerPageView_ZoomToObject_ZoomAndHilight
            Case ZoomToTypeEnum.ZoomToTypeHighlight
                _strName = My.Resources.Strings.LayerPageView_ZoomToObject_Hilight
            Case ZoomToTypeEnum.ZoomToTypeZoom
                _strName = My.Resources.Strings.LayerPageView_ZoomToObject_Zoom
        End Select
    End Sub

    ''' <summary>
    ''' Text shown in lists; it keeps the language of construction even if the culture changes
    ''' later.
    ''' </summary>
    ReadOnly Property Name() As String
        Get
            Return _strName
        End Get
    End Property

    ReadOnly Property ID() As ZoomToTypeEnum
        Get
            Return _intID
        End Get
    End Property

End Class
End Namespace
