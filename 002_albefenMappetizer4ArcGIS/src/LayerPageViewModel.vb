' Backs the settings page for one layer in a wizard. The view model wraps a single MVLayer and
' exposes its display, legend, shared-geometry, zoom-to, identify, database-access, raster and
' slider options as bindable properties. Most getters cast the layer to MVFeatureLayer,
' MVRasterLayer, MVRasterCatalogLayer or MVGroupLayer and return a neutral value when the cast
' fails. Setters write straight through to the layer, then raise PropertyChanged for the
' properties that depend on the change so the view reads them again. The auto-combobox definition
' queries are held both in a local ObservableCollection and in Project.SharedLayers, and each add
' or delete writes a copy of the list back to the shared store. The constructor and Update build
' the field lists first, because the zoom-to lists and the auto-combobox lookup read them.
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows.Controls
Imports System.Windows
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Services.CoreConversion
Imports System.ComponentModel
Imports albefen.Mappetizer4ArcGIS.Core.Tools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.IO
Imports System.Windows.Input
Imports System.Collections.ObjectModel

Namespace albefen.Mappetizer4ArcGIS

    ''' <summary>
    ''' Implements IDropTarget from the GongSolutions drag-and-drop library. This lets the view move
    ''' fields between the "SourceFields" and "TargetFields" list boxes and reorder the chosen
    ''' zoom-to fields. Visibility properties return the strings "Visible" or "Collapsed" for
    ''' binding, except VisibilityDataAccessGeometry, which returns a Visibility value.
    ''' </summary>
    Public Class LayerPageViewModel
        Inherits WizardViewModelBase
        Implements IDropTarget

#Region "members"

        ''' <summary>
        ''' Copied from the project once, in the constructor. While it is True, CanUseReferenceScale
        ''' reads False, so the per-layer scale-range option is offered only when the project has no
        ''' reference scale of its own.
        ''' </summary>
        Private _blnHasReferenceScale As Boolean
        ''' <summary>
        ''' Set to True only when the auto-combobox shared type is chosen through
        ''' SharedGeometryType. That setter resets it to False at the start of every call. CanQuery,
        ''' VisibilityComboboxAutoLegend and VisibilityDefaultSettingsLegend read it, so it reflects
        ''' the choice made in this session rather than the layer's stored mode.
        ''' </summary>
        Private _blnShowSharedTypeComboboxAuto As Boolean = False
        ''' <summary>
        ''' Holds the user's IsLegendExpanded value while CanIsLegendExpanded forces expansion on.
        ''' It is restored and set back to Nothing once handling returns to LegHandlingAsArcMap.
        ''' Nothing means there is no value to restore.
        ''' </summary>
        Private _blnLegendIsExpandedDefault As Boolean? = Nothing
        Private _blnTabLayerDisplayIsSelected As Boolean = False
        Private _blnTabObjectInformationIsSelected As Boolean = False
        ''' <summary>
        ''' Kept only in the view model and starts True. While it is False, RasterAutoTiling reads
        ''' False whatever the layer's tile source is.
        ''' </summary>
        Private _blnRasterAutoTiling As Boolean = True
        ''' <summary>
        ''' Set by the ZoomToAdvanced getter as soon as DoZoomToFields holds more than one field.
        ''' Only the ZoomToAdvanced setter can clear it, so advanced mode stays on while several
        ''' fields are chosen.
        ''' </summary>
        Private _blnZoomToAdvanced As Boolean = False
        ''' <summary>
        ''' Guards the IdentifyType setter. While it is True, that setter neither opens the chart
        ''' dialog nor unchecks the focused radio button. This stops a nested call during the
        ''' uncheck from starting the dialog again.
        ''' </summary>
        Private _blnIdentifyTypeIsInRecursivMode As Boolean

        ''' <summary>
        ''' Each command field is created on the first read of its property and cached, so the view
        ''' always binds to the same command instance.
        ''' </summary>
        Private _cmdSliderSettingsCommand As ICommand
        Private _cmdIdentifyAsChartCommand As ICommand
        Private _cmdTileSourceCommand As ICommand
        Private _cmdAddDefQueryCommand As ICommand


        ''' <summary>
        ''' Built once in the constructor by CreateFieldList and not rebuilt by Update.
        ''' ZoomToFields, CreateCanZoomToFields and both slider field lists filter this one list.
        ''' </summary>
        Private _lstFields As New List(Of MVFieldInfo)
        ''' <summary>
        ''' Filled once in the constructor with one entry per ZoomToTypeEnum value.
        ''' </summary>
        Private _lstZoomToTypes As List(Of ZoomToType)
        ''' <summary>
        ''' Filled once in the constructor; it stays empty for layers that are not feature layers.
        ''' </summary>
        Private _lstGeoSimplifications As List(Of GeoSimplification)
        ''' <summary>
        ''' Fields that can still be chosen for zoom-to. Drop and ZoomToAdvanced move fields between
        ''' this list and _lstDoZoomToFields.
        ''' </summary>
        Private _lstCanZoomToFields As ObservableCollection(Of MVFieldInfo)
        ''' <summary>
        ''' The chosen zoom-to fields, in order. Drop and ZoomToAdvanced keep the layer's
        ''' ZoomtoFieldIndex list of IDs in step with this collection.
        ''' </summary>
        Private _lstDoZoomToFields As ObservableCollection(Of MVFieldInfo)
        Private _lstSliderFields As ObservableCollection(Of SelectableFieldInfo)

        ''' <summary>
        ''' Auto-combobox definition queries. The field is Nothing until SharedGeometryType,
        ''' LookForAutoCombobox or ComboboxAutoFieldIndex assigns a collection. The add and delete
        ''' handlers expect it to exist.
        ''' </summary>
        Private _lstLayerDefQueries As ObservableCollection(Of ComboDefQuery)
        ''' <summary>
        ''' The layer being edited. CreateFieldList and other constructor steps read it without a
        ''' check, so the page needs a layer. IsEnabled and many getters still test it for Nothing.
        ''' </summary>
        Private _objLayer As MVLayer

        ''' <summary>
        ''' The join name last chosen, or the default set by the DataAccessJoins getter. The
        ''' DoDatabaseAccess setter uses it when it registers the table relationship.
        ''' </summary>
        Private _strDataAccessJoin As String

#End Region

#Region "constructor"
        ''' <summary>
        ''' The order of the steps matters. The field list must exist before CreateCanZoomToFields
        ''' filters it. LookForAutoCombobox runs last because it switches the shared type through
        ''' the SharedGeometryType setter, which raises notifications and reads the lists built
        ''' above.
        ''' </summary>
        Public Sub New(ByVal newProject As MVProject, ByVal layer As MVLayer)
            MyBase.New(newProject)
            _objLayer = layer
            ' Goes through the overridden TabName setter, because _objLayer is already set. The
            ' empty value becomes Layer_Info for active feature layers and Layer_Display
            ' otherwise. For a GPX layer, Layer_Display is refused, so the base tab name is left
            ' unset.
            TabName = String.Empty
            ' A one-time copy. Later changes to the project's reference scale are not seen by this
            ' view model.
            _blnHasReferenceScale = newProject.HasReferenceScale
            _lstFields = CreateFieldList()
            CreateZoomToTypesList()
            CreateGeoSimplificationsList()
            ' Left empty on purpose: LookForAutoCombobox or the SharedGeometryType setter decides
            ' when a collection is created.
            _lstLayerDefQueries = Nothing
            CreateDoZoomToFields()
            CreateCanZoomToFields()
            LookForAutoCombobox()
        End Sub
#End Region

#Region "command"
        ''' <summary>
        ''' Lets the view add a query through a binding. It reuses the same handler that each
        ''' ComboDefQuery receives as its add callback.
        ''' </summary>
        Public ReadOnly Property AddDefQueryCommand As ICommand
            Get
                If _cmdAddDefQueryCommand Is Nothing Then _cmdAddDefQueryCommand = New RelayCommand(AddressOf ExecuteAddDefQuery)
                Return _cmdAddDefQueryCommand
            End Get
        End Property

        ''' <summary>
        ''' The command parameter is ignored. Adding always applies to the current layer.
        ''' </summary>
        Private Sub ExecuteAddDefQuery(ByVal param As Object)
            OnAddComboDefQuery(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Adds one query to the auto-combobox list and returns silently when there is no layer.
        ''' The new query is named after the layer with " - New" appended. It receives this method
        ''' and OnDeleteComboDefQuery as its add and delete callbacks, so any row in the view can
        ''' add or remove queries.
        ''' </summary>
        Public Sub OnAddComboDefQuery(sender As Object, e As EventArgs)
            If _objLayer Is Nothing Then Exit Sub
            Dim id As String = _objLayer.ID & "d" & _lstLayerDefQueries.Count
            ' After a delete that number can still be held by a query; then the next free number is
            ' taken.
            Dim intNumber As Integer = _lstLayerDefQueries.Count
            ' Example: the layer ID is "L7" and the queries L7d0, L7d1 and L7d2 exist. After L7d1
            ' is deleted, the count is 2, but L7d2 is still taken, so the loop moves on to L7d3.
            Do While _lstLayerDefQueries.Any(Function(q) q.LayerId = id)
                intNumber += 1
                id = _objLayer.ID & "d" & intNumber
            Loop
            Dim name As String = _objLayer.Name & " - New"
            Dim combDef As ComboDefQuery = ComboDefQuery.CreateDefQuery(id, name, String.Empty, New EventHandler(AddressOf OnAddComboDefQuery), New EventHandler(AddressOf OnDeleteComboDefQuery))
            _lstLayerDefQueries.Add(combDef)
            ' The shared store receives a new List built from the collection, so later edits to
            ' the ObservableCollection reach it only through the next SetDefQueryForLayer call.
            Project.SharedLayers.SetDefQueryForLayer(_objLayer.ID, New List(Of ComboDefQuery)(_lstLayerDefQueries))
        End Sub

        ''' <summary>
        ''' The sender must be the ComboDefQuery itself. For a sender of another type the cast gives
        ''' Nothing and Remove finds nothing, but the store is still rewritten with the unchanged
        ''' list.
        ''' </summary>
        Public Sub OnDeleteComboDefQuery(sender As Object, e As EventArgs)
            Dim defQuery As ComboDefQuery = TryCast(sender, ComboDefQuery)
            _lstLayerDefQueries.Remove(defQuery)
            Project.SharedLayers.SetDefQueryForLayer(_objLayer.ID, New List(Of ComboDefQuery)(_lstLayerDefQueries))
        End Sub

        ''' <summary>
        ''' The command can run only while the identify type is chart. For layers that are not
        ''' feature layers, IdentifyType reads IdentifyNone, so the command stays disabled for them.
        ''' </summary>
        Public ReadOnly Property IdentifyAsChartCommand As ICommand
            Get
                If _cmdIdentifyAsChartCommand Is Nothing Then _cmdIdentifyAsChartCommand = New RelayCommand(AddressOf ExecuteIdentifyAsChart, AddressOf CanIdentifyAsChart)
                Return _cmdIdentifyAsChartCommand
            End Get
        End Property

        Public ReadOnly Property TileSourceCommand As ICommand
            Get
                If _cmdTileSourceCommand Is Nothing Then _cmdTileSourceCommand = New RelayCommand(AddressOf ExecuteTileSource, AddressOf CanExecuteTileSource)
                Return _cmdTileSourceCommand
            End Get
        End Property

        Private Function CanIdentifyAsChart(ByVal param As Object) As Boolean
            Return IdentifyType = IdentifyTypeEnum.IdentifyAsChart
        End Function

        ''' <summary>
        ''' The DirectCast to MVFeatureLayer fails for other layer types. The command's can-execute
        ''' and the IdentifyType setter's own cast keep this path to feature layers. The dialog call
        ''' blocks, so the IdentifyType setter sees the chart fields as the dialog left them.
        ''' </summary>
        Private Sub ExecuteIdentifyAsChart(ByVal param As Object)
            Dim vm As New IdentifyChartViewModel(DirectCast(_objLayer, MVFeatureLayer))
            vm.ShowDialog()
        End Sub

        ''' <summary>
        ''' The folder-picking command is enabled only when a project exists and reports itself
        ''' valid.
        ''' </summary>
        Private Function CanExecuteTileSource(ByVal param As Object) As Boolean
            If Not Project Is Nothing Then
                Return Project.IsValid
            End If
            Return False
        End Function

        ''' <summary>
        ''' Opens the Windows Forms folder browser at the current tile source. The TileSource setter
        ''' may refuse the chosen folder. The notification is raised either way, so the view shows
        ''' the value the layer actually holds.
        ''' </summary>
        Private Sub ExecuteTileSource(ByVal param As Object)
            Dim dlg As New System.Windows.Forms.FolderBrowserDialog

            dlg.SelectedPath = TileSource

            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                TileSource = dlg.SelectedPath
                OnPropertyChanged("TileSource")
            End If
        End Sub

#End Region

#Region "properties"

#Region "databasetool"

        ''' <summary>
        ''' Set by other code in the assembly. It gates CanDatabaseAccess and
        ''' VisibilityAdvancedAttributeInf.
        ''' </summary>
        Friend Property ShowDatabaseTool As Boolean

        ''' <summary>
        ''' Without a layer the page always reads as disabled, whatever the base holds. The setter
        ''' still stores the value in the base and announces it.
        ''' </summary>
        Public Overrides Property IsEnabled As Boolean
            Get
                If _objLayer Is Nothing Then
                    Return False
                End If
                Return MyBase.IsEnabled
            End Get
            Set(value As Boolean)
                MyBase.IsEnabled = value
                OnPropertyChanged("IsEnabled")
            End Set
        End Property

#End Region

#Region "validation"

        ''' <summary>
        ''' Validity is decided entirely by the layer.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return _objLayer.Valid
            End Get

        End Property

#End Region

#Region "visibility"

        ''' <summary>
        ''' The setter discards the value. The result follows only the layer's IsActive flag.
        ''' </summary>
        Public Property VisibilityActiveLayer() As String
            Get
                If _objLayer.IsActive Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' An empty or null value picks a default tab: Layer_Info for active feature layers,
        ''' Layer_Display otherwise. Tab names are matched case-insensitively, but the value is
        ''' stored as given. The SetSelectedTab properties compare it case-sensitively, so
        ''' "layer_info" would not select the object-information tab.
        ''' </summary>
        Public Overrides Property TabName() As String
            Get
                Return MyBase.TabName
            End Get
            Set(value As String)
                If _objLayer Is Nothing Then Exit Property
                If String.IsNullOrEmpty(value) Then
                    value = "Layer_Display"
                    If VisibilityLayerTypeFeature = "Visible" Then
                        value = "Layer_Info"
                    End If
                End If

                ' "layer_info" and any unknown name have no case here and are always accepted.
                Select Case value.ToLower
                    Case "layer_display"
                        ' A tab that is hidden for this layer is refused, and the previous tab
                        ' stays selected. GPX layers never get Layer_Display.
                        If _objLayer IsNot Nothing AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeGPX Then Exit Property
                    Case "layer_data"
                        If VisibilityAdvancedAttributeInf = "Collapsed" Then Exit Property
                        ' Entering the data tab announces the data-access properties again, so the
                        ' tab shows their current values.
                        OnPropertyChanged("IsOid")
                        OnPropertyChanged("NeedAdvancedAttributeInf")
                        OnPropertyChanged("DataAccessModes")
                        OnPropertyChanged("DataAccessMode")
                    Case "layer_raster"
                        If VisibilityLayerTypeRaster = "Collapsed" Then Exit Property
                    Case "layer_legend"
                        If VisibilityLegendSettings = "Collapsed" Then Exit Property
                    Case "layer_slider"
                        If VisibilityRasterSettingsSlider = "Collapsed" Then Exit Property
                    Case "layer_chart"
                        If VisibilityChartSettings = "Collapsed" Then Exit Property
                End Select
                MyBase.TabName = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike TabName, this setter first resets the base tab to Layer_Display and announces
        ''' SetSelectedTabLayerDisplay. A null or refused value therefore leaves Layer_Display
        ''' selected instead of the previous tab.
        ''' </summary>
        Public Property TabName1() As String
            Get
                Return MyBase.TabName
            End Get
            Set(value As String)
                MyBase.TabName = "Layer_Display"
                OnPropertyChanged("SetSelectedTabLayerDisplay")
                If value Is Nothing Then Exit Property
                Select Case value.ToLower
                    Case "layer_info"
                        ' Layer_Info is accepted only for active feature layers.
                        If VisibilityLayerTypeFeature = "Collapsed" Then Exit Property
                    Case "layer_display"
                        ' For a GPX layer the exit keeps the Layer_Display value written above.
                        ' Other layers also get the dissolve properties announced again.
                        If _objLayer IsNot Nothing AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeGPX Then Exit Property
                        OnPropertyChanged("CanDissolve")
                        OnPropertyChanged("DoDissolve")
                    Case "layer_data"
                        If VisibilityAdvancedAttributeInf = "Collapsed" Then Exit Property
                        OnPropertyChanged("IsOid")
                        OnPropertyChanged("NeedAdvancedAttributeInf")
                        OnPropertyChanged("DataAccessModes")
                        OnPropertyChanged("DataAccessMode")
                    Case "layer_raster"
                        If VisibilityLayerTypeRaster = "Collapsed" Then Exit Property
                    Case "layer_legend"
                        If VisibilityLegendSettings = "Collapsed" Then Exit Property
                    Case "layer_slider"
                        If VisibilityRasterSettingsSlider = "Collapsed" Then Exit Property
                    Case "layer_chart"
                        If VisibilityChartSettings = "Collapsed" Then Exit Property
                End Select
                MyBase.TabName = value
            End Set

        End Property

        Public Property SetSelectedTabObjectInformation As Boolean
            Get
                ' Selected only for active feature layers, when no tab is set yet or the tab
                ' is exactly "Layer_Info".
                If _objLayer.IsActive Then
                    If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                        If String.IsNullOrEmpty(TabName) Then Return True
                        If TabName = "Layer_Info" Then Return True
                    End If
                End If
                Return False
            End Get
            Set(value As Boolean)
                _blnTabObjectInformationIsSelected = value
            End Set

        End Property

        ''' <summary>
        ''' In the getter, the TabName comparison is exact and case-sensitive.
        ''' </summary>
        Public Property SetSelectedTabLayerDisplay As Boolean
            Get
                ' Active layers other than feature layers default to this tab. Any active
                ' layer selects it when the tab is exactly "Layer_Display".
                If _objLayer.IsActive Then
                    If _objLayer.LayerType <> LayerTypeEnum.LayerTypeFeature Then
                        If String.IsNullOrEmpty(TabName) Then Return True
                    End If
                    If TabName = "Layer_Display" Then Return True
                End If
                Return False
            End Get
            Set(value As Boolean)
                ' Selecting the display tab through the binding announces the dissolve properties
                ' again, so they refresh when that tab appears.
                _blnTabLayerDisplayIsSelected = value
                OnPropertyChanged("CanDissolve")
                OnPropertyChanged("DoDissolve")
            End Set


        End Property

        ''' <summary>
        ''' Group layers get no legend-handling options. Every other layer with a view model layer
        ''' gets them.
        ''' </summary>
        Public ReadOnly Property VisibilityLegendHandling() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then Return "Collapsed"
                Return "Visible"
            End Get
        End Property

        Public ReadOnly Property VisibilityLegendIsExpanded() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.Legend Is Nothing Then Return "Collapsed"
                ' The expand option is hidden when the legend is handled automatically.
                ' CanIsLegendExpanded forces expansion on in that case.
                If Project.LegendTemplate.Handling = LegendHandlingEnum.LegHandlingAuto Then Return "Collapsed"
                ' Requires both an active layer and a legend that allows expanding.
                ' ShowLegendEntries toggles CanExpanded and then announces this property.
                If _objLayer.IsActive And _objLayer.Legend.CanExpanded Then
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Non-group layers in scaled-legend or group-combobox mode hide the legend settings. Group
        ''' layers keep them in those modes. Otherwise the layer must be active and its legend
        ''' changeable. The setter discards its value.
        ''' </summary>
        Public Property VisibilityLegendSettings() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.Legend Is Nothing Then Return "Collapsed"
                If _objLayer.LayerType <> LayerTypeEnum.LayerTypeGroup And _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then Return "Collapsed"
                If _objLayer.LayerType <> LayerTypeEnum.LayerTypeGroup And _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then Return "Collapsed"
                If _objLayer.IsActive And _objLayer.Legend.IsChangeable Then Return "Visible"
                Return "Collapsed"
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' The display-field chooser appears only in expert mode and only for feature layers.
        ''' </summary>
        Public ReadOnly Property VisibilityDisplayField() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If Not _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then Return "Collapsed"
                If ExpertMode = False Then Return "Collapsed"
                Return "Visible"
            End Get
        End Property

        ''' <summary>
        ''' The TabName setter also uses this to choose Layer_Info as the default tab. The setter
        ''' discards its value.
        ''' </summary>
        Public Property VisibilityLayerTypeFeature() As String
            Get
                If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature And _objLayer.IsActive Then
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' The chart tab needs expert mode and a feature layer that reports diagrams.
        ''' </summary>
        Public ReadOnly Property VisibilityChartSettings() As String
            Get
                If ExpertMode Then
                    Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                    If Not fl Is Nothing Then
                        If fl.HasDiagrams Then Return "Visible"
                    End If
                End If

                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Needs expert mode, ShowDatabaseTool and an active layer, plus either advanced attribute
        ''' settings in use or possible database access. The identify, query, table and zoom-to
        ''' setters announce this property again, because NeedAdvancedAttributeInf depends on them.
        ''' </summary>
        Public ReadOnly Property VisibilityAdvancedAttributeInf() As String
            Get
                If ExpertMode And ShowDatabaseTool Then
                    If _objLayer Is Nothing Then Return "Collapsed"
                    If _objLayer.IsActive And (NeedAdvancedAttributeInf Or CanDatabaseAccess) Then
                        Return "Visible"
                    End If
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' The raster tab is shown only for active raster and raster catalog layers.
        ''' </summary>
        Public ReadOnly Property VisibilityLayerTypeRaster() As String
            Get
                If (_objLayer.LayerType = LayerTypeEnum.LayerTypeRasterCatalog Or _objLayer.LayerType = LayerTypeEnum.LayerTypeRaster) And _objLayer.IsActive Then
                    Return "Visible"
                End If

                Return "Collapsed"
            End Get
        End Property

#End Region

#Region "zoomToAdvanced"

        ''' <summary>
        ''' The Create methods replace this collection with a new instance rather than clearing it.
        ''' A binding therefore sees the new list only after a change notification for this name,
        ''' which ZoomToAdvanced raises.
        ''' </summary>
        Public ReadOnly Property CanZoomToFields As ObservableCollection(Of MVFieldInfo)
            Get
                Return _lstCanZoomToFields
            End Get
        End Property
        Public Property CanZoomToField As MVFieldInfo

        Public ReadOnly Property DoZoomToFields As ObservableCollection(Of MVFieldInfo)
            Get
                Return _lstDoZoomToFields
            End Get
        End Property
        Public Property DoZoomToField As MVFieldInfo


        ''' <summary>
        ''' Within one list, only DoZoomToFields allows reordering, with an insert marker and the
        ''' Move effect. Drags inside any other single list leave the effects unchanged. Between
        ''' lists every effect is allowed, and an insert marker appears only when the drag starts in
        ''' the "SourceFields" list box. The drag source must be a ListBox, or the CType fails.
        ''' </summary>
        Public Sub DragOver(ByVal dropInfo As IDropInfo) Implements IDropTarget.DragOver
            If dropInfo.TargetCollection.Equals(dropInfo.DragInfo.SourceCollection) Then
                If dropInfo.TargetCollection.Equals(DoZoomToFields) Then
                    dropInfo.DropTargetAdorner = DropTargetAdorners.Insert
                    dropInfo.Effects = DragDropEffects.Move
                End If
            Else
                dropInfo.Effects = DragDropEffects.All
                If CType(dropInfo.DragInfo.VisualSource, ListBox).Name = "SourceFields" Then
                    dropInfo.DropTargetAdorner = DropTargetAdorners.Insert
                Else
                    dropInfo.DropTargetAdorner = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only feature layers accept drops. A single dragged object arrives as the object itself,
        ''' so it is wrapped in a list and both cases go through the same loop.
        ''' </summary>
        Public Sub Drop(ByVal dropInfo As IDropInfo) Implements IDropTarget.Drop
            Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
            If fl Is Nothing Then Exit Sub

            Dim sourceItems As IList = TryCast(dropInfo.Data, IList)
            If (sourceItems Is Nothing And Not dropInfo.Data Is Nothing) Then
                sourceItems = New List(Of Object)()
                sourceItems.Add(dropInfo.Data)
            End If

            If sourceItems Is Nothing Then Exit Sub

            Dim destinationList As IList = CType(dropInfo.TargetCollection, IList)
            ' Reorder within one list. Example: for [A,B,C,D], A is dragged from index 0 to
            ' InsertIndex 3, just before D. Removing A gives [B,C,D]. Because 0 < 3, A is inserted
            ' at 3-1+0 = 2, giving [B,C,A,D]. The -1 makes up for the removal shifting later
            ' positions, and offset keeps several dragged items in their original order.
            If dropInfo.TargetCollection.Equals(dropInfo.DragInfo.SourceCollection) Then
                Dim draggedIndex As Integer = destinationList.IndexOf(sourceItems(0))
                Dim offset As Integer = 0

                For Each sourceItem As Object In sourceItems
                    destinationList.Remove(sourceItem)
                    If draggedIndex < dropInfo.InsertIndex Then
                        destinationList.Insert(dropInfo.InsertIndex - 1 + offset, sourceItem)
                    Else
                        destinationList.Insert(dropInfo.InsertIndex + offset, sourceItem)
                    End If
                    offset += 1
                Next
                ' The layer's zoom-to ID list is rebuilt from the new list order, and duplicate
                ' IDs are skipped.
                fl.ZoomtoFieldIndex.Clear()
                For Each fieldinfo As MVFieldInfo In destinationList
                    If Not fl.ZoomtoFieldIndex.Contains(fieldinfo.ID) Then fl.ZoomtoFieldIndex.Add(fieldinfo.ID)
                Next
            Else
                ' Moves between lists. An item is appended when it is dropped on empty space or
                ' into "SourceFields", and inserted at InsertIndex otherwise. It is then removed
                ' from its origin list. The layer gains the field ID when the target is
                ' "TargetFields" and loses it otherwise.
                For Each sourceItem As Object In sourceItems
                    If dropInfo.TargetItem Is Nothing Or CType(dropInfo.VisualTarget, ListBox).Name = "SourceFields" Then
                        destinationList.Add(sourceItem)
                    Else
                        destinationList.Insert(dropInfo.InsertIndex, sourceItem)
                    End If
                    CType(dropInfo.DragInfo.SourceCollection, IList).Remove(sourceItem)
                    ' Both zoom-to lists hold MVFieldInfo items, which this DirectCast relies on.
                    Dim id As Integer = DirectCast(sourceItem, MVFieldInfo).ID
                    If CType(dropInfo.VisualTarget, ListBox).Name = "TargetFields" Then
                        If Not fl.ZoomtoFieldIndex.Contains(id) Then fl.ZoomtoFieldIndex.Add(id)
                    Else
                        If fl.ZoomtoFieldIndex.Contains(id) Then fl.ZoomtoFieldIndex.Remove(id)
                    End If
                Next
            End If

            ' Announced because NeedAdvancedAttributeInf counts the zoom-to fields.
            OnPropertyChanged("VisibilityAdvancedAttributeInf")
            OnPropertyChanged("DoZoomTo")
        End Sub

        ''' <summary>
        ''' Switching to advanced moves the single simple zoom-to field into DoZoomToFields.
        ''' Switching back keeps the first advanced field as the simple choice. The getter forces
        ''' True whenever more than one field is chosen.
        ''' </summary>
        Public Property ZoomToAdvanced() As Boolean
            Get
                If _lstDoZoomToFields.Count > 1 Then _blnZoomToAdvanced = True
                Return _blnZoomToAdvanced
            End Get
            Set(value As Boolean)
                _blnZoomToAdvanced = value
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                If value Then
                    If ZoomToFieldIndex > -1 Then
                        ' ZoomToFieldIndex holds a field ID, not a list position. Example: the
                        ' layer list is [5]. Field 5 is looked up, and setting ZoomToFieldIndex to
                        ' -1 empties the layer list. The field then moves from CanZoomToFields to
                        ' DoZoomToFields, and ID 5 is added back, so the layer again holds [5].
                        Dim removedField As MVFieldInfo = fl.GetField(ZoomToFieldIndex)
                        ZoomToFieldIndex = -1
                        OnPropertyChanged("ZoomToFieldIndex")
                        _lstCanZoomToFields.Remove(removedField)
                        If Not _lstDoZoomToFields.Contains(removedField) Then _lstDoZoomToFields.Add(removedField)
                        If Not fl.ZoomtoFieldIndex.Contains(removedField.ID) Then fl.ZoomtoFieldIndex.Add(removedField.ID)
                    End If
                Else
                    ' Example: DoZoomToFields holds fields 7 and 3. The layer list becomes [7],
                    ' both fields return to CanZoomToFields, and DoZoomToFields is emptied. The
                    ' getter then reads False because the count is no longer above one.
                    If _lstDoZoomToFields.Count > 0 Then
                        fl.ZoomtoFieldIndex.Clear()
                        ZoomToFieldIndex = _lstDoZoomToFields.Item(0).ID
                        For Each fieldinfo As MVFieldInfo In _lstDoZoomToFields
                            _lstCanZoomToFields.Add(fieldinfo)
                        Next
                        _lstDoZoomToFields.Clear()
                    End If

                    OnPropertyChanged("ZoomToFieldIndex")
                End If
                OnPropertyChanged("DoZoomToFields")
                OnPropertyChanged("CanZoomToFields")

                OnPropertyChanged("VisibilityAdvancedAttributeInf")
                OnPropertyChanged("DoZoomTo")
            End Set
        End Property

#End Region

#Region "combobox"

        ''' <summary>
        ''' Only group layers have a header flag. Other layers read False, and the setter ignores
        ''' them.
        ''' </summary>
        Public Property ComboboxGroupHasHeader As Boolean
            Get
                If _objLayer Is Nothing Then Return False
                Dim comboGroup As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If comboGroup Is Nothing Then Return False
                Return comboGroup.WithHeader
            End Get
            Set(value As Boolean)
                Dim comboGroup As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If comboGroup Is Nothing Then Exit Property
                comboGroup.WithHeader = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilt on every read, so each read returns a new list.
        ''' </summary>
        Public ReadOnly Property ComboboxAutoFields As List(Of MVFieldInfo)
            Get
                Return CreateAutoComboboxFieldList()
            End Get
        End Property

        ''' <summary>
        ''' The getter always returns -1, so the chooser shows no selection after use. Setting a
        ''' value builds new definition queries for that field through
        ''' ComboDefQuery.CreateDefQueries, stores them in the shared layers and replaces the local
        ''' collection. -1 matches the "---" entry of ComboboxAutoFields. -2 means keep the existing
        ''' queries, and the setter returns at once for it.
        ''' </summary>
        Public Property ComboboxAutoFieldIndex As Integer
            Get
                Return -1
            End Get
            Set(value As Integer)
                Dim mainLayer As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If mainLayer Is Nothing Then Return
                If value = -2 Then Return
                Dim defQueries As List(Of ComboDefQuery) = ComboDefQuery.CreateDefQueries(mainLayer, value, New EventHandler(AddressOf OnAddComboDefQuery), New EventHandler(AddressOf OnDeleteComboDefQuery))
                Project.SharedLayers.SetDefQueryForLayer(mainLayer.ID, defQueries)
                ' The new collection replaces the old instance. The add and delete handlers work
                ' on whichever instance is current, and the view learns of it through
                ' ComboboxAutoDefQueries.
                _lstLayerDefQueries = New ObservableCollection(Of ComboDefQuery)(defQueries)
                OnPropertyChanged("ComboboxAutoDefQueries")
            End Set
        End Property

        ''' <summary>
        ''' Nothing until auto-combobox mode has been set up (see the constructor and
        ''' LookForAutoCombobox).
        ''' </summary>
        Public ReadOnly Property ComboboxAutoDefQueries As ObservableCollection(Of ComboDefQuery)
            Get
                Return _lstLayerDefQueries
            End Get
        End Property

#End Region

#Region "sgt"

        Public ReadOnly Property CanLayerPartOfLegend As Boolean
            Get
                Return _objLayer.CanLayerPartOfLegend
            End Get
        End Property

        ''' <summary>
        ''' SharedGeometryTypes always contains Standard, so a count above one means there is a real
        ''' alternative to choose. Expert mode is also required.
        ''' </summary>
        Public ReadOnly Property VisibilitySharedGeometry() As String
            Get
                If ExpertMode And SharedGeometryTypes.Count > 1 Then
                    If _objLayer Is Nothing Then Return "Collapsed"
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Slider settings need a feature layer in slider mode that is also part of the legend.
        ''' </summary>
        Public ReadOnly Property VisibilitySharedSlider() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature And _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider And _objLayer.IsLayerPartOfLegend Then
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Keyed only on the layer's stored mode, so it works for group layers in group-combobox
        ''' mode.
        ''' </summary>
        Public ReadOnly Property VisibilityComboboxGroupLegend() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Follows this session's auto-combobox choice, not the layer's stored UniqueFeatures mode.
        ''' </summary>
        Public ReadOnly Property VisibilityComboboxAutoLegend() As String
            Get
                If _objLayer Is Nothing Then Return "Collapsed"
                If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature And _blnShowSharedTypeComboboxAuto Then
                    Return "Visible"
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' Standard and Legend give the standard header. Slider, Combobox and ComboboxAuto give the
        ''' auto-combobox header. Reading SharedGeometryType here can reset the layer's mode, as
        ''' that getter describes.
        ''' </summary>
        Public ReadOnly Property StandardComboboxAutoLegendHeader() As String
            Get
                Select Case SharedGeometryType
                    Case My.Resources.Strings.LayerPageView_SharedTypeStandard, My.Resources.Strings.LayerPageView_SharedTypeLegend
                        Return My.Resources.Strings.LayerPageView_LegendStandard
                    Case Else
                        Return My.Resources.Strings.LayerPageView_LegendComboboxAuto
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Expert mode only. The default legend settings are visible for the Standard or Legend
        ''' types, for group-combobox layers, and for feature layers with auto combobox chosen in
        ''' this session.
        ''' </summary>
        Public ReadOnly Property VisibilityDefaultSettingsLegend() As String
            Get
                If ExpertMode Then
                    If SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeStandard Or SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeLegend Then Return "Visible"
                    If _objLayer IsNot Nothing Then
                        If _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then Return "Visible"
                        If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature And _blnShowSharedTypeComboboxAuto Then Return "Visible"
                    End If
                End If
                Return "Collapsed"
            End Get
        End Property

#End Region

#Region "legend"


        ''' <summary>
        ''' Maps Legend.CanExpanded to an index: 0 means expandable, and 1 means not expandable or
        ''' no layer or legend. When setting, 0 turns CanExpanded on and any other number turns it
        ''' off. VisibilityLegendIsExpanded is then announced because it depends on this flag.
        ''' </summary>
        Public Property ShowLegendEntries As Integer
            Get
                If _objLayer IsNot Nothing AndAlso _objLayer.Legend IsNot Nothing Then
                    If _objLayer.Legend.CanExpanded Then
                        Return 0
                    End If
                End If
                Return 1
            End Get
            Set(value As Integer)
                If _objLayer IsNot Nothing AndAlso _objLayer.Legend IsNot Nothing Then
                    If value = 0 Then
                        _objLayer.Legend.CanExpanded = True
                    Else
                        _objLayer.Legend.CanExpanded = False
                    End If
                    OnPropertyChanged("VisibilityLegendIsExpanded")
                End If
            End Set
        End Property

#End Region

#Region "zoomto"

        ''' <summary>
        ''' With database access on, returns a new filtered list of the fields the database settings
        ''' report as available, plus the "---" placeholder. Otherwise returns the shared _lstFields
        ''' instance.
        ''' </summary>
        Public ReadOnly Property ZoomToFields As List(Of MVFieldInfo)
            Get
                If Me.DoDatabaseAccess Then
                    Return _lstFields.FindAll(Function(l As MVFieldInfo) Project.DatabaseSettings.IsFieldAvailable(_objLayer, l.Name) Or l.Name = "---")
                Else
                    Return _lstFields
                End If
            End Get
        End Property

        ''' <summary>
        ''' Presents the layer's zoom-to ID list as a single choice. Example: [4] reads 4, while
        ''' [4,9] and [] both read -1. The setter replaces the whole list, and any value below 0
        ''' leaves it empty.
        ''' </summary>
        Public Property ZoomToFieldIndex As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return -1
                If fl.ZoomtoFieldIndex.Count = 1 Then Return fl.ZoomtoFieldIndex.Item(0)
                Return -1
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.ZoomtoFieldIndex.Clear()
                If value > -1 Then fl.ZoomtoFieldIndex.Add(value)
                OnPropertyChanged("VisibilityAdvancedAttributeInf")
                OnPropertyChanged("DoZoomTo")
            End Set
        End Property

        ''' <summary>
        ''' For layers that are not feature layers the getter reaches End Get without a Return, so
        ''' the property reads False.
        ''' </summary>
        Public ReadOnly Property DoZoomTo As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then Return fl.DoZoomToObject
            End Get
        End Property

        Public ReadOnly Property ZoomToTypes As List(Of ZoomToType)
            Get
                Return _lstZoomToTypes
            End Get
        End Property

        ''' <summary>
        ''' Return Nothing converts to the enum's zero value for layers that are not feature layers.
        ''' </summary>
        Public Property ZoomToType As ZoomToTypeEnum
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return Nothing
                Return fl.ZoomToType
            End Get
            Set(value As ZoomToTypeEnum)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.ZoomToType = value
            End Set
        End Property

#End Region

#Region "idetify / hotlink"

        Public ReadOnly Property CanHotlink As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.CanHyperlink
            End Get
        End Property

        ''' <summary>
        ''' Hotlink and identify exclude each other. Turning hotlink on routes IdentifyNone through
        ''' the IdentifyType setter, so its tab-width reset and notifications run. Turning hotlink
        ''' off leaves identify unchanged.
        ''' </summary>
        Public Property HasHotlink As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.UseArcMapAttributeHyperlink
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.UseArcMapAttributeHyperlink = value
                If value Then
                    fl.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyNone
                    Me.IdentifyType = fl.IdentifySettings.IdentifyType
                    OnPropertyChanged("HasIdentify")
                End If
            End Set
        End Property

        ''' <summary>
        ''' On sets IdentifyAsTable and turns hotlink off. Off sets IdentifyNone. Both values then
        ''' go through the IdentifyType setter so the tab-width handling runs.
        ''' </summary>
        Public Property HasIdentify As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False AndAlso fl.HasIdentify Then Return True
                Return False
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                If value Then fl.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsTable Else fl.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyNone
                If value Then fl.UseArcMapAttributeHyperlink = False
                Me.IdentifyType = fl.IdentifySettings.IdentifyType
                OnPropertyChanged("HasHotlink")
                OnPropertyChanged("VisibilityAdvancedAttributeInf")
            End Set
        End Property

        ''' <summary>
        ''' Choosing chart while no chart value fields are configured first opens the chart dialog.
        ''' If the dialog leaves none, the layer falls back to table mode and the setter exits
        ''' before touching the tab width. Otherwise the value is stored and the minimum
        ''' tab-container width is adjusted.
        ''' </summary>
        Public Property IdentifyType As IdentifyTypeEnum
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return IdentifyTypeEnum.IdentifyNone
                Return fl.IdentifySettings.IdentifyType
            End Get
            Set(value As IdentifyTypeEnum)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    If value = IdentifyTypeEnum.IdentifyAsChart Then
                        If fl.IdentifySettings.ChartValueFieldIDs.Count = 0 AndAlso Not _blnIdentifyTypeIsInRecursivMode Then ExecuteIdentifyAsChart(Nothing)
                        If fl.IdentifySettings.ChartValueFieldIDs.Count = 0 Then
                            fl.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsTable
                            If Not _blnIdentifyTypeIsInRecursivMode Then
                                _blnIdentifyTypeIsInRecursivMode = True
                                ' If the focused element is a RadioButton, it is unchecked so the
                                ' view does not show chart selected while the layer holds table.
                                ' The guard flag is set first, so a call back into this setter
                                ' during the uncheck skips the dialog.
                                Dim rb As RadioButton = TryCast(Keyboard.FocusedElement, RadioButton)
                                If rb IsNot Nothing Then
                                    rb.IsChecked = False
                                End If
                            End If
                            ' The guard is cleared on every path, so the next user choice is
                            ' handled normally.
                            _blnIdentifyTypeIsInRecursivMode = False
                            Exit Property
                        End If
                        _blnIdentifyTypeIsInRecursivMode = False
                    End If
                    _blnIdentifyTypeIsInRecursivMode = False
                    fl.IdentifySettings.IdentifyType = value

                    ' The width is zeroed first. Chart mode then sets it to
                    ' TabContainerWithChartsWidth, and every other mode calls
                    ' ResetTabContainerMinimumWidth with that same constant.
                    Project.MainTemplate.TabContainerMinimumWidth = 0
                    If fl.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsChart Then
                        Project.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithChartsWidth
                    Else
                        Project.MainTemplate.ResetTabContainerMinimumWidth(Constants.TabContainerWithChartsWidth)
                    End If
                End If
                ' The command property is announced so the view reads the command binding again
                ' after the mode changes.
                OnPropertyChanged("IdentifyType")
                OnPropertyChanged("IdentifyAsChartCommand")
            End Set
        End Property
#End Region

#Region "table"
        ''' <summary>
        ''' True only for feature layers with at least one relate name. A null name list reads
        ''' False.
        ''' </summary>
        Public ReadOnly Property HasTableRelates As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                If fl.TableRelateNames Is Nothing = False AndAlso fl.TableRelateNames.Count > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' "---" comes first as the no-relate choice, followed by the layer's relate names in their
        ''' stored order.
        ''' </summary>
        Public ReadOnly Property TableRelates As List(Of String)
            Get
                Dim lst As New List(Of String)
                lst.Add("---")
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    If Not fl.TableRelateNames Is Nothing Then
                        For Each relate As String In fl.TableRelateNames
                            lst.Add(relate)
                        Next
                    End If
                End If
                Return lst
            End Get
        End Property

        ''' <summary>
        ''' An empty stored relate reads as "---", and writing "---" stores String.Empty, so the two
        ''' forms round-trip. Layers that are not feature layers read String.Empty, which is not an
        ''' entry of TableRelates.
        ''' </summary>
        Public Property TableRelate As String
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    If String.IsNullOrEmpty(fl.TableRelate) Then Return "---"
                    Return fl.TableRelate
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    If value <> "---" Then
                        fl.TableRelate = value
                    Else
                        fl.TableRelate = String.Empty
                    End If
                End If
            End Set
        End Property

#End Region

#Region "hasQuery"

        ''' <summary>
        ''' Turning the query on sets the minimum tab-container width to the query width. Turning it
        ''' off calls the reset with that constant. The auto-combobox branch of SharedGeometryType
        ''' turns the query off through this setter, so the width is reset there too.
        ''' </summary>
        Public Property HasQuery As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.HasQuery
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.HasQuery = value
                If value Then
                    Project.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithQueryWidth
                Else
                    Project.MainTemplate.ResetTabContainerMinimumWidth(Constants.TabContainerWithQueryWidth)
                End If
                OnPropertyChanged("VisibilityAdvancedAttributeInf")
            End Set
        End Property

        ''' <summary>
        ''' Changing the table flag announces VisibilityAdvancedAttributeInf, because
        ''' NeedAdvancedAttributeInf counts HasTable.
        ''' </summary>
        Public Property HasTable As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.HasTable
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.HasTable = value
                OnPropertyChanged("VisibilityAdvancedAttributeInf")
            End Set
        End Property

#End Region

#Region "charts"

        ''' <summary>
        ''' Feature layers only; for other layers reads are False and writes are ignored.
        ''' </summary>
        Public Property UseMaptipForCharts As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.UseMaptipForCharts
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.UseMaptipForCharts = value
            End Set
        End Property

        ''' <summary>
        ''' Reads 1 for layers that are not feature layers, and writes to them are ignored.
        ''' </summary>
        Public Property ChartsScaleFactor As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return 1
                Return fl.ChartsScaleFactor
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return
                fl.ChartsScaleFactor = value
            End Set
        End Property

        ''' <summary>
        ''' Map tips for charts can be offered only when the feature layer has map tips.
        ''' </summary>
        Public ReadOnly Property CanUseMaptipForCharts As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing AndAlso fl.HasMaptips Then Return True
                Return False
            End Get
        End Property

#End Region

#Region "sharedGeometry"

        ''' <summary>
        ''' Shared modes need the layer to be in the legend. The IsLayerPartOfLegend setter
        ''' announces this property again.
        ''' </summary>
        Public ReadOnly Property CanSharedGeometry As Boolean
            Get
                If _objLayer Is Nothing OrElse _objLayer.IsLayerPartOfLegend = False Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Builds the localized option list in a fixed order. Standard is always present. Legend is
        ''' added for group layers that allow a scaled legend, and Combobox when the layer allows
        ''' it. ComboboxAuto follows the rule below, and Slider is added when ShowSliderTool is set
        ''' and the layer allows a slider.
        ''' </summary>
        Public ReadOnly Property SharedGeometryTypes() As List(Of String)
            Get
                Dim lst As New List(Of String)
                lst.Add(My.Resources.Strings.LayerPageView_SharedTypeStandard)
                If CanUseScaledLegend() Then
                    lst.Add(My.Resources.Strings.LayerPageView_SharedTypeLegend)
                End If
                If CanUseInCombobox() Then lst.Add(My.Resources.Strings.LayerPageView_SharedTypeCombobox)
                ' Auto combobox is offered only for feature layers that do not come from an
                ' XY event source.
                If Not _objLayer Is Nothing AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature AndAlso Not DirectCast(_objLayer, MVFeatureLayer).IsXYEventSource Then lst.Add(My.Resources.Strings.LayerPageView_SharedTypeComboboxAuto)
                If ShowSliderTool And CanUseSlider() Then lst.Add(My.Resources.Strings.LayerPageView_SharedTypeSlider)
                Return lst

            End Get
        End Property

        ''' <summary>
        ''' Maps the stored mode to its localized option. SharedGeomAsCombobox and
        ''' SharedGeomGroupCombobox both show as Combobox.
        ''' </summary>
        Public Property SharedGeometryType As String
            Get
                Dim selected As String = My.Resources.Strings.LayerPageView_SharedTypeStandard
                If _objLayer Is Nothing = False Then
                    Select Case _objLayer.SharedGeometryType
                        Case SharedGeometryEnum.SharedGeomAsSlider : selected = My.Resources.Strings.LayerPageView_SharedTypeSlider
                        Case SharedGeometryEnum.SharedGeomAsCombobox, SharedGeometryEnum.SharedGeomGroupCombobox : selected = My.Resources.Strings.LayerPageView_SharedTypeCombobox
                        Case SharedGeometryEnum.SharedGeomUniqueFeatures : selected = My.Resources.Strings.LayerPageView_SharedTypeComboboxAuto
                        Case SharedGeometryEnum.SharedGeomScaledLegend : selected = My.Resources.Strings.LayerPageView_SharedTypeLegend
                        Case SharedGeometryEnum.SharedGeomNothing : selected = My.Resources.Strings.LayerPageView_SharedTypeStandard
                    End Select
                    ' Reading this can change the layer. If the stored mode is no longer offered
                    ' in SharedGeometryTypes, the layer is reset to SharedGeomNothing and Standard is shown.
                    ' The legend mode is exempt and is kept even when not offered.
                    If Not SharedGeometryTypes.Contains(selected) And Not _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then
                        selected = My.Resources.Strings.LayerPageView_SharedTypeStandard
                        _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
                    End If
                End If
                Return selected
            End Get
            Set(value As String)
                ' Each call resets the slider width and the session auto-combobox flag before
                ' branching. Slider sets the width again. A value that matches no option leaves
                ' the layer's mode unchanged, but the cleanup and notifications below still run.
                If value Is Nothing Then Exit Property
                MyBase.Project.MainTemplate.ResetTabContainerMinimumWidth(Constants.TabContainerWidthSlider)
                _blnShowSharedTypeComboboxAuto = False
                If _objLayer Is Nothing = False Then
                    Select Case value
                        Case My.Resources.Strings.LayerPageView_SharedTypeSlider
                            _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider
                            MyBase.Project.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWidthSlider
                            OnPropertyChanged("VisibilityRasterSettingsSlider")
                            OnPropertyChanged("SliderFromFieldIndex")
                            OnPropertyChanged("SliderToFields")
                            OnPropertyChanged("SliderToFieldIndex")
                            ' The Slider and Combobox choices reset the legend to turned on,
                            ' turnable and not radio, the same as LegendSetting 0.
                            ResetLegendSettings()
                        Case My.Resources.Strings.LayerPageView_SharedTypeCombobox
                            ' A group layer becomes a group combobox. Any other layer becomes a
                            ' plain combobox.
                            If _objLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                                _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox
                            Else
                                _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox
                            End If
                            ResetLegendSettings()
                        Case My.Resources.Strings.LayerPageView_SharedTypeComboboxAuto
                            _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures
                            _blnShowSharedTypeComboboxAuto = True
                            If _lstLayerDefQueries Is Nothing Then _lstLayerDefQueries = New ObservableCollection(Of ComboDefQuery)
                            ' With no queries yet, -1 builds queries from the "---" entry and
                            ' writes them to the shared store. With queries already present, -2
                            ' keeps them.
                            If _lstLayerDefQueries.Count = 0 Then
                                ComboboxAutoFieldIndex = -1
                            Else
                                ComboboxAutoFieldIndex = -2
                            End If
                            OnPropertyChanged("ComboboxAutoFieldIndex")
                            ' Goes through the HasQuery setter so the query tab width is reset
                            ' too. CanQuery then reads False while this mode is chosen.
                            HasQuery = False
                            OnPropertyChanged("HasQuery")
                        Case My.Resources.Strings.LayerPageView_SharedTypeLegend
                            _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend
                            OnPropertyChanged("VisibilityLegendSettings")
                        Case My.Resources.Strings.LayerPageView_SharedTypeStandard
                            _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
                    End Select
                    ' Every mode except UniqueFeatures discards the definition queries both
                    ' locally and in the shared store. Example: switching from auto combobox to
                    ' Standard drops all of its queries.
                    If Not _objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then
                        _lstLayerDefQueries = New ObservableCollection(Of ComboDefQuery)
                        Project.SharedLayers.SetDefQueryForLayer(_objLayer.ID, Nothing)
                    End If

                    OnPropertyChanged("VisibilityDefaultSettingsLegend")
                    OnPropertyChanged("VisibilitySharedSlider")
                    OnPropertyChanged("VisibilityComboboxAutoLegend")
                    OnPropertyChanged("VisibilityComboboxGroupLegend")
                    OnPropertyChanged("VisibilityLegendSettings")
                    OnPropertyChanged("DataAccessModes")
                    OnPropertyChanged("CanQuery")
                    OnPropertyChanged("CanZoomTo")

                End If
            End Set
        End Property

#End Region

#Region "scale"

        ''' <summary>
        ''' The three Can properties that follow delegate to the feature layer and read False for
        ''' every other layer type.
        ''' </summary>
        Public ReadOnly Property CanDissolve() As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.CanDissolve
            End Get
        End Property
        Public ReadOnly Property CanPointClustering() As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.PointClusterSettings.CanActivated
            End Get
        End Property
        Public ReadOnly Property CanScaleSymbol() As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.CanScaleSymbol
            End Get
        End Property

#End Region

#Region "use"
        ''' <summary>
        ''' Follows this session's choice only. It becomes False once auto combobox is picked and
        ''' True again on any later shared-type change.
        ''' </summary>
        Public ReadOnly Property CanQuery As Boolean
            Get
                If _blnShowSharedTypeComboboxAuto Then Return False
                Return True
            End Get
        End Property

        Public ReadOnly Property CanTile As Boolean
            Get
                If _objLayer Is Nothing Then Return False
                Return _objLayer.CanTile

            End Get
        End Property

        ''' <summary>
        ''' Zoom-to is unavailable in UniqueFeatures mode. The SharedGeometryType setter announces
        ''' this property again.
        ''' </summary>
        Public ReadOnly Property CanZoomTo As Boolean
            Get
                If _objLayer Is Nothing Then Return False
                Return _objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomUniqueFeatures
            End Get
        End Property

#End Region

#Region "overview" 'overview

        ''' <summary>
        ''' Available for every layer type; a missing layer reads False.
        ''' </summary>
        Public Property DoLayerInOverview As Boolean
            Get
                Dim layer As MVLayer = _objLayer
                If Not layer Is Nothing Then Return layer.DoLayerInOverview
                Return False
            End Get
            Set(value As Boolean)
                Dim layer As MVLayer = _objLayer
                If Not layer Is Nothing Then layer.DoLayerInOverview = value
            End Set
        End Property

#End Region

#Region "legend"

        ''' <summary>
        ''' Changing this announces LegendSettings and CanSharedGeometry. The validation indexer
        ''' forces it to True while a non-standard shared type is selected.
        ''' </summary>
        Public Property IsLayerPartOfLegend As Boolean
            Get
                Dim layer As MVLayer = _objLayer
                If layer IsNot Nothing Then
                    Return layer.IsLayerPartOfLegend
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim layer As MVLayer = _objLayer
                If layer IsNot Nothing Then
                    layer.IsLayerPartOfLegend = value
                    OnPropertyChanged("LegendSettings")
                    OnPropertyChanged("CanSharedGeometry")
                End If


            End Set
        End Property

        ''' <summary>
        ''' A getter with side effects. Under LegHandlingAsArcMap it restores a saved value once,
        ''' clears it and returns True. Under any other handling it saves the current value, forces
        ''' expansion on and returns False. Example: the legend is not expanded, handling is auto,
        ''' and this is read once, so False is saved and the legend expands. After a switch to
        ''' LegHandlingAsArcMap, the next read restores False.
        ''' </summary>
        Public ReadOnly Property CanIsLegendExpanded As Boolean
            Get

                If Project.LegendTemplate.Handling = LegendHandlingEnum.LegHandlingAsArcMap Then
                    If _blnLegendIsExpandedDefault.HasValue Then
                        IsLegendExpanded = _blnLegendIsExpandedDefault.Value
                        OnPropertyChanged("IsLegendExpanded")
                        _blnLegendIsExpandedDefault = Nothing
                    End If
                    Return True
                Else
                    _blnLegendIsExpandedDefault = IsLegendExpanded
                    IsLegendExpanded = True
                    OnPropertyChanged("IsLegendExpanded")
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Layers without a legend read False, and writes to them are ignored.
        ''' </summary>
        Public Property IsLegendExpanded As Boolean
            Get
                Dim layer As MVLayer = _objLayer
                If layer IsNot Nothing AndAlso layer.Legend IsNot Nothing Then Return layer.Legend.IsExpanded

                Return False
            End Get
            Set(value As Boolean)
                Dim layer As MVLayer = _objLayer
                If layer IsNot Nothing AndAlso layer.Legend IsNot Nothing Then layer.Legend.IsExpanded = value
            End Set
        End Property
        ''' <summary>
        ''' Group, GPX, WMS and WMTS layers cannot appear in the overview. Every other type can. A
        ''' layer must be present.
        ''' </summary>
        Public ReadOnly Property IsOverViewAllowed() As Boolean
            Get
                Select Case _objLayer.LayerType
                    Case LayerTypeEnum.LayerTypeGroup
                        Return False
                    Case LayerTypeEnum.LayerTypeGPX
                        Return False
                    Case LayerTypeEnum.LayerTypeWMS, LayerTypeEnum.LayerTypeWMTS
                        Return False
                End Select
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Positions 0 to 3 of this array match the cases of LegendSetting.
        ''' </summary>
        Public ReadOnly Property LegendSettings() As String()
            Get
                Return New String() {My.Resources.Strings.LayerPageView_IsTurnable,
                                     My.Resources.Strings.LayerPageView_IsTurnableNot,
                                     My.Resources.Strings.LayerPageView_IsTurnedOn,
                                     My.Resources.Strings.LayerPageView_LegendRadioButton}
            End Get

        End Property
        ''' <summary>
        ''' The setter writes the three legend flags for cases 0 to 3 and ignores other numbers and
        ''' a missing legend. The getter checks radio first (3), then not turnable (1), then turned
        ''' on (0), and otherwise returns 2. Example: turnable False with turned-on False reads 1.
        ''' No legend reads 0.
        ''' </summary>
        Public Property LegendSetting() As Integer
            Set(value As Integer)
                Dim l As MVLegend = _objLayer.Legend
                If l Is Nothing Then Exit Property

                Select Case value
                    Case 0
                        l.IsTurnedOn = True
                        l.IsTurnable = True
                        l.IsRadioLegend = False
                    Case 1
                        l.IsTurnable = False
                        l.IsTurnedOn = True
                        l.IsRadioLegend = False
                    Case 2
                        l.IsTurnable = True
                        l.IsTurnedOn = False
                        l.IsRadioLegend = False
                    Case 3
                        l.IsTurnable = True
                        l.IsTurnedOn = True
                        l.IsRadioLegend = True
                    Case Else
                        Exit Property
                End Select

            End Set
            Get
                Dim l As MVLegend = _objLayer.Legend
                If Not l Is Nothing Then
                    If l.IsRadioLegend Then
                        Return 3
                    End If
                    If l.IsTurnable = False Then
                        Return 1
                    End If
                    If l.IsTurnedOn = True Then
                        Return 0
                    End If
                    Return 2
                End If
                Return 0
            End Get
        End Property
#End Region

#Region "raster relevant"

        ''' <summary>
        ''' The order of this list (Auto, None, Yes) is the order shown in the view.
        ''' </summary>
        Public ReadOnly Property TilingModes As List(Of String)
            Get
                Return New List(Of String) From {My.Resources.Strings.LayerPageView_TilingAuto, My.Resources.Strings.LayerPageView_TilingNone, My.Resources.Strings.LayerPageView_TilingYes}
            End Get
        End Property

        ''' <summary>
        ''' Only feature layers carry this mode here. Other layers read Auto and ignore writes. Text
        ''' that matches no option leaves the mode unchanged.
        ''' </summary>
        Public Property TilingMode As String
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    Select Case fl.TilingMode
                        Case TilingModeEnum.TilingModeAlways
                            Return My.Resources.Strings.LayerPageView_TilingYes
                        Case TilingModeEnum.TilingModeNone
                            Return My.Resources.Strings.LayerPageView_TilingNone
                        Case TilingModeEnum.TilinModeAuto
                            Return My.Resources.Strings.LayerPageView_TilingAuto
                    End Select
                End If
                Return My.Resources.Strings.LayerPageView_TilingAuto
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    Select Case value
                        Case My.Resources.Strings.LayerPageView_TilingAuto
                            fl.TilingMode = TilingModeEnum.TilinModeAuto
                        Case My.Resources.Strings.LayerPageView_TilingNone
                            fl.TilingMode = TilingModeEnum.TilingModeNone
                        Case My.Resources.Strings.LayerPageView_TilingYes
                            fl.TilingMode = TilingModeEnum.TilingModeAlways
                    End Select
                End If
                Return
            End Set
        End Property

        ''' <summary>
        ''' Reads the base layer's tiling mode, so it works for every layer type. Auto and Always
        ''' read True, None reads False, and no layer reads True.
        ''' </summary>
        Public Property DoRasterTiling As Boolean
            Get
                If _objLayer IsNot Nothing Then
                    Select Case _objLayer.TilingMode
                        Case TilingModeEnum.TilingModeAlways
                            Return True
                        Case TilingModeEnum.TilingModeNone
                            Return False
                        Case TilingModeEnum.TilinModeAuto
                            Return True
                    End Select

                End If
                Return True
            End Get
            Set(value As Boolean)
                If Not _objLayer Is Nothing Then
                    ' Setting True stores TilingModeAlways, not auto, so the auto state cannot be restored
                    ' through this property.
                    If value = True Then
                        _objLayer.TilingMode = TilingModeEnum.TilingModeAlways
                        Exit Property
                    End If
                    _objLayer.TilingMode = TilingModeEnum.TilingModeNone
                End If
            End Set
        End Property

        ''' <summary>
        ''' Non-raster layers can always toggle tiling.
        ''' </summary>
        Public ReadOnly Property EnableRasterTiling As Boolean
            Get
                Dim raster As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                ' Raster layers in any shared mode other than SharedGeomNothing cannot toggle tiling. All
                ' other layers can.
                If raster IsNot Nothing AndAlso raster.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Any change, on or off, also turns off the attribute hyperlink. The properties that
        ''' depend on clustering are then announced again.
        ''' </summary>
        Public Property DoPointClustering As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    Return fl.PointClusterSettings.IsActivated
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then
                    fl.PointClusterSettings.IsActivated = value
                    fl.UseArcMapAttributeHyperlink = False
                    OnPropertyChanged("CanTile")
                    OnPropertyChanged("CanScaleSymbol")
                    OnPropertyChanged("CanHotlink")
                    OnPropertyChanged("DoScaleSymbol")
                    OnPropertyChanged("HasHotlink")
                End If
            End Set
        End Property

        Public Property DoScaleSymbol As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    Return fl.DoScaleSymbol
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    fl.DoScaleSymbol = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Applies to any layer type and reads the base layer directly.
        ''' </summary>
        Public Property DoSliderForLayerOpacity As Boolean
            Get
                Return _objLayer.DoSliderForLayerOpacity
            End Get
            Set(value As Boolean)
                _objLayer.DoSliderForLayerOpacity = value
            End Set
        End Property

#End Region

#Region "dataset"

        ''' <summary>
        ''' The simplification chooser is offered only when the feature layer allows it.
        ''' </summary>
        Public ReadOnly Property CanGeoSimplify As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.CanGeoSimplify
            End Get
        End Property

        Public Property DoDissolve As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.DoDissolve
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then fl.DoDissolve = value
            End Set
        End Property

        Public ReadOnly Property GeoSimplifications As List(Of GeoSimplification)
            Get
                Return _lstGeoSimplifications
            End Get
        End Property

        ''' <summary>
        ''' True for any mode other than GeoSimplificationNone. The GeoSimplification setter
        ''' announces it again.
        ''' </summary>
        Public ReadOnly Property DoGeoSimplify As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                If fl.GeoSimplificationMode = GeoSimplificationEnum.GeoSimplificationNone Then Return False
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Return Nothing converts to the enum's zero value for layers that are not feature layers.
        ''' </summary>
        Public Property GeoSimplification As GeoSimplificationEnum
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return Nothing
                Return fl.GeoSimplificationMode
            End Get
            Set(value As GeoSimplificationEnum)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then
                    fl.GeoSimplificationMode = value
                    OnPropertyChanged("DoGeoSimplify")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Reads 0 for layers that are not feature layers, and writes to them are ignored.
        ''' </summary>
        Public Property GeoSimplificationValue As Double
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return 0
                Return fl.GeoSimplificationValue
            End Get
            Set(value As Double)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then fl.GeoSimplificationValue = value
            End Set
        End Property

#End Region

#Region "scaleRange"

        ''' <summary>
        ''' Requires expert mode, a layer in the legend, a feature layer, no project reference scale
        ''' and a scale range on the layer. Each check returns False as soon as it fails.
        ''' </summary>
        Public ReadOnly Property CanUseReferenceScale As Boolean
            Get
                If ExpertMode = False Then Return False
                If Not IsLayerPartOfLegend Then Return False
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                If _blnHasReferenceScale Then Return False
                Return fl.HasScaleRange

            End Get
        End Property

        ''' <summary>
        ''' Always False, whatever the layer.
        ''' </summary>
        Public ReadOnly Property CanCharacter2Picture As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Feature layers only; other layers read False and ignore writes.
        ''' </summary>
        Public Property UseReferenceScale As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    Return fl.UseScaleRangeAsReferenceScale
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    fl.UseScaleRangeAsReferenceScale = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Feature layers only; other layers read False and ignore writes.
        ''' </summary>
        Public Property DoCharacter2Picture As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    Return fl.DoCharacterToPicture
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    fl.DoCharacterToPicture = value
                End If
            End Set
        End Property

#End Region

#Region "chartSettings"

        ''' <summary>
        ''' Layers that are not feature layers read True. Any write, True or False, sets the layer's
        ''' OidFieldIndex to -1.
        ''' </summary>
        Public Property IsOid As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return True
                Return fl.OidIsFeatureIndex
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.OidFieldIndex = -1
            End Set
        End Property

        ''' <summary>
        ''' Lists every feature field. If no field has the current OidFieldIndex as its ID, a
        ''' synthetic "FID" entry carrying that ID is put first, so the current index always has a
        ''' matching entry. Example: with OidFieldIndex -1 and field IDs 0 to 3, the list is FID(-1)
        ''' followed by the four fields.
        ''' </summary>
        Public ReadOnly Property OidFields As List(Of MVFieldInfo)
            Get
                Dim lst As New List(Of MVFieldInfo)
                If Not _objLayer Is Nothing AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                    Dim fl As MVFeatureLayer = DirectCast(_objLayer, MVFeatureLayer)
                    Dim oidExist As Boolean = False
                    For Each field As MVFieldInfo In fl.Fields
                        If field.ID = fl.OidFieldIndex Then oidExist = True
                        lst.Add(field)
                    Next
                    If Not oidExist Then
                        lst.Insert(0, New MVFieldInfo With {.Name = "FID", .ID = fl.OidFieldIndex})
                    End If
                Else
                    ' Layers that are not feature layers get a single "FID" entry with ID -1.
                    lst.Add(New MVFieldInfo With {.Name = "FID", .ID = -1})
                End If
                Return lst
            End Get
        End Property

        ''' <summary>
        ''' Reads -1 for layers that are not feature layers, and writes to them are ignored.
        ''' </summary>
        Public Property OidFieldIndex As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return -1
                Return fl.OidFieldIndex
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.OidFieldIndex = value
            End Set
        End Property

#End Region

#Region "displayField"

        ''' <summary>
        ''' Returns a copy of the feature fields, so changes to the result do not touch the layer.
        ''' Other layers get a single "FID" entry with ID -1.
        ''' </summary>
        Public ReadOnly Property DisplayFields As List(Of MVFieldInfo)
            Get
                Dim lst As New List(Of MVFieldInfo)
                If Not _objLayer Is Nothing AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                    Dim fl As MVFeatureLayer = DirectCast(_objLayer, MVFeatureLayer)
                    lst = New List(Of MVFieldInfo)(fl.Fields)
                Else
                    lst.Add(New MVFieldInfo With {.Name = "FID", .ID = -1})
                End If
                Return lst
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the layer's indexed DisplayFieldIndex with argument 1 in both
        ''' directions.
        ''' </summary>
        Public Property DisplayFieldIndex As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return -1
                Return fl.DisplayFieldIndex(1)
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.DisplayFieldIndex(1) = value
            End Set
        End Property

#End Region

#Region "pointClusterType"
        ''' <summary>
        ''' True only for feature layers whose cluster settings allow the Cluster type. Other layers
        ''' get an empty list and read False.
        ''' </summary>
        Public ReadOnly Property PointClustersVisible As Boolean
            Get
                Return PointClusterTypes.Count > 1
            End Get
        End Property
        ''' <summary>
        ''' Offers "Image" and sometimes "Cluster". "Circle" is not offered here, although
        ''' PointClusterType reads and writes it.
        ''' </summary>
        Public ReadOnly Property PointClusterTypes As List(Of String)
            Get
                Dim lst As New List(Of String)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return lst
                lst = New List(Of String) From {"Image"}
                If fl.PointClusterSettings.CanTypeCluster Then lst.Add("Cluster")
                Return lst
            End Get
        End Property
        ''' <summary>
        ''' Text that matches no cluster type leaves the setting unchanged. Layers that are not
        ''' feature layers read String.Empty.
        ''' </summary>
        Public Property PointClusterType As String
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    Select Case fl.PointClusterSettings.ClusterType
                        Case ClusterTypeEnum.ClusterTypeImage
                            Return "Image"
                        Case ClusterTypeEnum.CluterTypeCircle
                            Return "Circle"
                        Case ClusterTypeEnum.ClusterTypeCluster
                            Return "Cluster"
                    End Select
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                Select Case value
                    Case "Image"
                        fl.PointClusterSettings.ClusterType = ClusterTypeEnum.ClusterTypeImage
                    Case "Circle"
                        fl.PointClusterSettings.ClusterType = ClusterTypeEnum.CluterTypeCircle
                    Case "Cluster"
                        fl.PointClusterSettings.ClusterType = ClusterTypeEnum.ClusterTypeCluster
                End Select
            End Set
        End Property
#End Region

#Region "access data"

        ''' <summary>
        ''' True only when the feature layer has more than one available join to choose from.
        ''' </summary>
        Public ReadOnly Property NeedsJoin As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                If fl.AvailableTableJoins.Count > 1 Then Return True
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Needs ShowDatabaseTool, a non-empty data source name in the project's database settings,
        ''' a feature layer, and the settings' approval for this layer.
        ''' </summary>
        Public ReadOnly Property CanDatabaseAccess As Boolean
            Get
                If Me.ShowDatabaseTool Then
                    If String.IsNullOrEmpty(Project.DatabaseSettings.DataSourceName) Then Return False
                    Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                    If fl Is Nothing Then Return False
                    Return Project.DatabaseSettings.CanActivated(_objLayer)
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Legend rendering from the database applies only in the geometry and map-rendering access
        ''' modes. The DataAccessMode setter announces this property again.
        ''' </summary>
        Public ReadOnly Property CanUseDataAccessLegend As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    If fl.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Or fl.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Then Return True
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Reads False unless access is possible, then asks the database settings. The setter is
        ''' ignored when access is not possible.
        ''' </summary>
        Public Property DoDatabaseAccess As Boolean
            Get
                If CanDatabaseAccess = False Then Return False
                Return Project.DatabaseSettings.IsActivated(_objLayer)
            End Get
            Set(value As Boolean)
                If CanDatabaseAccess = False Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                If value Then
                    fl.DatabaseAccess = DatabaseAccessEnum.DBAccessAttributes
                    ' Turning access on starts in attributes mode and registers the table
                    ' relationship under the join currently chosen in DataAccessJoin. Turning it
                    ' off sets DBAccessNone and removes the layer from the database settings.
                    Project.DatabaseSettings.AddTableRelationship(fl, DataAccessJoin)
                Else
                    fl.DatabaseAccess = DatabaseAccessEnum.DBAccessNone
                    Project.DatabaseSettings.RemoveLayer(fl)
                End If
                OnPropertyChanged("IsOidEnabled")
                OnPropertyChanged("DataAccessTable")
                OnPropertyChanged("DataAccessMode")
                OnPropertyChanged("CanUseDataAccessLegend")
                OnPropertyChanged("ZoomToFields")

                'ggf. zoomToField Prüfen
                If fl.ZoomtoFieldIndex.Count > 0 Then
                    Dim fi As MVFieldInfo = fl.GetField(fl.ZoomtoFieldIndex.Item(0))
                    If Not fi Is Nothing AndAlso Not Project.DatabaseSettings.IsFieldAvailable(fl, fi.Name) Then
                        ZoomToFieldIndex = -1
                        OnPropertyChanged("ZoomToFieldIndex")
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' The table name is stored in the project's database settings, keyed by the layer, not on
        ''' the layer itself.
        ''' </summary>
        Public Property DataAccessTable As String
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    Return Project.DatabaseSettings.TableName(fl)
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    Project.DatabaseSettings.TableName(fl) = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Feature layers only; other layers read False and ignore writes.
        ''' </summary>
        Public Property DataAccessUseLegend As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                Return fl.DatabaseAccessUseLegendRendering
            End Get
            Set(value As Boolean)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Exit Property
                fl.DatabaseAccessUseLegendRendering = value
            End Set
        End Property

        ''' <summary>
        ''' True when identify, query, table or any zoom-to field is in use. DataAccessModes and
        ''' DataAccessMode drop the attributes mode when this is False.
        ''' </summary>
        Public ReadOnly Property NeedAdvancedAttributeInf() As Boolean
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return False
                If fl.HasIdentify Or fl.HasQuery Or fl.HasTable Or fl.ZoomtoFieldIndex.Count > 0 Then Return True
                Return False

            End Get
        End Property

        ''' <summary>
        ''' A getter with side effects. When joins exist, it sets DataAccessJoin to the relationship
        ''' already stored for the layer, or else to the first join, and announces it. Because that
        ''' setter registers the relationship while access is on, reading this list can write to the
        ''' database settings. Example: joins A and B with B stored means B is registered again.
        ''' </summary>
        Public ReadOnly Property DataAccessJoins() As List(Of String)
            Get
                Dim lst As New List(Of String)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    For Each relate As TableRelationship In fl.AvailableTableJoins
                        lst.Add(relate.Name)
                    Next
                End If
                If lst.Count > 0 Then
                    If Not String.IsNullOrEmpty(Project.DatabaseSettings.RelationshipName(_objLayer)) Then
                        DataAccessJoin = Project.DatabaseSettings.RelationshipName(_objLayer)
                    Else
                        DataAccessJoin = lst.Item(0)
                    End If
                    OnPropertyChanged("DataAccessJoin")
                End If
                Return lst
            End Get
        End Property

        ''' <summary>
        ''' Stores the name even when database access is off. While access is on, the relationship
        ''' is registered again under the new name.
        ''' </summary>
        Public Property DataAccessJoin As String
            Get
                Return _strDataAccessJoin
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                _strDataAccessJoin = value
                If DoDatabaseAccess Then
                    Project.DatabaseSettings.AddTableRelationship(_objLayer, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The attributes mode is dropped in slider mode or when no advanced attribute settings are
        ''' in use. The remaining modes are listed as map rendering, then geometry.
        ''' </summary>
        Public ReadOnly Property DataAccessModes() As String()
            Get
                Dim strAttributes As String = My.Resources.Strings.LayerPageView_DataAccessAttributes
                Dim strGeometry As String = My.Resources.Strings.LayerPageView_DataAccessGeometries
                Dim strMapRenderer As String = My.Resources.Strings.LayerPageView_DataAccessMapRendering
                If SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeSlider Or Not NeedAdvancedAttributeInf Then Return {strMapRenderer, strGeometry}
                Return {strAttributes, strMapRenderer, strGeometry}
            End Get
        End Property

        ''' <summary>
        ''' The fallback text follows the same rule as DataAccessModes: attributes normally, map
        ''' rendering when attributes are not offered. While access is on, the layer's own mode
        ''' wins, and DBAccessNone falls back to that default.
        ''' </summary>
        Public Property DataAccessMode() As String
            Get
                Dim strAttributes As String = My.Resources.Strings.LayerPageView_DataAccessAttributes
                If SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeSlider Or Not NeedAdvancedAttributeInf Then strAttributes = My.Resources.Strings.LayerPageView_DataAccessMapRendering
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing And DoDatabaseAccess Then
                    Select Case fl.DatabaseAccess
                        Case DatabaseAccessEnum.DBAccessAttributes
                            Return My.Resources.Strings.LayerPageView_DataAccessAttributes
                        Case DatabaseAccessEnum.DBAccessGeometry
                            Return My.Resources.Strings.LayerPageView_DataAccessGeometries
                        Case DatabaseAccessEnum.DBAccessMapRendering
                            Return My.Resources.Strings.LayerPageView_DataAccessMapRendering
                    End Select
                End If
                Return strAttributes
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                ' Changes apply only while database access is on. A string matching no mode stores
                ' DBAccessNone.
                If Not fl Is Nothing And DoDatabaseAccess Then
                    Select Case value
                        Case My.Resources.Strings.LayerPageView_DataAccessAttributes
                            fl.DatabaseAccess = DatabaseAccessEnum.DBAccessAttributes
                        Case My.Resources.Strings.LayerPageView_DataAccessGeometries
                            fl.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry
                        Case My.Resources.Strings.LayerPageView_DataAccessMapRendering
                            fl.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering
                        Case Else
                            fl.DatabaseAccess = DatabaseAccessEnum.DBAccessNone
                    End Select
                End If
                OnPropertyChanged("CanUseDataAccessLegend")
            End Set
        End Property

        ''' <summary>
        ''' Only point and multipoint feature layers get the geometry option. This returns a
        ''' Visibility value, not a string.
        ''' </summary>
        Public ReadOnly Property VisibilityDataAccessGeometry As Visibility
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl IsNot Nothing Then
                    If fl.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint Or fl.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                        Return Visibility.Visible
                    End If
                End If
                Return Visibility.Collapsed
            End Get
        End Property

#End Region

#Region "raster"
        ''' <summary>
        ''' A raster layer is checked first, then a raster catalog. Any other layer reads a fixed
        ''' 92, and writes to it are ignored.
        ''' </summary>
        Public Property CompressionRate As Integer
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.RasterCompressionRate
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.RasterCompressionRate
                    End If
                End If
                Return 92
            End Get
            Set(value As Integer)
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then layer.RasterCompressionRate = value : Exit Property
                Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                If Not rasterCatalog Is Nothing Then rasterCatalog.RasterCompressionRate = value
            End Set
        End Property

        ''' <summary>
        ''' Compression applies only to the jpg format. The RasterFormat setter announces this
        ''' property again.
        ''' </summary>
        Public ReadOnly Property HasCompressionRate As Boolean
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.RasterFormat = RasterFormatEnum.jpg
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.RasterFormat = RasterFormatEnum.jpg
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A maximum level of -1 is the Auto level that RasterLevel shows. Turning the limit on
        ''' takes the layer's default maximum level, and turning it off stores -1. RasterLevels is
        ''' announced again in both cases.
        ''' </summary>
        Public Property HasRasterMaxZoomLevel As Boolean
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return Not (layer.RasterMaxZoomLevel = -1)
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return Not (rasterCatalog.RasterMaxZoomLevel = -1)
                    End If
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    If Not value Then
                        layer.RasterMaxZoomLevel = -1
                    Else
                        layer.RasterMaxZoomLevel = layer.GetDefaultRasterMaxZoomLevel
                    End If
                    OnPropertyChanged("RasterLevels")
                    Exit Property
                End If
                Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                If Not rasterCatalog Is Nothing Then
                    If Not value Then
                        rasterCatalog.RasterMaxZoomLevel = -1
                    Else
                        rasterCatalog.RasterMaxZoomLevel = rasterCatalog.GetDefaultRasterMaxZoomLevel
                    End If
                    OnPropertyChanged("RasterLevels")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A slider group layer answers through its first sublayer when that sublayer is a raster
        ''' layer. Other layers read False.
        ''' </summary>
        Public ReadOnly Property RasterCanUseTransparency As Boolean
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.CanUseTransparency
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.CanUseTransparency
                    Else
                        Dim ll As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                        If Not ll Is Nothing AndAlso ll.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider AndAlso TypeOf ll.SubLayers(0) Is MVRasterLayer Then
                            ' For slider group layers a raster first sublayer answers for the whole
                            ' group.
                            Dim rl As MVRasterLayer = DirectCast(ll.SubLayers(0), MVRasterLayer)
                            Return rl.CanUseTransparency
                        End If
                    End If
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Raster layers and raster catalogs only. Unlike RasterCanUseTransparency, there is no
        ''' slider-group path here.
        ''' </summary>
        Public Property RasterUseTransparency As Boolean
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.UseTransparency
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.UseTransparency
                    End If
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    layer.UseTransparency = value
                    Exit Property
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.UseTransparency = value
                    End If
                    Exit Property
                End If
            End Set
        End Property

        ''' <summary>
        ''' "Auto" comes first, then the default maximum level counting down to 1. Example: a
        ''' default of 5 gives Auto, 5, 4, 3, 2, 1. A default below 1, or a layer that is neither
        ''' raster nor catalog, gives only Auto.
        ''' </summary>
        Public ReadOnly Property RasterLevels As String()
            Get
                Dim lst As New List(Of String)
                lst.Add("Auto")
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    For i As Integer = layer.GetDefaultRasterMaxZoomLevel To 1 Step -1
                        lst.Add(i.ToString)
                    Next
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        For i As Integer = rasterCatalog.GetDefaultRasterMaxZoomLevel To 1 Step -1
                            lst.Add(i.ToString)
                        Next
                        Return lst.ToArray
                    End If
                End If
                Return lst.ToArray
            End Get

        End Property

        ''' <summary>
        ''' A level of -1 reads "Auto". When setting, "auto" in any case stores -1. Text that does
        ''' not parse stores 0, because Integer.TryParse sets its result to 0 on failure.
        ''' </summary>
        Public Property RasterLevel As String
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing AndAlso layer.RasterMaxZoomLevel <> -1 Then
                    Return layer.RasterMaxZoomLevel.ToString
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing AndAlso rasterCatalog.RasterMaxZoomLevel <> -1 Then
                        Return rasterCatalog.RasterMaxZoomLevel.ToString
                    End If
                End If
                Return "Auto"
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim level As Integer = -1
                If Not value.ToLower = "auto" Then
                    Integer.TryParse(value, level)
                End If
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    layer.RasterMaxZoomLevel = level
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.RasterMaxZoomLevel = level
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property RasterFormats As String()
            Get
                Dim raster As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                ' A jpg or png source offers only "Png". Other sources offer every RasterFormatEnum name.
                If Not raster Is Nothing AndAlso raster.ImageFileType = RasterTypeEnum.RasterTypeWWW Then
                    Return New String() {"Png"}
                Else
                    Return System.Enum.GetNames(GetType(RasterFormatEnum))
                End If

            End Get
        End Property
        ''' <summary>
        ''' Reads the format's enum name, or the name of enum value 0 for other layers. The setter
        ''' needs an exact RasterFormatEnum name, because Enum.Parse throws otherwise. RasterFormats
        ''' supplies such names.
        ''' </summary>
        Public Property RasterFormat As String
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return System.Enum.GetName(GetType(RasterFormatEnum), layer.RasterFormat)
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return System.Enum.GetName(GetType(RasterFormatEnum), rasterCatalog.RasterFormat)
                    Else
                        Return System.Enum.GetName(GetType(RasterFormatEnum), 0)
                    End If
                End If

            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    layer.RasterFormat = System.Enum.Parse(GetType(RasterFormatEnum), value)
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.RasterFormat = System.Enum.Parse(GetType(RasterFormatEnum), value)
                    End If
                End If
                OnPropertyChanged("HasCompressionRate")
                OnPropertyChanged("RasterCanUseTransparency")
                OnPropertyChanged("RasterUseTransparency")
            End Set
        End Property

        ''' <summary>
        ''' Reads True while the layer has no custom tile source, unless the session flag is off.
        ''' Setting True clears the tile source on the raster layer or catalog. Setting False only
        ''' stores the flag, so the getter reads False from then on.
        ''' </summary>
        Public Property RasterAutoTiling As Boolean
            Get
                If Not _blnRasterAutoTiling Then Return False
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return String.IsNullOrEmpty(layer.RasterTileSource)
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return String.IsNullOrEmpty(rasterCatalog.RasterTileSource)
                    End If
                End If
                Return True
            End Get
            Set(value As Boolean)
                _blnRasterAutoTiling = value
                If value Then
                    Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                    If Not layer Is Nothing Then
                        layer.RasterTileSource = String.Empty
                    End If
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.RasterTileSource = String.Empty
                    End If
                    OnPropertyChanged("TileSource")
                    Exit Property
                End If
            End Set
        End Property
        ''' <summary>
        ''' The setter needs an existing folder. Raster layers also need a "0" subfolder in it,
        ''' while catalogs need only the folder. A refused value leaves the source unchanged and
        ''' raises no notification.
        ''' </summary>
        Public Property TileSource As String
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.RasterTileSource
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.RasterTileSource
                    End If
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                If Directory.Exists(value) = False Then Exit Property
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    If Not Directory.Exists(Path.Combine(value, "0")) Then Exit Property
                    layer.RasterTileSource = value
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.RasterTileSource = value
                    End If
                End If
                OnPropertyChanged("RasterAutoTiling")
            End Set
        End Property

        ''' <summary>
        ''' The only tile sizes offered: 256 and 512.
        ''' </summary>
        Public ReadOnly Property TileSizes As Integer()
            Get
                Return New Integer() {256, 512}
            End Get
        End Property

        ''' <summary>
        ''' Raster layers and catalogs only; other layers read 256 and ignore writes.
        ''' </summary>
        Public Property TileSize As Integer
            Get
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    Return layer.RasterTileSize
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        Return rasterCatalog.RasterTileSize
                    End If
                End If
                Return 256
            End Get
            Set(value As Integer)
                Dim layer As MVRasterLayer = TryCast(_objLayer, MVRasterLayer)
                If Not layer Is Nothing Then
                    layer.RasterTileSize = value
                    Exit Property
                Else
                    Dim rasterCatalog As MVRasterCatalogLayer = TryCast(_objLayer, MVRasterCatalogLayer)
                    If Not rasterCatalog Is Nothing Then
                        rasterCatalog.RasterTileSize = value
                    End If
                    Exit Property
                End If
            End Set
        End Property

#End Region

#End Region

#Region "methods"

        ''' <summary>
        ''' Rebuilds the zoom-to lists and applies any stored auto-combobox queries again before the
        ''' base update. _lstFields is not rebuilt here.
        ''' </summary>
        Friend Overrides Sub Update()

            CreateDoZoomToFields()
            CreateCanZoomToFields()
            LookForAutoCombobox()
            MyBase.Update()
        End Sub

        ''' <summary>
        ''' Puts the legend into the same state as LegendSetting 0: turned on, turnable and not a
        ''' radio legend.
        ''' </summary>
        Private Sub ResetLegendSettings()
            If _objLayer Is Nothing = False Then
                If _objLayer.Legend Is Nothing = False Then
                    _objLayer.Legend.IsTurnedOn = True
                    _objLayer.Legend.IsTurnable = True
                    _objLayer.Legend.IsRadioLegend = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only group layers can offer a scaled legend.
        ''' </summary>
        Private Function CanUseScaledLegend() As Boolean
            Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
            If grouplayer Is Nothing Then Return False

            Return grouplayer.CanUseScaledLegend

        End Function
        Private Function CanUseInCombobox() As Boolean

            Return _objLayer.CanUseInCombobox

        End Function
        ''' <summary>
        ''' Stored queries for this layer switch the page into auto-combobox mode. Setting
        ''' SharedGeometryType with an empty local list runs ComboboxAutoFieldIndex = -1, which
        ''' writes freshly built queries to the store. The lines that follow load the stored list
        ''' locally, keep it with -2, and write it back over those built queries.
        ''' </summary>
        Private Sub LookForAutoCombobox()
            Dim defQueries As List(Of ComboDefQuery) = Project.SharedLayers.GetDefQueryForLayer(_objLayer.ID)
            If defQueries.Count > 0 Then
                SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeComboboxAuto
                _lstLayerDefQueries = New ObservableCollection(Of ComboDefQuery)(defQueries)
                ComboboxAutoFieldIndex = -2
                OnPropertyChanged("SharedGeometryType")
                Project.SharedLayers.SetDefQueryForLayer(_objLayer.ID, defQueries)
            End If
        End Sub

#Region "methods init"

        ''' <summary>
        ''' Feature layers contribute their class fields. Every other layer type gets only the "---"
        ''' entry.
        ''' </summary>
        Private Function CreateAutoComboboxFieldList() As List(Of MVFieldInfo)
            Dim lst As New List(Of MVFieldInfo)
            If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                lst = DirectCast(_objLayer, MVFeatureLayer).GetClassFields
            End If
            ' "---" with ID -1 is put first in the auto-combobox field list, for feature
            ' layers and all others.
            lst.Insert(0, New MVFieldInfo With {.Name = "---", .ID = -1})
            Return lst
        End Function

        Private Function CreateFieldList() As List(Of MVFieldInfo)
            Dim lst As New List(Of MVFieldInfo)
            ' Inactive layers get an empty list, without the "---" entry. Active layers always get
            ' "---" (ID -1) first, followed by the fields of feature layers only.
            If _objLayer.IsActive Then
                If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                    lst.AddRange(DirectCast(_objLayer, MVFeatureLayer).Fields)
                End If
                lst.Insert(0, New MVFieldInfo With {.Name = "---", .ID = -1})
            End If
            Return lst
        End Function

        ''' <summary>
        ''' Adds one entry per GeoSimplificationEnum value, in enum order. The value 2 is skipped
        ''' for polygon layers. Layers that are not feature layers get an empty list.
        ''' </summary>
        Private Sub CreateGeoSimplificationsList()
            _lstGeoSimplifications = New List(Of GeoSimplification)
            Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
            If fl Is Nothing = False Then
                For Each geoSimpIndex As Object In [Enum].GetValues(GetType(GeoSimplificationEnum))
                    If CType(geoSimpIndex, Int32) = 2 And fl.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then Continue For
                    _lstGeoSimplifications.Add(New GeoSimplification(CType(geoSimpIndex, Int32)))
                Next
            End If
        End Sub

        ''' <summary>
        ''' One entry per ZoomToTypeEnum value, in enum order.
        ''' </summary>
        Private Sub CreateZoomToTypesList()
            _lstZoomToTypes = New List(Of ZoomToType)
            For Each geoZoomToType As Object In [Enum].GetValues(GetType(ZoomToTypeEnum))
                _lstZoomToTypes.Add(New ZoomToType(CType(geoZoomToType, Int32)))
            Next
        End Sub

        ''' <summary>
        ''' Resolves each stored zoom-to ID through GetField, in stored order, and skips a field
        ''' that is already present.
        ''' </summary>
        Private Sub CreateDoZoomToFields()
            _lstDoZoomToFields = New ObservableCollection(Of MVFieldInfo)
            If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                Dim fl As MVFeatureLayer = DirectCast(_objLayer, MVFeatureLayer)
                For Each id As Integer In fl.ZoomtoFieldIndex
                    Dim fieldinfo As MVFieldInfo = fl.GetField(id)
                    If Not _lstDoZoomToFields.Contains(fieldinfo) Then
                        _lstDoZoomToFields.Add(fieldinfo)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' With database access on, lists every field from _lstFields that the database provides,
        ''' without leaving out fields already chosen. Without access, it lists the active feature
        ''' layer's fields whose IDs are not already in the zoom-to list.
        ''' </summary>
        Private Sub CreateCanZoomToFields()
            _lstCanZoomToFields = New ObservableCollection(Of MVFieldInfo)
            If _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                If Me.DoDatabaseAccess Then
                    For Each fieldinfo As MVFieldInfo In _lstFields.FindAll(Function(l As MVFieldInfo) Project.DatabaseSettings.IsFieldAvailable(_objLayer, l.Name))
                        _lstCanZoomToFields.Add(fieldinfo)
                    Next
                Else
                    If _objLayer.IsActive AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                        Dim fl As MVFeatureLayer = DirectCast(_objLayer, MVFeatureLayer)
                        For Each fieldinfo As MVFieldInfo In fl.Fields
                            If Not fl.ZoomtoFieldIndex.Contains(fieldinfo.ID) Then
                                _lstCanZoomToFields.Add(fieldinfo)
                            End If
                        Next

                    End If
                End If
            End If
        End Sub

#End Region

#End Region

#Region "slider"

        ''' <summary>
        ''' Set by other code in the assembly. SharedGeometryTypes offers the slider only while this
        ''' is set.
        ''' </summary>
        Friend Property ShowSliderTool As Boolean

        Private Function CanUseSlider() As Boolean
            Return _objLayer.CanUseSlider
        End Function


#Region "slider from fields"

        ''' <summary>
        ''' Integer, Long and Double fields from _lstFields, wrapped read-only so the view cannot
        ''' change the list.
        ''' </summary>
        Public ReadOnly Property SliderFromFields As ReadOnlyCollection(Of MVFieldInfo)
            Get
                Dim lst As List(Of MVFieldInfo) = _lstFields.FindAll(Function(l) l.ValueType = FieldValueTypeEnum.ValueTypeInteger Or l.ValueType = FieldValueTypeEnum.ValueTypeLong Or l.ValueType = FieldValueTypeEnum.ValueTypeDouble)
                Return New ReadOnlyCollection(Of MVFieldInfo)(lst)
            End Get
        End Property

        ''' <summary>
        ''' Changing the start field announces SliderToFields again, because that list begins at
        ''' this field.
        ''' </summary>
        Public Property SliderFromFieldIndex As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return -1
                Return fl.SliderFromFieldIndex
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then
                    fl.SliderFromFieldIndex = value
                    OnPropertyChanged("SliderToFields")
                End If
            End Set
        End Property

#End Region

#Region "slider to fields"

        ''' <summary>
        ''' Lists the numeric fields from the start field onward, in _lstFields order. Example:
        ''' numeric IDs 2, 5 and 8 with start field 5 give [5, 8]. An unset end field (-1) defaults
        ''' to the last entry, 8, and is written to the layer by this getter. A start field that
        ''' matches no numeric field gives an empty list.
        ''' </summary>
        Public ReadOnly Property SliderToFields As ReadOnlyCollection(Of MVFieldInfo)
            Get
                Dim lst As New List(Of MVFieldInfo)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If Not fl Is Nothing Then
                    Dim lstReached As Boolean = False
                    For Each field As MVFieldInfo In _lstFields
                        Select Case field.ValueType
                            Case FieldValueTypeEnum.ValueTypeInteger, FieldValueTypeEnum.ValueTypeLong, FieldValueTypeEnum.ValueTypeDouble
                                If field.ID = fl.SliderFromFieldIndex Then lstReached = True
                                If lstReached Then lst.Add(field)
                        End Select
                    Next
                    If fl.SliderToFieldIndex = -1 And lst.Count > 0 Then
                        fl.SliderToFieldIndex = lst.Item(lst.Count - 1).ID
                        OnPropertyChanged("SliderToFieldIndex")
                    End If
                End If
                Return New ReadOnlyCollection(Of MVFieldInfo)(lst)
            End Get
        End Property

        ''' <summary>
        ''' Reads -1 for layers that are not feature layers, and writes to them are ignored.
        ''' </summary>
        Public Property SliderToFieldIndex As Integer
            Get
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing Then Return -1
                Return fl.SliderToFieldIndex
            End Get
            Set(value As Integer)
                Dim fl As MVFeatureLayer = TryCast(_objLayer, MVFeatureLayer)
                If fl Is Nothing = False Then fl.SliderToFieldIndex = value
            End Set
        End Property

#End Region

#Region "slider raster relevant"

        ''' <summary>
        ''' Needs a slider group layer and a visible tab container. Each read that returns Visible
        ''' announces SliderRasterFormats again.
        ''' </summary>
        Public ReadOnly Property VisibilityRasterSettingsSlider() As String
            Get
                Dim group As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If group IsNot Nothing And Project.MainTemplate.TabContainerIsVisible Then
                    If group.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                        OnPropertyChanged("SliderRasterFormats")
                        Return "Visible"
                    End If
                End If
                Return "Collapsed"
            End Get
        End Property

        ''' <summary>
        ''' The result is "Png" unless a raster first sublayer decides otherwise. Reading it also
        ''' sets SliderRasterFormat to that sublayer's format. In slider mode, that writes the
        ''' format to every raster sublayer, so reading aligns them all with the first one.
        ''' </summary>
        Public ReadOnly Property SliderRasterFormats As String()
            Get
                Dim lst As String() = New String() {"Png"}
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                ' The first sublayer decides what is offered. A jpg or png source offers only "Png";
                ' anything else offers every RasterFormatEnum name.
                If Not grouplayer Is Nothing AndAlso grouplayer.SubLayers.Count > 0 AndAlso TypeOf grouplayer.SubLayers(0) Is MVRasterLayer Then
                    If DirectCast(grouplayer.SubLayers(0), MVRasterLayer).ImageFileType <> RasterTypeEnum.RasterTypeWWW Then
                        lst = System.Enum.GetNames(GetType(RasterFormatEnum))
                    End If
                    SliderRasterFormat = System.Enum.GetName(GetType(RasterFormatEnum), DirectCast(grouplayer.SubLayers(0), MVRasterLayer).RasterFormat)
                    OnPropertyChanged("SliderRasterFormat")
                End If
                Return lst
            End Get
        End Property
        ''' <summary>
        ''' Reads the first sublayer's format, or the name of enum value 0. The setter applies the
        ''' parsed name to every raster sublayer and skips the others. The value must be an exact
        ''' RasterFormatEnum name for Enum.Parse.
        ''' </summary>
        Public Property SliderRasterFormat As String
            Get
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If grouplayer Is Nothing = False AndAlso grouplayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider AndAlso TypeOf grouplayer.SubLayers(0) Is MVRasterLayer Then
                    Return System.Enum.GetName(GetType(RasterFormatEnum), DirectCast(grouplayer.SubLayers(0), MVRasterLayer).RasterFormat)
                Else
                    Return System.Enum.GetName(GetType(RasterFormatEnum), 0)
                End If
            End Get
            Set(value As String)
                If value Is Nothing Then Exit Property
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If grouplayer Is Nothing = False AndAlso grouplayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                    For Each sublayer As MVLayer In grouplayer.SubLayers
                        Dim rl As MVRasterLayer = TryCast(sublayer, MVRasterLayer)
                        If rl IsNot Nothing Then
                            rl.RasterFormat = System.Enum.Parse(GetType(RasterFormatEnum), value)
                        End If
                    Next
                End If
                OnPropertyChanged("SliderRasterCanUseTransparency")
                OnPropertyChanged("SliderRasterUseTransparency")
            End Set
        End Property
        ''' <summary>
        ''' Only the first sublayer is consulted, and it must be a raster layer.
        ''' </summary>
        Public ReadOnly Property SliderRasterCanUseTransparency As Boolean
            Get
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If Not grouplayer Is Nothing AndAlso grouplayer.SubLayers.Count > 0 AndAlso TypeOf grouplayer.SubLayers(0) Is MVRasterLayer Then
                    Return DirectCast(grouplayer.SubLayers(0), MVRasterLayer).CanUseTransparency
                End If
                Return False
            End Get

        End Property

        ''' <summary>
        ''' Reads the first sublayer's flag. The setter writes the flag to every raster sublayer of
        ''' a slider group.
        ''' </summary>
        Public Property SliderRasterUseTransparency As Boolean
            Get
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If Not grouplayer Is Nothing AndAlso grouplayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider AndAlso TypeOf grouplayer.SubLayers(0) Is MVRasterLayer Then
                    Return DirectCast(grouplayer.SubLayers(0), MVRasterLayer).UseTransparency
                End If
                Return False
            End Get
            Set(value As Boolean)
                Dim grouplayer As MVGroupLayer = TryCast(_objLayer, MVGroupLayer)
                If grouplayer Is Nothing = False AndAlso grouplayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                    For Each rl As MVRasterLayer In grouplayer.SubLayers.OfType(Of MVRasterLayer)()
                        rl.UseTransparency = value
                    Next
                End If
            End Set
        End Property

#End Region

#End Region

#Region "validation"

        ''' <summary>
        ''' Validation lookup by property name. While a non-standard shared type is selected, a
        ''' layer outside the legend is put back into it and no error is reported, because shared
        ''' modes need the layer in the legend (see CanSharedGeometry). Example: slider mode with
        ''' the layer out of the legend sets IsLayerPartOfLegend to True. Other names are passed to
        ''' the base.
        ''' </summary>
        Default Public Overrides ReadOnly Property Item(ByVal columnName As String) As String
            Get
                If columnName = "IsLayerPartOfLegend" AndAlso (Not SharedGeometryType = My.Resources.Strings.LayerPageView_SharedTypeStandard And Not IsLayerPartOfLegend) Then
                    IsLayerPartOfLegend = True
                    OnPropertyChanged("IsLayerPartOfLegend")
                    Return String.Empty
                End If
                Return MyBase.Item(columnName)
            End Get
        End Property

#End Region

    End Class

End Namespace
