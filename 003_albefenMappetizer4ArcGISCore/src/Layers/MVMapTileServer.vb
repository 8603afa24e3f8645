' Wraps a tiled web map source (an ArcGIS basemap, OpenStreetMap, Bing Maps, a grouped basemap or
' a user-defined custom tile server) as an exportable layer, and turns it into JavaScript
' constructor code for the web map. Either constructor resolves the tile URL, layer type, credits
' and subdomains through InitializeServerUrl, which also records validation errors and warnings.
' The ILayer constructor first walks composite layers and builds one child MVMapTileServer for
' each valid sublayer. GetJSSettings later reads that resolved state and emits a Bing, WMTS or
' generic tile server call, listing the children for grouped basemaps. DoSerialize and DeSerialize
' persist the URL and active flag only for custom layers or when the ArcGIS major version is 9,
' and they must stay in step with each other.
Imports System.Xml.Serialization
Imports System.Text
Imports ESRI.ArcGIS.Carto
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Layers
    Public Class MVMapTileServer
        Inherits MVLayer

        ''' <summary>
        ''' Child tile servers filled by AddSubLayer when the wrapped layer is a composite; they are
        ''' emitted as separate entries only when LayerType is grouped basemaps.
        ''' </summary>
        Private _lstSubLayers As List(Of MVMapTileServer)
        ''' <summary>
        ''' Display alias; when it is empty, AliasName falls back to Name. It is also set from the
        ''' first child of a basemap sublayer and then serves as a fallback key for URL lookup.
        ''' </summary>
        Private _strAliasName As String
        Private _strBaseMapID As String
        ''' <summary>
        ''' Explicit name; when it is empty, Name falls back to the base layer name. For custom
        ''' layers the AliasName setter writes here, so renaming changes Name itself.
        ''' </summary>
        Private _strName As String
        ''' <summary>
        ''' Resolved tile URL template, or the underscored layer name for Bing; only SetServerURL
        ''' and InitializeServerUrl write it.
        ''' </summary>
        Private _strServerUrl As String

        Public Property Key As String
        Public Property Subdomains As String
        Public Property IsCustom As Boolean
        ''' <summary>
        ''' Shadows the base Credits, so code holding this object typed as MVLayer reads the base
        ''' value, not this one.
        ''' </summary>
        Public Shadows Property Credits As String

#Region "New"

        ''' <summary>
        ''' Builds a layer from a name alone, with no ArcGIS layer behind it; the layer starts valid
        ''' and active before URL resolution.
        ''' </summary>
        Public Sub New(name As String, isActive As Boolean)
            MyBase.New(Nothing, LayerTypeEnum.LayerTypeTiledServer, String.Empty)
            MyBase.Valid = True
            MyBase.SetIsActive(True)
            _strName = name
            _strAliasName = String.Empty
            Me.IsLayerVisible = True
            MyBase.CanTile = False
            ' Deactivating before InitializeServerUrl means the Bing key and ArcGIS Online
            ' warnings there are skipped for inactive layers.
            If isActive = False Then SetIsActive(isActive)

            'this is a OSM layer
            If name.ToLower = "OpenStreetMap".ToLower Then MyBase.LayerType = LayerTypeEnum.LayerTypeOSM

            'this is a bing layer
            If name.ToLower.Contains("Bing Map".ToLower) Or name.ToLower.Contains("BingMap".ToLower) Then MyBase.LayerType = LayerTypeEnum.LayerTypeBingMap

            _lstSubLayers = New List(Of MVMapTileServer)
            _strServerUrl = String.Empty
            Me.IsCustom = False
            Me.Subdomains = String.Empty
            Me.Credits = String.Empty
            ' Resolution may still set Valid to False and add errors, for example when the project
            ' is not in Web Mercator, even though Valid was set True above.
            InitializeServerUrl(name)
        End Sub


        ''' <summary>
        ''' Wraps an existing ArcGIS layer; every step is skipped when the base constructor marks
        ''' the layer invalid, which leaves the sublayer list Nothing. Credits is not set here, so
        ''' it keeps its default unless InitializeServerUrl assigns it.
        ''' </summary>
        Public Sub New(layer As ILayer, isActive As Boolean)
            MyBase.New(layer, LayerTypeEnum.LayerTypeTiledServer, String.Empty)
            If MyBase.Valid Then
                Me.IsLayerVisible = True
                MyBase.CanTile = False
                If isActive = False Then SetIsActive(isActive)
                _lstSubLayers = New List(Of MVMapTileServer)
                _strServerUrl = String.Empty
                _strName = String.Empty
                Me.IsCustom = False
                Me.Subdomains = String.Empty
                ' Runs last, so the defaults above are in place before sublayers and the URL are
                ' resolved.
                Initialize(layer)
            End If
        End Sub

#End Region

        Public Overrides Property DoLayerInOverview As Boolean
            Get

                ' An inactive custom layer is always drawn in the overview map whatever the stored
                ' flag says; every other case defers to the base.
                If Me.IsCustom And Me.IsActive = False Then
                    Return True
                Else
                    Return MyBase.DoLayerInOverview
                End If


            End Get
            Set(value As Boolean)
                MyBase.DoLayerInOverview = value
            End Set
        End Property

#Region "Properties"

        <XmlIgnore>
        Public Overrides Property IsLayerPartOfLegend As Boolean
            Get
                ' Tile servers never appear in the legend; the setter discards any value, so
                ' deserialization or UI code cannot switch this on.
                Return False
            End Get
            Set(value As Boolean)
                'Do nothing, in case that the property would be set to False
            End Set
        End Property

        <XmlIgnore>
        Public Overrides Property SharedGeometryType As SharedGeometryEnum
            Get
                Return MyBase.SharedGeometryType
            End Get
            Set(value As SharedGeometryEnum)
                MyBase.SharedGeometryType = value
            End Set
        End Property

        ''' <summary>
        ''' Overloads hides the base TilingMode rather than overriding it, and XmlIgnore keeps it
        ''' out of XML serialization for this type.
        ''' </summary>
        <XmlIgnore>
        Public Overloads Property TilingMode As TilingModeEnum
            Get
                Return MyBase.TilingMode
            End Get
            Set(value As TilingModeEnum)
                MyBase.TilingMode = value
            End Set
        End Property

        Public Overrides ReadOnly Property Name As String
            Get

                'known layers
                If String.IsNullOrEmpty(_strName) Then
                    ' Known ArcGIS layers have no explicit name and use the wrapped layer's name.
                    Return MyBase.Name
                Else

                    'generic webservice. Here the layer name represents the URL
                    Return _strName
                End If

            End Get
        End Property

        Public Property AliasName As String
            Get
                If String.IsNullOrEmpty(_strAliasName) Then
                    Return Me.Name
                Else
                    Return _strAliasName
                End If

            End Get
            Set(value As String)
                ' For a custom layer the alias is the name, so setting it renames the layer; for
                ' other layers only the display alias changes.
                If Me.IsCustom Then
                    _strName = value
                Else
                    _strAliasName = value
                End If
            End Set
        End Property

        Public ReadOnly Property SubLayers As List(Of MVMapTileServer)
            Get
                Return _lstSubLayers
            End Get
        End Property

        Public ReadOnly Property ServerURL As String
            Get
                Return _strServerUrl
            End Get
        End Property

        Public Sub SetServerURL(url As String)
            ' The URL is accepted only for custom layers and only when it starts with "http" or
            ' "//"; "https" already passes the "http" test. Any other value is ignored and leaves
            ' Valid and the messages unchanged.
            If Me.IsCustom AndAlso (url.StartsWith("http") Or url.StartsWith("https") Or url.StartsWith("//")) Then
                _strServerUrl = url
                Me.Valid = True
                ' Clearing discards earlier errors, such as the wrong spatial reference, so a
                ' custom layer with an accepted URL ends with just the single warning added next.
                Me.ValidationMessages.Clear()
                Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = My.Resources.Strings.MV_Layer_ArcGISOnline})
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Active can only be changed for the known and custom added basemaps
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Sub SetIsActive(isActive As Boolean)
            ' Delegates straight to the base implementation.
            MyBase.SetIsActive(isActive)
        End Sub

        ''' <summary>
        ''' Determines if a given layer is either a basemap, a tilecache layer 
        ''' or a baselayer. 
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks>Returns true if one of the objects is a basemap or baselayer</remarks>
        Friend Shared Function IsArcGISBasemap(layer As ILayer) As Boolean

            'regular base map
            If TypeOf layer Is IBasemapLayer Or TypeOf layer Is IBasemapSubLayer Then Return True

            'composite layer, this may contain a basemap
            If TypeOf layer Is ICompositeLayer Then
                Dim compositeLayer As ICompositeLayer = CType(layer, ICompositeLayer)
                For i As Integer = 0 To compositeLayer.Count - 1
                    ' Recurses into each child, so a basemap nested at any depth inside group
                    ' layers returns True; the first match stops the search.
                    If IsArcGISBasemap(compositeLayer.Layer(i)) Then Return True
                Next
            End If
            Return False
        End Function

#Region "Public"

        Friend Function GetJSSettings(basemapID As String, returnVariable As String) As String
            ' An empty variable name defaults to "l"; the variable is declared only in the WMTS
            ' and generic branches.
            If String.IsNullOrEmpty(returnVariable) Then returnVariable = "l"
            Dim sb As New StringBuilder()

            sb.Append(vbCrLf)
            ' Each layer's code starts with a JavaScript comment carrying its name.
            sb.AppendLine("//" & Me.Name)

            ' The Bing branch emits a bare constructor call without assigning it to the return
            ' variable, and passes the identifier BMKey rather than a string.
            If Me.LayerType = LayerTypeEnum.LayerTypeBingMap Then
                sb.Append("  new MV.BingMapServer(")
                sb.Append("""" & basemapID & """,")
                sb.Append("""" & Me.Name.Replace(" ", "_") & """,")
                sb.Append("BMKey,")
                ' Order matters because "aerialwithlabels" also contains "aerial", so it is tested
                ' first. A name containing "hybrid" gives "AerialWithLabels" and one containing
                ' "road" gives "Road". If no keyword matches, no style argument is written and the
                ' credits become the fourth argument.
                If Me.Name.ToLower.Contains("aerialwithlabels") Or Me.Name.ToLower.Contains("hybrid") Then
                    sb.Append("""AerialWithLabels"",")
                ElseIf Me.Name.ToLower.Contains("road") Then
                    sb.Append("""Road"",")
                ElseIf Me.Name.ToLower.Contains("aerial") Then
                    sb.Append("""Aerial"",")
                End If
                ' Double quotes in the credits become single quotes, so the HTML credits cannot
                ' end the JavaScript string literal.
                sb.Append("""" & Me.Credits.Replace("""", "'") & """")
                sb.Append(");")

            ElseIf AOHelpers.IsCoordinateSystem(Nothing, CoordinateSytemEnum.CH1903_LV03) Then
                ' this is the switzerland case

                sb.Append("  var " & returnVariable & " = new MV.WMTSServer(")
                sb.Append("""" & basemapID & """,")
                sb.Append("""" & Me.Name.Replace(" ", "_") & """,")
                sb.Append("""" & Me.ServerURL & """")
                sb.AppendLine(");")
                If Not String.IsNullOrEmpty(Me.Credits) Then sb.AppendLine("  " & returnVariable & ".Copyright = """ & Me.Credits.Replace("""", "'") & """;")
                If Not String.IsNullOrEmpty(Me.Subdomains) Then sb.AppendLine("  " & returnVariable & ".SubDomains = " & GetSubdomainArray() & ";")
                If Not String.IsNullOrEmpty(Me.Key) Then sb.AppendLine("  " & returnVariable & ".Key = """ & Me.Key & """;")
            Else

                ' In the generic case the third argument is a JavaScript array of source objects:
                ' one per child for grouped basemaps, or a single one built from this layer.
                sb.Append("  var " & returnVariable & " = new MV.MapTileServer(")
                sb.Append("""" & basemapID & """,")
                sb.Append("""" & Me.Name.Replace(" ", "_") & """,")
                sb.Append("[")
                If Me.LayerType = LayerTypeEnum.LayerTypeGroupedBasemaps Then

                    ' Each object ends with "},", so the array keeps a trailing comma after the
                    ' last child; an empty SubLayers list yields an empty array.
                    For Each subLayer As MVMapTileServer In Me.SubLayers
                        sb.AppendLine("{")
                        sb.AppendLine("name: """ & subLayer.Name.Replace(" ", "_") & """,")
                        sb.AppendLine("url: """ & subLayer.ServerURL & """,")
                        If Not String.IsNullOrEmpty(subLayer.Credits) Then sb.AppendLine("copyright: """ & subLayer.Credits.Replace("""", "'") & """,")
                        If Not String.IsNullOrEmpty(subLayer.Subdomains) Then sb.AppendLine("subDomains: " & subLayer.GetSubdomainArray & ",")
                        If Not String.IsNullOrEmpty(subLayer.Key) Then sb.AppendLine("key:  """ & subLayer.Key & """,")
                        ' The ArcGIS MaximumScale is written as minScale and MinimumScale as
                        ' maxScale; the single-layer branch below uses the same crossing.
                        sb.AppendLine("minScale: " & subLayer.MaximumScale & ",")
                        sb.AppendLine("maxScale: " & subLayer.MinimumScale & "")
                        sb.AppendLine("},")
                    Next

                Else

                    sb.AppendLine("{")
                    sb.AppendLine("name: """ & Me.Name.Replace(" ", "_") & """,")
                    sb.AppendLine("url: """ & Me.ServerURL & """,")
                    If Not String.IsNullOrEmpty(Me.Credits) Then sb.AppendLine("copyright: """ & Me.Credits.Replace("""", "'") & """,")
                    If Not String.IsNullOrEmpty(Me.Subdomains) Then sb.AppendLine("subDomains: " & GetSubdomainArray() & ",")
                    If Not String.IsNullOrEmpty(Me.Key) Then sb.AppendLine("key: """ & Me.Key & """,")
                    sb.AppendLine("minScale: " & Me.MaximumScale & ",")
                    sb.AppendLine("maxScale: " & Me.MinimumScale & "")
                    sb.AppendLine("}")

                End If
                sb.AppendLine("]);")

            End If

            Return sb.ToString
        End Function
#End Region

#Region "Private"

        Private Sub Initialize(objLayer As ILayer)
            ' The checks run in order: a native basemap sublayer, then a name matched by
            ' IsKnownBasemapSublayer, then any other composite. A layer that fits none of these
            ' keeps an empty URL and no children.
            If TypeOf objLayer Is IBasemapSubLayer Then
                'ESRI seaded tilecache layer

                InitializeServerUrl(CType(objLayer, IBasemapSubLayer))
            ElseIf AOHelpers.IsKnownBasemapSublayer(objLayer.Name) Then
                'known sublayer of the tilecache of arcgis online

                InitializeServerUrl(objLayer.Name)
            ElseIf TypeOf objLayer Is ICompositeLayer Then
                'user defined composite layer
                Dim objComposite As ICompositeLayer = CType(objLayer, ICompositeLayer)
                ' An empty composite adds no children and leaves the URL empty.
                If objComposite.Count = 0 Then Exit Sub
                Dim osubLayer As ILayer = Nothing

                For i As Integer = 0 To objComposite.Count - 1
                    osubLayer = objComposite.Layer(i)
                    ' Invalid children are skipped rather than failing the whole layer.
                    If osubLayer.Valid Then
                        CheckSubLayer(osubLayer)
                    End If
                Next
            End If
        End Sub

        Private Sub CheckSubLayer(objLayer As ILayer)
            ' A child is split into per-scale children only when the owning layer is not itself a
            ' basemap layer and the child has a non-zero scale limit. For example, a group limited
            ' to 1:50,000 is broken into its own children, and each child is given that group's
            ' range.
            If Not (TypeOf Me.Layer Is IBasemapLayer) AndAlso
               (Not (objLayer.MaximumScale = 0) Or Not (objLayer.MinimumScale = 0)) Then
                'sublayer can only handle one scale range whereas mapTileServer
                'can handle several. to correctly export the scale ranges the
                'sublayers of the layer must be used to read the scale ranges

                Dim composite As ICompositeLayer = CType(objLayer, ICompositeLayer)
                If composite.Count = 0 Then Exit Sub
                Dim osubLayer As ILayer = Nothing

                For i As Integer = 0 To composite.Count - 1
                    osubLayer = composite.Layer(i)
                    If osubLayer.Valid Then
                        ' The group's minimum and maximum are pushed onto each child, because one
                        ' child can hold just one range.
                        AddSubLayer(osubLayer, objLayer.MinimumScale, objLayer.MaximumScale)
                    End If
                Next
                ' This is set after the loop, so it overrides whatever type AddSubLayer copied
                ' from the children; GetJSSettings then lists every child.
                Me.LayerType = LayerTypeEnum.LayerTypeGroupedBasemaps
            Else
                ' Otherwise the child is added whole, with its own scale range.
                AddSubLayer(objLayer)
            End If
        End Sub


        Private Sub AddSubLayer(objSubLayer As ILayer)
            ' The child inherits the parent's active state, so its IsActive-dependent warnings
            ' match the parent's.
            Dim osubLayer As New MVMapTileServer(objSubLayer, Me.IsActive)
            If osubLayer.Valid Then
                ' Each valid child overwrites the parent's type, so the last valid child decides
                ' it. Its messages are copied up so that the parent reports them.
                Me.LayerType = osubLayer.LayerType
                _lstSubLayers.Add(osubLayer)
                Me.ValidationMessages.AddRange(osubLayer.ValidationMessages)
            End If
        End Sub

        Private Sub AddSubLayer(objSubLayer As ILayer, dblMinScale As Double, dblMaxScale As Double)
            Dim osubLayer As New MVMapTileServer(objSubLayer, Me.IsActive)
            If osubLayer.Valid Then
                ' Same as the two-argument form, except that the child's zoom range is overridden
                ' with the group's values.
                osubLayer.SetMinMaxZoomScale(dblMinScale, dblMaxScale)
                Me.LayerType = osubLayer.LayerType
                _lstSubLayers.Add(osubLayer)
                Me.ValidationMessages.AddRange(osubLayer.ValidationMessages)
            End If
        End Sub

        Private Sub InitializeServerUrl(objLayer As IBasemapSubLayer)

            ' The URL lookup uses the name of the layer the sublayer wraps, not the sublayer's own
            ' name.
            Dim strName As String = objLayer.Layer.Name

            'if one arcgis sublayer holds more than one layer then initialize the server url with the first layer
            Dim objComposite As ICompositeLayer = TryCast(objLayer, ICompositeLayer)
            If objComposite IsNot Nothing AndAlso objComposite.Count > 0 Then
                Dim objFirstLayer As ILayer = objComposite.Layer(0)
                ' The alias records the first inner layer's name and serves below as a second
                ' lookup key.
                If objFirstLayer IsNot Nothing Then _strAliasName = objFirstLayer.Name
            End If

            'initialize server url
            InitializeServerUrl(strName)

            'if server url is not initialized then try again with the first layer of the arcgis sublayer
            If Me.Valid = False And Not String.IsNullOrEmpty(_strAliasName) Then
                ' Valid is reset before the retry so that the second pass can succeed. Messages
                ' from the first attempt stay in the list, and a project that is not in Web
                ' Mercator fails again.
                Me.Valid = True
                InitializeServerUrl(_strAliasName)
            End If
        End Sub

        Private Sub InitializeServerUrl(strName As String)

            ' The current project supplies the spatial reference check and the Bing key.
            Dim objMVProject As MVProject = ProjectFactory.GetProject

            'Valid spatial Reference should be checked as soon as
            'the MVLayer object is available and the server url can be determined
            If AOHelpers.IsWebMercator(objMVProject) = False Then

                'mapTileServer only accepts google mercator and epsg:wgs84 as spatial references
                MyBase.Valid = False

                ' The error is recorded but execution continues, so the URL, type and credits are
                ' still filled in while the layer stays invalid.
                Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError,
                    .Message = My.Resources.Strings.MVLayer_WrongSpatialReference})
            End If

            Try
                ' Matching is case-insensitive and works on substrings, so "Bing Maps Road" and
                ' "BingMapsAerial" both match.
                If strName.ToLower.Contains("Bing Maps".ToLower) Or strName.ToLower.Contains("BingMaps".ToLower) Then
                    MyBase.LayerType = LayerTypeEnum.LayerTypeBingMap
                    ' Bing tiles are not addressed by URL here; the underscored layer name is
                    ' stored instead, matching the name that GetJSSettings passes.
                    _strServerUrl = Me.Name.Replace(" ", "_")
                    Me.Subdomains = String.Empty
                    Me.Credits = "<a href=""http://www.bing.com/maps/"" target=""_blank"">Bing Maps</a> (© 2013 Nokia © 2014 Microsoft Corporation)."
                    ' Only active layers warn about a missing Bing key in the project.
                    If Me.IsActive = True And String.IsNullOrEmpty(objMVProject.BingMapKey) Then Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = My.Resources.Strings.MV_Layer_BingMap})

                ElseIf strName.ToLower.Contains("OpenStreetMap".ToLower) Then
                    MyBase.LayerType = LayerTypeEnum.LayerTypeOSM
                    ' The braced placeholders are left for the client to fill; {subdomain} draws
                    ' from the three subdomains set next.
                    _strServerUrl = "http://{subdomain}.tile.openstreetmap.org/{z}/{x}/{y}.png"
                    Me.Subdomains = "a,b,c"
                    Me.Credits = "<a href=""http://www.openstreetmap.org/copyright"" target=""_blank"">© OpenStreetMap</a> contributors"
                Else

                    ' Any other name is looked up as an ArcGIS basemap. Only URLs containing
                    ' "arcgisonline" change the type and set credits; other URLs keep the current
                    ' type.
                    _strServerUrl = AOHelpers.GetBasemapURL(strName)
                    If Me.ServerURL.ToLower.Contains("arcgisonline") Then
                        MyBase.LayerType = LayerTypeEnum.LayerTypeArcGISOnline
                        Me.Credits = AOHelpers.GetBasemapCredits(strName, True)
                        Me.Subdomains = String.Empty
                    End If

                    ' An empty lookup result marks the layer invalid; a found URL only adds a
                    ' warning, and only for active layers.
                    If String.IsNullOrEmpty(Me.ServerURL) Then
                        Me.Valid = False
                        Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError,
                            .Message = My.Resources.Strings.MVLayer_SupportText})
                    Else
                        If Me.IsActive Then Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationWarning,
                        .Message = My.Resources.Strings.MV_Layer_ArcGISOnline})
                    End If
                End If

            Catch exc As Exception
                'something went wrong
                MyBase.Valid = False
                ' Any exception during resolution becomes a validation error carrying its message
                ' instead of propagating to the caller.
                Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError,
                    .Message = exc.Message})
            End Try
        End Sub

        Private Function GetSubdomainArray() As String
            Dim sb As New StringBuilder
            sb.Append("new Array(")
            ' Splits on commas without trimming: "a,b,c" becomes new Array("a","b","c"), while "a,
            ' b" keeps the leading space in " b".
            Dim arrSub As String() = Me.Subdomains.Split(","c)
            Dim i As Integer = 1
            For Each subdomain As String In arrSub
                ' The counter starts at 1, so every element except the last gets a trailing comma.
                If i < arrSub.Length Then
                    sb.Append("""" & subdomain & """,")
                Else
                    sb.Append("""" & subdomain & """")
                End If
                i += 1
            Next
            sb.Append(")")
            Return sb.ToString
        End Function

#End Region

#Region "Internal"

        ''' <summary>
        ''' Deserializes the layer
        ''' </summary>
        ''' <param name="rootEle"></param>
        ''' <remarks></remarks>
        Friend Overrides Sub DeSerialize(rootEle As XElement)
            ' The generic deserializer runs first and has to restore IsCustom, because the URL and
            ' active-state steps below test it.
            IOHelpers.DoDeSerialize(Me, rootEle)
            'special case if this is a custom layer
            Dim eleServerURL As XElement = rootEle.Element("URL")
            ' And evaluates both sides, so the element lookup happens either way; the URL still
            ' has to pass SetServerURL's checks.
            If eleServerURL IsNot Nothing And Me.IsCustom Then
                SetServerURL(eleServerURL.Value)
            End If

            If AOHelpers.GetArcGISVersion.Major = 9 Or Me.IsCustom = True Then
                eleServerURL = Nothing
                eleServerURL = rootEle.Element("IsActive")
                ' Elements with child elements are ignored. Boolean.Parse accepts only "true" or
                ' "false" text, in any case, and throws on anything else.
                If eleServerURL IsNot Nothing AndAlso Not eleServerURL.HasElements Then SetIsActive(Boolean.Parse(eleServerURL.Value))
            End If

            ' Runs last, so the zoom range reflects every value restored above.
            DefineMinAndMaxZoomScale()
        End Sub

        ''' <summary>
        ''' Serialize
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        Friend Overrides Sub DoSerialize(xmlWriter As System.Xml.XmlWriter)
            ' Writes exactly what DeSerialize reads back: the URL for custom layers, and IsActive
            ' under the same version-or-custom condition.
            If Me.IsCustom Then xmlWriter.WriteElementString("URL", Me.ServerURL.ToString)
            If AOHelpers.GetArcGISVersion.Major = 9 Or Me.IsCustom = True Then
                xmlWriter.WriteElementString("IsActive", IsActive.ToString)
            End If
        End Sub

#End Region

    End Class

End Namespace
