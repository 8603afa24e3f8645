' Turns an ArcGIS WMTS layer into a tiled-layer entry for the generated web viewer. The
' constructor runs Initialize once, which fills the tile URL template, boundary, scale
' denominators, maximum zoom, legend URL and description, and marks the layer invalid when no
' source yields a usable URL. Initialize first tries a reader built on the ArcGIS service and
' layer descriptions and, only if that returns False, a reader that downloads and parses the
' GetCapabilities XML; identifiers or capabilities URLs containing "swisstopo" go to a separate
' pair built on the REST tile template. Every reader writes the same private fields and the Url
' and MaxTileZoomLevel properties, so a later reader overwrites what an earlier one left.
' GetJSSettingsAsList then writes that state out as JavaScript object properties, and the Legend
' setter passes the stored legend URL to any legend assigned later.
Imports System.Text
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GISClient
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Layers
    'MVWmtsLayer represents a MAPPETIZER WMTS layer 
    Partial Public Class MVWmtsLayer
        Inherits MVLayer

#Region "member variables"
        ''' <summary>
        ''' Starts as the layer's area of interest and is replaced by the WMTS bounding box in
        ''' GetCapabilities; when set, it is written out as xMin/yMin/xMax/yMax.
        ''' </summary>
        Private _objBoundary As IEnvelope
        ''' <summary>
        ''' Filled by whichever reader finds a style or LegendURL entry; empty when none does, and
        ''' that empty text is still passed to SetRemoteLegend.
        ''' </summary>
        Private _strLegendUrl As String = String.Empty
        Private _strDescription As String = String.Empty
        ''' <summary>
        ''' Scale denominators already formatted as text, so GetJSSettingsAsList can join them
        ''' straight into a JavaScript array.
        ''' </summary>
        Private _lstScaleDenominators As List(Of String)
        ''' <summary>
        ''' Tile URL template with {x}, {y} and {z} placeholders; an empty or missing value after a
        ''' reader runs makes that reader report failure.
        ''' </summary>
        Private _Url As String
        ''' <summary>
        ''' -1 means unknown, and GetJSSettingsAsList then leaves MaxZoom out.
        ''' </summary>
        Private _MaxTileZoomLevel As Integer
#End Region

#Region "constructor/destructor"
        'Class Constructor
        Public Sub New(ByVal layer As ILayer, ByVal ID As String)
            ' The base constructor decides Valid; nothing below runs for a layer it rejects, so
            ' the fields stay at their declared defaults.
            MyBase.New(layer, LayerTypeEnum.LayerTypeWMTS, ID)

            'Add layer to project
            If MyBase.Valid Then
                ' WMTS layers are drawn from the service's own tiles, so local tiling is switched
                ' off here.
                CanTile = False
                ' Set before Initialize so that a reader that cannot parse a zoom level leaves the
                ' "unknown" sentinel in place.
                MaxTileZoomLevel = -1
                _lstScaleDenominators = New List(Of String)()
                _objBoundary = Me.Layer.AreaOfInterest

                ' Must come after the list and boundary are set up, because GetCapabilities
                ' appends to the list and may replace the boundary.
                Initialize(CType(layer, IWMTSLayer))
            End If
        End Sub

#End Region

#Region "Properties"
        Friend Property Url As String
            Set(value As String)
                _Url = value
            End Set
            Get
                Return _Url
            End Get
        End Property

        Friend Property MaxTileZoomLevel As Integer
            Get
                Return _MaxTileZoomLevel
            End Get
            Set(value As Integer)
                _MaxTileZoomLevel = value
            End Set
        End Property

        'Gets or sets Legend.
        <Xml.Serialization.XmlIgnore()>
        Public Overrides Property Legend As MVLegend
            Set(value As MVLegend)
                If value IsNot Nothing Then
                    value.SetRemoteLegend(_strLegendUrl)
                End If

                MyBase.Legend = value
            End Set
            Get
                Return MyBase.Legend
            End Get
        End Property

        'gets abstract
        Public Overrides ReadOnly Property Description As String
            Get
                Return _strDescription
            End Get
        End Property
#End Region

#Region "methods"
        'Initialize: reads the service description, falling back to the capabilities document
        Private Sub Initialize(ByVal objWmtsLayer As IWMTSLayer)
            ' Any exception from a reader, including one not caught inside it such as a failed XML
            ' load, lands in the Catch below and counts as failure.
            Dim blnSuccess As Boolean = False
            Try
                Dim objServiceDesc As IWMTSServiceDescription = objWmtsLayer.WMTSServiceDescription
                Dim objLayerDesc As IWMTSLayerDescription = objWmtsLayer.WMTSLayerDescription
                Dim strCapabilitiesUrl As String = objServiceDesc.GetOperationUrl("GetCapabilities")
                ' Joins the capabilities URL and layer identifier and lowercases them, so
                ' "swisstopo" anywhere in either string picks the swisstopo readers.
                If (strCapabilitiesUrl & objLayerDesc.Identifier).ToLower.Contains("swisstopo") Then
                    ' OrElse short-circuits: the file-based reader downloads the capabilities
                    ' document only when the description-based reader returns False.
                    blnSuccess = GetCapabilitiesSwisstopo(objLayerDesc) OrElse GetCapabilitiesFromFileSwisstopo(strCapabilitiesUrl, objLayerDesc.Identifier)
                Else
                    ' The description-based reader always builds a KVP GetTile URL for WMTS
                    ' version 1.0.0.
                    blnSuccess = GetCapabilities(objServiceDesc, objLayerDesc, "1.0.0") OrElse GetCapabilitiesFromFile(strCapabilitiesUrl, objLayerDesc.Identifier)
                End If
            Catch ex As Exception
                blnSuccess = False
            End Try
            If Not blnSuccess Then
                ' Only a layer marked invalid this way gets a validation error; a successful
                ' reader leaves Valid unchanged.
                Me.Valid = False
                Me.ValidationMessages.Add(New Coretools.ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_NotValid})
            End If
        End Sub

        'GetJSSettingsAsList
        Protected Overrides Function GetJSSettingsAsList() As String
            ' Builds properties such as ',InLegend:false,Layertype:"…",Data:"…"' and later drops
            ' the first comma, so each optional property can simply be prefixed with one.
            Dim strResult As String
            Dim sbJS As New StringBuilder
            'Set If layer is included in legend
            If IsLayerPartOfLegend = False Then
                sbJS.Append(",InLegend:false")
            End If

            'Set If layer in legend is turned On
            'note: we ignore the layer visibility flag, which 
            'may or may not be set
            If Legend IsNot Nothing AndAlso Legend.IsTurnedOn = False Then
                sbJS.Append(",TurnedOn:false")
            End If

            'Set If layer is turned Off
            If IsLayerVisible = False Then
                sbJS.Append(",Visible:false")
            End If

            'Set layer type
            sbJS.Append(",Layertype:""" + StringHelpers.GetLayerTypeAsText(LayerType) + """")

            'Set URL
            sbJS.Append(",Data:""" & EscapeJsString(Url) & """")

            'set maxZoom
            If MaxTileZoomLevel <> -1 Then
                ' For example a parsed level of 18 yields ",MaxZoom:18"; the -1 sentinel
                ' suppresses the property entirely.
                sbJS.Append(",MaxZoom:" & MaxTileZoomLevel)
            End If

            'set Bounding Box
            If _objBoundary IsNot Nothing Then
                ' The boundary is in whatever coordinate system GetCapabilities projected it to,
                ' or the layer's own area of interest when no reader replaced it.
                sbJS.Append(",xMin:" & _objBoundary.XMin.ToXmlString())
                sbJS.Append(",yMin:" & _objBoundary.YMin.ToXmlString())
                sbJS.Append(",xMax:" & _objBoundary.XMax.ToXmlString())
                sbJS.Append(",yMax:" & _objBoundary.YMax.ToXmlString())
            End If

            'Set scale Denominators
            If _lstScaleDenominators.Count > 0 Then
                ' Denominators are joined unquoted, so the viewer receives a numeric array such as
                ' [559082264.0287,279541132.0143].
                Dim denominators As String = String.Join(",", _lstScaleDenominators.ToArray())
                sbJS.Append(",ScaleDenominators:[" & denominators & "]")
            End If

            'Add credit info
            sbJS.Append(",Copyright:""" + EscapeJsString(Credits) + """")

            'Get rid of leading ','
            If sbJS.Length > 0 Then
                ' Layertype and Data are always appended, so the builder is never empty here and
                ' the Else branch is a guard only.
                strResult = sbJS.ToString().Substring(1)
            Else
                strResult = String.Empty
            End If

            Return strResult
        End Function

        'GetCapabilities
        Private Function GetCapabilities(objWmtsServiceDesc As IWMTSServiceDescription, objWmtsLayerDesc As IWMTSLayerDescription, strWmtsVersion As String) As Boolean
            ' Any exception in the body, for example from a missing bounding box at the Project
            ' call, returns False so Initialize falls back to the file-based reader.
            Try
                Dim strError As String = String.Empty
                ' Without a KVP GetTile endpoint this reader cannot build a URL, and it fails
                ' before touching any field.
                Dim strUrlTemplate As String = objWmtsServiceDesc.GetOperationUrl("GetTile")

                If String.IsNullOrEmpty(strUrlTemplate) Then
                    Return False
                End If

                Dim sbUrl = New StringBuilder()
                sbUrl.Append(strUrlTemplate)

                If strUrlTemplate.Contains("?") = False Then
                    sbUrl.Append("?")
                End If

                sbUrl.Append("SERVICE=WMTS")
                sbUrl.Append("&VERSION=" & strWmtsVersion)
                sbUrl.Append("&REQUEST=GetTile")
                ' Only the layer identifier is URI-escaped; style and format values go in as the
                ' description gives them.
                sbUrl.Append("&LAYER=" & System.Uri.EscapeDataString(objWmtsLayerDesc.Identifier))

                'Add all styles in the description, at the current time and place only one is taken and used.
                For i As Integer = 0 To objWmtsLayerDesc.StyleDescriptionCount - 1
                    Dim objStyleDesc As IWMSLayerStyleDescription = objWmtsLayerDesc.StyleDescription(i)

                    Dim strStyle As String = String.Empty
                    objStyleDesc.Name(strStyle)

                    If Not String.IsNullOrEmpty(strStyle) Then
                        sbUrl.Append("&STYLE=" & strStyle)
                    End If
                Next

                'Prefer png over everything else
                Dim bHasImage As Boolean = False
                ' The last format containing "png" (case-sensitive) wins; for
                ' ["image/jpeg","image/png"] that is image/png, and with no png the first listed
                ' format is used.
                Dim strImageType As String = String.Empty
                For i As Integer = 0 To objWmtsLayerDesc.ImageFormatCount - 1
                    bHasImage = True
                    If objWmtsLayerDesc.ImageFormat(i).Contains("png") Then
                        strImageType = objWmtsLayerDesc.ImageFormat(i)
                    End If
                Next

                ' With no formats listed at all, no FORMAT parameter is written.
                If bHasImage Then
                    If String.IsNullOrEmpty(strImageType) Then
                        sbUrl.Append("&FORMAT=" & objWmtsLayerDesc.ImageFormat(0))
                    Else
                        sbUrl.Append("&FORMAT=" & strImageType)
                    End If
                End If

                'TileMatrix
                Dim strTileMatrixSet As String = GetTileMatrixSet(objWmtsLayerDesc)
                sbUrl.Append("&TILEMATRIXSET=" & strTileMatrixSet)
                ' For a set "EPSG:3857" this gives TILEMATRIX=EPSG:3857:{z}, the same set:level
                ' pattern that the zoom parsing below splits on.
                sbUrl.Append("&TILEMATRIX=" & strTileMatrixSet & ":{z}") 'Attention also uses the scaleSet as above. So we do not need an extra scaleset here
                sbUrl.Append("&TILEROW={y}")
                sbUrl.Append("&TILECOL={x}")

                ' The WGS84 box is the default; a per-set bounding box whose CRS string equals the
                ' chosen matrix set replaces it, and the last such match wins.
                _objBoundary = objWmtsLayerDesc.WGS84BoundingBox
                For i As Integer = 0 To objWmtsLayerDesc.BoundingBoxCount - 1
                    Dim strScale As String = String.Empty
                    Dim _bbox As IEnvelope = Nothing
                    objWmtsLayerDesc.BoundingBox(i, _bbox, strScale)
                    If strScale = strTileMatrixSet Then _objBoundary = _bbox
                Next

                ' Projects the chosen envelope into the project's spatial reference, so the values
                ' GetJSSettingsAsList writes share the map's coordinates.
                _objBoundary.Project(AOHelpers.GetSpatialReferenceFromProject())

                'Get LegendUrl
                For j As Integer = 0 To objWmtsLayerDesc.StyleDescriptionCount - 1
                    Dim objStyleDesc As IWMSLayerStyleDescription = objWmtsLayerDesc.StyleDescription(j)
                    ' Each iteration overwrites the URL, so the last style's URL is the one kept.
                    _strLegendUrl = objStyleDesc.URL
                Next j

                'get Abstracts
                _strDescription = objWmtsLayerDesc.Abstract

                'Fill zoomlevels
                Dim strCurrentSet As String = String.Empty
                ' For each layer link that names the chosen set, finds the service-level matrix
                ' set with the same identifier and takes one denominator per matrix from it, in
                ' the service's order.
                For k As Integer = 0 To objWmtsLayerDesc.TileMatrixSetLinkCount - 1
                    strCurrentSet = objWmtsLayerDesc.TileMatrixSetLink(k).TileMatrixSet
                    If strCurrentSet = strTileMatrixSet Then
                        Dim objTilematrixSET As IWMTSTileMatrixSet
                        For matrixset As Integer = 0 To objWmtsServiceDesc.TileMatrixSetCount - 1
                            objTilematrixSET = objWmtsServiceDesc.TileMatrixSet(matrixset)
                            If objTilematrixSET.Identifier = strCurrentSet Then
                                Dim nCurrentZoom As Integer = 0
                                For matrix As Integer = 0 To objTilematrixSET.TileMatrixCount - 1

                                    Dim objMatrix As IWMTSTileMatrix = objTilematrixSET.TileMatrix(matrix)
                                    _lstScaleDenominators.Add(objMatrix.ScaleDenominator.ToXmlString())

                                    ' Takes the text after the last colon as the level, e.g.
                                    ' "EPSG:3857:12" gives 12; a non-numeric suffix throws and
                                    ' makes this whole reader return False.
                                    Dim nMatrixZoomLevel As Integer = CInt(objMatrix.Identifier.Substring(objMatrix.Identifier.LastIndexOf(":") + 1))
                                    ' nCurrentZoom stays 0, so after the loop MaxTileZoomLevel
                                    ' holds the last matrix's parsed level, never below 0.
                                    MaxTileZoomLevel = Math.Max(nCurrentZoom, nMatrixZoomLevel)

                                Next
                            End If
                        Next

                    End If

                Next k

                'set url
                Url = sbUrl.ToString()
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

        'GetCapabilitiesFromFile
        Private Function GetCapabilitiesFromFile(strURL As String, strLayerName As String) As Boolean
            ' The request is created outside the Try, so a malformed or empty capabilities URL
            ' throws out to Initialize's Catch rather than returning False.
            Dim ub As New UriBuilder(strURL)
            Dim wrq As System.Net.WebRequest
            Dim wrp As System.Net.WebResponse
            wrq = System.Net.WebRequest.Create(ub.Uri)

            Try
                wrp = wrq.GetResponse()
            Catch ex As Exception
                Return False
            End Try

            Dim xdoc As New Xml.XmlDocument

            Using wrp
                ' The Using disposes the response once the document has been read in full.
                xdoc.Load(wrp.GetResponseStream)
            End Using

            Dim xmlRoot As Xml.XmlNode = xdoc.DocumentElement

            If xmlRoot Is Nothing Then Return False

            Dim strNameSpace As String = xmlRoot.NamespaceURI

            'create namespace manager for WMTS Capabilities
            Dim xmlNsmgr As New System.Xml.XmlNamespaceManager(xdoc.NameTable)
            ' Binds "x" to the root's own namespace, so the same XPath works whatever default
            ' namespace the capabilities document declares.
            xmlNsmgr.AddNamespace("x", strNameSpace)
            xmlNsmgr.AddNamespace("ows", "http://www.opengis.net/ows/1.1")

            Dim strXPath As String = String.Empty
            Dim xmlChildNode As Xml.XmlNode = Nothing

            'set path to Layer node
            strXPath = "x:Contents/x:Layer[contains(ows:Identifier,'" + strLayerName + "')]"
            ' contains() matches a substring, so the first Layer whose identifier merely includes
            ' the name is chosen.
            Dim xmlNodeLayer As Xml.XmlNode = xmlRoot.SelectSingleNode(strXPath, xmlNsmgr)

            If xmlNodeLayer Is Nothing Then Return False

            'get URL
            'as a result, we have a template such as:
            'http://www.wmts.bayern.de/wmts-by/1.0.0/modelhafte_rekonstruktion/{TileMatrixSet}/{TileMatrix}/{TileRow}/{TileCol}.png
            strXPath = "x:ResourceURL"
            xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
            If xmlChildNode IsNot Nothing Then
                ' A ResourceURL without a template attribute makes GetNamedItem return Nothing,
                ' and the resulting exception reaches Initialize's Catch.
                Dim strUrlTemplate As String = xmlChildNode.Attributes.GetNamedItem("template").Value

                'get Time
                strXPath = "x:Dimension/x:Default"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                Dim strTime As String = String.Empty
                ' Only the first Dimension default is read, and it is used as the {Time} value
                ' whatever the dimension is called.
                If xmlChildNode IsNot Nothing Then strTime = xmlChildNode.InnerText

                ' GetUrl leaves {TileMatrixSet} untouched; it is filled from the first
                ' TileMatrixSetLink below.
                Url = GetUrl(strUrlTemplate, strTime)

                'get Abstract
                strXPath = "ows:Abstract"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                If xmlChildNode IsNot Nothing Then _strDescription = xmlChildNode.InnerText

                'get TileMatrix
                strXPath = "x:TileMatrixSetLink/x:TileMatrixSet"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)

                If xmlChildNode IsNot Nothing Then
                    Dim strTileMatrix As String = xmlChildNode.InnerText
                    Url = Url.Replace("{TileMatrixSet}", strTileMatrix)

                    'try to get zoomlevel
                    Try
                        ' Takes the text after the first "_", e.g. "21781_26" gives 26; with no
                        ' underscore the whole name is parsed, and a non-numeric result is ignored
                        ' so the -1 sentinel stays.
                        MaxTileZoomLevel = CInt(strTileMatrix.Substring(strTileMatrix.IndexOf("_") + 1))
                    Catch ex As Exception

                    End Try
                End If

                strXPath = "x:Style/x:LegendURL"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                ' The attribute is looked up by its qualified name as written, "xlink:href".
                If xmlChildNode IsNot Nothing Then _strLegendUrl = xmlChildNode.Attributes.GetNamedItem("xlink:href").Value
            End If

            'check URL
            If String.IsNullOrEmpty(Url) Then Return False

            Return True
        End Function

        'GetCapabilitiesSwisstopo
        Private Function GetCapabilitiesSwisstopo(objWmtsLayerDesc As IWMTSLayerDescription) As Boolean
            ' Unlike the file readers, every step here, including the zoom-level parsing, sits in
            ' one Try, so any failure simply returns False.
            Dim bSuccess As Boolean

            Try
                'get Time
                Dim strTime As String = String.Empty
                For i As Integer = 0 To objWmtsLayerDesc.DimensionCount - 1
                    ' Only a dimension named "time" in any letter case supplies the {Time} value;
                    ' without one, {Time} is replaced by empty text.
                    If objWmtsLayerDesc.Dimension(i).Identifier.ToLower = "time" Then
                        strTime = objWmtsLayerDesc.Dimension(i).DefaultValue
                        Exit For
                    End If
                Next

                'get URLTemplate
                Dim strUrlTemplate As String = String.Empty
                Dim strContentType As String = String.Empty
                ' Reads the REST template for the "tile" resource through ByRef arguments; the
                ' content type is fetched but not used.
                objWmtsLayerDesc.GetRESTResourceInfo("tile", strUrlTemplate, strContentType)

                ' Url is assigned before the checks below, so a later failure in this reader still
                ' leaves this value for the fallback reader's final check.
                Url = GetUrl(strUrlTemplate, strTime)


                'check URL
                If String.IsNullOrEmpty(Url) Then Return False

                'Get LegendUrl
                Dim objStyleDesc As IWMSLayerStyleDescription
                For j As Integer = 0 To objWmtsLayerDesc.StyleDescriptionCount - 1
                    objStyleDesc = objWmtsLayerDesc.StyleDescription(j)
                    _strLegendUrl = objStyleDesc.URL
                Next

                'get Abstract
                _strDescription = objWmtsLayerDesc.Abstract

                ' get TileMatrix
                Dim strTileMatrix As String = String.Empty
                ' The loop keeps only the last linked matrix set, which both fills {TileMatrixSet}
                ' and supplies the zoom level.
                For j As Integer = 0 To objWmtsLayerDesc.TileMatrixSetLinkCount - 1
                    strTileMatrix = objWmtsLayerDesc.TileMatrixSetLink(j).TileMatrixSet
                Next
                ' With no links, strTileMatrix stays empty and {TileMatrixSet} is removed from the
                ' URL.
                Url = Url.Replace("{TileMatrixSet}", strTileMatrix)
                'try to get zoomlevel
                Try
                    MaxTileZoomLevel = CInt(strTileMatrix.Substring(strTileMatrix.IndexOf("_") + 1))
                Catch ex As Exception

                End Try

                bSuccess = True
            Catch ex As Exception
                bSuccess = False
            End Try

            Return bSuccess
        End Function

        'GetCapabilitiesFromFileSwisstopo
        Private Function GetCapabilitiesFromFileSwisstopo(strURL As String, strLayerName As String) As Boolean
            Dim ub As New UriBuilder(strURL)
            Dim wrq As System.Net.WebRequest
            Dim wrp As System.Net.WebResponse
            ' The same download-and-parse steps as GetCapabilitiesFromFile; Initialize calls this
            ' one only for swisstopo identifiers or URLs.
            wrq = System.Net.WebRequest.Create(ub.Uri)

            Try
                wrp = wrq.GetResponse()
            Catch ex As Exception
                Return False
            End Try

            Dim xdoc As New Xml.XmlDocument

            Using wrp
                xdoc.Load(wrp.GetResponseStream)
            End Using

            Dim xmlRoot As Xml.XmlNode = xdoc.DocumentElement

            If xmlRoot Is Nothing Then Return False

            Dim strNameSpace As String = xmlRoot.NamespaceURI

            'create namespace manager for WMTS Capabilities
            Dim xmlNsmgr As New System.Xml.XmlNamespaceManager(xdoc.NameTable)
            xmlNsmgr.AddNamespace("x", strNameSpace)
            xmlNsmgr.AddNamespace("ows", "http://www.opengis.net/ows/1.1")

            Dim strXPath As String = String.Empty
            Dim xmlChildNode As Xml.XmlNode = Nothing

            'set path to Layer node
            strXPath = "x:Contents/x:Layer[contains(ows:Identifier,'" + strLayerName + "')]"
            ' As in GetCapabilitiesFromFile, the first Layer whose identifier contains the name as
            ' a substring is used.
            Dim xmlNodeLayer As Xml.XmlNode = xmlRoot.SelectSingleNode(strXPath, xmlNsmgr)

            If xmlNodeLayer Is Nothing Then Return False

            'get URL
            'as a result, we have a template such as:
            'http://www.wmts.bayern.de/wmts-by/1.0.0/modelhafte_rekonstruktion/{TileMatrixSet}/{TileMatrix}/{TileRow}/{TileCol}.png
            strXPath = "x:ResourceURL"
            xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
            If xmlChildNode IsNot Nothing Then
                Dim strUrlTemplate As String = xmlChildNode.Attributes.GetNamedItem("template").Value

                'get Time
                strXPath = "x:Dimension/x:Default"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                Dim strTime As String = String.Empty
                If xmlChildNode IsNot Nothing Then strTime = xmlChildNode.InnerText

                Url = GetUrl(strUrlTemplate, strTime)

                'get Abstract
                strXPath = "ows:Abstract"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                If xmlChildNode IsNot Nothing Then _strDescription = xmlChildNode.InnerText

                'get TileMatrix
                strXPath = "x:TileMatrixSetLink/x:TileMatrixSet"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)

                If xmlChildNode IsNot Nothing Then
                    Dim strTileMatrix As String = xmlChildNode.InnerText
                    ' The first linked matrix set fills {TileMatrixSet}; GetUrl has already turned
                    ' {TileMatrix}, {TileRow} and {TileCol} into {z}, {y} and {x}.
                    Url = Url.Replace("{TileMatrixSet}", strTileMatrix)

                    'try to get zoomlevel
                    Try
                        ' A set name without a numeric part after "_" leaves MaxTileZoomLevel at
                        ' its previous value.
                        MaxTileZoomLevel = CInt(strTileMatrix.Substring(strTileMatrix.IndexOf("_") + 1))
                    Catch ex As Exception
                    End Try
                End If

                'get Legend
                strXPath = "x:Style/x:LegendURL"
                xmlChildNode = xmlNodeLayer.SelectSingleNode(strXPath, xmlNsmgr)
                ' Only the first Style's LegendURL is read, by its qualified attribute name.
                If xmlChildNode IsNot Nothing Then _strLegendUrl = xmlChildNode.Attributes.GetNamedItem("xlink:href").Value
            End If

            'check URL
            If String.IsNullOrEmpty(Url) Then Return False

            Return True
        End Function

        'Get the most useable TileMatrixSet
        Private Function GetTileMatrixSet(objWmtsLayerDesc As IWMTSLayerDescription) As String
            Dim strEpsgCode As String = String.Empty
            ' The project's EPSG code comes from the factory code; with no spatial reference or a
            ' code of 0 the exact-code search below is skipped.
            Dim srProject As ISpatialReference = AOHelpers.GetSpatialReferenceFromProject()

            If srProject IsNot Nothing AndAlso srProject.FactoryCode > 0 Then
                strEpsgCode = CStr(srProject.FactoryCode)
            End If

            'if project spacialreference is actually a wms spatialreference[1:
            '1] Try to find the most useable spatialreference from wms list.
            '2] if no suitable spatialreference is found try the projection we derived before. it is most likely the best guess. 
            For i As Integer = 0 To objWmtsLayerDesc.TileMatrixSetLinkCount - 1
                Dim objTileMatrixSetLink As IWMTSTileMatrixSetLink = objWmtsLayerDesc.TileMatrixSetLink(i)

                ' Substring match, so for code 2056 any set whose name contains "2056" is
                ' returned, the first such link winning.
                If strEpsgCode.Length > 0 AndAlso objTileMatrixSetLink.TileMatrixSet.Contains(strEpsgCode) Then Return objTileMatrixSetLink.TileMatrixSet
            Next

            'if it´s not possible to have the same projection like project then choose the webmercator because it is similar to google;
            If srProject IsNot Nothing AndAlso TypeOf srProject Is IUnknownCoordinateSystem = False _
            AndAlso InStr(srProject.Name, "Web_Mercator") > 0 Then
                For i As Integer = 0 To objWmtsLayerDesc.TileMatrixSetLinkCount - 1
                    Dim objTileMatrixSetLink As IWMTSTileMatrixSetLink = objWmtsLayerDesc.TileMatrixSetLink(i)

                    ' Either code counts as Web Mercator; the first link naming one of them is
                    ' returned.
                    If objTileMatrixSetLink.TileMatrixSet.Contains("900913") _
                    Or objTileMatrixSetLink.TileMatrixSet.Contains("3857") Then
                        Return objTileMatrixSetLink.TileMatrixSet
                    End If
                Next

                'no web_mercator, try for WGS_84 ('globe mercator')
                For i As Integer = 0 To objWmtsLayerDesc.TileMatrixSetLinkCount - 1
                    Dim objTileMatrixSetLink As IWMTSTileMatrixSetLink = objWmtsLayerDesc.TileMatrixSetLink(i)

                    ' Reached only for a Web Mercator project with no Web Mercator set; the first
                    ' set containing "4326" is used.
                    If objTileMatrixSetLink.TileMatrixSet.Contains("4326") Then
                        Return objTileMatrixSetLink.TileMatrixSet
                    End If
                Next
            End If

            ' Empty text leaves TILEMATRIXSET empty and TILEMATRIX as ":{z}" in the URL
            ' GetCapabilities builds.
            Return String.Empty
        End Function

        'Escapes a value for use inside a double- or single-quoted JavaScript string literal
        Private Shared Function EscapeJsString(ByVal value As String) As String
            ' Null and empty both return empty text, so callers can pass an unset Url or Credits
            ' directly.
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim sb As New StringBuilder(value.Length)
            For Each c As Char In value
                Select Case c
                    Case "\"c
                        sb.Append("\\")
                    Case """"c
                        ' A double quote becomes \" so the value can sit inside the double-quoted
                        ' literals GetJSSettingsAsList writes.
                        sb.Append("\""")
                    Case "'"c
                        sb.Append("\'")
                    Case ControlChars.Cr
                        sb.Append("\r")
                    Case ControlChars.Lf
                        sb.Append("\n")
                    Case ControlChars.Tab
                        sb.Append("\t")
                    Case Else
                        Dim code As Integer = AscW(c)
                        If code < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse code = &H2028 OrElse code = &H2029 Then
                            sb.Append("\u").Append(code.ToString("x4"))
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next

            Return sb.ToString()
        End Function

        'GetUrl
        Private Function GetUrl(ByVal strUrlTemplate As String, ByVal strTime As String) As String
            strUrlTemplate = strUrlTemplate.Replace("{Time}", strTime)
            ' Plain, case-sensitive substring replacement, so "{TileMatrix}", "{TileRow}" and
            ' "{TileCol}" keep their braces and become the viewer's "{z}", "{y}" and "{x}";
            ' "{TileMatrixSet}" is left for the caller to fill. "{Time}" is filled first, with empty
            ' text when no time is given.
            strUrlTemplate = strUrlTemplate.Replace("{TileMatrix}", "{z}")
            strUrlTemplate = strUrlTemplate.Replace("TileRow", "y")
            strUrlTemplate = strUrlTemplate.Replace("TileCol", "x")

            Return strUrlTemplate
        End Function
#End Region
    End Class
End Namespace
