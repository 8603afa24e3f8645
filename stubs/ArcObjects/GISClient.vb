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
                ' Both arguments are ignored, so every request type and HTTP method gets the same
                ' Url. ArcObjects instead returns the base URL the service lists for that
                ' particular request and method.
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

    Public Class WMTSTileMatrix
        Implements IWMTSTileMatrix
        Public Property Identifier As String Implements IWMTSTileMatrix.Identifier
        Public Property ScaleDenominator As Double Implements IWMTSTileMatrix.ScaleDenominator
    End Class

    Public Class WMTSTileMatrixSet
        Implements IWMTSTileMatrixSet, IWMTSTileMatrixSetLink
        Public Property Identifier As String Implements IWMTSTileMatrixSet.Identifier
        Public ReadOnly Property TileMatrices As New List(Of IWMTSTileMatrix)
        Public ReadOnly Property TileMatrixCount As Integer Implements IWMTSTileMatrixSet.TileMatrixCount
            Get
                Return TileMatrices.Count
            End Get
        End Property
        Public ReadOnly Property TileMatrix(index As Integer) As IWMTSTileMatrix Implements IWMTSTileMatrixSet.TileMatrix
            Get
                Return TileMatrices(index)
            End Get
        End Property
        ''' <summary>As a layer's link to this set.</summary>
        Public ReadOnly Property TileMatrixSet As String Implements IWMTSTileMatrixSetLink.TileMatrixSet
            Get
                Return Identifier
            End Get
        End Property
    End Class

    ''' <summary>A WMTS service: its operation URLs (empty where it has none) and tile matrix sets.</summary>
    Public Class WMTSServiceDescription
        Implements IWMTSServiceDescription
        Public ReadOnly Property OperationUrls As New Dictionary(Of String, String)
        Public ReadOnly Property TileMatrixSets As New List(Of IWMTSTileMatrixSet)
        Public Function GetOperationUrl(operation As String) As String Implements IWMTSServiceDescription.GetOperationUrl
            Return If(OperationUrls.ContainsKey(operation), OperationUrls(operation), String.Empty)
        End Function
        Public ReadOnly Property TileMatrixSetCount As Integer Implements IWMTSServiceDescription.TileMatrixSetCount
            Get
                Return TileMatrixSets.Count
            End Get
        End Property
        Public ReadOnly Property TileMatrixSet(index As Integer) As IWMTSTileMatrixSet Implements IWMTSServiceDescription.TileMatrixSet
            Get
                Return TileMatrixSets(index)
            End Get
        End Property
    End Class

    ''' <summary>A WMTS layer: identifier, abstract, styles, formats, boxes (CRS, box), matrix set links, dimensions and REST templates by resource type.</summary>
    Public Class WMTSLayerDescription
        Implements IWMTSLayerDescription
        Public Property Identifier As String = String.Empty Implements IWMTSLayerDescription.Identifier
        Public Property Abstract As String = String.Empty Implements IWMTSLayerDescription.Abstract
        Public Property WGS84BoundingBox As IEnvelope Implements IWMTSLayerDescription.WGS84BoundingBox
        Public ReadOnly Property Styles As New List(Of IWMSLayerStyleDescription)
        Public ReadOnly Property ImageFormats As New List(Of String)
        Public ReadOnly Property BoundingBoxes As New List(Of KeyValuePair(Of String, IEnvelope))
        Public ReadOnly Property TileMatrixSetLinks As New List(Of IWMTSTileMatrixSetLink)
        Public ReadOnly Property Dimensions As New List(Of IWMTSDimension)
        Public ReadOnly Property RESTResources As New Dictionary(Of String, KeyValuePair(Of String, String))
        Public ReadOnly Property StyleDescriptionCount As Integer Implements IWMTSLayerDescription.StyleDescriptionCount
            Get
                Return Styles.Count
            End Get
        End Property
        Public ReadOnly Property StyleDescription(index As Integer) As IWMSLayerStyleDescription Implements IWMTSLayerDescription.StyleDescription
            Get
                Return Styles(index)
            End Get
        End Property
        Public ReadOnly Property ImageFormatCount As Integer Implements IWMTSLayerDescription.ImageFormatCount
            Get
                Return ImageFormats.Count
            End Get
        End Property
        Public ReadOnly Property ImageFormat(index As Integer) As String Implements IWMTSLayerDescription.ImageFormat
            Get
                Return ImageFormats(index)
            End Get
        End Property
        Public ReadOnly Property BoundingBoxCount As Integer Implements IWMTSLayerDescription.BoundingBoxCount
            Get
                Return BoundingBoxes.Count
            End Get
        End Property
        Public Sub BoundingBox(index As Integer, ByRef box As IEnvelope, ByRef crs As String) Implements IWMTSLayerDescription.BoundingBox
            crs = BoundingBoxes(index).Key
            box = BoundingBoxes(index).Value
        End Sub
        Public ReadOnly Property TileMatrixSetLinkCount As Integer Implements IWMTSLayerDescription.TileMatrixSetLinkCount
            Get
                Return TileMatrixSetLinks.Count
            End Get
        End Property
        Public ReadOnly Property TileMatrixSetLink(index As Integer) As IWMTSTileMatrixSetLink Implements IWMTSLayerDescription.TileMatrixSetLink
            Get
                Return TileMatrixSetLinks(index)
            End Get
        End Property
        Public ReadOnly Property DimensionCount As Integer Implements IWMTSLayerDescription.DimensionCount
            Get
                Return Dimensions.Count
            End Get
        End Property
        Public ReadOnly Property Dimension(index As Integer) As IWMTSDimension Implements IWMTSLayerDescription.Dimension
            Get
                Return Dimensions(index)
            End Get
        End Property
        ''' <summary>The template and format held for the resource type, else empty strings.</summary>
        Public Sub GetRESTResourceInfo(resourceType As String, ByRef urlTemplate As String, ByRef format As String) Implements IWMTSLayerDescription.GetRESTResourceInfo
            Dim info = If(RESTResources.ContainsKey(resourceType), RESTResources(resourceType), New KeyValuePair(Of String, String)(String.Empty, String.Empty))
            urlTemplate = info.Key
            format = info.Value
        End Sub
    End Class

End Namespace
