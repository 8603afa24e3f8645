' Wraps a raster source (an ArcGIS raster layer, an image server layer or a bare file path) as a
' map layer that is exported either as one positioned image or as tiles. Each constructor runs the
' base layer setup and then Initialize. Initialize fills the default output settings, creates an
' ImageTilingScheme, and resolves and checks the source path, recording validation messages when
' it fails. MustBeConverted later decides whether the source can be reused as is. GetSvgCode and
' ExportRaster pass this layer to the tiling scheme's Create. GetJSSettings and
' GetJSSettingsAsList emit script settings, with special output when the layer belongs to a
' combobox or slider group.
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Coretools.Extensions
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports System.Xml.Linq
Imports System.Text
Imports albefen.Mappetizer4ArcGIS.Core.Tiling

Namespace Layers
#Region " RasterLayer class "
    ''' <summary>
    ''' MV raster layer
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MVRasterLayer
        Inherits MVLayer

#Region " Private class-level member variables "
        ''' <summary>
        ''' output image format
        ''' </summary>
        ''' <remarks></remarks>
        Private _intRasterFormat As RasterFormatEnum

        ''' <summary>
        ''' raster path
        ''' </summary>
        ''' <remarks></remarks>
        Private _strRasterPath As String

        ''' <summary>
        ''' raster compression rate (jpg)
        ''' </summary>
        ''' <remarks></remarks>
        Private _RasterCompressionRate As Integer

        ''' <summary>
        ''' tile size of generated image
        ''' </summary>
        ''' <remarks></remarks>
        Private _RasterTileSize As Integer

        ''' <summary>
        ''' tile source
        ''' </summary>
        ''' <remarks></remarks>
        Private _RasterTileSource As String

        ''' <summary>
        ''' maximum displayed zoom level
        ''' </summary>
        ''' <remarks></remarks>
        Private _RasterMaxZoomLevel As Integer

        ''' <summary>
        ''' output image transparency
        ''' </summary>
        ''' <remarks></remarks>
        Private _UseTransparency As Boolean

#End Region

#Region " Constructor(s) "
        ''' <summary>
        ''' default constructor
        ''' </summary>
        ''' <param name="layer"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal layerType As LayerTypeEnum, ByVal ID As String)
            ' The base constructor runs first, and Initialize only runs for a layer the base
            ' accepted. Its Boolean result is not stored here, so validity changes only through
            ' the Valid=False assignments inside Initialize.
            MyBase.New(layer, layerType, ID)
            'initialization
            If Me.Valid Then
                'private variable initialization
                Initialize()
            End If
        End Sub

        ''' <summary>
        ''' default constructor using pertaining to a layer file 
        ''' </summary>
        ''' <param name="layer"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal ID As String)
            ' Same as the constructor above with the raster layer type fixed, except that the
            ' result of Initialize is written back to Valid.
            MyBase.New(layer, LayerTypeEnum.LayerTypeRaster, ID)

            If Me.Valid Then
                'private variable initialization
                Me.Valid = Initialize()
            End If
        End Sub

        ''' <summary>
        ''' default constructor to check the user specified image path
        ''' </summary>
        ''' <param name="rasterPath"></param>
        ''' <param name="layerType"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal rasterPath As String, ByVal layerType As LayerTypeEnum, ByVal ID As String)
            ' A path-only layer has no ArcGIS layer, so Initialize skips every layer-based check
            ' and accepts the layer only if the file or directory exists.
            MyBase.New(Nothing, layerType, ID)
            'check the file validity
            Me.Valid = Initialize(rasterPath)
        End Sub

        ''' <summary>
        ''' default constructor and to check the raster path stored in the layer file
        ''' </summary>
        ''' <param name="rasterPath"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal rasterPath As String, ByVal ID As String)
            ' Path-only variant with the raster layer type fixed; validity comes solely from
            ' Initialize(rasterPath).
            MyBase.New(Nothing, LayerTypeEnum.LayerTypeRaster, ID)
            'check the file validity
            Me.Valid = Initialize(rasterPath)
        End Sub
#End Region

#Region " Initializer "
        ''' <summary>
        ''' initialize raster layer settings
        ''' </summary>
        ''' <remarks></remarks>
        Private Function Initialize() As Boolean
            'get image path from the layer
            Dim rasterPath As String = DirectCast(Me.Layer, ESRI.ArcGIS.Carto.IRasterLayer).FilePath
            ' The DirectCast requires the layer to be an IRasterLayer. Its FilePath is only a
            ' starting point, which the overload may replace with the dataset's complete name.
            Return Initialize(rasterPath)
        End Function

        ''' <summary>
        ''' initialize raster layer settings
        ''' </summary>
        ''' <remarks></remarks>
        Private Function Initialize(ByVal strRasterPath As String) As Boolean
            ' Any exception from the ArcObjects calls below becomes a validation error and a False
            ' result instead of escaping the constructor.
            Try

                'default values
                Me.CanTile = True
                ' Defaults are reset on every call: always tile, PNG output, compression 92,
                ' 256-pixel tiles, maximum zoom -1 and no tile source. These go through the
                ' setters, and choosing PNG leaves UseTransparency untouched.
                Me.TilingMode = TilingModeEnum.TilingModeAlways
                Me.RasterFormat = RasterFormatEnum.Png
                Me.RasterCompressionRate = 92
                Me.RasterTileSize = 256
                Me.RasterMaxZoomLevel = -1
                Me.RasterTileSource = String.Empty
                ' A fresh tiling scheme is created here, and GetSvgCode and ExportRaster use it,
                ' so Initialize must have run before either is called.
                Me._objTilingScheme = New ImageTilingScheme()

                ' isRGB marks sources stored inside a database, whose path cannot be checked with
                ' File.Exists or Directory.Exists but which are still accepted below.
                Dim isRGB As Boolean = False

                Dim rasterLayer As ESRI.ArcGIS.Carto.IRasterLayer = TryCast(Me.Layer, ESRI.ArcGIS.Carto.IRasterLayer)
                If rasterLayer IsNot Nothing Then
                    ' A raster whose workspace is a remote database workspace counts as a database
                    ' source.
                    Dim wsp As ESRI.ArcGIS.Geodatabase.IWorkspace = DirectCast(rasterLayer, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                    '10.2 Rasterdatasets can be tiles
                    If TypeOf wsp Is ESRI.ArcGIS.Geodatabase.IRemoteDatabaseWorkspace Then
                        isRGB = True
                    End If
                    If Not String.IsNullOrEmpty(strRasterPath) Then
                        ' A personal geodatabase raster's path has the .mdb file itself as its
                        ' parent, e.g. a path ending in data.mdb\dem gives the directory data.mdb.
                        ' When that file exists, the raster is accepted.
                        If System.IO.Path.GetExtension(System.IO.Path.GetDirectoryName(strRasterPath)).ToLower = ".mdb" And System.IO.File.Exists(System.IO.Path.GetDirectoryName(strRasterPath)) Then
                            isRGB = True
                        End If
                    End If

                    ' The dataset behind the displayed raster supplies two more tests: a format
                    ' reported as FGDBR counts as a database source, and a complete name that
                    ' exists as a file is used as the path.
                    Dim rasterDataSet As ESRI.ArcGIS.Geodatabase.IRasterDataset = DirectCast(rasterLayer.Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterAnalysisProps).RasterDataset
                    If rasterDataSet.Format = "FGDBR" Then
                        isRGB = True
                    End If
                    ' The existing file replaces the caller's path, so the extension checks made
                    ' later see the real file.
                    If System.IO.File.Exists(rasterDataSet.CompleteName) Then
                        strRasterPath = rasterDataSet.CompleteName
                    End If
                End If

                'check if path is defined
                If System.IO.File.Exists(strRasterPath) = True Or System.IO.Directory.Exists(strRasterPath) Or isRGB Then

                    ' The path is stored before ImageFileType is read, because CheckRasterType
                    ' takes the extension from this stored field.
                    Me.RasterFilePath = strRasterPath

                    'image will be used as web image
                    If Me.ImageFileType = RasterTypeEnum.RasterTypeWWW Then
                        ' For a jpg or png source the output format follows the file. For example,
                        ' '.JPG' is lowercased, its dot is dropped, and it is parsed
                        ' case-insensitively to RasterFormatEnum.Jpg, whose setter also clears
                        ' UseTransparency.
                        Me.RasterFormat = CType(System.Enum.Parse(GetType(RasterFormatEnum), System.IO.Path.GetExtension(strRasterPath).ToLower.Substring(1), True), RasterFormatEnum)
                    End If


                    'raster is a connected imageserver layer which cannot be verified
                ElseIf TypeOf Me.Layer Is ESRI.ArcGIS.Carto.IImageServerLayer Then

                    ' An image server layer has no local path to verify, so it is accepted with
                    ' RasterFilePath unset; MustBeConverted then always reports True.
                    Return True
                Else
                    'raster path is not valid
                    Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_WrongPath})
                    ' Valid is set here as well as returned, because the first constructor ignores
                    ' the return value.
                    Me.Valid = False
                    Return False
                End If
                Return True
            Catch exp As Exception
                ' Exception text becomes the validation message, so the user sees the ArcObjects
                ' error directly.
                Me.Valid = False
                Me.ValidationMessages.Add(New ValidationMessage With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = exp.Message.ToString})
                Return False
            End Try
        End Function
#End Region


#Region " Properties "

        ''' <summary>
        ''' Reports only the stored flag; no raster-specific condition is added.
        ''' </summary>
        Public Overrides ReadOnly Property CanUseInCombobox() As Boolean
            Get
                If Me._blnCanUseInCombobox = False Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' gets could be transparent or not
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CanUseTransparency() As Boolean
            Get
                ' Transparency is offered only when the output is PNG and the source is not
                ' already a PNG. A '.tif' source with PNG output gives True; a '.PNG' source gives
                ' False because the comparison ignores case.
                If Me.RasterFormat = RasterFormatEnum.Png Then
                    'source is not already png
                    If Not String.Equals(System.IO.Path.GetExtension(Me.RasterFilePath), ".png", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Decides whether the source image cannot be reused unchanged. The checks run in order,
        ''' and the first one that demands conversion decides the result.
        ''' </summary>
        Friend ReadOnly Property MustBeConverted() As Boolean
            Get
                ' A transparent output always has to be rendered anew.
                If Me.UseTransparency = True Then
                    Return True
                Else
                    Dim objProject As MVProject = ProjectFactory.GetProject()
                    ' Projections are compared only when both factory codes are non-zero. A
                    ' project in 3857 with a layer in 4326 forces conversion, while a layer with
                    ' code 0 skips this test.
                    If objProject.SpatialReference.FactoryCode <> 0 And AOHelpers.GetSpatialReference(Me.Layer).FactoryCode <> 0 Then
                        If objProject.SpatialReference.FactoryCode <> AOHelpers.GetSpatialReference(Me.Layer).FactoryCode Then Return True
                    End If

                    If Me.NeedsClipping() Then
                        ' The project filter's envelope is cloned, so projecting it into the
                        ' layer's area-of-interest reference leaves the project's own filter
                        ' geometry unchanged.
                        Dim envelopeSf As ESRI.ArcGIS.Geometry.IEnvelope = DirectCast(CType(objProject.SpatialFilter.Geometry.Envelope, ESRI.ArcGIS.esriSystem.IClone).Clone(), ESRI.ArcGIS.Geometry.IEnvelope)
                        DirectCast(envelopeSf, ESRI.ArcGIS.Geometry.IGeometry).Project(Me.Layer.AreaOfInterest.SpatialReference)
                        ' If the layer's area of interest is not entirely inside the filter
                        ' extent, the image must be cut, which requires conversion.
                        If Not DirectCast(envelopeSf, ESRI.ArcGIS.Geometry.IRelationalOperator).Contains(Me.Layer.AreaOfInterest) Then
                            Return True
                        End If
                    End If

                    ' Without a stored path, as for an image server layer, there is no file that
                    ' could be reused.
                    If String.IsNullOrEmpty(Me._strRasterPath) Then Return True
                    Dim pixelWidthHeightSame As Boolean = False
                    Dim rasterLayerProperties As ESRI.ArcGIS.DataSourcesRaster.IRasterAnalysisProps = DirectCast(DirectCast(Me.Layer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterAnalysisProps)
                    ' The flag is set when pixel width and height differ after rounding to Single,
                    ' so tiny double-precision differences are ignored. Its value becomes the
                    ' result for png, jpg, tif, tiff and bmp files that pass the format tests.
                    If CSng(rasterLayerProperties.PixelWidth) <> CSng(rasterLayerProperties.PixelHeight) Then
                        pixelWidthHeightSame = True
                    End If
                    Dim strExtension As String = String.Empty
                    If System.IO.Path.HasExtension(Me._strRasterPath) Then
                        ' The extension is taken without its dot and lowercased, so 'Map.TIF'
                        ' gives 'tif'.
                        strExtension = System.IO.Path.GetExtension(Me._strRasterPath).Substring(1).ToLower()
                    End If
                    Select Case strExtension
                        Case "png", "jpg"
                            ' An untiled png or jpg is reused only if the output format has the
                            ' same name. For example, an untiled 'photo.png' with RasterFormat Jpg
                            ' compares 'jpg' to 'png' and must be converted.
                            If Me.DoTile = False And [Enum].GetName(GetType(RasterFormatEnum), Me.RasterFormat).ToLower() <> strExtension Then Return True
                            Return pixelWidthHeightSame
                        Case "tiff", "tif", "bmp"
                            ' Untiled tiff, tif or bmp sources always need conversion; tiled ones
                            ' depend only on the pixel test.
                            If Me.DoTile = False Then Return True
                            Return pixelWidthHeightSame
                        ' Every other extension, including a missing one, is converted.
                        Case Else
                            'pdf, img used in demo
                            Return True
                    End Select
                End If
            End Get
        End Property

        ''' <summary>
        ''' Classifies the stored path each time it is read, so the result follows any change to
        ''' RasterFilePath.
        ''' </summary>
        Public ReadOnly Property ImageFileType() As RasterTypeEnum
            Get
                Return Me.CheckRasterType(Me.RasterFilePath)
            End Get
        End Property

        ''' <summary>
        ''' raster file path
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property RasterFilePath() As String
            Get
                Return Me._strRasterPath
            End Get
            Set(ByVal Value As String)
                Me._strRasterPath = Value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets raster image compression rate
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RasterCompressionRate() As Integer
            Get
                Return Me._RasterCompressionRate
            End Get
            Set(ByVal value As Integer)
                Me._RasterCompressionRate = value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets raster output format
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RasterFormat() As RasterFormatEnum
            Get
                Return Me._intRasterFormat
            End Get
            Set(ByVal Value As RasterFormatEnum)

                ' Choosing JPG output switches transparency off, since JPEG has no alpha channel.
                ' Other formats leave UseTransparency as it is.
                If Value = RasterFormatEnum.Jpg Then
                    Me.UseTransparency = False
                End If
                Me._intRasterFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets raster tile size
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RasterTileSize() As Integer
            Get
                Return Me._RasterTileSize
            End Get
            Set(ByVal Value As Integer)
                Me._RasterTileSize = Value
            End Set
        End Property

        ''' <summary>
        ''' False only for a non-RGB renderer that resamples by nearest neighbour or majority. RGB
        ''' renderers, any other resampling and a missing layer all give True. GetSvgCode uses False
        ''' to request fast, unsmoothed image scaling.
        ''' </summary>
        Friend ReadOnly Property OptimizeQualityRendering() As Boolean
            Get
                'check if a layer is available
                If Me.Layer IsNot Nothing Then
                    Dim renderer As ESRI.ArcGIS.Carto.IRasterRenderer = DirectCast(Me.Layer, ESRI.ArcGIS.Carto.IRasterLayer).Renderer
                    Dim rstRGBRenderer As ESRI.ArcGIS.Carto.IRasterRGBRenderer = TryCast(renderer, ESRI.ArcGIS.Carto.IRasterRGBRenderer)
                    If rstRGBRenderer Is Nothing Then
                        Select Case renderer.ResamplingType
                            Case ESRI.ArcGIS.Geodatabase.rstResamplingTypes.RSP_NearestNeighbor, ESRI.ArcGIS.Geodatabase.rstResamplingTypes.RSP_Majority
                                Return False
                            Case Else
                                Return True
                        End Select
                    End If
                End If
                Return True
            End Get
        End Property


        ''' <summary>
        ''' gets/sets url to tag source
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RasterTileSource() As String
            Get
                Return Me._RasterTileSource
            End Get
            Set(ByVal Value As String)
                Me._RasterTileSource = Value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets maximum zoom level
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RasterMaxZoomLevel() As Integer
            Get
                Return Me._RasterMaxZoomLevel
            End Get
            Set(ByVal Value As Integer)
                Me._RasterMaxZoomLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets the raster 'transparency
        ''' </summary>
        ''' <remarks></remarks>
        Public Property UseTransparency() As Boolean
            Get
                Return Me._UseTransparency
            End Get
            Set(ByVal Value As Boolean)
                Me._UseTransparency = Value
            End Set
        End Property


        ''' <summary>
        ''' Unless force is set, a stored combobox or slider mode that this layer cannot support is
        ''' reported as SharedGeomNothing. With force, the stored mode is returned unchanged.
        ''' Setting always goes through the base property.
        ''' </summary>
        Friend Overloads Property SharedGeometryType(ByVal force As Boolean) As SharedGeometryEnum
            Get
                If Not force Then
                    If Not Me.CanUseInCombobox And Me._intSharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Then Return SharedGeometryEnum.SharedGeomNothing
                    If Not Me.CanUseSlider And Me._intSharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then Return SharedGeometryEnum.SharedGeomNothing
                End If
                Return Me._intSharedGeometryType
            End Get
            Set(ByVal Value As SharedGeometryEnum)
                MyBase.SharedGeometryType = Value
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' set maximum default zoom level
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetDefaultRasterMaxZoomLevel() As Integer
            ' Each side needs ceil(log2(pixels)) zoom steps, and the larger one wins. For 3000 x
            ' 1000 pixels this gives ceil(11.55)=12 and ceil(9.97)=10, so 12; a 256-pixel side
            ' gives exactly 8.
            Dim rasterLayerProperties As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = DirectCast(DirectCast(Me.Layer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)

            ' A layer without a raster yields -1, the same value Initialize sets as the default
            ' maximum zoom.
            If Not rasterLayerProperties Is Nothing Then
                'get width
                Dim widthZoomLevel As Integer = CType(Math.Ceiling(Math.Log(Convert.ToDouble(Math.Ceiling(CType(rasterLayerProperties.Width, Decimal)))) / Math.Log(2)), Integer)
                'get height
                Dim heightZoomLevel As Integer = CType(Math.Ceiling(Math.Log(Convert.ToDouble(Math.Ceiling(CType(rasterLayerProperties.Height, Decimal)))) / Math.Log(2)), Integer)

                Return Math.Max(widthZoomLevel, heightZoomLevel)
            Else
                Return -1
            End If

        End Function

        ''' <summary>
        ''' Only a shared-geometry member whose ID contains '-' gets special output; all other cases
        ''' fall back to the base settings.
        ''' </summary>
        Friend Overloads Function GetJSSettings(ByVal asSharedGeometryLayer As Boolean) As String
            If Not asSharedGeometryLayer Then Return MyBase.GetJSSettings()

            If Not Me.ID.Contains("-") Then
                'if collapsed
                Return MyBase.GetJSSettings()
            End If
            ' The tiling scheme's settings are flattened to one line, and every occurrence of the
            ' full ID is replaced by the part before the first '-', so 'R4-2' becomes 'R4'.
            Dim strTilingScheme As String = Me._objTilingScheme.GetJSSettings()
            strTilingScheme = strTilingScheme.Replace(vbCrLf, String.Empty)
            strTilingScheme = strTilingScheme.Replace(Me.ID, Me.ID.Substring(0, Me.ID.IndexOf("-")))

            ' The output is a script comment line with the layer name, followed by an assignment
            ' to dzr with no trailing line break.
            Dim objTemp As New StringBuilder
            objTemp.AppendLine("  //" & Me.Name)
            objTemp.Append("  var dzr =" & strTilingScheme)
            Return objTemp.ToString()
        End Function

        Friend Overrides Function GetJSSettings() As String
            ' Slider members use the shared variant; combobox members and ordinary layers use the
            ' base settings.
            If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then Return GetJSSettings(True)
            Return MyBase.GetJSSettings()
        End Function

        ''' <summary>
        ''' gets the layer settings as json array
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetJSSettingsAsList() As String
            Dim objTemp As New StringBuilder
            ' Members of a combobox, group combobox or slider start hidden, outside the legend and
            ' switched off. Their layer type is the real one when untiled and TileLayer when
            ' tiled; every other layer uses the base list.
            If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or Me.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Or Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                objTemp.Append("InLegend:false")
                objTemp.Append(",TurnedOn:false")
                objTemp.Append(",Visible:false")
                If Me.DoTile = False Then
                    objTemp.Append(",Layertype:""" & Helpers.StringHelpers.GetLayerTypeAsText(Me.LayerType) & """")
                Else
                    objTemp.Append(",Layertype:""TileLayer""")
                End If
                Return objTemp.ToString()
            Else
                Return MyBase.GetJSSettingsAsList()
            End If
        End Function

        ''' <summary>
        ''' The element at index 1 of the base list receives the raster attributes and, when
        ''' untiled, the image element, so the base output must contain at least two elements.
        ''' </summary>
        Public Overrides Function GetSvgCode(ByVal mvProject As MVProject) As System.Collections.Generic.List(Of System.Xml.Linq.XElement)
            Dim xeOverscope As XElement = Nothing
            Dim svgList As New List(Of XElement)
            svgList = MyBase.GetSvgCode(mvProject)
            xeOverscope = svgList(1)
            xeOverscope.Add(New XAttribute("shape-rendering", "crispEdges"))
            ' Without quality rendering, the image is marked for fast scaling and tagged with the
            ' thImg class.
            If Not OptimizeQualityRendering Then
                xeOverscope.Add(New XAttribute("image-rendering", "optimizeSpeed"))
                xeOverscope.Add(New XAttribute("class", "thImg"))
            End If
            ' Detaching before attaching keeps a single DoWorkingText subscription even when
            ' GetSvgCode runs more than once.
            RemoveHandler Me._objTilingScheme.WorkTextEvent, AddressOf Me.DoWorkingText
            AddHandler Me._objTilingScheme.WorkTextEvent, AddressOf Me.DoWorkingText
            ' Create builds the image or tiles from this layer. If it fails, the layer is marked
            ' untiled and invalid and no SVG is returned.
            If Not DirectCast(Me._objTilingScheme, ImageTilingScheme).Create(Me) Then
                Me.DoTile = False
                Me.Valid = False
                Return New List(Of XElement)
            End If


            ' Untiled output is one image element, positioned from the scheme's X and Y shifted by
            ' the project's map offset and precision, and sized by the scheme's width and height
            ' times the project's normalize factor.
            If Not Me.DoTile Then
                'image with space
                Dim strLeft As String = Coretools.MVParser.ShiftXPoint(mvProject.MapOffset.Width, mvProject.Precision, Me._objTilingScheme.X).ToXmlString()
                Dim strTop As String = Coretools.MVParser.ShiftyPoint(mvProject.MapOffset.Height, mvProject.Precision, Me._objTilingScheme.Y).ToXmlString()
                Dim strWidth As String = (Me._objTilingScheme.Width * mvProject.NormalizeFactor).ToXmlString()
                Dim strHeight As String = (Me._objTilingScheme.Height * mvProject.NormalizeFactor).ToXmlString()

                ' pointer-events:none stops the image from capturing mouse events, so elements
                ' beneath it stay interactive.
                xeOverscope.Add(CleanUpNS(<image x=<%= strLeft %> y=<%= strTop %> width=<%= strWidth %> height=<%= strHeight %> xlink:href=<%= DirectCast(Me._objTilingScheme, ImageTilingScheme).ImagePath %> style="pointer-events:none" xmlns:xlink="http://www.w3.org/1999/xlink" xmlns="http://www.w3.org/2000/svg"></image>))

                If xeOverscope.HasElements Then Return svgList Else Return New List(Of XElement)
            End If

            ' Tiled output returns the base list with only the rendering attributes added.
            Return svgList
        End Function

        Private Function CheckRasterType(ByVal objRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer) As RasterTypeEnum
            Return Me.CheckRasterType(objRasterLayer.FilePath)
        End Function

        ''' <summary>
        ''' A path without an extension counts as a grid, and only .jpg and .png count as web
        ''' formats; everything else, including .jpeg, needs conversion. The extension test reads
        ''' the argument, but the extension itself comes from the stored path; ImageFileType passes
        ''' that same path.
        ''' </summary>
        Private Function CheckRasterType(ByVal strRasterName As String) As RasterTypeEnum
            'default convert
            If System.IO.Path.HasExtension(strRasterName) = False Then Return RasterTypeEnum.RasterTypeGrid
            Dim strExtension As String = System.IO.Path.GetExtension(Me._strRasterPath).ToLower()
            If strExtension = ".jpg" OrElse strExtension = ".png" Then
                'Web Format
                Return RasterTypeEnum.RasterTypeWWW
            Else
                'Convert
                Return RasterTypeEnum.RasterTypeConvert
            End If
        End Function

        ''' <summary>
        ''' Reports progress and then runs the same Create as GetSvgCode. Its success flag is not
        ''' checked here, so Valid and DoTile stay unchanged.
        ''' </summary>
        Friend Sub ExportRaster()
            Me.DoWorkingText(Me.Name & ": exporting raster", True)
            DirectCast(Me._objTilingScheme, ImageTilingScheme).Create(Me)
        End Sub
#End Region


    End Class
#End Region

End Namespace
