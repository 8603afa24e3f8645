' Splits an SVG layer export into a grid of square tiles and writes each tile as its own SVG file.
' The constructor fixes the tiled extent and derives the grid size from it. Through
' CreateTilingFolders it then creates the tile directories and an empty element list for every key
' of the form folder_column_row. WriteGeometryIntoTile appends a geometry's SVG elements to the
' list of the tile it falls in. SaveTiledLayer has the layer produce its SVG geometries, after
' which SaveAllTiles writes every list to disk and clears the lists. GetJSSettings describes the
' same grid to client script for annotation layers.
Option Strict on
Option Explicit on

Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Extensions
Imports albefen.Mappetizer4ArcGIS.Core.Layers

Namespace Tiling

    ''' <summary>
    ''' Tiles are square with side TileWidth in map units; columns count rightwards from the
    ''' boundary's left edge and rows count downwards from its top edge.
    ''' </summary>
    Public Class GraphicTilingScheme
        Inherits BaseTilingScheme

        Private _blnDoTileGeometry As Boolean
        ''' <summary>
        ''' Folder used for point keys and for keys that are not gridded; for a graphics layer tied
        ''' to a feature layer it takes that layer's TileFoldersCount, otherwise it stays 0.
        ''' </summary>
        Private _intFolderNumber As Integer
        ''' <summary>
        ''' Keys are folder_column_row strings, all created up front by CreateTilingFolders; a
        ''' geometry whose computed key is not present is dropped.
        ''' </summary>
        Private _lstTileEntries As Generic.Dictionary(Of String, Generic.List(Of XElement))
        Private _objMVProject As MVProject
        Private _objMVLayer As MVLayer
        ''' <summary>
        ''' Top-left corner and size of the tiled area; GetRowColumn measures tile indices from its
        ''' Left and Top.
        ''' </summary>
        Private _objBoundary As MVRectangle

        ''' <summary>
        ''' Side length of one square tile in map units at the finest folder, set to Width divided
        ''' by CountColumns.
        ''' </summary>
        Public Property TileWidth As Double
            Get
                Return _TileWidth
            End Get
            Set(ByVal Value As Double)
                _TileWidth = Value
            End Set
        End Property
        Private _TileWidth As Double


        ''' <summary>
        ''' Number of the finest folder level; only polygon feature layers get a value above 0, and
        ''' folders run from this number down to -1.
        ''' </summary>
        Public Property TileFolders As Integer
            Get
                Return _TileFolders
            End Get
            Set(ByVal Value As Integer)
                _TileFolders = Value
            End Set
        End Property
        Private _TileFolders As Integer

        ''' <summary>
        ''' Order matters: MakeTilingSettings divides the Width that MakeBoundarySettings sets, and
        ''' it ends by filling the dictionary that WriteGeometryIntoTile looks keys up in.
        ''' </summary>
        Public Sub New(ByVal exportProject As MVProject, ByVal objMVLayer As MVLayer)
            _objMVProject = exportProject
            _objMVLayer = objMVLayer
            _intFolderNumber = 0
            _lstTileEntries = New Generic.Dictionary(Of String, Generic.List(Of XElement))()
            Ext = "svg"
            MakeBoundarySettings()
            MakeTilingSettings()
        End Sub

        ''' <summary>
        ''' A null geometry is ignored. Unless the grid has more than one column or more than one
        ''' row, everything goes to column 0, row 0 of folder _intFolderNumber.
        ''' </summary>
        Friend Overrides Sub WriteGeometryIntoTile(ByVal vectorShape As ESRI.ArcGIS.Geometry.IGeometry, ByVal svgCode As Generic.List(Of XElement))

            If vectorShape Is Nothing Then
                Exit Sub
            End If

            ' Polygons start at the finest folder and move one folder coarser for each halving
            ' below.
            Dim intBaseFolder As Integer = TileFolders

            Dim intMinColumn As Integer = 0
            Dim intMaxColumn As Integer = 0
            Dim intMinRow As Integer = 0
            Dim intMaxRow As Integer = 0

            ' Default key for geometry types other than points and polygons, and for grids with a
            ' single tile.
            Dim strTileKey As String = String.Format("{0}_{1}_{2}", _intFolderNumber.ToString, "0", "0")

            If CountColumns > 1 Or CountRows > 1 Then

                Select Case vectorShape.GeometryType

                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                        ' Only the top-left corner is used for points, so the max indices are not
                        ' computed and stay 0.
                        GetRowColumn(vectorShape.Envelope, intMinRow, intMaxRow, intMinColumn, intMaxColumn, False)
                        strTileKey = String.Format("{0}_{1}_{2}", _intFolderNumber.ToString, intMinColumn.ToString, intMinRow.ToString)

                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon

                        GetRowColumn(vectorShape.Envelope, intMinRow, intMaxRow, intMinColumn, intMaxColumn, True)

                        ' Halves the index range until it fits in one tile. Example: TileFolders
                        ' 2, columns 2..3, rows 1..1; one pass gives columns 1..1, rows 0..0 in
                        ' folder 1, so the key is 1_1_0.
                        While intMinRow < intMaxRow Or intMinColumn < intMaxColumn
                            intMinColumn = CType(Math.Floor(intMinColumn / 2), Integer)
                            intMaxColumn = CType(Math.Floor(intMaxColumn / 2), Integer)
                            intMinRow = CType(Math.Floor(intMinRow / 2), Integer)
                            intMaxRow = CType(Math.Floor(intMaxRow / 2), Integer)
                            intBaseFolder = intBaseFolder - 1
                        End While
                        strTileKey = String.Format("{0}_{1}_{2}", intBaseFolder, intMinColumn.ToString, intMinRow.ToString)

                End Select

                ' Keys outside the created grid, such as an index past the last column, are
                ' skipped without any error.
                If _lstTileEntries.ContainsKey(strTileKey) Then

                    _lstTileEntries(strTileKey).AddRange(svgCode)

                End If

            Else

                If _lstTileEntries.ContainsKey(strTileKey) Then

                    _lstTileEntries(strTileKey).AddRange(svgCode)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Has the layer generate its SVG geometries for the project, then writes all tile lists;
        ''' the result comes from SaveAllTiles.
        ''' </summary>
        Public Function SaveTiledLayer() As Boolean
            _objMVLayer.GetGeometriesAsSvg(_objMVProject)
            Return SaveAllTiles()
        End Function

        Private Function SaveAllTiles() As Boolean
            ' An ID that contains "txt" is split at that point into a parent directory and a
            ' subdirectory. For example, ID roadstxt2 gives <svg tiles>/roads/txt2, matching the
            ' paths CreateTilingFolders creates.
            Dim intPos As Integer = _objMVLayer.ID.IndexOf("txt")
            Dim strLayerPath As String = IO.Path.Combine(Management.ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID)
            If intPos <> -1 Then
                strLayerPath = IO.Path.Combine(Management.ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID.Substring(0, intPos))
                strLayerPath = IO.Path.Combine(strLayerPath, _objMVLayer.ID.Substring(intPos))
            End If
            For Each kvpTileEntries In _lstTileEntries

                ' Key 1_0_2 becomes <layer>/1/0_2.svg; the folder is everything before the first
                ' underscore, so key -1_0_0 goes to folder -1.
                Dim strTilePath As String = IO.Path.Combine(IO.Path.Combine(strLayerPath, kvpTileEntries.Key.Substring(0, kvpTileEntries.Key.IndexOf("_"))), kvpTileEntries.Key.Substring(kvpTileEntries.Key.IndexOf("_") + 1) & "." & Ext)

                ' Every pre-created tile is written, even one with no elements; each fragment root
                ' gets the ID layerID_key.
                Dim xeLayerFragment As XElement = _objMVLayer.GetFragmentRoot(_objMVLayer.ID & "_" & kvpTileEntries.Key)
                xeLayerFragment.Add(kvpTileEntries.Value)

                ' write the geometries into the file
                Dim objMVParser As MVParser = MVParser.Instance(strTilePath)
                objMVParser.StartDocumentWriting(True, Nothing, Nothing)
                objMVParser.AddElement(xeLayerFragment)
                objMVParser.StopDocumentWriting()

            Next

            ' Clearing drops the keys as well, so a later call finds no tiles to fill or write.
            _lstTileEntries.Clear()

            Helpers.MemoryManagement.FlushMemory()

            Return True

        End Function

        ''' <summary>
        ''' Only annotation layers get client tile rules; other layers return an empty string. X and
        ''' Y are shifted by the map offset and precision, and sizes and tile width are scaled by
        ''' NormalizeFactor. The result is new MV.SVGTileRules({...}, "id", tileWidth, tileFolders);
        ''' </summary>
        Friend Overrides Function GetJSSettings() As String

            If _objMVLayer.LayerType <> LayerTypeEnum.LayerTypeAnnotation Then
                Return String.Empty
            End If

            Dim sbSettings As New Text.StringBuilder()
            sbSettings.Append(vbCrLf)
            sbSettings.Append("  new MV.SVGTileRules(")
            sbSettings.Append("{X:" & MVParser.ShiftXPoint(_objMVProject.MapOffset.Width, _objMVProject.Precision, X).ToXmlString & ",")
            sbSettings.Append("Y:" & MVParser.ShiftyPoint(_objMVProject.MapOffset.Height, _objMVProject.Precision, Y).ToXmlString & ",")
            sbSettings.Append("Width:" & (Width * _objMVProject.NormalizeFactor).ToXmlString & ",")
            sbSettings.Append("Height:" & (Height * _objMVProject.NormalizeFactor).ToXmlString & ",")
            sbSettings.Append("XTilesNum:" & CountColumns.ToString() & ",")
            sbSettings.Append("YTilesNum:" & CountRows.ToString() & ",")
            sbSettings.Append("Ext:""" & Ext.ToLower() & """},")
            sbSettings.Append("""" & _objMVLayer.ID & """,")
            sbSettings.Append((TileWidth * _objMVProject.NormalizeFactor).ToXmlString & ",")
            sbSettings.Append(TileFolders)
            sbSettings.Append(");")
            Return sbSettings.ToString()

        End Function

        ''' <summary>
        ''' Picks the extent in priority order. First comes the envelope of a non-empty clip
        ''' geometry when the layer needs clipping, then the associated layer's area of interest for
        ''' a graphics layer, then the project's full extent with boundary. Y is the top edge
        ''' (YMax), matching rows counted from the top.
        ''' </summary>
        Private Sub MakeBoundarySettings()
            If _objMVLayer.NeedsClipping = True Then
                'Get current Spatialfilter from the core project and use this for dimension the projekt canvas
                Dim objClipper As ESRI.ArcGIS.Geometry.IGeometry = _objMVProject.SpatialFilter.Geometry
                If Not objClipper Is Nothing Then
                    If Not objClipper.IsEmpty Then
                        X = objClipper.Envelope.XMin
                        Y = objClipper.Envelope.YMax
                        Width = objClipper.Envelope.Width
                        Height = objClipper.Envelope.Height
                        _objBoundary = New MVRectangle(objClipper.Envelope.XMin, objClipper.Envelope.YMax, objClipper.Envelope.Width, objClipper.Envelope.Height)
                        Exit Sub
                    End If
                End If
            End If

            Dim objMVGraphicsLayer As MVGraphicsLayer = TryCast(_objMVLayer, MVGraphicsLayer)
            If Not objMVGraphicsLayer Is Nothing AndAlso Not objMVGraphicsLayer.AssociatedLayer Is Nothing Then
                X = objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.XMin
                Y = objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.YMax
                Width = objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.Width
                Height = objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.Height
                _objBoundary = New MVRectangle(objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.XMin, objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.YMax, objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.Width, objMVGraphicsLayer.AssociatedLayer.Layer.AreaOfInterest.Height)
            Else
                X = _objMVProject.FullExtentWithBoundary.Left
                Y = _objMVProject.FullExtentWithBoundary.Top
                Width = _objMVProject.FullExtentWithBoundary.Width
                Height = _objMVProject.FullExtentWithBoundary.Height
                _objBoundary = _objMVProject.FullExtentWithBoundary
            End If

        End Sub

        ''' <summary>
        ''' Starts from a single tile, then derives the grid. Example: Width 1000, Height 600 and
        ''' CalculateColumns returning 4 give TileWidth 250 and CountRows ceil(2.4) = 3. A polygon
        ''' layer then gets TileFolders = ceil(log2(4)) = 2.
        ''' </summary>
        Private Sub MakeTilingSettings()

            TileWidth = Width
            TileFolders = 0
            CountColumns = 1
            CountRows = 1
            _blnDoTileGeometry = False

            Dim objSF As ESRI.ArcGIS.Geodatabase.ISpatialFilter = Nothing
            If _objMVLayer.NeedsClipping Then
                objSF = _objMVProject.SpatialFilter
            End If
            ' The count passed to CalculateColumns comes from the layer's default property for the
            ' filter, replaced by the associated layer's value for graphics layers. The filter is
            ' Nothing unless the layer needs clipping.
            Dim intCount As Integer = _objMVLayer(objSF)
            Dim objGraphicsLayer As albefen.Mappetizer4ArcGIS.Core.Layers.MVGraphicsLayer = TryCast(_objMVLayer, albefen.Mappetizer4ArcGIS.Core.Layers.MVGraphicsLayer)
            If Not objGraphicsLayer Is Nothing AndAlso Not objGraphicsLayer.AssociatedLayer Is Nothing Then
                intCount = objGraphicsLayer.AssociatedLayer(objSF)
            End If

            CountColumns = CalculateColumns(intCount)
            TileWidth = Width / CountColumns
            CountRows = CType(Math.Ceiling(Height / TileWidth), Integer)

            'ensure that the row count of a polygon tiling layer complies with the tile folders structure
            Dim objMVFeatureLayer As albefen.Mappetizer4ArcGIS.Core.Layers.MVFeatureLayer = TryCast(_objMVLayer, albefen.Mappetizer4ArcGIS.Core.Layers.MVFeatureLayer)
            If Not objMVFeatureLayer Is Nothing Then
                If objMVFeatureLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                    ' Gives enough folder levels that halving the larger grid dimension
                    ' TileFolders times reaches a single tile.
                    TileFolders = CType(Math.Ceiling(Math.Log(Math.Max(CountRows, CountColumns)) / Math.Log(2)), Integer)
                End If

                If objMVFeatureLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                    _blnDoTileGeometry = True

                End If
            End If

            Dim objDataLayer As albefen.Mappetizer4ArcGIS.Core.Layers.MVLayer = If(objGraphicsLayer Is Nothing, Nothing, objGraphicsLayer.AssociatedLayer)
            If Not objDataLayer Is Nothing AndAlso objDataLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                ' For graphics layers over a feature layer, points land in a folder numbered with
                ' that layer's TileFoldersCount.
                _intFolderNumber = CType(objDataLayer, albefen.Mappetizer4ArcGIS.Core.Layers.MVFeatureLayer).TileFoldersCount
            End If

            CreateTilingFolders()

        End Sub

        ''' <summary>
        ''' Creates directories and empty tile lists for folders TileFolders down to -1, halving the
        ''' grid per step and rounding up, with folder -1 forced to one tile. For a 4 x 3 grid and
        ''' TileFolders 2: folder 2 has 4 x 3 tiles, folder 1 has 2 x 2, and folders 0 and -1 have 1
        ''' x 1 each.
        ''' </summary>
        Private Sub CreateTilingFolders()

            Dim intPos As Integer = _objMVLayer.ID.IndexOf("txt")
            Dim strLayerPath As String = IO.Path.Combine(Management.ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID)
            If intPos <> -1 Then
                strLayerPath = IO.Path.Combine(Management.ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID.Substring(0, intPos))
            End If
            If IO.Directory.Exists(strLayerPath) = False Then
                IO.Directory.CreateDirectory(strLayerPath)
            End If
            If intPos <> -1 Then
                strLayerPath = IO.Path.Combine(strLayerPath, _objMVLayer.ID.Substring(intPos))
                If IO.Directory.Exists(strLayerPath) = False Then
                    IO.Directory.CreateDirectory(strLayerPath)
                End If
            End If

            Dim intColumnCount As Integer = CountColumns
            Dim intRowCount As Integer = CountRows

            For intFolder As Integer = TileFolders To -1 Step -1

                Dim strFolder As String = IO.Path.Combine(strLayerPath, intFolder.ToString)
                ' When only one grid level exists, folder 0 takes the number _intFolderNumber, so
                ' the point keys built from that number exist.
                If _intFolderNumber <> 0 And TileFolders = 0 And intFolder = 0 Then
                    strFolder = IO.Path.Combine(strLayerPath, _intFolderNumber.ToString)
                End If

                IO.Directory.CreateDirectory(strFolder)

                If intFolder = -1 Then
                    intColumnCount = 1
                    intRowCount = 1
                End If

                Dim strTileName As String = String.Empty
                For ItemColumn As Integer = 0 To intColumnCount - 1
                    For ItemRow As Integer = 0 To intRowCount - 1

                        If _intFolderNumber <> 0 And TileFolders = 0 And intFolder = 0 Then
                            strTileName = String.Format("{0}_{1}_{2}", _intFolderNumber.ToString, ItemColumn.ToString, ItemRow.ToString)
                        Else
                            strTileName = String.Format("{0}_{1}_{2}", intFolder.ToString, ItemColumn.ToString, ItemRow.ToString)
                        End If

                        ' Dictionary.Add throws on a duplicate key, so this fill must run only
                        ' once per instance; the constructor is its caller.
                        _lstTileEntries.Add(strTileName, New Generic.List(Of XElement))

                    Next ItemRow
                Next ItemColumn

                intColumnCount = CType(Math.Ceiling(intColumnCount / 2), Integer)
                intRowCount = CType(Math.Ceiling(intRowCount / 2), Integer)

            Next

        End Sub

        ''' <summary>
        ''' Rows grow downwards from the boundary top, hence Top minus the extent's Y. Example: Left
        ''' 0, Top 1000, TileWidth 250, extent XMin 600 and YMax 800 give column 2, row 0. Negative
        ''' indices are clamped to 0; upper indices are not clamped to the grid.
        ''' </summary>
        Private Sub GetRowColumn(ByVal objExtent As ESRI.ArcGIS.Geometry.IEnvelope, ByRef intMinRow As Integer, ByRef intMaxRow As Integer, ByRef intMinColumn As Integer, ByRef intMaxColumn As Integer, ByVal blnDoMax As Boolean)

            intMinColumn = CType(Math.Floor((objExtent.XMin - _objBoundary.Left) / TileWidth), Integer)
            intMinRow = CType(Math.Floor((_objBoundary.Top + objExtent.YMax * -1) / TileWidth), Integer)
            intMinRow = Math.Max(0, intMinRow)
            intMinColumn = Math.Max(0, intMinColumn)

            If blnDoMax = True Then
                intMaxColumn = CType(Math.Floor((objExtent.XMax - _objBoundary.Left) / TileWidth), Integer)
                ' The max row comes from YMin because a lower Y lies in a higher row.
                intMaxRow = CType(Math.Floor((_objBoundary.Top + objExtent.YMin * -1) / TileWidth), Integer)
                intMaxRow = Math.Max(0, intMaxRow)
                intMaxColumn = Math.Max(0, intMaxColumn)
            End If

        End Sub

    End Class

End Namespace
