' Turns an ArcGIS WMS layer into a web-map layer whose images are requested directly from the WMS
' server. Once the base layer is accepted, the constructor disables tiling and calls Initialize.
' Initialize composes a GetMap URL from the service and layer descriptions, picks a coordinate
' system that matches the project, prefers a transparent image format and keeps the first style's
' legend URL. That legend URL is attached to any legend assigned later through Legend.
' GetJSSettingsAsList emits the URL as the layer's data.
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Coretools.Extensions
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Text
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports System.Xml.Serialization

Namespace Layers
#Region " WMSLayer class "
    ''' <summary>
    ''' MV wms layer
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MVWmsLayer
        Inherits MVLayer

#Region " Private class-level member variables "
        ''' <summary>
        ''' Legend image URL of the layer's first WMS style. It stays empty when the layer lists no
        ''' styles, and it is passed to every legend assigned through Legend.
        ''' </summary>
        Private _strLegendUrl As String = String.Empty
        ''' <summary>
        ''' GetMap request built by Initialize. It carries version, layers, styles, coordinate
        ''' system and format, but no BBOX, WIDTH or HEIGHT, and it stays empty for an invalid
        ''' layer.
        ''' </summary>
        Private _Url As String
#End Region

#Region " Constructor(s) "
        ''' <summary>
        ''' default constructor
        ''' </summary>
        ''' <param name="layer"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal ID As String)
            MyBase.New(layer, LayerTypeEnum.LayerTypeWMS, ID)
            If Me.Valid Then
                ' Tiling is switched off for WMS layers. The DirectCast requires the layer to
                ' implement IWMSLayer.
                Me.CanTile = False
                Initialize(DirectCast(layer, ESRI.ArcGIS.Carto.IWMSLayer))
            End If
        End Sub
#End Region

#Region " Initializer "
        ''' <summary>
        ''' initialize layer
        ''' </summary>
        ''' <param name="objWMSLayer"></param>
        ''' <remarks></remarks>
        Private Sub Initialize(ByVal objWMSLayer As ESRI.ArcGIS.Carto.IWMSLayer)

            Dim objWMSLayerDescription As ESRI.ArcGIS.GISClient.IWMSLayerDescription = objWMSLayer.WMSLayerDescription
            Dim objWMSServiceDescription As ESRI.ArcGIS.GISClient.IWMSServiceDescription = objWMSLayer.WMSServiceDescription

            ' Cleared first, so the URL stays empty if no usable coordinate system is found.
            Me.Url = String.Empty

            'getmap for this service
            Dim objUrl As New StringBuilder()
            Dim strBase As String = objWMSServiceDescription.BaseURL("GetMap", "Get")
            objUrl.Append(strBase)
            ' The query separator depends on the base URL: nothing if it already ends in '?', '&'
            ' if it already contains a query, and '?' otherwise.
            If Not strBase.EndsWith("?") Then
                If strBase.Contains("?") Then
                    objUrl.Append("&")
                Else
                    objUrl.Append("?")
                End If
            End If
            objUrl.Append("VERSION=" & objWMSLayerDescription.WMSVersion)
            objUrl.Append("&REQUEST=GetMap")
            ' The layer name is percent-escaped so that spaces and reserved characters survive. An
            ' empty STYLES value asks the server for its default style.
            objUrl.Append("&LAYERS=" & System.Uri.EscapeDataString(objWMSLayerDescription.Name))
            objUrl.Append("&STYLES=")

            'get proejct factory code
            Dim strSRS As String = String.Empty
            ' The project's factory code as text, e.g. '3857'. It stays empty when the project has
            ' none, which skips the exact search.
            Dim objSRS As ESRI.ArcGIS.Geometry.ISpatialReference = AOHelpers.GetSpatialReferenceFromProject()
            If objSRS IsNot Nothing AndAlso objSRS.FactoryCode <> 0 Then
                strSRS = CStr(objSRS.FactoryCode)
            End If
            Dim blnFoundSRS As Boolean = False
            'search for exact factory code
            For i As Integer = 0 To objWMSLayerDescription.SRSCount - 1
                ' Matching is by substring, so '3857' matches an entry such as 'EPSG:3857'. The
                ' first matching entry is copied verbatim into the request.
                If strSRS <> String.Empty AndAlso InStr(objWMSLayerDescription.SRS(i), strSRS) > 0 Then
                    strSRS = objWMSLayerDescription.SRS(i)
                    blnFoundSRS = True
                    Exit For
                End If
            Next i
            'search web mercator like projections
            If Not blnFoundSRS AndAlso objSRS IsNot Nothing AndAlso Not TypeOf objSRS Is ESRI.ArcGIS.Geometry.IUnknownCoordinateSystem Then
                ' Fallback only for projections whose name contains Web_Mercator: first an entry
                ' containing 900913 or 3857, then one containing 4326.
                If InStr(objSRS.Name, "Web_Mercator") > 0 Then
                    'try to find 900913/3857 first
                    For i As Integer = 0 To objWMSLayerDescription.SRSCount - 1
                        If InStr(objWMSLayerDescription.SRS(i), "900913") > 0 Or InStr(objWMSLayerDescription.SRS(i), "3857") > 0 Then
                            strSRS = objWMSLayerDescription.SRS(i)
                            blnFoundSRS = True
                            Exit For
                        End If
                    Next i
                    'if not found search for 4326
                    If Not blnFoundSRS Then
                        For i As Integer = 0 To objWMSLayerDescription.SRSCount - 1
                            If InStr(objWMSLayerDescription.SRS(i), "4326") > 0 Then
                                strSRS = objWMSLayerDescription.SRS(i)
                                blnFoundSRS = True
                                Exit For
                            End If
                        Next i
                    End If
                End If
            End If
            ' No usable coordinate system makes the layer invalid and leaves the URL empty.
            If Not blnFoundSRS Then
                Me.Valid = False
                Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_WmsWrongSpatialReference})
            Else
                ' WMS 1.3.0 names the coordinate parameter CRS; earlier versions use SRS.
                If objWMSLayerDescription.WMSVersion = "1.3.0" Then
                    objUrl.Append("&CRS=")
                Else
                    objUrl.Append("&SRS=")
                End If
                objUrl.Append(strSRS)

                Dim blnFoundTransparent As Boolean = False
                Dim strTransparent As String = String.Empty

                ' PNG is preferred and ends the search. A GIF seen earlier is kept only if no PNG
                ' follows, so formats gif, jpeg, png yield PNG. Either one adds TRANSPARENT=TRUE;
                ' with neither, the first listed format is used without transparency.
                For i As Integer = 0 To objWMSLayerDescription.ImageFormatCount - 1
                    If objWMSLayerDescription.ImageFormat(i).ToLower() = "image/png" Then
                        strTransparent = "&FORMAT=" & objWMSLayerDescription.ImageFormat(i) & "&TRANSPARENT=TRUE"
                        blnFoundTransparent = True
                        Exit For

                    ElseIf (Not blnFoundTransparent) AndAlso (LCase(objWMSLayerDescription.ImageFormat(i)) = "image/gif") Then
                        strTransparent = "&FORMAT=" & objWMSLayerDescription.ImageFormat(i) & "&TRANSPARENT=TRUE"
                        blnFoundTransparent = True
                    End If
                Next i

                If blnFoundTransparent Then
                    objUrl.Append(strTransparent)
                Else
                    objUrl.Append("&FORMAT=" & objWMSLayerDescription.ImageFormat(0))
                End If

                Me.Url = objUrl.ToString()

                'get legend
                If objWMSLayerDescription.StyleDescriptionCount > 0 Then
                    ' Only the first style's legend URL is used; other styles are ignored.
                    Dim objWMSStyle As ESRI.ArcGIS.GISClient.IWMSLayerStyleDescription = objWMSLayerDescription.StyleDescription(0)
                    _strLegendUrl = objWMSStyle.URL
                End If
            End If
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' gets/sets url
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property Url() As String
            Get
                Return _Url
            End Get
            Set(ByVal Value As String)
                _Url = Value
            End Set
        End Property

        ''' <summary>
        ''' if no legend defined create default
        ''' </summary>
        ''' <remarks></remarks>
        <XmlIgnore()> _
        Public Overrides Property Legend() As MVLegend
            Set(ByVal Value As MVLegend)
                ' The stored legend URL is handed to each non-null legend before the base stores
                ' it, so the legend shows the server's image.
                If Value IsNot Nothing Then
                    Value.SetRemoteLegend(_strLegendUrl)
                End If
                MyBase.Legend = Value
            End Set
            Get
                Return MyBase.Legend
            End Get
        End Property
#End Region

#Region " Methods "
        ''' <summary>
        ''' get layer settings as json list
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetJSSettingsAsList() As String

            ' Every part starts with a comma, and Substring(1) drops the first one. Layertype and
            ' Data are always added, so the list is never empty, and Data carries the GetMap URL.
            Dim objTemp As New StringBuilder
            'hide from legend will be done with opacity
            If Not Me.IsLayerPartOfLegend Then
                objTemp.Append(",InLegend:false")
            End If

            If Not Legend Is Nothing Then
                If Not Me.Legend.IsTurnedOn Then
                    objTemp.Append(",TurnedOn:false")
                End If
            End If
            If Not Me.IsLayerVisible Then
                objTemp.Append(",Visible:false")
            End If
            objTemp.Append(",Layertype:""" & StringHelpers.GetLayerTypeAsText(Me.LayerType) & """")
            objTemp.Append(",Data:""" & Me.Url & """")
            If objTemp.Length > 0 Then
                Return objTemp.ToString.Substring(1)
            Else
                Return String.Empty
            End If
        End Function
#End Region
    End Class
#End Region

End Namespace
