' Stand-in for ArcObjects (part of the host ArcMap), not the real library: WMS and WMTS service descriptions.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.GISClient

    Public Interface IWMSServiceDescription
        ReadOnly Property BaseURL(request As String, method As String) As String
    End Interface

    Public Interface IWMSLayerStyleDescription
        ReadOnly Property URL As String
        Sub Name(ByRef value As String)
    End Interface

    Public Interface IWMSLayerDescription
        ReadOnly Property WMSVersion As String
        ReadOnly Property Name As String
        ReadOnly Property SRSCount As Integer
        ReadOnly Property SRS(index As Integer) As String
        ReadOnly Property ImageFormatCount As Integer
        ReadOnly Property ImageFormat(index As Integer) As String
        ReadOnly Property StyleDescriptionCount As Integer
        ReadOnly Property StyleDescription(index As Integer) As IWMSLayerStyleDescription
    End Interface

    Public Interface IWMTSTileMatrix
        ReadOnly Property Identifier As String
        ReadOnly Property ScaleDenominator As Double
    End Interface

    Public Interface IWMTSTileMatrixSet
        ReadOnly Property Identifier As String
        ReadOnly Property TileMatrixCount As Integer
        ReadOnly Property TileMatrix(index As Integer) As IWMTSTileMatrix
    End Interface

    Public Interface IWMTSTileMatrixSetLink
        ReadOnly Property TileMatrixSet As String
    End Interface

    Public Interface IWMTSDimension
        ReadOnly Property Identifier As String
        ReadOnly Property DefaultValue As String
    End Interface

    Public Interface IWMTSServiceDescription
        Function GetOperationUrl(operation As String) As String
        ReadOnly Property TileMatrixSetCount As Integer
        ReadOnly Property TileMatrixSet(index As Integer) As IWMTSTileMatrixSet
    End Interface

    Public Interface IWMTSLayerDescription
        ReadOnly Property Identifier As String
        ReadOnly Property Abstract As String
        ReadOnly Property StyleDescriptionCount As Integer
        ReadOnly Property StyleDescription(index As Integer) As IWMSLayerStyleDescription
        ReadOnly Property ImageFormatCount As Integer
        ReadOnly Property ImageFormat(index As Integer) As String
        ReadOnly Property WGS84BoundingBox As IEnvelope
        ReadOnly Property BoundingBoxCount As Integer
        Sub BoundingBox(index As Integer, ByRef box As IEnvelope, ByRef crs As String)
        ReadOnly Property TileMatrixSetLinkCount As Integer
        ReadOnly Property TileMatrixSetLink(index As Integer) As IWMTSTileMatrixSetLink
        ReadOnly Property DimensionCount As Integer
        ReadOnly Property Dimension(index As Integer) As IWMTSDimension
        Sub GetRESTResourceInfo(resourceType As String, ByRef urlTemplate As String, ByRef format As String)
    End Interface

    ''' <summary>A WMS service whose requests all go to Url.</summary>
    Public Class WMSServiceDescription
        Implements IWMSServiceDescription
        Public Property Url As String
        Public ReadOnly Property BaseURL(request As String, method As String) As String Implements IWMSServiceDescription.BaseURL
            Get
                Return Url
            End Get
        End Property
    End Class

    Public Class WMSLayerStyleDescription
        Implements IWMSLayerStyleDescription
        Public Property URL As String Implements IWMSLayerStyleDescription.URL
        Public Property StyleName As String
        Public Sub Name(ByRef value As String) Implements IWMSLayerStyleDescription.Name
            value = StyleName
        End Sub
    End Class

    Public Class WMSLayerDescription
        Implements IWMSLayerDescription
        Public Property WMSVersion As String Implements IWMSLayerDescription.WMSVersion
        Public Property Name As String Implements IWMSLayerDescription.Name
        Public ReadOnly Property SRSList As New List(Of String)
        Public ReadOnly Property ImageFormats As New List(Of String)
        Public ReadOnly Property Styles As New List(Of IWMSLayerStyleDescription)
        Public ReadOnly Property SRSCount As Integer Implements IWMSLayerDescription.SRSCount
            Get
                Return SRSList.Count
            End Get
        End Property
        Public ReadOnly Property SRS(index As Integer) As String Implements IWMSLayerDescription.SRS
            Get
                Return SRSList(index)
            End Get
        End Property
        Public ReadOnly Property ImageFormatCount As Integer Implements IWMSLayerDescription.ImageFormatCount
            Get
                Return ImageFormats.Count
            End Get
        End Property
        Public ReadOnly Property ImageFormat(index As Integer) As String Implements IWMSLayerDescription.ImageFormat
            Get
                Return ImageFormats(index)
            End Get
        End Property
        Public ReadOnly Property StyleDescriptionCount As Integer Implements IWMSLayerDescription.StyleDescriptionCount
            Get
                Return Styles.Count
            End Get
        End Property
        Public ReadOnly Property StyleDescription(index As Integer) As IWMSLayerStyleDescription Implements IWMSLayerDescription.StyleDescription
            Get
                Return Styles(index)
            End Get
        End Property
    End Class

End Namespace
