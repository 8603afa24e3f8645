' Builds an MVProject from the ArcMap document behind an IApplication. It checks the map frame,
' copies document metadata and chooses output folders, then turns each top-level map layer into an
' MVLayer, running legend, symbol and renderer checks, and finally attaches graphics layers and
' data graphs. CreateProject is the entry point and runs AnalyseFrame, AnalyseLayers and
' AnalyseDatagraphs in that order. The later steps depend on the earlier ones, because graphics
' layers and data graphs are matched against feature layers already registered in the project. The
' project being built is held in a Shared field, and per-layer problems are collected as
' ValidationMessage entries on each MVLayer.
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Charts
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Extentions
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports PPH = albefen.Mappetizer4ArcGIS.Core.Layers.MVPointPopupHintSettings
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Tools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Maplex
Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports ESRI.ArcGIS.ArcMapUI
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Management

''' <summary>
''' The map, the flags and the message fields belong to each instance. The project being built is
''' Shared across all instances, and every CreateProject call replaces it.
''' </summary>
Public Class ProjectFactory

#Region " Public Consts "
    ''' <summary>
    ''' This constant must be changed with project backward changes according to the mappetizer schema
    ''' </summary>    
    Private Const PROJECT_NAMESPACE As String = "http://www.project-schema.example"
#End Region

#Region " Private Members "
    ''' <summary>
    ''' Starts False. AnalyseLegend raises it as soon as any analysed legend is visible in the main
    ''' legend. At the end of AnalyseLayers, a value still False switches off the project's legend
    ''' template.
    ''' </summary>
    Private _blnLayersHaveValidLegend As Boolean = False
    ''' <summary>
    ''' Stays True until CreateProject reads the real state from LicenseHelper. The same value then
    ''' decides demo mode.
    ''' </summary>
    Private _blnIsOutOfMaintanance As Boolean = True
    ''' <summary>
    ''' Assigned at the start of CreateProject. Every private analysis method reads it, so none of
    ''' them can run before CreateProject has set it.
    ''' </summary>
    Private _objMap As IMap
    ''' <summary>
    ''' Shared, so GetProject sees the project from the latest CreateProject call, whether or not
    ''' that call passed validation.
    ''' </summary>
    Private Shared _objMVProject As MVProject
    ''' <summary>
    ''' Holds only the message from the last CheckFrame failure. CreateProject passes it back
    ''' through its ByRef parameter.
    ''' </summary>
    Private _strValidationMessages As String = String.Empty
#End Region

    ''' <summary>
    ''' Both branches append the same fixed relative folder. Local only chooses the base:
    ''' LocalAppDataPath when True, UserAppDataPath otherwise.
    ''' </summary>
    Public Shared ReadOnly Property AddInPath(Optional ByVal local As Boolean = False) As String
        Get
            If (local) Then
                Return IO.Path.Combine(IOHelpers.LocalAppDataPath, "albefen\Mappetizer4ArcGIS")
            Else
                Return IO.Path.Combine(IOHelpers.UserAppDataPath, "albefen\Mappetizer4ArcGIS")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the Shared project without building anything. Before any CreateProject call it is
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetProject() As MVProject
        Return _objMVProject
    End Function

    ''' <summary>
    ''' Wraps the schema constant in an XNamespace on each read. XNamespace.Get returns the same
    ''' atomized instance for the same string, so comparisons between reads still match.
    ''' </summary>
    Public Shared ReadOnly Property ProjectNamespace As XNamespace
        Get
            Return XNamespace.Get(PROJECT_NAMESPACE)
        End Get
    End Property

    Public ReadOnly Property IsOutOfMaintanance As Boolean
        Get
            Return _blnIsOutOfMaintanance
        End Get
    End Property

#Region " Public Methods "
    ''' <summary>
    ''' Validates the frame first, then analyses layers and, only if that succeeds, data graphs. On
    ''' failure it returns Nothing and writes the validation text into messages. On success messages
    ''' is left as the caller passed it. In the shown code AnalyseLayers always returns True, so a
    ''' Nothing result comes from CheckFrame alone.
    ''' </summary>
    Public Function CreateProject(ByVal application As IApplication, ByRef messages As String) As MVProject
        Dim objMxDocument As IMxDocument = TryCast(application.Document, IMxDocument)
        _objMap = AOHelpers.GetMap(objMxDocument)
        ' The new project replaces the shared one before any check runs, so GetProject returns
        ' this partly filled project even when validation later fails.
        _objMVProject = New MVProject(objMxDocument)
        _blnIsOutOfMaintanance = LicenseHelper.IsOutOfMaintanance
        ' Demo mode is derived from the maintenance flag read just before, so these two lines must
        ' stay in this order.
        _objMVProject.IsInDemoMode = LicenseHelper.IsDemoVersion(_blnIsOutOfMaintanance)
        Dim blnResult As Boolean = False
        If (AnalyseFrame(application)) Then
            blnResult = AnalyseLayers()
            If (blnResult) Then
                ' Runs last because AnalyseDataGraph attaches graphs only to feature layers that
                ' AnalyseLayers has already added to the project.
                AnalyseDatagraphs(objMxDocument)
            End If
        Else
            blnResult = False
        End If
        If (blnResult) Then
            Return _objMVProject
        Else
            messages = _strValidationMessages
            Return Nothing
        End If
    End Function
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' CheckFrame acts as the gate. Metadata and folder paths are filled in only for a frame that
    ''' has a usable extent and at least one valid, visible layer.
    ''' </summary>
    Private Function AnalyseFrame(ByVal objApplication As IApplication) As Boolean
        If (Not CheckFrame()) Then
            Return False
        Else
            AnalyseMetaInformations(CType(objApplication.Document, IMxDocument))
            AnalyseComponents(objApplication)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Copies descriptive data into the project's SiteInfo. The projection name has underscores
    ''' turned into spaces and is trimmed; for example "WGS_1984_Web_Mercator" becomes "WGS 1984 Web
    ''' Mercator". A missing or unknown coordinate system leaves Projection unchanged.
    ''' </summary>
    Private Sub AnalyseMetaInformations(ByVal objMxDocument As IMxDocument)
        Dim siteInfo As SiteInfoTool = _objMVProject.SiteInfo
        Dim objSpatialRef As ISpatialReference = _objMap.SpatialReference
        If (objSpatialRef IsNot Nothing) AndAlso Not (TypeOf objSpatialRef Is IUnknownCoordinateSystem) Then
            siteInfo.Projection = objSpatialRef.Name.Replace("_", " ").Trim
        End If
        Dim objDocumentInfo As IDocumentInfo = TryCast(objMxDocument, IDocumentInfo)
        siteInfo.Comment = objDocumentInfo.Comments.Trim
        ' The map description, when present, is appended on a new line after the document
        ' comments, so the comment can span two parts.
        If Not (String.IsNullOrEmpty(_objMap.Description)) Then siteInfo.Comment &= ControlChars.NewLine & Trim(_objMap.Description)
        siteInfo.Author = objDocumentInfo.Author

    End Sub

    ''' <summary>
    ''' Chooses DocumentPath in this order: the folder of the saved map document, My Documents for
    ''' an unsaved one, or the folder of the last template when the document is not an IMapDocument.
    ''' A final write-access check can still force My Documents. ExportPath is always a fixed
    ''' subfolder of the chosen path; for example C:\Maps\city.mxd gives an export folder inside
    ''' C:\Maps.
    ''' </summary>
    Private Sub AnalyseComponents(ByVal objApplication As IApplication)
        Dim objMapDocument As IMapDocument = TryCast(objApplication.Document, IMapDocument)
        If (objMapDocument IsNot Nothing) Then
            If (Not String.IsNullOrEmpty(objMapDocument.DocumentFilename)) Then
                _objMVProject.DocumentPath = IO.Path.GetDirectoryName(objMapDocument.DocumentFilename)
            Else
                _objMVProject.DocumentPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End If
        Else
            ' Uses the last entry in the application's template list. An empty directory name from
            ' that entry falls back to My Documents on the next line.
            _objMVProject.DocumentPath = IO.Path.GetDirectoryName(objApplication.Templates(objApplication.Templates.Count - 1))
            If (String.IsNullOrEmpty(_objMVProject.DocumentPath)) Then _objMVProject.DocumentPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If
        ' Runs after every branch, so even a folder taken from the document or template is
        ' replaced by My Documents when it is not writable.
        If Not (IOHelpers.HasWriteAccess(_objMVProject.DocumentPath)) Then _objMVProject.DocumentPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        _objMVProject.ExportPath = IO.Path.Combine(_objMVProject.DocumentPath, "mappetizer")
    End Sub

    ''' <summary>
    ''' Private method to analyse all composite graphic
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AnalyseCompositeGraphics()
        Dim objGraphicsLayer As ICompositeLayer = CType(_objMap.BasicGraphicsLayer, ICompositeLayer)
        ' The basic graphics layer itself is analysed first, then each child layer it holds, such
        ' as annotation groups.
        AnalyseCompositeGraphic(objGraphicsLayer)
        For Index As Integer = 0 To objGraphicsLayer.Count - 1
            AnalyseCompositeGraphic(objGraphicsLayer.Layer(Index))
        Next
    End Sub

    ''' <summary>
    ''' Private method to analyse a composite graphics
    ''' </summary>
    ''' <param name="objLayer"></param>
    ''' <remarks></remarks>
    Private Sub AnalyseCompositeGraphic(ByVal objLayer As ILayer)
        ' Skips null or hidden layers and graphics layers with no elements. Associated graphics
        ' are attached to their matching MVLayer with the ID "<layerID>txt<count>"; for example
        ' layer ID "3" with 2 graphics layers already gives "3txt2". Unassociated graphics are
        ' added straight to the project with an empty ID.
        If (objLayer IsNot Nothing) AndAlso (objLayer.Visible) Then
            Dim objGraphicLayer As IGraphicsLayer = CType(objLayer, IGraphicsLayer)
            If CType(objGraphicLayer, ILayer).Visible AndAlso HasGraphicsLayerElements(objGraphicLayer) Then
                ' Draws the layer before its reference scale and elements are read. It only draws
                ' on ArcGIS 9 and earlier, and only under the scale conditions checked in
                ' DrawUndisplayedLayer.
                DrawUndisplayedLayer(CType(objGraphicLayer, ILayer))
                Dim dblReferenceScaleRatio As Double = GetReferenceScaleFromGraphicsLayer(objGraphicLayer)
                Dim tlayer As ILayer = objGraphicLayer.AssociatedLayer
                If tlayer IsNot Nothing Then
                    Dim objSingleTargetLayer As MVLayer = Nothing
                    ' Searches the registered feature layers for the one whose ArcObjects layer is
                    ' the associated layer, and stops at the first match.
                    For Each Item As MVLayer In _objMVProject.Layers(LayerTypeEnum.LayerTypeFeature, True, True)
                        objSingleTargetLayer = FindSingleLayer(Item, tlayer)
                        If (objSingleTargetLayer IsNot Nothing) Then
                            Exit For
                        End If
                    Next
                    ' An associated layer that has no registered match, or whose name is blank,
                    ' produces nothing at all: the graphics are neither attached nor added to the
                    ' project.
                    If objSingleTargetLayer IsNot Nothing AndAlso Not (String.IsNullOrEmpty(tlayer.Name.Trim)) Then
                        Dim strID As String = String.Format("{0}txt{1}", objSingleTargetLayer.ID, objSingleTargetLayer.GraphicsLayerCount.ToString())
                        Dim objGraphicsLayer As New MVGraphicsLayer(objGraphicLayer, strID, objSingleTargetLayer)
                        objGraphicsLayer.ReferenceScaleRatio = dblReferenceScaleRatio
                        objGraphicsLayer.DoTile = objSingleTargetLayer.DoTile
                        objGraphicsLayer.IsLayerVisible = objSingleTargetLayer.IsLayerVisible
                        ' With valid map units and associated visibility, the scale range is
                        ' widened to cover the target layer's range. For example, graphics min
                        ' 50000 and max 0 against target min 25000 and max 1000 give min 25000 and
                        ' max 1000.
                        If (_objMVProject.HasValidMapUnits And objGraphicLayer.UseAssociatedLayerVisibility) Then
                            Dim lngMinScale As Long = objGraphicsLayer.MinimumScale
                            Dim lngMaxScale As Long = objGraphicsLayer.MaximumScale
                            lngMinScale = Math.Min(lngMinScale, objSingleTargetLayer.MinimumScale)
                            lngMaxScale = Math.Max(lngMaxScale, objSingleTargetLayer.MaximumScale)
                            objGraphicsLayer.MinimumScale = lngMinScale
                            objGraphicsLayer.MaximumScale = lngMaxScale
                        End If
                        objSingleTargetLayer.AddGraphicsLayer(objGraphicsLayer)
                    End If
                Else
                    Dim objGraphicsLayer As New MVGraphicsLayer(objGraphicLayer, String.Empty, Nothing)
                    objGraphicsLayer.ReferenceScaleRatio = dblReferenceScaleRatio
                    _objMVProject.AddLayer(objGraphicsLayer)
                End If
                ' One picture element in any graphics layer switches on picture resizing for the
                ' whole project. Nothing here turns it back off.
                If CheckForPictureElement(objGraphicLayer) Then _objMVProject.PictureResizeOnMouseOver = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the container with Reset and Next and stops at the first picture element. A layer that
    ''' is not a graphics container counts as having none.
    ''' </summary>
    Private Function CheckForPictureElement(ByVal objGraphicsLayer As IGraphicsLayer) As Boolean
        Dim objGraphicsContainer As IGraphicsContainer = TryCast(objGraphicsLayer, IGraphicsContainer)
        If (objGraphicsContainer Is Nothing) Then
            Return False
        Else
            objGraphicsContainer.Reset()
            Dim objElement As IElement = objGraphicsContainer.Next
            Do While (objElement IsNot Nothing)
                If (TypeOf (objElement) Is IPictureElement) Then
                    Return True
                End If
                objElement = objGraphicsContainer.Next
            Loop
        End If
        Return False
    End Function

    ''' <summary>
    ''' Falls back to the map's own full extent when the accumulated project extent has zero width
    ''' or height, or when reading it throws. For example, a single point layer gives XMin equal to
    ''' XMax, so width is 0 and the map extent is merged in.
    ''' </summary>
    Private Sub CheckFullextent(ByVal objFullExtent As IEnvelope)
        Try
            If (objFullExtent.Width = 0) Or (objFullExtent.Height = 0) Then
                _objMVProject.AddToFullextent(GetExtent(CType(_objMap, IActiveView).FullExtent))
                objFullExtent = _objMVProject.FullExtent
            End If
        Catch ex As Exception
            _objMVProject.AddToFullextent(GetExtent(CType(_objMap, IActiveView).FullExtent))
            objFullExtent = _objMVProject.FullExtent
        End Try
    End Sub

    ''' <summary>
    ''' Needs a non-empty full extent and a non-empty visible extent, and then at least one
    ''' top-level layer that is both valid and visible. The first such layer ends the search. Each
    ''' failure stores its own message for CreateProject.
    ''' </summary>
    Private Function CheckFrame() As Boolean
        Dim objFullExtent As IEnvelope = CType(_objMap, IActiveView).FullExtent
        If (objFullExtent Is Nothing OrElse (objFullExtent.IsEmpty)) Then
            _strValidationMessages = "No valid extent"
            Return False
        ElseIf CType(_objMap, IActiveView).Extent.IsEmpty Then
            _strValidationMessages = "No valid extent"
            Return False
        Else
            Dim objEnumLayers As IEnumLayer = _objMap.Layers(Nothing, False)
            objEnumLayers.Reset()
            Dim objLayer As ILayer = objEnumLayers.Next
            Do While (objLayer IsNot Nothing)
                If (objLayer.Valid And objLayer.Visible) Then
                    Return True
                Else
                    objLayer = objEnumLayers.Next
                End If
            Loop
            _strValidationMessages = "No valid/visible layers"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Matches by object identity (Is) between the MVLayer's ArcObjects layer and the associated
    ''' layer. For group layers it recurses into the sub-layers.
    ''' </summary>
    Private Function FindSingleLayer(ByVal objMVLayer As MVLayer, ByVal objAssociatedLayer As ILayer) As MVLayer
        Select Case objMVLayer.LayerType
            Case Is = LayerTypeEnum.LayerTypeGroup
                Dim singleLayer As MVLayer = Nothing
                For Each Item As MVLayer In CType(objMVLayer, MVGroupLayer).SubLayers
                    singleLayer = FindSingleLayer(Item, objAssociatedLayer)
                Next
                Return singleLayer
            Case Else
                If (objMVLayer.Layer Is objAssociatedLayer) Then
                    Return objMVLayer
                Else
                    Return Nothing
                End If
        End Select
    End Function

    ''' <summary>
    ''' Divides the graphics layer's reference scale by the current map scale; for example 50000 /
    ''' 25000 gives 2.0. When map units are unknown or either scale is 0, the project's
    ''' ReferenceScaleRatio is returned instead, which also avoids dividing by zero.
    ''' </summary>
    Private Function GetReferenceScaleFromGraphicsLayer(ByVal objGraphicsLayer As IGraphicsLayer) As Double
        Dim objGraphicsLayerScale As IGraphicsLayerScale = CType(objGraphicsLayer, IGraphicsLayerScale)
        Dim dblReferenceScaleRatio As Double = _objMVProject.ReferenceScaleRatio
        If (_objMap.MapUnits <> esriUnits.esriUnknownUnits) AndAlso (_objMap.MapScale <> 0) AndAlso (objGraphicsLayerScale.ReferenceScale <> 0) Then
            dblReferenceScaleRatio = objGraphicsLayerScale.ReferenceScale / _objMap.MapScale
        End If
        Return dblReferenceScaleRatio
    End Function

    ''' <summary>
    ''' Uses the same ratio rule as the graphics version, but reads the reference scale from the
    ''' annotation class extension. A class without an IAnnoClass extension keeps 0 and so falls
    ''' back to the project ratio.
    ''' </summary>
    Private Function GetReferenceScaleFromAnnotationLayer(ByVal objAnnotationLayer As ILayer) As Double
        Dim objExtension As Object = CType(objAnnotationLayer, IClass).Extension
        Dim dblAnnotationReferenceScale As Double = 0
        If (TypeOf objExtension Is IAnnoClass) Then
            dblAnnotationReferenceScale = CType(objExtension, IAnnoClass).ReferenceScale
        End If
        Dim dblReferenceScaleRatio As Double = _objMVProject.ReferenceScaleRatio
        If (_objMap.MapUnits <> esriUnits.esriUnknownUnits) AndAlso (_objMap.MapScale <> 0) AndAlso (dblAnnotationReferenceScale <> 0) Then
            dblReferenceScaleRatio = dblAnnotationReferenceScale / _objMap.MapScale
        End If
        Return dblReferenceScaleRatio
    End Function

    ''' <summary>
    ''' Only checks that a first element exists after Reset, so one element is enough. The
    ''' enumeration position is left advanced by one.
    ''' </summary>
    Private Function HasGraphicsLayerElements(ByVal objGraphicsLayer As IGraphicsLayer) As Boolean
        Dim objGraphicsContainer As IGraphicsContainer = CType(objGraphicsLayer, IGraphicsContainer)
        objGraphicsContainer.Reset()
        Return objGraphicsContainer.Next IsNot Nothing
    End Function

    ''' <summary>
    ''' On ArcGIS 9 and earlier with known map units, draws the geography phase to the screen
    ''' display when the map scale passes a set limit. For example, MinimumScale 10000 with map
    ''' scale 20000 draws, because 20000 &gt;= 10000. Later versions never draw here.
    ''' </summary>
    Private Sub DrawUndisplayedLayer(ByVal objLayer As ILayer)
        If (AOHelpers.GetArcGISVersion.Major <= 9) Then
            If (_objMap.MapUnits <> esriUnits.esriUnknownUnits) AndAlso (((objLayer.MaximumScale > 0) And (_objMap.MapScale <= objLayer.MaximumScale)) Or ((objLayer.MinimumScale > 0) And (_objMap.MapScale >= objLayer.MinimumScale))) Then
                Dim objTrackCancel As ITrackCancel = New CancelTrackerClass()
                Dim objDisplay As IDisplay = _objMVProject.ArcGisHook.ActiveView.ScreenDisplay
                objLayer.Draw(esriDrawPhase.esriDPGeography, objDisplay, objTrackCancel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Goes through every data graph in the document. Entries that are not IDataGraphT arrive as
    ''' Nothing and are ignored by AnalyseDataGraph.
    ''' </summary>
    Public Sub AnalyseDatagraphs(ByVal objMxDocument As IMxDocument)
        Dim objDataGraphCollection As IDataGraphCollection = CType(objMxDocument, IDataGraphCollection)
        For Index As Integer = 0 To objDataGraphCollection.DataGraphCount - 1
            Dim objDataGraphT As IDataGraphT = TryCast(objDataGraphCollection.DataGraph(Index), IDataGraphT)
            AnalyseDataGraph(objDataGraphT)
        Next

    End Sub

    ''' <summary>
    ''' Refreshes the graph, then examines only series index 0. The graph is marked valid only when
    ''' that series' table is the same object as a registered, valid and visible feature layer; the
    ''' graph is then attached to that layer. The graph enters the project only if it ends up
    ''' holding at least one series.
    ''' </summary>
    Private Sub AnalyseDataGraph(ByVal objDataGraphT As IDataGraphT)
        If (objDataGraphT IsNot Nothing) Then
            Dim objTrackCancel As ITrackCancel = New CancelTrackerClass
            objDataGraphT.Update(objTrackCancel)
            Dim objMVDataGraph As New MVGraph(objDataGraphT)
            For Index As Integer = 0 To 0 Step 1
                Dim objSeriesProperties As ISeriesProperties = objDataGraphT.SeriesProperties(Index)
                Dim objMVDataGraphSeries As New MVGraphSeries(objSeriesProperties)
                objMVDataGraphSeries.SetType(objSeriesProperties.Type)
                ' The series wrapper and its type are created before the support check, so an
                ' unsupported series is simply discarded.
                If Not IsDatagraphSupported(objSeriesProperties) Then Continue For
                Dim objTable As ITable = GetTableForGraph(objSeriesProperties)
                If (objTable Is Nothing) Then Continue For
                If TypeOf objTable Is IFeatureLayer Then
                    objMVDataGraph.Valid = False
                    For Each Item As MVLayer In _objMVProject.Layers(LayerTypeEnum.LayerTypeFeature, True, True)
                        If (Item.Layer.Valid And Item.Layer.Visible) AndAlso (objTable Is Item.Layer) Then
                            CType(Item, MVFeatureLayer).AddDatagraph(objMVDataGraph)
                            objMVDataGraph.LayerID = Item.ID
                            objMVDataGraph.DoLayerHilight = True
                            ' Selection mode is on only for a graph that uses the selected set
                            ' without highlighting it. For example, UseSelectedSet True with
                            ' HighlightSelection False gives True; any other combination gives
                            ' False.
                            If objDataGraphT.UseSelectedSet And Not objDataGraphT.HighlightSelection Then
                                objMVDataGraph.UseSelection = True
                            Else
                                objMVDataGraph.UseSelection = False
                            End If
                            objMVDataGraph.Valid = True
                        End If
                    Next
                End If
                ' The series is stored under its index as a string, so the single examined series
                ' gets the key "0".
                If (objMVDataGraph.Valid) Then objMVDataGraph.Add(objMVDataGraphSeries, CStr(Index))
            Next
            If (objMVDataGraph.Count > 0) Then
                _objMVProject.AddGraph(objMVDataGraph)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reading CLSID works as a probe. Any exception, including the one raised when SourceData was
    ''' not an ITable and objTable stayed Nothing, turns the result into Nothing.
    ''' </summary>
    Private Function GetTableForGraph(ByVal objSeriesProperties As ISeriesProperties) As ITable
        Dim objTable As ITable = Nothing
        If TypeOf objSeriesProperties.SourceData Is ITable Then
            objTable = CType(objSeriesProperties.SourceData, ITable)
        End If
        Try
            Dim struid As UID = objTable.CLSID
        Catch ex As Exception
            objTable = Nothing
        End Try
        Return objTable
    End Function

    ''' <summary>
    ''' Scatter-plot matrices are tested first, so they are rejected even if they also expose a
    ''' supported interface. Line, bar, point, area and pie series are accepted, and every other
    ''' series type is rejected.
    ''' </summary>
    Private Function IsDatagraphSupported(ByVal objSeriesProperties As ISeriesProperties) As Boolean
        If TypeOf objSeriesProperties Is IScatterPlotMatrixSeriesProperties Then
            Return False
        ElseIf TypeOf objSeriesProperties Is ILineSeriesProperties Then
            Return True
        ElseIf TypeOf objSeriesProperties Is IBarSeriesProperties Then
            Return True
        ElseIf TypeOf objSeriesProperties Is IPointSeriesProperties Then
            Return True
        ElseIf TypeOf objSeriesProperties Is IAreaSeriesProperties Then
            Return True
        ElseIf TypeOf objSeriesProperties Is IPieSeriesProperties Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns 1 only for a visible feature layer that is not a raster catalog layer and is the
    ''' same object as the table; otherwise it returns 0.
    ''' </summary>
    Private Function DatagraphTableIsFeatureLayer(ByVal objLayer As ILayer, ByVal objTable As ITable, ByVal objDataGraph As MVGraph, ByVal objDataGraphSeries As MVGraphSeries) As Byte
        Dim result As Byte = 0
        If (objLayer.Visible And TypeOf objLayer Is IFeatureLayer And Not TypeOf objLayer Is IGdbRasterCatalogLayer AndAlso (objTable Is objLayer)) Then
            result = 1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds layers to the background list, which are part of a layer group.
    ''' Subgroups are resolved
    ''' </summary>
    ''' <param name="objMVBaseLayer"></param>
    ''' <param name="strBaseMapID"></param>
    ''' <remarks></remarks>
    Private Sub AddToBackgroundList(ByVal objMVBaseLayer As MVLayer, ByVal strBaseMapID As String)
        ' A layer that is not a group goes straight into the project. For a group, only its
        ' members are added, in order, and nested groups are flattened recursively, so the group
        ' object itself is never added.
        Dim l As MVGroupLayer = TryCast(objMVBaseLayer, MVGroupLayer)
        If (l Is Nothing) Then
            _objMVProject.AddLayer(objMVBaseLayer)
            Return
        End If
        If (l.SubLayers.Count <> 0) Then
            For Each m As MVLayer In l.SubLayers
                If m.LayerType = LayerTypeEnum.LayerTypeGroup Then
                    AddToBackgroundList(DirectCast(m, MVGroupLayer), _objMVProject.BackgroundGroupID)
                Else
                    _objMVProject.AddLayer(m)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Walks the top-level map layers in map order. Visible layers get sequential IDs "0", "1", and
    ''' so on. Hidden layers get -(10 + map index); for example a hidden layer at index 2 becomes
    ''' "-12", so the two ranges never overlap. Every created layer, valid or not, is added to the
    ''' project.
    ''' </summary>
    Private Function AnalyseLayers() As Boolean
        Dim objMVLayer As MVLayer
        Dim objLayer As ILayer
        Dim lngZIndex As Integer = 0
        For Index As Integer = 0 To _objMap.LayerCount - 1 Step 1
            objLayer = _objMap.Layer(Index)
            objMVLayer = Nothing
            If objLayer.Visible Then
                objMVLayer = GetMVLayer(objLayer, lngZIndex.ToString)
                lngZIndex += 1
            Else
                objMVLayer = GetMVLayer(objLayer, ((10 + Index) * -1).ToString)
            End If
            ' MVLayer.CreateLayer can return Nothing for a layer it cannot wrap; such layers are
            ' left out entirely.
            If (objMVLayer Is Nothing) Then Continue For
            ' Only valid, visible layers are analysed and add to the project extent. A failed
            ' analysis marks the layer invalid, but it is still added below.
            If objMVLayer.Valid AndAlso objLayer.Visible Then
                If AnalyseLayer(objMVLayer) Then
                    objMVLayer.NeedsClipping = CheckIfLayerNeedsClipping(objMVLayer)
                    ' A layer that is clipped adds the spatial filter's envelope rather than its
                    ' own extent. Otherwise the layer's area of interest is used.
                    If (_objMVProject.SpatialFilter IsNot Nothing) And (objMVLayer.NeedsClipping) Then
                        'Fullextend change by clipping
                        _objMVProject.AddToFullextent(GetExtent(_objMVProject.SpatialFilter.Geometry.Envelope))
                    Else
                        _objMVProject.AddToFullextent(GetExtent(objLayer))
                    End If
                    If (objMVLayer.Legend IsNot Nothing) Then
                        ' The legend position is the map index, which counts hidden layers too.
                        ' Visible layers at indexes 0 and 2 therefore get positions 0 and 2.
                        objMVLayer.Legend.Position = Index
                    End If


                Else
                    objMVLayer.Valid = False
                End If
            End If
            ' Tile-server layers go through AddToBackgroundList, so a group of them is flattened
            ' into individual layers.
            If (TypeOf objMVLayer Is MVMapTileServer) Then
                AddToBackgroundList(objMVLayer, objMVLayer.ID)
            Else
                _objMVProject.AddLayer(objMVLayer)
            End If
        Next
        ' Runs once every layer has contributed, so a degenerate or unreadable total extent can
        ' still fall back to the map extent.
        CheckFullextent(_objMVProject.FullExtent)
        ' On ArcGIS 9 with a Web Mercator project, the base maps supplied by AOHelpers are added
        ' as background layers.
        If AOHelpers.GetArcGISVersion.Major = 9 Then
            If AOHelpers.IsWebMercator(_objMVProject) Then
                For Each bl As MVLayer In AOHelpers.GetBaseMapsForArcGIS9(False)
                    AddToBackgroundList(bl, "thBase")
                Next
            End If
        End If
        ' Graphics are analysed only now, because AnalyseCompositeGraphic looks up the feature
        ' layers registered in the loop above.
        AnalyseCompositeGraphics()
        If Not (_blnLayersHaveValidLegend) Then _objMVProject.LegendTemplate.IsActivated = False
        Return True
    End Function

    ''' <summary>
    ''' Check for needs clipping
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckIfLayerNeedsClipping(ByVal objMVLayer As MVLayer) As Boolean
        ' Never clips on ArcGIS 9 or without a project spatial filter. With a filter but no clip
        ' filter on the map, every layer is clipped. Otherwise only layers not found in the map's
        ' clip filter are clipped.
        If AOHelpers.GetArcGISVersion.Major = 9 Then Return False

        If _objMVProject.SpatialFilter Is Nothing Then Return False
        Dim clipFilter = CType(_objMap, IMapClipOptions).ClipFilter
        If clipFilter Is Nothing Then Return True
        Return Not clipFilter.Find(objMVLayer.Layer)
    End Function

    ''' <summary>
    ''' Calculates the extent of the given layer if visible and feasible.
    ''' </summary>
    ''' <param name="objLayer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetExtent(ByVal objLayer As ILayer) As Double()
        ' WMS, IMS and basemap layers, as well as hidden layers, return four NaN values instead of
        ' an extent. Every other layer returns its area of interest.
        Dim dblExtent() As Double = {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
        If Not (TypeOf objLayer Is IWMSLayer) And Not (TypeOf objLayer Is IWMSGroupLayer) And Not (TypeOf objLayer Is IWMSMapLayer) _
            And Not (TypeOf objLayer Is IIMSMapLayer) And Not (TypeOf objLayer Is IIMSSubLayer) _
            And Not (TypeOf objLayer Is IBasemapLayer) And Not (TypeOf objLayer Is IBasemapSubLayer) _
            And objLayer.Visible Then
            Return GetExtent(objLayer.AreaOfInterest)
        Else
            Return dblExtent
        End If
    End Function

    ''' <summary>
    ''' The array order is left, top, right, bottom: XMin, YMax, XMax, YMin. For example, an
    ''' envelope spanning X 10 to 30 and Y 5 to 25 gives {10, 25, 30, 5}. A null or empty envelope
    ''' gives four NaN values.
    ''' </summary>
    Private Function GetExtent(ByVal objEnvelope As IEnvelope) As Double()
        Dim dblExtent() As Double = {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
        If (objEnvelope IsNot Nothing) AndAlso Not (objEnvelope.IsEmpty) Then
            dblExtent(0) = objEnvelope.XMin
            dblExtent(1) = objEnvelope.YMax
            dblExtent(2) = objEnvelope.XMax
            dblExtent(3) = objEnvelope.YMin
        End If
        Return dblExtent
    End Function

    ''' <summary>
    ''' Calculates and returns the right mvlayer for the given (temporary) layer
    ''' </summary>
    ''' <param name="objLayer"></param>
    ''' <param name="strID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMVLayer(ByVal objLayer As ILayer, ByVal strID As String) As MVLayer
        ' Only a layer that CreateLayer already marked valid gets the type check. The result may
        ' be Nothing, and callers handle that case.
        Dim objMVLayer As MVLayer = MVLayer.CreateLayer(objLayer, strID)
        If (objMVLayer IsNot Nothing) Then
            If (objMVLayer.Valid) Then
                If Not IsLayerTypeValid(objMVLayer) Then objMVLayer.Valid = False
            End If
        End If
        Return objMVLayer
    End Function

    ''' <summary>
    ''' An invalid ArcObjects layer returns False with no message. Feature layers with no features
    ''' or no feature class return at once with their own message, before any unsupported-type
    ''' message is added. Unsupported-type names are built into the error "&lt;type&gt;: &lt;support
    ''' text&gt;". Tile-server wrappers skip the type list, but not the representation check.
    ''' </summary>
    Private Function IsLayerTypeValid(ByVal objMVLayer As MVLayer) As Boolean
        Dim objLayer As ILayer = objMVLayer.Layer
        Dim strUnsupportedLayer As String = String.Empty
        If objLayer.Valid Then
            If (Not TypeOf objMVLayer Is MVMapTileServer) Then
                If TypeOf objLayer Is IDimensionLayer Then
                    strUnsupportedLayer = "Dimension-Layer"
                ElseIf TypeOf objLayer Is ITinLayer Then
                    strUnsupportedLayer = "TIN-Layer"
                ElseIf TypeOf objLayer Is IIMSMapLayer Or TypeOf objLayer Is IIMSSubLayer Then
                    strUnsupportedLayer = "IMS-Layer"
                ElseIf TypeOf objLayer Is IImageServerLayer Then
                    strUnsupportedLayer = "ImageServer-Layer"
                ElseIf TypeOf objLayer Is IMosaicLayer Then
                    strUnsupportedLayer = "Mosaic-Layer"
                ElseIf TypeOf objLayer Is ITinLayer Then
                    strUnsupportedLayer = "TIN-Layer"
                ElseIf TypeOf objLayer Is IMapServerLayer Then
                    strUnsupportedLayer = "MapServer-Layer"
                ElseIf TypeOf objLayer Is IMapServerSublayer Then
                    strUnsupportedLayer = "MapServer-SubLayer"
                ElseIf TypeOf objLayer Is IRasterBasemapLayer Then
                    strUnsupportedLayer = "RasterBasemap-Layer"
                ElseIf TypeOf objLayer Is ITerrainLayer Then
                    strUnsupportedLayer = "Terrain-Layer"
                ElseIf TypeOf objLayer Is ITopologyLayer Then
                    strUnsupportedLayer = "Topology-Layer"
                End If
            End If
            Dim objGeoFeatureLayer As IGeoFeatureLayer = TryCast(objLayer, IGeoFeatureLayer)
            ' A representation renderer overrides any type name chosen above, and this also
            ' applies to tile-server wrappers.
            If objGeoFeatureLayer IsNot Nothing AndAlso TypeOf objGeoFeatureLayer.Renderer Is IRepresentationRenderer Then strUnsupportedLayer = "Representation-Layer"
            If (TypeOf objLayer Is IFeatureLayer And Not (TypeOf objLayer Is IImageServerLayer)) Then
                Dim objFeatureClass As IFeatureClass = CType(objLayer, IFeatureLayer).FeatureClass
                If Not (objFeatureClass Is Nothing) Then
                    ' FeatureCount(Nothing) counts every feature in the class, so a feature class
                    ' with no features is rejected even when the layer itself is valid.
                    If (objFeatureClass.FeatureCount(Nothing) = 0) Then
                        objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_NoFeatures})
                        Return False
                    End If
                Else
                    objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_NotValid})
                    Return False
                End If
            End If
        Else
            Return False
        End If
        If Not (String.IsNullOrEmpty(strUnsupportedLayer)) Then
            objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("{0}: {1}", strUnsupportedLayer, My.Resources.Strings.MVLayer_SupportText)})
            Return False
        End If
        Return True
    End Function

    Private Function AddLegendToMVLayer(ByVal objMVLayer As MVLayer) As MVLegend
        ' Every call creates a new legend and replaces the layer's existing one. The template's
        ' handling is copied before PreInitialize runs, and the highlight color after it.
        Dim objMVLegend As New MVLegend(objMVLayer)
        objMVLegend.Handling = _objMVProject.LegendTemplate.Handling
        objMVLegend.PreInitialize()
        objMVLegend.HighlightColor = _objMVProject.MainTemplate.HighlightColor
        objMVLayer.Legend = objMVLegend
        Return objMVLegend
    End Function

    ''' <summary>
    ''' Calculates the content for the given layer
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AnalyseLayer(ByVal objMVLayer As MVLayer) As Boolean
        ' Groups analyse their sub-layers first, which may mark the group invalid and end the
        ' analysis here. Feature layers go through shape, scaling, legend and renderer checks.
        ' Annotation, raster, raster-catalog, WMS and WMTS layers only get a legend. Some feature
        ' failures return False without setting Valid, so callers set Valid themselves.
        If objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            AnalyseGroupLayer(objMVLayer)
        End If
        If Not objMVLayer.Valid Then Return False
        ' Every analysed layer starts with the project's ratio. Annotation sub-layers have it
        ' replaced later in AnalyseGroupLayer.
        objMVLayer.ReferenceScaleRatio = _objMVProject.ReferenceScaleRatio

        Dim objFeatureLayer As IFeatureLayer2
        Dim objMVFeatureLayer As MVFeatureLayer
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature) Then
            objMVFeatureLayer = CType(objMVLayer, MVFeatureLayer)
            objFeatureLayer = CType(objMVLayer.Layer, IFeatureLayer2)
            If (objFeatureLayer.FeatureClass Is Nothing) Then
                objMVFeatureLayer.Valid = False
                Return False
            Else
                objMVFeatureLayer.GeoSimplificationValue = _objMVProject.GetDefaultGeoSimplificationValue
                ' Polygons and polylines can be simplified, and only polylines can be used for the
                ' gazetteer. Any shape other than polygon, polyline, point or multipoint is
                ' rejected with an error.
                Select Case objFeatureLayer.ShapeType
                    Case esriGeometryType.esriGeometryPolygon
                        objMVFeatureLayer.CanGeoSimplify = True
                    Case esriGeometryType.esriGeometryPolyline
                        objMVFeatureLayer.CanGeoSimplify = True
                        objMVFeatureLayer.CanGazetteer = True
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                        objMVFeatureLayer.CanGeoSimplify = False
                    Case Else
                        objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_WrongShapeType})
                        Return False
                End Select
                objMVFeatureLayer.CanScaleSymbol = True
                ' With a map reference scale, DoScaleSymbol is the opposite of the layer's
                ' ScaleSymbols; for example ScaleSymbols True gives False. Without a reference
                ' scale, polygons, points and multipoints scale and lines do not.
                If (_objMap.ReferenceScale <> 0) Then
                    objMVFeatureLayer.DoScaleSymbol = Not objFeatureLayer.ScaleSymbols
                Else
                    If (objMVFeatureLayer.ShapeType = esriGeometryType.esriGeometryPolygon) Or (objMVFeatureLayer.ShapeType = esriGeometryType.esriGeometryPoint) Or (objMVFeatureLayer.ShapeType = esriGeometryType.esriGeometryMultipoint) Then
                        objMVFeatureLayer.DoScaleSymbol = True
                    Else
                        objMVFeatureLayer.DoScaleSymbol = False
                    End If
                End If
                ' A symbol that fails inside AnalyseLegend invalidates the whole layer, before any
                ' renderer analysis runs.
                If Not AnalyseLegend(objMVFeatureLayer) Then
                    objMVFeatureLayer.Valid = False
                    Return False
                End If
                If (TypeOf objFeatureLayer Is IGeoFeatureLayer) Then
                    If Not AnalyseRenderingForGeoFeatures(objMVFeatureLayer) Then
                        objMVFeatureLayer.Valid = False
                        Return False
                    End If
                    ' Popups, relates and labels are analysed only for geo feature layers whose
                    ' renderer passed its checks.
                    SetLayerThings(objMVFeatureLayer)
                End If
            End If
        End If

        ' For annotation and raster-catalog layers the legend result is ignored. These layers stay
        ' valid even if the legend build fails.
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeAnnotation) Then
            AnalyseLegend(objMVLayer)
        End If
        If ((objMVLayer.LayerType = LayerTypeEnum.LayerTypeRasterCatalog)) Then
            AnalyseLegend(objMVLayer)
        End If
        ' The optimized-raster flag is raised for a raster whose legend passes and whose
        ' OptimizeQualityRendering is off. These single-line If statements only ever set project
        ' flags to True.
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeRaster) Then If (AnalyseLegend(objMVLayer)) AndAlso Not (CType(objMVLayer, MVRasterLayer).OptimizeQualityRendering) Then _objMVProject.HasOptimizedRasters = True
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMS) Then If AnalyseLegend(objMVLayer) Then _objMVProject.HasWmsLayers = True
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMTS) Then If AnalyseLegend(objMVLayer) Then _objMVProject.HasWmtsLayers = True
        Return objMVLayer.Valid
    End Function

    ''' <summary>
    ''' Calculates the content for the given group layer
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <remarks></remarks>
    Private Sub AnalyseGroupLayer(ByVal objMVLayer As MVLayer)
        AnalyseLegend(objMVLayer)
        Dim blnSubLayersHasValidContent As Boolean = False
        Dim lstMessages As New List(Of ValidationMessage)
        If (TypeOf objMVLayer.Layer Is IAnnotationLayer) Then
            Dim strSubLayerID As String = String.Concat(objMVLayer.ID.Replace("th", String.Empty), "-Base")
            Dim objSubLayer As MVLayer = New MVAnnotationLayer(objMVLayer.Layer, strSubLayerID, True)
            If (objSubLayer.Valid) Then
                blnSubLayersHasValidContent = True
                CType(objMVLayer, MVGroupLayer).AddSubLayer(objSubLayer)
            End If
        End If
        Dim objComposite As ICompositeLayer = CType(objMVLayer.Layer, ICompositeLayer)
        Dim lngSubLayerCounter As Integer = 0
        For indexSubLayer As Integer = 0 To objComposite.Count - 1 Step 1
            Dim objSubLayer As ILayer = objComposite.Layer(indexSubLayer)
            Dim objSubMVLayer As MVLayer = Nothing
            If (objSubLayer.Visible) And objMVLayer.HasID Then
                Dim strSubMVLayerID As String = String.Concat(objMVLayer.ID.Replace("th", String.Empty), "-", lngSubLayerCounter.ToString)
                objSubMVLayer = GetMVLayer(objSubLayer, strSubMVLayerID)
                lngSubLayerCounter += 1
            Else
                objSubMVLayer = GetMVLayer(objSubLayer, String.Empty)
            End If
            ' Invalid tile-server sub-layers are dropped before the visibility check, so they are
            ' neither analysed nor added.
            If objSubMVLayer.Valid = False AndAlso (TypeOf objSubMVLayer Is MVMapTileServer) Then Continue For
            If ((objSubLayer.Visible)) Then
                If Not AnalyseLayer(objSubMVLayer) Then
                    objSubMVLayer.Valid = False
                End If
                If (objSubMVLayer.Valid) Then
                    blnSubLayersHasValidContent = True
                Else
                    ' Holds a reference to the messages of the most recent invalid child. Only
                    ' that child's messages are copied to the group if no child turns out valid.
                    lstMessages = objSubMVLayer.ValidationMessages
                End If
                ' Overrides the project ratio that AnalyseLayer assigned, using the annotation
                ' class's own reference scale.
                If (TypeOf objMVLayer.Layer Is IAnnotationLayer) Then objSubMVLayer.ReferenceScaleRatio = GetReferenceScaleFromAnnotationLayer(objMVLayer.Layer)
                CType(objMVLayer, MVGroupLayer).AddSubLayer(objSubMVLayer)
            End If
        Next
        ' A group with no valid child is marked invalid. It carries either the last failing
        ' child's messages or, when there were none, the empty-catalog error.
        If Not blnSubLayersHasValidContent Then
            objMVLayer.Valid = False
            If (lstMessages.Count = 0) Then
                objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_CatalogEmpty})
            Else
                For Each objMessage As ValidationMessage In lstMessages
                    objMVLayer.ValidationMessages.Add(objMessage)
                Next
            End If
        Else
            If (objMVLayer.Legend IsNot Nothing) Then objMVLayer.Legend.CanExpanded = True
        End If
    End Sub


    Private Function AnalyseLegend(ByVal objMVLayer As MVLayer) As Boolean
        ' Always builds a legend. Only feature and raster layers fill in headings and entries from
        ' ILegendInfo. Each class symbol, except representation classes, is checked first, and the
        ' first failing symbol removes the legend and returns False. Other layer types return True
        ' with a bare legend.
        Dim objMVLegend As MVLegend = AddLegendToMVLayer(objMVLayer)
        If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature) Or (objMVLayer.LayerType = LayerTypeEnum.LayerTypeRaster) Then
            Dim objLegendInfo As ILegendInfo = CType(objMVLayer.Layer, ILegendInfo)
            If (objLegendInfo IsNot Nothing) Then
                For Index As Integer = 0 To objLegendInfo.LegendGroupCount - 1
                    Dim objLegendGroup As ILegendGroup = objLegendInfo.LegendGroup(Index)
                    objMVLegend.CreateHeading(objLegendGroup)
                    For classIndex As Integer = 0 To objLegendGroup.ClassCount - 1
                        Dim objLegendClass As ILegendClass = objLegendGroup.Class(classIndex)
                        If Not (TypeOf objLegendClass Is IRepresentationLegendClass) Then
                            If Not AnalyseSymbol(objMVLayer, objLegendClass.Symbol) Then
                                objMVLayer.Legend = Nothing
                                Return False
                            End If
                        End If
                        ' The entry is created only after its symbol passes, so a failure leaves
                        ' earlier entries in a legend object that has already been detached from
                        ' the layer.
                        objMVLegend.CreateLegendEntry(objLegendClass)
                    Next
                Next
            End If
        End If
        If (objMVLegend.IsVisibleInMainLegend) Then _blnLayersHaveValidLegend = True
        Return True
    End Function

    ''' <summary> 
    ''' Sets symbol visibility exclusion if needed for this  feature layer
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <param name="objFeatureRenderer"></param>
    ''' <remarks></remarks>
    Private Sub SetDataExclusion(ByVal objMVLayer As MVFeatureLayer, ByVal objFeatureRenderer As IFeatureRenderer)
        ' A class-breaks variation renderer inside a bivariate renderer supplies the exclusion
        ' settings. A renderer that is itself an IDataExclusion is tested second, so it wins when
        ' both apply.
        Dim objDataExclusion As IDataExclusion = Nothing
        If (TypeOf objFeatureRenderer Is IBivariateRenderer) Then
            Dim objBiVariateRenderer As IBivariateRenderer = CType(objFeatureRenderer, IBivariateRenderer)
            If (TypeOf objBiVariateRenderer.VariationRenderer Is IClassBreaksRenderer) Then
                Dim objClassBreaksRenderer As IClassBreaksRenderer = CType(objBiVariateRenderer.VariationRenderer, IClassBreaksRenderer)
                If (TypeOf objClassBreaksRenderer Is IDataExclusion) Then
                    objDataExclusion = CType(objClassBreaksRenderer, IDataExclusion)
                End If
            End If
        End If
        If (TypeOf objFeatureRenderer Is IDataExclusion) Then
            objDataExclusion = CType(objFeatureRenderer, IDataExclusion)
        End If
        If (objDataExclusion IsNot Nothing) Then objMVLayer.MakeExclusionSettings(objDataExclusion)
    End Sub

    Private Function AnalyseRenderingForGeoFeatures(ByVal objMVFeatureLayer As MVFeatureLayer) As Boolean
        ' Dispatches on the renderer type. Proportional symbols with unknown units and log
        ' normalization, and dot-density renderers, are rejected. Several renderers add an extra
        ' graphics layer for polygons as points or element charts. Unique-value and class-breaks
        ' renderers set the legend field and the symbol style. Any renderer type not listed passes
        ' unchanged.
        Dim objGeoFeatureLayer As IGeoFeatureLayer = CType(CType(objMVFeatureLayer.Layer, IFeatureLayer), IGeoFeatureLayer)
        Dim objFeatureRenderer As IFeatureRenderer = objGeoFeatureLayer.Renderer
        Dim objFeatureClass As IFeatureClass = objGeoFeatureLayer.FeatureClass
        SetDataExclusion(objMVFeatureLayer, objFeatureRenderer)

        If (TypeOf objFeatureRenderer Is IProportionalSymbolRenderer) Then
            Dim objProportionalSymbolRenderer As IProportionalSymbolRenderer = CType(objFeatureRenderer, IProportionalSymbolRenderer)
            Dim objDataNormalization As IDataNormalization = CType(objProportionalSymbolRenderer, IDataNormalization)
            If (objProportionalSymbolRenderer.ValueUnit = esriUnits.esriUnknownUnits) And (objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByLog) Then

                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("ProportionalSymbolRenderer : esriUnknownUnits : esriNormalizeByLog {0}", My.Resources.Strings.MVLayer_SupportText)})
                Return False
            End If
            objMVFeatureLayer.CreateGraphicLayer(LayerTypeEnum.LayerTypePolygonPoint)

        ElseIf (TypeOf objFeatureRenderer Is IBivariateRenderer) Then
            If (objMVFeatureLayer.ShapeType = esriGeometryType.esriGeometryPolygon) Then
                Dim objBiVariateRenderer As IBivariateRenderer = CType(objFeatureRenderer, IBivariateRenderer)
                ' Only a polygon layer whose variation renderer is class-breaks, with a marker
                ' symbol at break 0, gets the extra polygon-point layer. Other bivariate setups
                ' pass with no changes.
                If (TypeOf objBiVariateRenderer.VariationRenderer Is IClassBreaksRenderer) AndAlso (TypeOf CType(objBiVariateRenderer.VariationRenderer, IClassBreaksRenderer).Symbol(0) Is IMarkerSymbol) Then
                    objMVFeatureLayer.CreateGraphicLayer(LayerTypeEnum.LayerTypePolygonPoint)
                End If
            End If
        ElseIf (TypeOf objFeatureRenderer Is IChartRenderer) Then
            objMVFeatureLayer.CreateGraphicLayer(LayerTypeEnum.LayerTypeElementChart)
            _objMVProject.HasTooltips = True
        ElseIf (TypeOf objFeatureRenderer Is IUniqueValueRenderer) Then
            Dim objUniqueValueRenderer As IUniqueValueRenderer = CType(objFeatureRenderer, IUniqueValueRenderer)
            ' Only the first field of the unique-value renderer becomes the legend field.
            objMVFeatureLayer.LegendFieldIndex = CType(objMVFeatureLayer.Layer, ILayerFields).FindField(objUniqueValueRenderer.Field(0))
            objMVFeatureLayer.SymbolStyle = MVLayer.SymbolStyles.SymbolStyleColor
            For Index As Integer = 0 To objUniqueValueRenderer.ValueCount - 1
                Dim strValue As String = objUniqueValueRenderer.Value(Index)
                Dim objSymbol As ISymbol = objUniqueValueRenderer.Symbol(strValue)
                If (objSymbol Is Nothing) Then
                    Try
                        strValue = objUniqueValueRenderer.ReferenceValue(strValue)
                        objSymbol = objUniqueValueRenderer.Symbol(strValue)
                    Catch ex As Exception
                    End Try
                End If
            Next
        ElseIf (TypeOf objFeatureRenderer Is IClassBreaksRenderer) Then
            Dim objClassBreaksRenderer As IClassBreaksRenderer = CType(objFeatureRenderer, IClassBreaksRenderer)
            ' The colors and sizes of all breaks are compared against break 0, not against the
            ' previous break, to decide whether classes differ by color, by size, or both.
            objMVFeatureLayer.LegendFieldIndex = CType(objMVFeatureLayer.Layer, ILayerFields).FindField(objClassBreaksRenderer.Field)
            Dim objSymbol As ISymbol = CType(objClassBreaksRenderer.BackgroundSymbol, ISymbol)
            Dim blnSymbolColorIsdifferent As Boolean = False
            Dim blnSymbolSizeIsdifferent As Boolean = False

            Dim strColor As String = String.Empty
            Dim strKnownSymbolColor As String = String.Empty

            Dim dblKnownSymbolSize As Double = Double.NaN

            For cbIndex As Integer = 0 To objClassBreaksRenderer.BreakCount - 1 Step 1
                objSymbol = objClassBreaksRenderer.Symbol(cbIndex)
                strColor = ConvertHelpers.GetRGBStringFromColor(objSymbol)
                If (cbIndex = 0) Then
                    strKnownSymbolColor = strColor
                Else
                    'Different color
                    If Not strColor = strKnownSymbolColor And Not blnSymbolColorIsdifferent Then blnSymbolColorIsdifferent = True
                End If

                Dim dblCurrentSymbolSize As Double

                dblCurrentSymbolSize = GetSymbolsize(objSymbol)
                If (cbIndex = 0) Then
                    dblKnownSymbolSize = dblCurrentSymbolSize
                Else
                    'Different size
                    If (Not Double.IsNaN(dblCurrentSymbolSize) Or Not Double.IsNaN(dblKnownSymbolSize)) AndAlso (dblCurrentSymbolSize <> dblKnownSymbolSize) And Not blnSymbolSizeIsdifferent Then blnSymbolSizeIsdifferent = True
                End If
            Next

            'Create extra Graphics Layer 
            If (objFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon) AndAlso ((blnSymbolSizeIsdifferent And Not blnSymbolColorIsdifferent)) Then
                objMVFeatureLayer.CreateGraphicLayer(LayerTypeEnum.LayerTypePolygonPoint)
            End If
            If (objFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon) AndAlso ((blnSymbolColorIsdifferent) AndAlso Not (blnSymbolSizeIsdifferent)) Then
                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = My.Resources.Strings.MVLayer_DoDissolve})
            End If
            ' Lines and points get color style when only colors differ, and size style when only
            ' sizes differ. When both or neither differ, the style is left unchanged. Multipoint
            ' layers are not handled here. Polygons always get color style.
            If (objFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline) Or (objFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint) Then
                If (Not blnSymbolSizeIsdifferent And blnSymbolColorIsdifferent) Then
                    objMVFeatureLayer.SymbolStyle = MVLayer.SymbolStyles.SymbolStyleColor
                ElseIf (Not blnSymbolColorIsdifferent And blnSymbolSizeIsdifferent) Then
                    objMVFeatureLayer.SymbolStyle = MVLayer.SymbolStyles.SymbolStyleSize
                End If
            ElseIf (objFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon) Then
                objMVFeatureLayer.SymbolStyle = MVLayer.SymbolStyles.SymbolStyleColor
            End If
        ElseIf (TypeOf objFeatureRenderer Is ISimpleRenderer) Then
            ' A simple renderer disables cluster typing. Character and picture markers switch it
            ' back on later in AnalyseSymbol.
            objMVFeatureLayer.PointClusterSettings.CanTypeCluster = False
        ElseIf (TypeOf objFeatureRenderer Is IDotDensityRenderer) Then
            objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("DotDensityRenderer {0}", My.Resources.Strings.MVLayer_SupportText)})
            Return False
        End If
        Return True
    End Function

    ''' <summary> 
    ''' Analyse and init PointCluster ect for FeatureLayer
    ''' </summary>
    ''' <param name="objMVFeatureLayer"></param>
    ''' <remarks></remarks>
    Private Sub SetLayerThings(ByVal objMVFeatureLayer As MVFeatureLayer)
        ' Sets popup and tooltip options, then collects relationship classes keyed by dataset
        ' name. Relates defined on the layer are read with False and relationships where the
        ' feature class is the origin are read with True. A name that is already in the dictionary
        ' makes Dictionary.Add throw. Labels are analysed last, and only when the layer displays
        ' annotation.
        Dim objFeatureLayer As IFeatureLayer = CType(objMVFeatureLayer.Layer, IFeatureLayer)
        Dim objGeoFeatureLayer As IGeoFeatureLayer = CType(objFeatureLayer, IGeoFeatureLayer)

        Dim objPopupInfo As IHTMLPopupInfo = CType(objFeatureLayer, IHTMLPopupInfo)
        If (objPopupInfo.HTMLPopupEnabled) And (objPopupInfo.HTMLPresentationStyle = esriHTMLPopupStyle.esriHTMLPopupTable) Then
            ' Only table-style HTML popups that are switched on copy the hide-field-name option.
            objMVFeatureLayer.IdentifySettings.HideFieldNameColumn = objPopupInfo.HTMLHideFieldNameColumn
        End If

        ' Once any layer has raised HasTooltips, it stays on for the rest of the run.
        If Not (_objMVProject.HasTooltips) Then _objMVProject.HasTooltips = objMVFeatureLayer.HasMaptips

        'Relates und Joins
        Dim lstRelate As New Dictionary(Of String, MVRelationship)
        Dim objRelClass As IRelationshipClass = Nothing
        Dim objRelClassEnum As IEnumRelationshipClass = CType(objFeatureLayer, IRelationshipClassCollection).RelationshipClasses
        Dim objMVRelationship As MVRelationship = Nothing
        If (objRelClassEnum IsNot Nothing) Then
            objRelClass = objRelClassEnum.Next
            Do While (objRelClass IsNot Nothing)
                If Not (TypeOf objRelClass.DestinationClass Is IAnnotationLayer) Then
                    objMVRelationship = New MVRelationship(_objMVProject, objFeatureLayer, objRelClass, False)
                    If objMVRelationship.IsValid Then lstRelate.Add(CType(objRelClass, IDataset).Name, objMVRelationship)
                    objRelClass = objRelClassEnum.Next
                End If
            Loop
        End If
        objRelClassEnum = objFeatureLayer.FeatureClass.RelationshipClasses(esriRelRole.esriRelRoleOrigin)
        If (objRelClassEnum IsNot Nothing) Then
            objRelClass = objRelClassEnum.Next
            Do While (objRelClass IsNot Nothing)
                If Not (TypeOf objRelClass.DestinationClass Is IAnnotationLayer) Then
                    objMVRelationship = New MVRelationship(_objMVProject, objFeatureLayer, objRelClass, True)
                    If objMVRelationship.IsValid Then lstRelate.Add(CType(objRelClass, IDataset).Name, objMVRelationship)
                    objRelClass = objRelClassEnum.Next
                End If
            Loop
        End If
        ' TableRelates is assigned only when at least one valid relationship was found, so the
        ' layer's earlier value is otherwise kept.
        If (lstRelate.Count > 0) Then objMVFeatureLayer.TableRelates = lstRelate

        If (objGeoFeatureLayer.DisplayAnnotation) Then AnalyseLabels(objMVFeatureLayer)
    End Sub


    ''' <summary> 
    ''' Analyse and init Labels ect for FeatureLayer
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <remarks></remarks>
    Private Sub AnalyseLabels(ByVal objMVLayer As MVFeatureLayer)
        ' A Maplex annotation engine is swapped for a standard AnnotateMapClass while label
        ' properties are read. The Finally block puts the original engine back even when an
        ' exception escapes. Each displayed label class becomes a label graphics layer whose text
        ' level counts only displayed classes: with classes 0 hidden, 1 shown and 2 shown, the
        ' levels are 0 and 1.
        Dim objMaplexAnnotateMap As IAnnotateMap = Nothing
        Try
            Dim objGeoFeatureLayer As IGeoFeatureLayer = CType(objMVLayer.Layer, IGeoFeatureLayer)
            If TypeOf _objMap.AnnotationEngine Is IMaplexAnnotateMap Then
                objMaplexAnnotateMap = _objMap.AnnotationEngine
                Dim objAnnotationEngine As IAnnotateMap = New AnnotateMapClass
                _objMap.AnnotationEngine = objAnnotationEngine
            End If
            Dim objAnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection = objGeoFeatureLayer.AnnotationProperties
            Dim objAnnotateLayerPropertiesMap As IAnnotateLayerProperties = Nothing
            Dim lstElementCollection As IElementCollection = Nothing
            Dim objView As IActiveView = CType(_objMap, IActiveView)
            Dim lngLabelLayerIndex As Integer = -1
            For Index As Integer = 0 To objAnnotateLayerPropertiesCollection.Count - 1
                Dim elementFeature As IElementCollection = Nothing
                ' QueryItem fills the properties and both element collections through its ByRef
                ' parameters. Only the properties object is used afterwards.
                objAnnotateLayerPropertiesCollection.QueryItem(Index, objAnnotateLayerPropertiesMap, lstElementCollection, elementFeature)
                If (objAnnotateLayerPropertiesMap IsNot Nothing) AndAlso (objAnnotateLayerPropertiesMap.DisplayAnnotation) Then
                    lngLabelLayerIndex += 1
                    ' The ID suffix is the graphics-layer count read before this layer is added,
                    ' in the same "<layerID>txt<count>" form that AnalyseCompositeGraphic uses.
                    Dim strID As String = String.Format("{0}txt{1}", objMVLayer.ID, objMVLayer.GraphicsLayerCount)
                    Dim objGraphicsLayer As New MVGraphicsLayer(objMVLayer, LayerTypeEnum.LayerTypeLabel, strID)
                    objGraphicsLayer.useTextLevel = lngLabelLayerIndex
                    If _objMVProject.HasValidMapUnits Then
                        'Set label scale
                        objGraphicsLayer.SetDisplayRangeForLableCollection(objAnnotateLayerPropertiesMap)
                    End If
                    objMVLayer.AddGraphicsLayer(objGraphicsLayer)
                End If
            Next
            ' The label warning is added after the loop whenever no exception occurs, even when no
            ' label class was displayed.
            objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = String.Format("{0}", My.Resources.Strings.MVLayer_Label)})
        Catch ex As Exception
            Throw ex
        Finally
            If (objMaplexAnnotateMap IsNot Nothing) Then
                _objMap.AnnotationEngine = objMaplexAnnotateMap
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Both flags start False. A multi-layer symbol with exactly one layer is judged by that layer,
    ''' while one with several layers leaves both flags False. Simple fill, simple line,
    ''' cartographic line, simple marker and character marker symbols end with both flags True;
    ''' every other symbol leaves both False.
    ''' </summary>
    Private Sub AnalyseShareGeomSymbol(ByVal objSymbol As ISymbol, ByRef blnComboboxAllowed As Boolean, ByRef blnSliderAllowed As Boolean)
        'If an Multi-Level Symbol has ONLY ONE Layer try to share Polygon-Symbol-Geometry
        blnComboboxAllowed = False
        blnSliderAllowed = False
        If (TypeOf objSymbol Is IMultiLayerFillSymbol) Then
            Dim objMultiLayerFillSymbol As IMultiLayerFillSymbol = CType(objSymbol, IMultiLayerFillSymbol)
            If (objMultiLayerFillSymbol.LayerCount = 1) Then
                AnalyseShareGeomSymbol(CType(objMultiLayerFillSymbol.Layer(0), ISymbol), blnComboboxAllowed, blnSliderAllowed)
                Exit Sub
            End If
        ElseIf (TypeOf objSymbol Is IMultiLayerLineSymbol) Then
            Dim objMultiLayerFillSymbol As IMultiLayerLineSymbol = CType(objSymbol, IMultiLayerLineSymbol)
            If (objMultiLayerFillSymbol.LayerCount = 1) Then
                AnalyseShareGeomSymbol(CType(objMultiLayerFillSymbol.Layer(0), ISymbol), blnComboboxAllowed, blnSliderAllowed)
                Exit Sub
            End If
        ElseIf (TypeOf objSymbol Is IMultiLayerMarkerSymbol) Then
            Dim objMultiLayerFillSymbol As IMultiLayerMarkerSymbol = CType(objSymbol, IMultiLayerMarkerSymbol)
            If (objMultiLayerFillSymbol.LayerCount = 1) Then
                AnalyseShareGeomSymbol(CType(objMultiLayerFillSymbol.Layer(0), ISymbol), blnComboboxAllowed, blnSliderAllowed)
                Exit Sub
            End If
        Else
            If (TypeOf objSymbol Is ISimpleFillSymbol) Or (TypeOf objSymbol Is ISimpleLineSymbol) Or (TypeOf objSymbol Is ICartographicLineSymbol) Or (TypeOf objSymbol Is ISimpleMarkerSymbol) Then
                blnComboboxAllowed = True
            ElseIf (TypeOf objSymbol Is ICharacterMarkerSymbol) Then
                blnComboboxAllowed = True
            Else
                Exit Sub
            End If
            blnComboboxAllowed = True
            blnSliderAllowed = True
        End If
    End Sub

    Private Function AnalyseFillSymbol(ByVal objMVLayer As MVLayer, ByVal objSymbol As ISymbol, ByVal blnDissolve As Boolean) As Boolean?
        ' Returns a three-state result: Nothing for symbols that are not fills, True for supported
        ' fills, and False for rejected gradient styles or a failing child. Marker fills return
        ' True but still record an error. For feature layers with dissolve requested, dissolve
        ' stays on only when the outline has width 0, a null color or transparency 0; an opaque
        ' outline of width 1 turns it off.
        Dim returnValue As Boolean? = Nothing
        Dim objMVFeatureLayer As MVFeatureLayer = TryCast(objMVLayer, MVFeatureLayer)
        If (objMVFeatureLayer IsNot Nothing) And blnDissolve Then
            Dim objFillSymbol As IFillSymbol = TryCast(objSymbol, IFillSymbol)
            If (objFillSymbol IsNot Nothing) AndAlso (objFillSymbol.Outline IsNot Nothing) Then
                If (objFillSymbol.Outline.Width = 0) Or (objFillSymbol.Outline.Color.NullColor) Or (objFillSymbol.Outline.Color.Transparency = 0) Then
                    blnDissolve = True
                Else
                    blnDissolve = False
                End If
            Else
                blnDissolve = False
            End If
        End If
        If (TypeOf objSymbol Is IMultiLayerFillSymbol) Then
            returnValue = True
            Dim objMultiLayerFillSymbol As IMultiLayerFillSymbol = CType(objSymbol, IMultiLayerFillSymbol)
            For Index As Integer = 0 To objMultiLayerFillSymbol.LayerCount - 1 Step 1
                ' A child that is not a fill returns Nothing, and Not Nothing is still Nothing,
                ' which If treats as False. Such a child does not fail the parent.
                If Not (AnalyseFillSymbol(objMVLayer, CType(objMultiLayerFillSymbol.Layer(Index), ISymbol), blnDissolve)) Then
                    Return False
                End If
            Next
        ElseIf (TypeOf objSymbol Is ISimpleFillSymbol) Then
            returnValue = True
        ElseIf (TypeOf objSymbol Is ILineFillSymbol) Then
            returnValue = True
        ElseIf (TypeOf objSymbol Is IGradientFillSymbol) Then
            returnValue = True
            Dim objGradientFillSymbol As IGradientFillSymbol = CType(objSymbol, IGradientFillSymbol)
            If (objGradientFillSymbol.Style = esriGradientFillStyle.esriGFSBuffered) Or (objGradientFillSymbol.Style = esriGradientFillStyle.esriGFSRectangular) Then
                objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("GradientFillSymbol (Rectangular, Buffered) {0}", My.Resources.Strings.MVLayer_SupportText)})
                Return False
            End If
        ElseIf (TypeOf objSymbol Is IPictureFillSymbol) Then
            returnValue = True
        ElseIf (TypeOf objSymbol Is IMarkerFillSymbol) Then
            returnValue = True
            objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_MixedSymbol})
        End If
        ' Child calls write DoDissolve first. The outer call writes after its loop, so its value
        ' is the one kept, unless a child failed and the method returned early.
        If (objMVFeatureLayer IsNot Nothing) Then
            objMVFeatureLayer.DoDissolve = blnDissolve
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Private method to analyse a symbol
    ''' Test for children inside MultiLayer Symbols
    ''' </summary>
    ''' <param name="objMVLayer"></param>
    ''' <param name="objSymbol"></param>
    ''' <returns></returns> 
    ''' <remarks></remarks>
    Private Function AnalyseSymbol(ByVal objMVLayer As MVLayer, ByVal objSymbol As ISymbol) As Boolean
        ' Fill symbols are handled by AnalyseFillSymbol. For raster layers every symbol is
        ' accepted, with an error added only when a fill was rejected. Non-fill symbols on feature
        ' layers are checked by type, and multi-layer line and marker symbols are checked layer by
        ' layer. Hash and marker line symbols and arrow markers record errors but still return
        ' True. Unknown symbol types, including rejected gradient fills, return False.
        Dim objLayer As ILayer = objMVLayer.Layer
        Dim FillSymbolIsProcessed As Boolean? = AnalyseFillSymbol(objMVLayer, objSymbol, True)
        ' Nothing Or True is True and Nothing Or False is Nothing, so a non-fill symbol enters
        ' here only for raster layers. A rejected fill (False) on a feature layer falls through to
        ' the type checks below.
        If (FillSymbolIsProcessed Or (objMVLayer.LayerType = LayerTypeEnum.LayerTypeRaster)) Then
            If Not (FillSymbolIsProcessed) Then objMVLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("Symbol {0}", My.Resources.Strings.MVLayer_SupportText)})
            Return True
        End If
        Dim objMVFeatureLayer As MVFeatureLayer = TryCast(objMVLayer, MVFeatureLayer)
        ' A non-raster layer that is not a feature layer cannot take a non-fill symbol, so it
        ' fails here.
        If (objMVFeatureLayer Is Nothing) Then Return False
        Dim objLayerVisible As ILayerVisible = TryCast(objSymbol, ILayerVisible)
        Dim blnComboboxAllowed As Boolean = False
        Dim blnSliderAllowed As Boolean = False
        AnalyseShareGeomSymbol(objSymbol, blnComboboxAllowed, blnSliderAllowed)
        ' These setters are only ever called with False, so one unsuitable symbol disables the
        ' combobox or slider for the whole layer, and nothing here re-enables them.
        If Not (blnComboboxAllowed) Then objMVFeatureLayer.SetCanUseInCombobox(blnComboboxAllowed)
        If Not (blnSliderAllowed) Then objMVFeatureLayer.SetCanUseSlider(blnSliderAllowed)
        If (TypeOf objSymbol Is IMultiLayerLineSymbol) Then
            Dim objMultiLayerLineSymbol As MultiLayerLineSymbol = CType(objSymbol, MultiLayerLineSymbol)
            For Index As Integer = 0 To CType(objMultiLayerLineSymbol, IMultiLayerLineSymbol).LayerCount - 1 Step 1
                ' A symbol without ILayerVisible has every layer checked. Otherwise hidden symbol
                ' layers are skipped.
                If (objLayerVisible Is Nothing) OrElse (objLayerVisible.LayerVisible(Index)) Then
                    If Not (AnalyseSymbol(objMVFeatureLayer, CType(CType(objMultiLayerLineSymbol, IMultiLayerLineSymbol).Layer(Index), ISymbol))) Then
                        Return False
                    End If
                End If
            Next
        ElseIf (TypeOf objSymbol Is IMultiLayerMarkerSymbol) Then
            Dim objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol = CType(objSymbol, IMultiLayerMarkerSymbol)
            If (objMultiLayerMarkerSymbol.LayerCount > 1) Then
                If CheckMixedMarkerSymbols(objMultiLayerMarkerSymbol) Then
                    objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_MixedSymbol})
                    Return False
                End If
            End If
            For Index As Integer = 0 To objMultiLayerMarkerSymbol.LayerCount - 1 Step 1
                If (objLayerVisible Is Nothing) OrElse (objLayerVisible.LayerVisible(Index)) Then
                    If Not (AnalyseSymbol(objMVFeatureLayer, CType(objMultiLayerMarkerSymbol.Layer(Index), ISymbol))) Then
                        Return False
                    End If
                End If
            Next
        ElseIf (TypeOf objSymbol Is ISimpleLineSymbol) Then
            'Do nothing
        ElseIf (TypeOf objSymbol Is ICartographicLineSymbol) Then
            If (TypeOf objSymbol Is IHashLineSymbol) Then
                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("HashLineSymbol {0}", My.Resources.Strings.MVLayer_SupportText)})
            ElseIf (TypeOf objSymbol Is IMarkerLineSymbol) Then
                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("MarkerLineSymbol {0}", My.Resources.Strings.MVLayer_SupportText)})
            End If
        ElseIf (TypeOf objSymbol Is IPictureLineSymbol) Then
            'Do nothing
        ElseIf (TypeOf objSymbol Is ISimpleMarkerSymbol) Then
            Dim objSimpleMarkerSymbol As ISimpleMarkerSymbol = CType(objSymbol, ISimpleMarkerSymbol)
            If ((objSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSCross) OrElse (objSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSX)) Then
                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = String.Format("SimpleMarkerSymbol {0}", My.Resources.Strings.MVLayer_SimpleMarkerSymbol)})
            End If
        ElseIf (TypeOf objSymbol Is ICharacterMarkerSymbol) Then
            Dim objCharacterMarkerSymbol As ICharacterMarkerSymbol = CType(objSymbol, ICharacterMarkerSymbol)
            ' Must is kept as it is. Any other state is raised to Can.
            If (objMVFeatureLayer.CanCharacterToPicture <> MVLayer.CanTypes.Must) Then objMVFeatureLayer.CanCharacterToPicture = MVLayer.CanTypes.Can
            objMVFeatureLayer.PointClusterSettings.CanTypeCluster = True
            ' A Static local in an instance method lives as long as the factory instance. The
            ' first layer using one of the listed marker characters gets this warning, and later
            ' layers do not.
            Static blnCharacterMarkerWarningPending As Boolean = True
            If (objCharacterMarkerSymbol.Font.Name.ToLower = "ESRI Default Marker".ToLower) AndAlso ((objCharacterMarkerSymbol.CharacterIndex = 33) Or (objCharacterMarkerSymbol.CharacterIndex = 34) Or (objCharacterMarkerSymbol.CharacterIndex = 88) Or (objCharacterMarkerSymbol.CharacterIndex = 40) Or (objCharacterMarkerSymbol.CharacterIndex = 41) Or (objCharacterMarkerSymbol.CharacterIndex = 87) Or (objCharacterMarkerSymbol.CharacterIndex = 89)) AndAlso (blnCharacterMarkerWarningPending) Then
                objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationWarning, .Message = My.Resources.Strings.MVLayer_CharacterMarkerSymbol})
                blnCharacterMarkerWarningPending = False
            End If
        ElseIf (TypeOf objSymbol Is IPictureMarkerSymbol) Then
            objMVFeatureLayer.CanScaleSymbol = True
            objMVFeatureLayer.PointClusterSettings.CanTypeCluster = True
        ElseIf (TypeOf objSymbol Is IBarChartSymbol) OrElse (TypeOf objSymbol Is IPieChartSymbol) OrElse (TypeOf objSymbol Is IStackedChartSymbol) Then
            'Do nothing
        ElseIf (TypeOf objSymbol Is IArrowMarkerSymbol) Then
            objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("ArrowMarkerSymbol {0}", My.Resources.Strings.MVLayer_SupportText)})
        Else
            objMVFeatureLayer.ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = String.Format("Symbol {0}", My.Resources.Strings.MVLayer_SupportText)})
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Private method to analyse a marker symbol
    ''' </summary>
    ''' <param name="objMultiLayerMarkerSymbol"></param> 
    ''' <returns></returns> 
    ''' <remarks></remarks> 
    Private Function CheckMixedMarkerSymbols(ByVal objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol) As Boolean
        ' Compares the display names of the visible layers with the first visible layer's name.
        ' Any difference means mixed markers; for example a visible simple marker together with a
        ' visible character marker returns True. Hidden layers are ignored.
        If (objMultiLayerMarkerSymbol.LayerCount <= 1) Then Return False
        Dim objLayerVisible As ILayerVisible = CType(objMultiLayerMarkerSymbol, ILayerVisible)
        Dim objDispLayName As IDisplayName = Nothing
        For Index As Integer = 0 To objMultiLayerMarkerSymbol.LayerCount - 1
            If (objLayerVisible.LayerVisible(Index)) Then
                Dim objLayerDisplayName As IDisplayName = CType(objMultiLayerMarkerSymbol.Layer(Index), IDisplayName)
                If (objDispLayName Is Nothing) Then
                    objDispLayName = objLayerDisplayName
                End If
                If (objDispLayName.NameString <> objLayerDisplayName.NameString) Then Return True
            End If

        Next
        Return False
    End Function

    Private Function GetSymbolsize(ByVal objSymbol As ISymbol) As Double
        ' Multi-layer symbols are measured by their layer 0, recursively. Lines return their width
        ' and simple markers half their size, so Size 10 gives 5. Every other symbol, fills
        ' included, returns NaN, which the class-breaks comparison treats as "no size".
        Dim dblKnownSymbolSize As Double = Double.NaN
        If (TypeOf objSymbol Is IMultiLayerLineSymbol) Then
            Dim objMultiLayerLineSymbol As IMultiLayerLineSymbol = CType(objSymbol, IMultiLayerLineSymbol)
            dblKnownSymbolSize = GetSymbolsize(CType(objMultiLayerLineSymbol.Layer(0), ISymbol))
        ElseIf (TypeOf objSymbol Is IMultiLayerMarkerSymbol) Then
            Dim objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol = CType(objSymbol, IMultiLayerMarkerSymbol)
            dblKnownSymbolSize = GetSymbolsize(CType(objMultiLayerMarkerSymbol.Layer(0), ISymbol))
        ElseIf (TypeOf objSymbol Is ISimpleLineSymbol) Then
            dblKnownSymbolSize = CType(objSymbol, ISimpleLineSymbol).Width
        ElseIf (TypeOf objSymbol Is ICartographicLineSymbol) Then
            dblKnownSymbolSize = CType(objSymbol, ICartographicLineSymbol).Width
        ElseIf (TypeOf objSymbol Is ISimpleMarkerSymbol) Then
            dblKnownSymbolSize = CType(objSymbol, ISimpleMarkerSymbol).Size / 2
        End If
        Return dblKnownSymbolSize
    End Function
#End Region

End Class
End Namespace
