' Splits one layer's SVG output into a grid of square tiles, one SVG file per tile. The
' constructor fixes the boundary, derives the grid and zoom levels, and registers an empty element
' list under every "zoom_column_row" key; WriteGeometryIntoTile only fills keys that exist, so
' anything mapped outside the grid is dropped. Points go to the level-0 tile of their envelope's
' top-left corner, polylines are clipped into one piece per tile, and polygons go whole into the
' smallest enclosing tile of a coarser level. SaveTiledLayer writes every list to disk and empties
' the dictionary, and GetJSSettings describes the grid to the client script.
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Xml.Linq
Imports System.Text
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase

Namespace Tiling

    Public Class VectorTilingScheme
        Inherits BaseTilingScheme

        ''' <summary>
        ''' Order matters: MakeBoundarySettings sets X, Y, Width, Height and the boundary that
        ''' MakeTilingSettings divides, and MakeTilingSettings ends by filling the tile dictionary,
        ''' so the dictionary must exist before it runs.
        ''' </summary>
        Public Sub New(ByVal exportProject As MVProject, ByVal objMVLayer As MVLayer)
            _objMVProject = exportProject
            _objMVLayer = objMVLayer
            _lstTileEntries = New Dictionary(Of String, List(Of XElement))()
            Me.Ext = "svg"
            Me.MakeBoundarySettings()
            Me.MakeTilingSettings()
        End Sub

#Region "Properties"

#Region "Variables"

        Private _blnDoTileGeometry As Boolean

        ''' <summary>
        ''' All tiles are wrote in this dictionary
        ''' </summary>
        ''' <remarks>from disk to ram to disk again </remarks>
        Private _lstTileEntries As Dictionary(Of String, List(Of XElement))


        ''' <summary>
        ''' Tile keys, each prefixed with "_", that received a piece of the polyline currently being
        ''' split; it is replaced for each multi-tile polyline.
        ''' </summary>
        Private _lstRecIds As List(Of String)

        Private _objMVProject As MVProject

        Private _objMVLayer As MVLayer

        ''' <summary>
        ''' Top-left corner plus width and height of the tiled area; GetRowColumn and GetTileExtent
        ''' count columns rightward from its Left and rows downward from its Top.
        ''' </summary>
        Private _objBoundary As MVRectangle

#End Region

        ''' <summary>
        ''' As it is now, it can only use square tiles, the user shouldn't
        ''' set more rows or columns. 
        ''' </summary>
        Public Property TileWidth() As Double

        Friend ReadOnly Property TileNumbersList() As List(Of String)
            Get
                Return _lstRecIds
            End Get
        End Property

        Friend ReadOnly Property TileNumbersListAsString() As String
            Get
                ' Joins the keys with commas, e.g. "_0_1_2" and "_0_2_2" become "_0_1_2,_0_2_2";
                ' an unset or empty list gives an empty string.
                If TileNumbersList Is Nothing OrElse TileNumbersList.Count = 0 Then
                    Return String.Empty
                End If

                Dim objSB As New System.Text.StringBuilder()
                Dim blnIsFirstInLoop As Boolean = True
                For Each str As String In TileNumbersList
                    If blnIsFirstInLoop Then
                        objSB.Append(str)
                        blnIsFirstInLoop = False
                    Else
                        objSB.Append("," & str)
                    End If
                Next

                Return objSB.ToString
            End Get

        End Property

#End Region

        ''' <summary>
        ''' Routes one record's SVG into tile lists by geometry type; missing or empty shapes and
        ''' other geometry types are ignored, and a record whose key is not registered is dropped
        ''' without error.
        ''' </summary>
        Friend Overrides Sub WriteGeometryIntoTile(ByVal vectorShape As IGeometry, ByVal geometrySvgRecord As MVRecord)
            Dim intZoom As Integer = Me.TileFoldersCount
            Dim intTileRowTopLeft As Integer = 0
            Dim intTileColumnTopLeft As Integer = 0
            Dim intTileRowBottomRight As Integer = 0
            Dim intTileColumnBottomRight As Integer = 0

            If vectorShape Is Nothing OrElse vectorShape.IsEmpty Then
                Exit Sub
            End If

            Dim strKey As String = String.Empty

            Select Case vectorShape.GeometryType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint


                    ' Only the envelope's top-left corner is mapped (blnDoMax False), so a
                    ' multipoint spread over several tiles still lands in the single tile holding
                    ' that corner.
                    Me.GetRowColumn(vectorShape.Envelope, intTileRowTopLeft, intTileRowBottomRight, intTileColumnTopLeft, intTileColumnBottomRight, False)
                    strKey = String.Format("{0}_{1}_{2}", "0", intTileColumnTopLeft, intTileRowTopLeft)
                    If _lstTileEntries.ContainsKey(strKey) Then
                        _lstTileEntries(strKey).AddRange(geometrySvgRecord.GetSVGCode)
                    End If

                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline


                    'If no tiling is done or only one tile ,this line will be added to the only tile
                    '
                    ' Added on 3/1/2013 so that a line if in more than one tile , it will be over the polygons
                    If (Me.CountRows = 1 And Me.CountColumns = 1) Then
                        strKey = "0_0_0"
                        If _lstTileEntries.ContainsKey(strKey) Then
                            _lstTileEntries(strKey).AddRange(geometrySvgRecord.GetSVGCode)
                        End If
                    Else


                        'the polyline can't be clipped, rather it will be segmented
                        'in a list and proper clsVectorLayer will write it

                        _lstRecIds = New List(Of String)
                        ' CreatePartStringList appends to the list just reset, so its pieces carry
                        ' the tile ids of this polyline only.
                        Me.CreatePartStringList(TryCast(vectorShape, IPolycurve), geometrySvgRecord)
                    End If

                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                    ' A 1x1 grid gives TileFoldersCount 0, so "0_0_0" is the only registered key.
                    If (Me.CountRows = 1 And Me.CountColumns = 1) Then
                        strKey = "0_0_0"
                    Else


                        Me.GetRowColumn(vectorShape.Envelope, intTileRowTopLeft, intTileRowBottomRight, intTileColumnTopLeft, intTileColumnBottomRight, True)

                        'if the envelope covers more than one tile
                        'One polygon should be added to its tile and tinier tiles
                        '1. the minimum row and column are increased to move to tinier tile
                        'the maximum row and column are increased to make sure that the whole polygon is 
                        'clipped properly
                        '2. the zoom is decreased to represent the bigger tile row and column

                        While intTileRowTopLeft < intTileRowBottomRight Or intTileColumnTopLeft < intTileColumnBottomRight
                            ' Each halving maps a tile to its parent one level up, matching the
                            ' rounded-up halving in CreateTilingFolders. E.g. columns 3..4, row 1
                            ' at zoom 3 become 1..2/0 at zoom 2, 0..1/0 at 1 and 0..0/0 at 0,
                            ' giving "0_0_0"; columns 2..3, row 1 stop after one step at "2_1_0".
                            intTileColumnTopLeft = CInt(Math.Floor(intTileColumnTopLeft / 2))
                            intTileColumnBottomRight = CInt(Math.Floor(intTileColumnBottomRight / 2))
                            intTileRowTopLeft = CInt(Math.Floor(intTileRowTopLeft / 2))
                            intTileRowBottomRight = CInt(Math.Floor(intTileRowBottomRight / 2))
                            intZoom -= 1
                        End While


                        strKey = String.Format("{0}_{1}_{2}", intZoom, intTileColumnTopLeft, intTileRowTopLeft)

                    End If
                    ' The polygon is stored unclipped, so this one tile carries the full shape.
                    If _lstTileEntries.ContainsKey(strKey) Then
                        _lstTileEntries(strKey).AddRange(geometrySvgRecord.GetSVGCode)
                    End If

            End Select

        End Sub

        ''' <summary>
        ''' The layer's GetGeometriesAsSvg runs for the project first, then SaveAllTiles writes and
        ''' clears every tile list, after which further writes find no keys and are dropped.
        ''' </summary>
        Public Function SaveTiledLayer() As Boolean


            Me._objMVLayer.GetGeometriesAsSvg(_objMVProject)
            Return Me.SaveAllTiles
        End Function

        ''' <summary>
        ''' Builds a script line of the form new
        ''' MV.SVGTileRules({X,Y,Width,Height,XTilesNum,YTilesNum,Ext}, "layerId", tileWidth,
        ''' zoomFolderCount); preceded by a newline; X and Y are the top-left corner shifted by the
        ''' map offset and precision through MVParser, and the lengths are multiplied by the
        ''' project's NormalizeFactor.
        ''' </summary>
        Friend Overrides Function GetJSSettings() As String
            Dim objSB As New System.Text.StringBuilder()
            objSB.Append(vbNewLine)
            objSB.Append("  new MV.SVGTileRules(")

            objSB.Append("{X:" & MVParser.ShiftXPoint(Me._objMVProject.MapOffset.Width, _objMVProject.Precision, Me.X).ToXmlString() & ",")
            objSB.Append("Y:" & MVParser.ShiftyPoint(Me._objMVProject.MapOffset.Height, _objMVProject.Precision, Me.Y).ToXmlString() & ",")
            objSB.Append("Width:" & (Me.Width * Me._objMVProject.NormalizeFactor).ToXmlString() & ",")
            objSB.Append("Height:" & (Me.Height * Me._objMVProject.NormalizeFactor).ToXmlString() & ",")
            objSB.Append("XTilesNum:" & Me.CountColumns.ToString & ",")
            objSB.Append("YTilesNum:" & Me.CountRows.ToString & ",")
            objSB.Append("Ext:" & """" & Me.Ext.ToLower & """},")
            objSB.Append("""" & _objMVLayer.ID & """,")
            objSB.Append((Me.TileWidth * Me._objMVProject.NormalizeFactor).ToXmlString & ",")

            objSB.Append(Me.TileFoldersCount)
            objSB.Append(");")

            Return objSB.ToString
        End Function

#Region "Private Methods"

        ''' <summary>
        ''' Clips a polyline against every finest-level tile its envelope spans and adds one cloned,
        ''' re-identified record per non-empty piece. When the feature layer has map tips or a
        ''' gazetteer, pieces are held back until all tiles are known so each element can carry an
        ''' mvns:recIds attribute listing every tile of this polyline; otherwise they go straight
        ''' into the tile lists.
        ''' </summary>
        Private Sub CreatePartStringList(ByVal objPolyCurve As IPolycurve, ByVal objSvgRecord As MVRecord)
            Dim intTileRowTopLeft As Integer = 0
            Dim intTileRowBottomRight As Integer = Me.CountRows - 1
            Dim intTileColumnTopLeft As Integer = 0
            Dim intTileColumnBottomRight As Integer = Me.CountColumns - 1
            Me.GetRowColumn(objPolyCurve.Envelope, intTileRowTopLeft, intTileRowBottomRight, intTileColumnTopLeft, intTileColumnBottomRight, True)

            Dim blnDoInfoInTiles As Boolean = False
            Dim objfL As MVFeatureLayer = TryCast(_objMVLayer, MVFeatureLayer)
            If objfL IsNot Nothing Then
                If objfL.HasMaptips Or objfL.UseGazetteer Then
                    blnDoInfoInTiles = True
                End If
            End If

            ' For polyline feature layers this is 0, and level 0 holds the full grid.
            Dim intZoom As Integer = Me.TileFoldersCount

            Dim objGeometry As ESRI.ArcGIS.Geometry.IGeometry
            Dim dicPiecesPerTile As New Dictionary(Of String, List(Of XElement))
            For intTileRow As Integer = intTileRowTopLeft To intTileRowBottomRight
                For intTileColumn As Integer = intTileColumnTopLeft To intTileColumnBottomRight
                    ' Clip returns Nothing for tiles the line does not reach, so only real pieces
                    ' are kept from the envelope's rectangle of tiles.
                    objGeometry = Me.Clip(intTileRow, intTileColumn, objPolyCurve)
                    If objGeometry IsNot Nothing AndAlso Not objGeometry.IsEmpty Then


                        Dim strKey As String = String.Format("{0}_{1}_{2}", intZoom, intTileColumn, intTileRow)
                        If _lstTileEntries.ContainsKey(strKey) Then
                            If Not blnDoInfoInTiles Then
                                _lstTileEntries(strKey).AddRange(Me.GetLineSVGCode(strKey, objGeometry, objSvgRecord))
                            Else

                                ' Each (row, column) pair is visited once, so Add never meets a
                                ' duplicate key.
                                dicPiecesPerTile.Add(strKey, Me.GetLineSVGCode(strKey, objGeometry, objSvgRecord))

                            End If

                            _lstRecIds.Add("_" & strKey)
                        End If

                    End If
                Next
            Next

            If blnDoInfoInTiles Then
                Dim xmlns As XNamespace = ProjectFactory.ProjectNamespace
                For Each elresult As KeyValuePair(Of String, List(Of XElement)) In dicPiecesPerTile
                    For Each elfeature As XElement In elresult.Value
                        ' TileNumbersListAsString is read only after both loops, so every piece
                        ' gets the complete list of this polyline's tiles.
                        elfeature.Add(New XAttribute(XNamespace.Xmlns + "mvns", xmlns.NamespaceName))
                        elfeature.Add(New XAttribute(xmlns + "recIds", TileNumbersListAsString))
                    Next
                    ' No ContainsKey check is needed, because only keys already found in
                    ' _lstTileEntries went into dicPiecesPerTile.
                    _lstTileEntries(elresult.Key).AddRange(elresult.Value)
                Next
            End If
        End Sub

        Private Function GetLineSVGCode(ByVal strKey As String, ByVal objGeometry As IGeometry, ByVal objSVGRecord As MVRecord) As List(Of XElement)
            ' Piece ids get the tile key appended, e.g. record "r7" in tile "0_1_2" becomes
            ' "r7_0_1_2", keeping ids distinct across tiles.
            Dim str As String = objSVGRecord.ID & "_" & strKey
            Return objSVGRecord.Clone(str, objGeometry).GetSVGCode
        End Function


        ''' <summary>
        ''' Get the cutted vector Shape for the tile row and columns
        ''' </summary>
        ''' <param name="intTileRow"></param>
        ''' <param name="intTileColumn"></param>
        ''' <param name="objInGeometry"></param>
        ''' <returns>a cutted vector shape</returns>
        ''' <remarks></remarks>
        Private Function Clip(ByVal intTileRow As Integer, ByVal intTileColumn As Integer, ByVal objInGeometry As IGeometry) As IGeometry
            If objInGeometry.GeometryType = esriGeometryType.esriGeometryPolyline Or _
                objInGeometry.GeometryType = esriGeometryType.esriGeometryPolygon Or _
                objInGeometry.GeometryType = esriGeometryType.esriGeometryMultipoint Then


                ' Point geometries skip this block and return Nothing.
                Dim objRO As IRelationalOperator = DirectCast(objInGeometry, IRelationalOperator)
                Dim objTileExtent As IEnvelope = Me.GetTileExtent(intTileRow, intTileColumn)

                ' if it is within one tile, return it as it is
                If objRO.Within(objTileExtent) Then
                    ' Returned without copying, so the caller receives the input geometry object
                    ' itself.
                    Return objInGeometry
                End If

                ' if it is only crossing or overlaps the tile, clip it.
                If objRO.Crosses(objTileExtent) Or objRO.Overlaps(objTileExtent) Then

                    ' ITopologicalOperator.Clip changes the geometry in place, so a clone is
                    ' clipped to keep the input intact for the remaining tiles.
                    Dim objClipped As IGeometry = DirectCast(DirectCast(objInGeometry, ESRI.ArcGIS.esriSystem.IClone).Clone, IGeometry)

                    Dim objTO As ITopologicalOperator = DirectCast(objClipped, ITopologicalOperator)
                    objTO.Clip(objTileExtent)
                    If Not objClipped.IsEmpty Then


                        Return DirectCast(objTO, IGeometry)


                    End If
                End If
            End If

            ' Also reached when the geometry is neither within nor crossing or overlapping the
            ' tile, so that tile gets nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Square finest-level tile of side TileWidth. E.g. Left 100, Top 500, TileWidth 10, row 2,
        ''' column 3 gives X 130..140 and Y 470..480.
        ''' </summary>
        Private Function GetTileExtent(ByVal intTileRow As Integer, ByVal intTileColumn As Integer) As IEnvelope
            Dim dblXMin As Double = (intTileColumn * Me.TileWidth) + _objBoundary.Left
            Dim dblXMax As Double = ((intTileColumn + 1) * Me.TileWidth) + _objBoundary.Left
            Dim dblYMin As Double = _objBoundary.Top - ((intTileRow + 1) * Me.TileWidth)
            Dim dblYMax As Double = _objBoundary.Top - (intTileRow * Me.TileWidth)

            Dim TileExtent As IEnvelope = New EnvelopeClass()
            TileExtent.XMin = dblXMin
            TileExtent.XMax = dblXMax
            TileExtent.YMin = dblYMin
            TileExtent.YMax = dblYMax

            Return TileExtent

        End Function

        ''' <summary>
        ''' Creates &lt;svg tiles path&gt;/&lt;layer id&gt;/&lt;zoom&gt; folders from
        ''' TileFoldersCount down to 0 and registers an empty list for every tile of each level; the
        ''' grid is halved with rounding up between levels, e.g. 5 columns by 3 rows at level 3
        ''' become 3x2, 2x1 and 1x1.
        ''' </summary>
        Private Sub CreateTilingFolders()

            Dim strPath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID)
            If Not System.IO.Directory.Exists(strPath) Then
                System.IO.Directory.CreateDirectory(strPath)
            End If

            Dim intCountColumns As Integer = Me.CountColumns
            Dim intCountRows As Integer = Me.CountRows


            For intZoom As Integer = Me.TileFoldersCount To 0 Step -1


                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(strPath, intZoom.ToString))

                For intColumn As Integer = 0 To intCountColumns - 1
                    For intRow As Integer = 0 To intCountRows - 1
                        Dim strKey As String = String.Format("{0}_{1}_{2}", intZoom.ToString, intColumn.ToString, intRow.ToString)
                        ' Dictionary.Add throws on an existing key; this method is reached only
                        ' through the constructor, so each key is added once.
                        _lstTileEntries.Add(strKey, New List(Of XElement))
                    Next
                Next

                intCountColumns = CInt(Math.Ceiling(intCountColumns / 2))
                intCountRows = CInt(Math.Ceiling(intCountRows / 2))

            Next

        End Sub

        ''' <summary>
        ''' Maps an envelope to tile indices: column = Floor((x - Left) / TileWidth), row =
        ''' Floor((Top - y) / TileWidth), each clamped to 0..Count-1. Minimums use XMin/YMax,
        ''' maximums XMax/YMin and are set only when blnDoMax is True; otherwise the ByRef maxima
        ''' keep the caller's values. E.g. Left 100, Top 500, TileWidth 10, XMin 125, YMax 488 give
        ''' column 2, row 1; XMin 50 gives -5, clamped to 0.
        ''' </summary>
        Private Sub GetRowColumn(ByVal objExtent As IEnvelope, ByRef intMinRow As Integer, ByRef intMaxRow As Integer, ByRef intMinColumn As Integer, ByRef intMaxColumn As Integer, ByVal blnDoMax As Boolean)

            If Me.TileWidth > 0 Then
                intMinColumn = CInt(Math.Floor((objExtent.XMin - Me._objBoundary.Left) / Me.TileWidth))
                intMinRow = CInt(Math.Floor((Me._objBoundary.Top + (objExtent.YMax * -1)) / Me.TileWidth))
                intMinRow = Math.Max(0, intMinRow)
                intMinColumn = Math.Max(0, intMinColumn)
                intMinRow = Math.Min(Me.CountRows - 1, intMinRow)
                intMinColumn = Math.Min(Me.CountColumns - 1, intMinColumn)
            Else
                intMinColumn = 0
                intMinRow = 0
            End If

            If blnDoMax Then
                If Me.TileWidth > 0 Then
                    intMaxColumn = CInt(Math.Floor((objExtent.XMax - Me._objBoundary.Left) / Me.TileWidth))
                    intMaxRow = CInt(Math.Floor((Me._objBoundary.Top + (objExtent.YMin * -1)) / Me.TileWidth))
                    intMaxRow = Math.Max(0, intMaxRow)
                    intMaxColumn = Math.Max(0, intMaxColumn)
                    intMaxRow = Math.Min(Me.CountRows - 1, intMaxRow)
                    intMaxColumn = Math.Min(Me.CountColumns - 1, intMaxColumn)
                Else
                    intMaxColumn = 0
                    intMaxRow = 0
                End If

            End If
        End Sub

        ''' <summary>
        ''' Takes the layer's AreaOfInterest, or the spatial filter's envelope when the layer needs
        ''' clipping and a filter geometry exists; a zero width or height falls back to the
        ''' project's full extent. Only a present, non-empty extent sets X/Y to its top-left corner
        ''' and creates _objBoundary.
        ''' </summary>
        Private Sub MakeBoundarySettings()
            Dim objBoundaryExtent As IEnvelope = _objMVLayer.Layer.AreaOfInterest
            If _objMVLayer.NeedsClipping AndAlso _objMVProject.SpatialFilter.Geometry IsNot Nothing Then
                objBoundaryExtent = _objMVProject.SpatialFilter.Geometry.Envelope
            End If

            If objBoundaryExtent.Width = 0 Or objBoundaryExtent.Height = 0 Then
                objBoundaryExtent = _objMVProject.FullExtent
            End If

            If objBoundaryExtent IsNot Nothing AndAlso Not objBoundaryExtent.IsEmpty Then
                Me.X = objBoundaryExtent.XMin
                Me.Y = objBoundaryExtent.YMax
                Me.Width = objBoundaryExtent.Width
                Me.Height = objBoundaryExtent.Height
                _objBoundary = New MVRectangle(objBoundaryExtent.XMin, _
                                               objBoundaryExtent.YMax, _
                                               objBoundaryExtent.Width, _
                                               objBoundaryExtent.Height)
            End If
        End Sub

        ''' <summary>
        ''' Starts from one tile of full width and no coarser levels, then sizes the grid from the
        ''' count the layer's default property returns, given the spatial filter when clipping is
        ''' needed.
        ''' </summary>
        Private Sub MakeTilingSettings()
            Me.TileWidth = Me.Width
            Me.TileFoldersCount = 0
            Me.CountColumns = 1
            Me.CountRows = 1
            _blnDoTileGeometry = False

            Dim intCount As Integer = 0

            If _objMVLayer.NeedsClipping Then
                intCount = _objMVLayer(_objMVProject.SpatialFilter)
            Else
                intCount = _objMVLayer(Nothing)
            End If

            Me.CountColumns = CalculateColumns(intCount)
            ' Tiles are square: the width is split into columns and rows = Ceiling(Height /
            ' TileWidth), so the grid may reach below the boundary. E.g. Width 1000, Height 610,
            ' 20 columns give TileWidth 50 and 13 rows; a zero width leaves one row.
            Me.TileWidth = Me.Width / Me.CountColumns
            If Me.TileWidth <> 0 Then
                Me.CountRows = CInt(Math.Ceiling(Me.Height / Me.TileWidth))
            End If


            Dim objFL As MVFeatureLayer = TryCast(_objMVLayer, MVFeatureLayer)
            If objFL IsNot Nothing Then
                If objFL.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    ' Only polygon layers get coarser levels, as many halvings as reach one tile:
                    ' 20 columns and 13 rows give Ceiling(log2 20) = 5, so levels 5 down to 0.
                    Me.TileFoldersCount = CInt(Math.Ceiling(Math.Log(Math.Max(Me.CountRows, Me.CountColumns)) / Math.Log(2)))
                End If

                If objFL.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    _blnDoTileGeometry = True
                End If
            End If

            ' Runs after the grid values are final, since it registers keys from them.
            CreateTilingFolders()

        End Sub

        ''' <summary>
        ''' Writes each key "z_c_r" to &lt;layer folder&gt;/z/c_r.svg, e.g. "2_1_0" to
        ''' .../2/1_0.svg, wrapping the tile's elements in a fragment root with id layerId_key;
        ''' empty tiles are written too. The dictionary is then cleared and FlushMemory called; True
        ''' is returned whenever the loop completes.
        ''' </summary>
        Private Function SaveAllTiles() As Boolean
            Dim strBasePath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSvgTiles), _objMVLayer.ID)


            For Each tilex As KeyValuePair(Of String, List(Of XElement)) In _lstTileEntries

                Dim strTilePath As String = IO.Path.Combine(IO.Path.Combine(strBasePath, tilex.Key.Substring(0, tilex.Key.IndexOf("_"))), tilex.Key.Substring(tilex.Key.IndexOf("_") + 1) & "." & Me.Ext)


                Dim elMVLayer As XElement = Me._objMVLayer.GetFragmentRoot(Me._objMVLayer.ID & "_" & tilex.Key)
                elMVLayer.Add(tilex.Value)

                Dim objTileParser As MVParser = MVParser.Instance(strTilePath)
                objTileParser.StartDocumentWriting(True, Nothing, Nothing)
                objTileParser.AddElement(elMVLayer)
                objTileParser.StopDocumentWriting()


            Next
            _lstTileEntries.Clear()
            MemoryManagement.FlushMemory()
            Return True
        End Function

#End Region

    End Class


End Namespace
