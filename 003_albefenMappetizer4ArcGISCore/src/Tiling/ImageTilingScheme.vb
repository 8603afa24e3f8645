' Prepares a raster layer for the web export, either as Deep Zoom tiles or as a single image file.
' Create records the layer's ID, tile size and zoom limit, fixes the exported extent (clipped to
' the spatial filter when needed) and the pixel size. It then either copies ready-made tiles from
' RasterTileSource or produces the output itself, optionally converting the raster into a
' temporary file first. Tiles end up in <images>/ID_files with ImagePath left empty, while an
' untiled raster is copied to <images>/ID.ext and ImagePath holds its relative HTML path.
' GetJSSettings later reads the zoom levels back from the tile folder.
Option Strict On
Option Explicit On

Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Tiling

    ''' <summary>
    ''' X, Y, Width and Height from the base class hold the exported extent in map units, with Y as
    ''' the top edge.
    ''' </summary>
    <Logging.Logging()>
    Public Class ImageTilingScheme
        Inherits BaseTilingScheme

        ''' <summary>
        ''' Tile edge in pixels; Create overwrites both this and the zoom limit with the layer's
        ''' settings.
        ''' </summary>
        Private _intTileSize As Integer = 256
        Private _intMaxZoomLevel As Integer = -1
        ''' <summary>
        ''' Exported extent; ReadRasterWidthFromRasterlayer and ConvertRaster size the output from
        ''' it.
        ''' </summary>
        Private _objBoundary As ESRI.ArcGIS.Geometry.IEnvelope
        ''' <summary>
        ''' Pixel size of the exported area, which ConvertRaster may enlarge.
        ''' </summary>
        Private _objRasterSize As Drawing.Size
        Private _strID As String = String.Empty
        Private _strImagePath As String

        ''' <summary>
        ''' Empty when the raster was tiled, otherwise a ../images relative path to the copied
        ''' image.
        ''' </summary>
        Public ReadOnly Property ImagePath() As String
            Get
                Return _strImagePath
            End Get
        End Property

        ''' <summary>
        ''' Returns False for a missing layer or a raster lying wholly outside the clip. The
        ''' boundary must be set before the pixel size, which is scaled by it. Tiles are copied only
        ''' when a tile source is given and DoTile is on; otherwise they are made here.
        ''' </summary>
        Public Function Create(ByVal mvRasterLayer As MVRasterLayer) As Boolean

            If mvRasterLayer Is Nothing Then
                Return False
            End If

            _strID = mvRasterLayer.ID
            _intTileSize = mvRasterLayer.RasterTileSize
            _intMaxZoomLevel = mvRasterLayer.RasterMaxZoomLevel

            If MakeBoundarySettings(mvRasterLayer) = False Then
                Return False
            End If

            ReadRasterWidthFromRasterlayer(CType(mvRasterLayer.Layer, ESRI.ArcGIS.Carto.IRasterLayer))

            If String.IsNullOrEmpty(mvRasterLayer.RasterTileSource) = True Or mvRasterLayer.DoTile = False Then
                Return MakeTiling(mvRasterLayer)
            Else
                Return CopyTiling(mvRasterLayer)
            End If

        End Function

        ''' <summary>
        ''' The max zoom is the highest numeric subfolder name under &lt;images&gt;/ID_files, so
        ''' this expects that folder to exist. The output is new
        ''' MV.DeepZoomRules({X,Y,Width,Height,Ext}, "id", tileSize, maxZoom, pixelWidth,
        ''' pixelHeight);
        ''' </summary>
        Friend Overrides Function GetJSSettings() As String

            Dim strTileDir As String = ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages)
            strTileDir = System.IO.Path.Combine(strTileDir, _strID) & "_files"
            _intMaxZoomLevel = GetMaxZoomLevel(strTileDir)

            Dim sbSettings As New Text.StringBuilder()
            sbSettings.Append(vbCrLf)
            sbSettings.Append("  new MV.DeepZoomRules(")

            Dim objProject As MVProject = albefen.Mappetizer4ArcGIS.Core.Management.ProjectFactory.GetProject()
            sbSettings.Append("{X:" & MVParser.ShiftXPoint(objProject.MapOffset.Width, objProject.Precision, X).ToXmlString & ",")
            sbSettings.Append("Y:" & MVParser.ShiftyPoint(objProject.MapOffset.Height, objProject.Precision, Y).ToXmlString & ",")
            sbSettings.Append("Width:" & (Width * objProject.NormalizeFactor).ToXmlString & ",")
            sbSettings.Append("Height:" & (Height * objProject.NormalizeFactor).ToXmlString & ",")
            sbSettings.Append("Ext:""" & Ext.ToLower() & """},")
            sbSettings.Append("""" & _strID & """,")
            sbSettings.Append(_intTileSize & ",")
            sbSettings.Append(_intMaxZoomLevel & ",")
            sbSettings.Append(_objRasterSize.Width & ",")
            sbSettings.Append(_objRasterSize.Height)
            sbSettings.Append(");")
            Return sbSettings.ToString()

        End Function

        Private Function CopyTiling(ByVal mvRasterLayer As MVRasterLayer) As Boolean

            DoWorkingText(mvRasterLayer.Name & ": copying raster tiles", True)
            Dim strTileSource As String = mvRasterLayer.RasterTileSource
            ' The source must contain a subfolder named 0 holding at least one file; that file's
            ' extension, without the dot and lowercased, becomes Ext.
            Dim astrTileFiles() As String = IO.Directory.GetFiles(System.IO.Path.Combine(strTileSource, "0"))
            If astrTileFiles.Count = 0 Then
                Return False
            End If

            Ext = (System.IO.Path.GetExtension(astrTileFiles(0))).Substring(1).ToLower()

            Dim strTilePath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages), _strID)

            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(strTilePath)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strTilePath))
            End If

            ' The tile tree lands in <images>/ID_files, the same place dzconvert writes to, so
            ' GetJSSettings finds it either way.
            Helpers.IOHelpers.CopyDirectory(strTileSource, strTilePath & "_files")

            _strImagePath = String.Empty

            Return True

        End Function


        Private Function MakeTiling(ByVal mvRasterLayer As MVRasterLayer) As Boolean
            ' Ext is the RasterFormatEnum member name in lowercase, so a member named jpg turns on
            ' the quality option below.
            Ext = System.Enum.GetName(GetType(RasterFormatEnum), mvRasterLayer.RasterFormat).ToLower()

            Dim strTmpRaster As String = String.Empty
            ' A converted raster is a temporary file; ConvertRaster returns an empty string on
            ' failure, which the existence check then rejects.
            If mvRasterLayer.MustBeConverted Then
                strTmpRaster = ConvertRaster(mvRasterLayer)
            Else
                strTmpRaster = System.IO.Path.GetFullPath(mvRasterLayer.RasterFilePath)
            End If

            If IO.File.Exists(strTmpRaster) = False Then
                Logging.TraceFunctions.TraceInformation("Error in ImageTilingScheme.MakeTiling: " & strTmpRaster & " does not exists.")
                Return False
            End If

            DoWorkingText(mvRasterLayer.Name & ": creating raster tiles", True)

            Dim strBaseDir As String = ""
            Dim strBaseFile As String = System.IO.Path.GetFileNameWithoutExtension(strTmpRaster)
            Dim strImagePath As String = ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages)
            If Not IO.Directory.Exists(strImagePath) Then
                IO.Directory.CreateDirectory(strImagePath)
            End If

            If mvRasterLayer.DoTile = True Then
                strImagePath = IO.Path.Combine(strImagePath, _strID)
                ' Example: Ext jpg, tile size 256, compression rate 80 and zoom limit 10 give
                ' /tf:jpg /ts:256 /tq:0.8 /ml:10; the invariant culture keeps the decimal point.
                Dim strParams As String = "/tf:" & Ext & " /ts:" & mvRasterLayer.RasterTileSize.ToString()

                If Ext = "jpg" Then
                    Dim dblTQ As Double = CDbl(mvRasterLayer.RasterCompressionRate / 100)
                    strParams = strParams & " /tq:" & dblTQ.ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If

                If mvRasterLayer.RasterMaxZoomLevel <> -1 Then
                    strParams = strParams & " /ml:" & mvRasterLayer.RasterMaxZoomLevel.ToString()
                End If

                IOHelpers.RunProgram(IO.Path.Combine(IOHelpers.GetUtilitiesPath("tools"), "DeepZoom\dzconvert.exe"), """" & strTmpRaster & """ """ & strImagePath & """ " & strParams)

                ' The converter's outcome is judged only by whether the output base path plus
                ' _files now exists.
                If Not System.IO.Directory.Exists(strImagePath & "_files") Then
                    Return False
                End If

                _strImagePath = String.Empty

            Else
                ' File.Copy does not overwrite, so an existing ID.ext in the images folder makes
                ' this throw.
                IO.File.Copy(strTmpRaster, IO.Path.Combine(strImagePath, _strID) & "." & Ext)
                _strImagePath = ConvertToHtmlPath(IO.Path.Combine(strImagePath, _strID) & "." & Ext)
            End If

            Return True
        End Function

        ''' <summary>
        ''' When clipping is needed and the clip geometry is not empty, a clone of the raster's area
        ''' of interest is projected into the clip's spatial reference and intersected with its
        ''' envelope. Project and Intersect change the clone in place. An empty intersection returns
        ''' False; otherwise the raster's own area of interest is used.
        ''' </summary>
        Private Function MakeBoundarySettings(ByVal objMVRasterLayer As MVRasterLayer) As Boolean
            Dim objRLayer As ESRI.ArcGIS.Carto.IRasterLayer = CType(objMVRasterLayer.Layer, ESRI.ArcGIS.Carto.IRasterLayer)
            Dim objProject As MVProject = albefen.Mappetizer4ArcGIS.Core.Management.ProjectFactory.GetProject()
            If objMVRasterLayer.NeedsClipping = True Then
                'Get current Spatialfilter from the core project and use this for dimension the project canvas
                Dim objClipper As ESRI.ArcGIS.Geometry.IGeometry = objProject.SpatialFilter.Geometry
                If Not objClipper Is Nothing Then
                    If Not objClipper.IsEmpty Then
                        Dim objClippedExtent As ESRI.ArcGIS.Geometry.IEnvelope = CType(CType(objRLayer.AreaOfInterest, ESRI.ArcGIS.esriSystem.IClone).Clone, ESRI.ArcGIS.Geometry.IEnvelope)
                        CType(objClippedExtent, ESRI.ArcGIS.Geometry.IGeometry).Project(objClipper.SpatialReference)
                        objClippedExtent.Intersect(objClipper.Envelope)
                        If objClippedExtent.IsEmpty Then
                            Return False
                        Else
                            X = objClippedExtent.XMin
                            Y = objClippedExtent.YMax
                            Width = objClippedExtent.Width
                            Height = objClippedExtent.Height
                            _objBoundary = objClippedExtent
                            Return True
                        End If
                    End If
                End If
            End If

            X = objRLayer.AreaOfInterest.XMin
            Y = objRLayer.AreaOfInterest.YMax
            Width = objRLayer.AreaOfInterest.Width
            Height = objRLayer.AreaOfInterest.Height
            _objBoundary = objRLayer.AreaOfInterest
            Return True
        End Function

        Private Sub ReadRasterWidthFromRasterlayer(ByVal objRLayer As ESRI.ArcGIS.Carto.IRasterLayer)

            ' Scales the raster's pixel count by the share of its area of interest kept by the
            ' boundary. Example: area of interest 2000 wide, boundary 500 wide and a raster 8000
            ' pixels wide give factor 4, so 2000 pixels.
            Dim dblFactorX As Double = objRLayer.AreaOfInterest.Width / _objBoundary.Width
            Dim dblFactorY As Double = objRLayer.AreaOfInterest.Height / _objBoundary.Height
            Dim objRProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = CType(objRLayer.Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)

            If (Not objRProps Is Nothing) Then
                _objRasterSize.Width = CType((objRProps.Width / dblFactorX), Integer)
                _objRasterSize.Height = CType((objRProps.Height / dblFactorY), Integer)
            End If

        End Sub

        Private Function GetMaxZoomLevel(ByVal strZoomFolderPath As String) As Integer

            Dim intMaxZoomLevel As Integer = 0
            For Each strFolder As String In IO.Directory.GetDirectories(strZoomFolderPath)

                Dim intFolder As Integer = 0
                Integer.TryParse(IO.Path.GetFileName(strFolder), intFolder)
                intMaxZoomLevel = Math.Max(intMaxZoomLevel, intFolder)

            Next

            Return intMaxZoomLevel

        End Function

        Private Function ConvertRaster(ByVal objMVRasterLayer As MVRasterLayer) As String

            DoWorkingText(objMVRasterLayer.Name & ": converting raster", True)

            Dim strOriginalPath As String = objMVRasterLayer.RasterFilePath

            Dim strTempPath As String = Helpers.Constants.TempPath

            Dim strTempFile As String = IOHelpers.CreateUniqueFileName(strTempPath, "tmp", {Ext})

            Dim objProject As MVProject = albefen.Mappetizer4ArcGIS.Core.Management.ProjectFactory.GetProject()
            Dim objRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer = CType(objMVRasterLayer.Layer, ESRI.ArcGIS.Carto.IRasterLayer)
            Dim intIncreaseScale As Integer = 1
            ' Unless both sides reach 10000 pixels, the output is scaled up so the shorter side is
            ' about 10000. Example: 5000 x 4000 gives 10000 / 4000 + 0.5 = 3, so 15000 x 12000.
            If _objRasterSize.Width < 10000 Or _objRasterSize.Height < 10000 Then
                intIncreaseScale = CType(10000 / Math.Min(_objRasterSize.Width, _objRasterSize.Height) + 0.5, Integer)
                Dim objRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = CType(objRasterLayer.Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
                ' The raster's own properties are enlarged for the export and divided back down
                ' afterwards.
                objRasterProps.Width = objRasterProps.Width * intIncreaseScale
                objRasterProps.Height = objRasterProps.Height * intIncreaseScale
                _objRasterSize.Width *= intIncreaseScale
                _objRasterSize.Height *= intIncreaseScale
            End If

            Dim strTempPngFile As String = String.Empty
            ' The export goes to a first temp file. A second file then either gets black pixels
            ' made transparent by ImageMagick or is a plain copy.
            If Helpers.AOHelpers.ExportRaster(objRasterLayer, objProject.SpatialReference, _objRasterSize, _objBoundary, strTempFile) = True Then
                strTempPngFile = IOHelpers.CreateUniqueFileName(strTempPath, "tmp", {Ext})
                If objMVRasterLayer.UseTransparency = True Then
                    DoWorkingText(objMVRasterLayer.Name & ": making raster transparent", True)
                    IOHelpers.RunImageMagick(strTempFile, strTempPngFile, "-transparent rgb(0,0,0)")
                Else
                    IO.File.Copy(strTempFile, strTempPngFile)
                End If
            End If

            ' Undoing the scale runs whether or not the export succeeded.
            If intIncreaseScale <> 1 Then
                Dim objRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = CType(objRasterLayer.Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
                objRasterProps.Width = CType(objRasterProps.Width / intIncreaseScale, Integer)
                objRasterProps.Height = CType(objRasterProps.Height / intIncreaseScale, Integer)
            End If

            ' An empty string tells MakeTiling that conversion failed.
            If IO.File.Exists(strTempPngFile) = True Then
                Return strTempPngFile
            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Sets JPEG compression with the quality capped at 95.
        ''' </summary>
        Private Sub SetStorageDef(ByRef objRasterLExport As ESRI.ArcGIS.Carto.IRasterLayerExport2, ByVal intImageQuality As Integer)

            Dim objRStorageDef As New ESRI.ArcGIS.Geodatabase.RasterStorageDefClass()

            CType(objRStorageDef, ESRI.ArcGIS.Geodatabase.IRasterStorageDef2).CompressionQuality = Math.Min(95, intImageQuality)
            CType(objRStorageDef, ESRI.ArcGIS.Geodatabase.IRasterStorageDef2).CompressionType = ESRI.ArcGIS.Geodatabase.esriRasterCompressionType.esriRasterCompressionJPEG
            objRasterLExport.StorageDef = CType(objRStorageDef, ESRI.ArcGIS.Geodatabase.IRasterStorageDef)
        End Sub

        ''' <summary>
        ''' Example: &lt;images&gt;\x.png becomes ../images/x.png.
        ''' </summary>
        Private Function ConvertToHtmlPath(ByVal strAbsolutePath As String) As String
            strAbsolutePath = strAbsolutePath.Replace(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages), "../images")
            Return strAbsolutePath.Replace("\", "/")
        End Function

    End Class
End Namespace
