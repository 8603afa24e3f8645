' Exports one feature layer several times, once per definition query, by temporarily reconfiguring
' the root layer rather than copying it. Clone narrows the root layer's definition expression,
' swaps its ID, switches off point clustering and may force tiling, and CloneReset restores the
' values captured at construction. Every export method loops over the queries and pairs each Clone
' with a CloneReset, in the exception path too, so the root layer ends each pass as it started.
' Per-query results sit in lists indexed by query position: SaveAttributes fills the XML tables
' that HandleDefQueries reads, and HandleDefQueries fills the tiling schemes that SaveTiles and
' GetJSSettings read, so calls need that order.
Imports System.Xml.Linq
Imports ESRI.ArcGIS.Carto
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Tiling
Namespace Layers
    ''' <summary>
    ''' Wraps the same ESRI layer as its root MVFeatureLayer, and all per-query output is produced
    ''' through that root object, so the root's state is shared and changed during each export pass.
    ''' </summary>
    Friend Class MVDefQueriesLayer
        Inherits MVFeatureLayer
        ''' <summary>
        ''' Checked by Clone, which returns Nothing while it is True; CloneReset sets it back to
        ''' False.
        ''' </summary>
        Private _blnCloneInUse As Boolean
        ''' <summary>
        ''' Point clustering state of the root layer, saved by each Clone call and put back by
        ''' CloneReset.
        ''' </summary>
        Private _blnClusterSettingsIsActivated As Boolean
        ''' <summary>
        ''' Root layer tiling mode captured at construction; CloneReset restores it when a Clone
        ''' forced a different mode.
        ''' </summary>
        Private _intCloneTilingMode As TilingModeEnum
        Private _lstDefQueries As List(Of ComboDefQuery)
        ''' <summary>
        ''' One entry per processed query, rebuilt by HandleDefQueries; holds Nothing for a query
        ''' whose export threw.
        ''' </summary>
        Private _lstTilingSchemes As List(Of BaseTilingScheme)
        ''' <summary>
        ''' XML attribute tables appended by SaveAttributes and read by query index in
        ''' HandleDefQueries and SaveTiles.
        ''' </summary>
        Private _lstTables As List(Of XMLExport)
        ''' <summary>
        ''' Root layer definition expression at construction; every query is ANDed with it, and
        ''' CloneReset writes it back.
        ''' </summary>
        Private _strCloneDefQuery As String
        ''' <summary>
        ''' The layer that Clone reconfigures and returns for each query.
        ''' </summary>
        Friend RootLayer As MVFeatureLayer

#Region "Constructor"
        ''' <summary>
        ''' </summary>
        Public Sub New(mvFeatureLayer As MVFeatureLayer, ID As String, defQueries As List(Of ComboDefQuery))
            ' The base is built on the root layer's own ESRI layer, so both objects wrap the same
            ' underlying layer.
            MyBase.New(mvFeatureLayer.Layer, ID)
            LayerType = LayerTypeEnum.LayerTypeDefQueries
            ' When the base reports the layer invalid, none of the lists or saved values are set.
            If Me.Valid Then
                SetCanUseInCombobox(True)
                Me.Legend = mvFeatureLayer.Legend
                RootLayer = mvFeatureLayer
                Dim dlayer As IFeatureLayerDefinition2 = CType(mvFeatureLayer.Layer, IFeatureLayerDefinition2)
                ' Captured once here; later Clone calls overwrite the live expression, so this
                ' copy is what CloneReset restores.
                Me._strCloneDefQuery = dlayer.DefinitionExpression
                Me._blnCloneInUse = False
                Me._blnClusterSettingsIsActivated = False
                Me._intCloneTilingMode = mvFeatureLayer.TilingMode
                Me._lstTilingSchemes = New List(Of BaseTilingScheme)
                Me._lstTables = New List(Of XMLExport)
                Me._lstDefQueries = defQueries
            End If
        End Sub

#End Region

#Region "Properties"


        ''' <summary>
        ''' Always reports unique features, and assigned values are discarded.
        ''' </summary>
        Public Overrides Property SharedGeometryType As SharedGeometryEnum
            Get
                Return SharedGeometryEnum.SharedGeomUniqueFeatures
            End Get
            Set
            End Set
        End Property

        Friend ReadOnly Property LayerId As String
            Get
                ' Takes the ID of the first definition query, so the query list must not be empty.
                Return Me._lstDefQueries(0).LayerId
            End Get
        End Property
#End Region

#Region "Save"

        ''' <summary>
        '''     Schreibt alle Sachdaten der Layer in eine eigenes XML Dokument.
        ''' </summary>
        ''' <param name="mvProject">Aktuelles Projekt</param>
        ''' <returns>Erfolgstatus</returns>
        Friend Overrides Function SaveAttributes(mvProject As MVProject) As Boolean
            'We have to loop through all defined definition queries
            Dim success = True
            Dim cnt = 0
            Dim forceCloneTilingMode = Me.TilingMode
            ' The flag passed to Clone is False only for the first query, so every later query is
            ' exported with tiling forced to always.
            For Each defQuery In Me._lstDefQueries
                Dim doClear = False
                If cnt > 0 Then
                    doClear = True
                End If
                Dim cloneLayer As MVFeatureLayer = Nothing
                Dim tableCount = Me._lstTables.Count
                Try
                    cloneLayer = Me.Clone(defQuery.LayerId, defQuery.Sql, doClear)
                    If cloneLayer IsNot Nothing Then
                        Dim blnTmp = cloneLayer.SaveAttributes(mvProject)
                        If Not blnTmp Then
                            success = False
                        End If
                        ' Added at the query's position so later passes can pair table and query
                        ' by index.
                        Me._lstTables.Add(cloneLayer.XmlTable)
                        Me.CloneReset(cloneLayer)
                    End If
                Catch ex As Exception
                    success = False
                    ' If the failure came before the table was added, a Nothing placeholder keeps
                    ' the table list aligned with the query index.
                    If Me._lstTables.Count = tableCount Then
                        Me._lstTables.Add(Nothing)
                    End If
                    ' Restores the root layer's expression, ID, clustering and tiling mode after a
                    ' failure as well.
                    If cloneLayer IsNot Nothing Then
                        Me.CloneReset(cloneLayer)
                    End If
                End Try
                cnt += 1
            Next
            Return success
        End Function

        Friend Overrides Function SaveTiles(mvProject As MVProject, blnGraphics As Boolean) As Boolean
            Dim success = True
            'We have to loop through all defined definition queries
            Dim cnt = 0
            Dim forceCloneTilingMode = Me.TilingMode
            For Each defQuery In Me._lstDefQueries
                Dim doClear = False
                If cnt > 0 Then
                    doClear = True
                End If
                Dim cloneLayer As MVFeatureLayer = Nothing
                Try
                    cloneLayer = Me.Clone(defQuery.LayerId, defQuery.Sql, doClear)
                    If cloneLayer IsNot Nothing Then
                        ' Only tiled clones need the scheme from HandleDefQueries and the table
                        ' from SaveAttributes, both looked up by the query index.
                        If cloneLayer.DoTile Then
                            Dim tilingscheme = CType(Me._lstTilingSchemes(cnt), VectorTilingScheme)
                            cloneLayer.Tilingscheme = tilingscheme
                            cloneLayer.XmlTable = Me._lstTables(cnt)
                            If Not cloneLayer.SaveTiles(mvProject, blnGraphics) Then
                                success = False
                            End If
                        End If
                        Me.CloneReset(cloneLayer)
                    End If
                Catch ex As Exception
                    If cloneLayer IsNot Nothing Then
                        Me.CloneReset(cloneLayer)
                    End If
                End Try
                cnt += 1
            Next
            Return success
        End Function
#End Region

#Region "Svg"
        Friend Overrides Function GetSvgCodeForGraphics(mvProject As MVProject) As List(Of XElement)
            Dim svgList As New List(Of XElement)
            Dim cnt = 0
            Dim layerNumber = Me.IDNumber
            layerNumber.ToString()
            Dim forceCloneTilingMode = Me.RootLayer.TilingMode
            ' Concatenates each query's graphics SVG in query order; a query whose Clone returns
            ' Nothing or whose export throws adds nothing.
            For Each defQuery In Me._lstDefQueries
                Dim doClear = False
                If cnt > 0 Then
                    doClear = True
                End If
                Dim cloneLayer As MVFeatureLayer = Nothing
                Try
                    cloneLayer = Me.Clone(defQuery.LayerId, defQuery.Sql, doClear)
                    If cloneLayer Is Nothing Then
                        Continue For
                    End If
                    svgList.AddRange(cloneLayer.GetSvgCodeForGraphics(mvProject))
                    Me.CloneReset(cloneLayer)
                Catch ex As Exception
                    If cloneLayer IsNot Nothing Then
                        Me.CloneReset(cloneLayer)
                    End If
                End Try
                cnt += 1
            Next
            Return svgList
        End Function
        Public Overrides Function GetSvgCode(mvProject As MVProject) As List(Of XElement)
            ' HandleDefQueries also rebuilds the tiling scheme list that SaveTiles and
            ' GetJSSettings read afterwards.
            Return Me.HandleDefQueries(mvProject)
        End Function

        Friend Overrides Function GetJSSettings() As String
            ' Without an ID no script is produced.
            If String.IsNullOrEmpty(ID) Then
                Return String.Empty
            End If
            Dim cnt = 0
            ' The same object that Clone returns, so settings read from it inside the loop are the
            ' temporarily reconfigured ones.
            Dim mainLayer As MVFeatureLayer = Me.RootLayer
            Dim jsLayerVar = "l"
            Dim strSb = New Text.StringBuilder()
            Dim forceCloneTilingMode = Me.RootLayer.TilingMode
            strSb.AppendLine("  //" + Name)
            For Each defQuery In Me._lstDefQueries
                Dim doClear = False
                If cnt > 0 Then
                    doClear = True
                End If
                Dim cloneLayer As MVFeatureLayer = Nothing
                Try
                    cloneLayer = Me.Clone(defQuery.LayerId, defQuery.Sql, doClear)
                    If cloneLayer IsNot Nothing Then
                        ' Each query reassigns the script variable l, and its settings are written
                        ' before the next query's line, e.g. var l = new
                        ' MV.Layer("id",{InLegend:false,TurnedOn:false,Visible:false,Layertype:"TileLayer"});
                        strSb.Append("  var " + jsLayerVar + " = new MV.Layer(")
                        strSb.Append("""" & defQuery.LayerId & """")
                        strSb.Append(",{")
                        If cloneLayer.DoTile Then
                            strSb.Append("InLegend:false,TurnedOn:false,Visible:false,Layertype:""TileLayer""")
                        Else
                            strSb.Append("InLegend:false,TurnedOn:false,Visible:false")
                        End If
                        If Me.RootLayer.HasGraphicsLayer Then
                            ' Es kann nur auf Feature Layers Identify gemacht werden, daher werden die 
                            ' Text Ids direkt dem Layer zugeordnet.
                            Dim sb = New Text.StringBuilder()
                            ' With two graphics layers the builder holds txt0,txt1, and
                            ' ToString(0, Length - 1) drops the trailing comma.
                            For index = 0 To Me.RootLayer.GraphicsLayerCount - 1
                                sb.Append(String.Format("txt{0},", index))
                            Next
                            strSb.Append(",TxtIds:""" & sb.ToString(0, sb.Length - 1) & """")
                        End If
                        strSb.Append("}")
                        strSb.AppendLine(");")
                        If mainLayer.IdentifySettings.IsActivated And mainLayer.IdentifySettings.HideFieldNameColumn Then
                            strSb.AppendLine(jsLayerVar + ".IdentifyObj.ShowHeadings = false;")
                        End If
                        If mainLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Or
                            mainLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Then
                            strSb.AppendLine("  var db = " + jsLayerVar + ".DB;")
                            'You will also need to define a RenderField 
                            Dim strRender As String = String.Empty
                            If Me.Legend IsNot Nothing Then
                                strRender = Me.Legend.RendererFields
                                ' Keeps the text after the last dot and turns double quotes into
                                ' single ones, so tbl."NAME" becomes 'NAME'; without a dot
                                ' LastIndexOf gives -1 and the whole string is kept.
                                strRender = strRender.Substring(strRender.LastIndexOf(".") + 1)
                                strRender = strRender.Replace("""", "'")
                            End If
                            strSb.AppendLine("  db.RenderField = " & """" & strRender & """;")
                            ' WriteGeom is true only for geometry access; map rendering access
                            ' writes false.
                            strSb.AppendLine("  db.WriteGeom = " & (mainLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry).ToString().ToLower() & ";")
                            strSb.AppendLine("  db.WriteLeg = " & mainLayer.DatabaseAccessUseLegendRendering.ToString().ToLower() & ";")
                            If mainLayer.HasIdentify Then
                                If mainLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Then
                                    ' These lines are written as script comments, so they have no
                                    ' effect in the generated page.
                                    strSb.AppendLine("  //db.ZoomSQL = ""SELECT x,x,y,y FROM geometry"";")
                                End If
                                strSb.AppendLine("  //db.RelateField = """";")
                                strSb.AppendLine("  //db.RelateTable = """";")
                            End If
                        End If
                        ' The scheme index is the query index, so HandleDefQueries must have run
                        ' before this.
                        If mainLayer.TilingMode <> TilingModeEnum.TilingModeNone And cloneLayer.DoTile Then
                            Dim tilingscheme = CType(Me._lstTilingSchemes(cnt), VectorTilingScheme)
                            cloneLayer.Tilingscheme = tilingscheme
                            strSb.AppendLine(cloneLayer.Tilingscheme.GetJSSettings())
                        End If
                        Me.CloneReset(cloneLayer)
                    End If

                Catch ex As Exception
                    If cloneLayer IsNot Nothing Then
                        Me.CloneReset(cloneLayer)
                    End If
                End Try
                cnt += 1
            Next
            Return strSb.ToString()
        End Function

#End Region


#Region "Layer_handling"
        Private Function HandleDefQueries(objMVProject As MVProject) As List(Of XElement)
            Dim svgList As New List(Of XElement)
            ' Starts a fresh scheme list on every call, so it reflects only the latest SVG export.
            _lstTilingSchemes = New List(Of BaseTilingScheme)
            Dim cnt = 0
            For Each defQuery In Me._lstDefQueries
                Dim doClear = False
                If cnt > 0 Then
                    doClear = True
                End If
                Dim cloneLayer As MVFeatureLayer = Nothing
                Try
                    cloneLayer = Me.Clone(defQuery.LayerId, defQuery.Sql, doClear)
                    If cloneLayer Is Nothing Then
                        Continue For
                    End If
                    ' Reads the table SaveAttributes stored for the same query position; if none
                    ' exists the lookup throws and the catch records a Nothing scheme.
                    cloneLayer.XmlTable = Me._lstTables(cnt)
                    svgList.AddRange(cloneLayer.GetSvgCode(objMVProject))
                    ' Stored at the query's position for SaveTiles and GetJSSettings.
                    Me._lstTilingSchemes.Add(cloneLayer.Tilingscheme)
                    Me.CloneReset(cloneLayer)
                Catch ex As Exception
                    ' Adds a placeholder only when this query's scheme was not yet stored, keeping
                    ' one entry per position.
                    If Me._lstTilingSchemes.Count = cnt Then
                        Me._lstTilingSchemes.Add(Nothing)
                    End If
                    If cloneLayer IsNot Nothing Then
                        Me.CloneReset(cloneLayer)
                    End If
                End Try
                cnt += 1
            Next
            Return svgList
        End Function

        ''' <summary>
        ''' Returns RootLayer itself, not a copy, so the caller must call CloneReset before the next
        ''' Clone or any other use of the root layer.
        ''' </summary>
        Friend Function Clone(newId As String, definitionQuery As String, blnDoTiling As Boolean) As MVFeatureLayer
            If (Me.RootLayer.Legend IsNot Nothing) AndAlso (Me.RootLayer.Legend.ScaleSymbol = True) Then
                ' Bei ScaleSymbol kann der Layer nicht geclont werden, da er auf einen ClickHistory der Masterseite registriert ist.
                ' Im Sitepublisherspace wird er bei jedem Scale neu angemeldet und ist immer aktuell.
                blnDoTiling = True
            End If
            ' Callers treat a Nothing result as a query to skip.
            If _blnCloneInUse Then
                Return Nothing
            End If
            ' Example: original expression POP > 0 and query TYPE = 1 give (POP > 0) and TYPE = 1;
            ' with no original expression the query is used unchanged.
            Dim cloneDefQuery = definitionQuery
            If Not String.IsNullOrEmpty(Me._strCloneDefQuery) Then
                cloneDefQuery = "(" & Me._strCloneDefQuery & ") and " & definitionQuery
            End If
            With RootLayer
                ' The current clustering state is saved before clustering is switched off, so
                ' CloneReset can restore it.
                Me._blnClusterSettingsIsActivated = .PointClusterSettings.IsActivated
                .PointClusterSettings.IsActivated = False
                Dim dlayer As IFeatureLayerDefinition2 = CType(.Layer, IFeatureLayerDefinition2)
                dlayer.DefinitionExpression = cloneDefQuery
                ' The tiling mode is only ever raised to always here; otherwise the root keeps its
                ' current mode.
                If blnDoTiling Then
                    .TilingMode = TilingModeEnum.TilingModeAlways
                End If
                ' The root temporarily takes the query's layer ID, so its output is written under
                ' that ID.
                .SetID(newId)
                Return RootLayer
            End With
        End Function

        ''' <summary>
        ''' Undoes everything Clone changed, using the expression and tiling mode saved at
        ''' construction and the clustering state saved by the last Clone.
        ''' </summary>
        Friend Sub CloneReset(ByRef cloneLayer As MVFeatureLayer)
            With cloneLayer
                Dim dlayer As IFeatureLayerDefinition2 = CType(.Layer, IFeatureLayerDefinition2)
                dlayer.DefinitionExpression = Me._strCloneDefQuery
                .SetID(Me.ID)
                .PointClusterSettings.IsActivated = Me._blnClusterSettingsIsActivated
                ' The tiling mode is written back only when it differs from the mode captured at
                ' construction.
                If _intCloneTilingMode <> .TilingMode Then
                    .TilingMode = _intCloneTilingMode
                End If
            End With
            _blnCloneInUse = False
        End Sub

#End Region

    End Class
End Namespace
