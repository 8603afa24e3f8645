' Groups map layers by the geometry source they can share and keeps that grouping per handle,
' which is either the default handle or a group layer's ID. From that grouping it writes the
' per-layer color JSON files, the shared legend HTML and the startup JavaScript calls that select
' the first color map. AddLayers must run first: it fills two per-handle dictionaries that map
' layer ID to source, one for layers that keep their own geometry and one for roots whose geometry
' other layers reuse. IsLayerWithSharedGeometry, GetSharedLayerIDForLayer and GetRootLayer read
' those dictionaries, so the writers can point a layer's legend at its root layer and that root's
' field number. Filter-query combobox lists are stored separately per layer ID and round-trip
' through Serialize and DeSerialize.
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Collections.ObjectModel

Namespace Tools

    ''' <summary>
    ''' The tool holds its state across calls: the per-handle dictionaries and the latching Has*
    ''' flags persist until Reset runs. IsActivated is derived from that state and is never stored.
    ''' </summary>
    Public Class SharedLayersTool
        Inherits BaseTool

#Region "fields"

        ''' <summary>
        ''' Used as the handle in the HTML and JavaScript output of Save,
        ''' WriteSharedLegendForGrouplayer and WriteJSDocSettings. The AddLayers and
        ''' WriteSymbologySettings overloads without a handle use the key "default" instead. Because
        ''' the value is numeric, GetButtonText writes it without quotes.
        ''' </summary>
        Private ReadOnly DefaultHandleId As String = "1"

        ''' <summary>
        ''' The three Has* flags can only be switched on through their properties. Reset is the one
        ''' place that clears the slider and combobox flags.
        ''' </summary>
        Private _blnHasSliders As Boolean
        Private _blnHasLayersInCombobox As Boolean
        Private _blnHasSharedLegend As Boolean
        Private _blnSliderComboUseOneGeometry As Boolean
        ''' <summary>
        ''' Becomes True on every assignment to SliderComboUseOneGeometry, even when the value does
        ''' not change. The constructor and DeSerialize clear it again after their own assignments.
        ''' </summary>
        Private _blnSliderComboUseOneGeometryHasChanged As Boolean = False
        ''' <summary>
        ''' Maps a handle to a dictionary of root layer ID to source string. Other layers with an
        ''' equal source reuse that root's geometry. Each source appears at most once per handle,
        ''' because AddLayers only adds a source here when it is absent.
        ''' </summary>
        Private _lstLayersHasSharedGeometry As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Maps a handle to a dictionary of layer ID to source string for layers that export their
        ''' own geometry. NeedsTiling treats the first key a handle's dictionary yields as its root
        ''' layer.
        ''' </summary>
        Private _lstLayersHasOwnGeometry As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Maps a feature layer ID to its filter-query combobox entries. SetDefQueryForLayer never
        ''' stores an empty list, so a non-zero Count means at least one layer has entries.
        ''' </summary>
        Private _lstLayersDefQuery As Dictionary(Of String, List(Of ComboDefQuery))

#End Region

#Region "constructor"

        ''' <summary>
        ''' Sets the export defaults: the legend is turnable, on, expanded and expandable; sliders
        ''' keep separate geometry; and there is no tab, activate button or animation.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            CanActivated = True
            UseOwnTab = False
            UseActivateButton = False
            UseAnimation = False
            ForceOneGeometry = False
            LegendIsTurnable = True
            LegendIsTurnedOn = True
            LegendIsExpanded = True
            LegendCanExpanded = True
            SliderComboUseOneGeometry = False
            ' The SliderComboUseOneGeometry setter on the line above marks the value as changed.
            ' The flag is cleared here so a new tool does not report a change. Swapping these two
            ' lines would leave the flag True.
            _blnSliderComboUseOneGeometryHasChanged = False
            _blnHasSharedLegend = False
            _blnHasSliders = False
            _blnHasLayersInCombobox = False
            _lstLayersHasOwnGeometry = New Dictionary(Of String, Dictionary(Of String, String))
            _lstLayersHasSharedGeometry = New Dictionary(Of String, Dictionary(Of String, String))
            _lstLayersDefQuery = New Dictionary(Of String, List(Of ComboDefQuery))
        End Sub

#End Region

#Region "properties"

        ''' <summary>
        ''' The tool counts as active when any slider, combobox layer, shared legend or filter-query
        ''' list exists. For example, a single stored filter-query list is enough to make it True.
        ''' The setter discards its value, and XmlIgnore keeps the property out of DoSerialize.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore>
        Public Overrides Property IsActivated As Boolean
            Get
                If HasSliders = False And HasLayersInCombobox = False And HasSharedLegend = False And HasAutoCombobox = False Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' The setter latches: assigning False is ignored, so once a slider has been registered the
        ''' flag stays True until Reset.
        ''' </summary>
        Friend Property HasSliders As Boolean
            Get
                Return _blnHasSliders
            End Get
            Set(value As Boolean)
                If value Then
                    _blnHasSliders = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Latches like HasSliders. Reset does not clear this flag.
        ''' </summary>
        Friend Property HasSharedLegend As Boolean
            Get
                Return _blnHasSharedLegend
            End Get
            Set(value As Boolean)
                If value Then
                    _blnHasSharedLegend = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Latches like HasSliders and is cleared only by Reset.
        ''' </summary>
        Friend Property HasLayersInCombobox As Boolean
            Get
                Return _blnHasLayersInCombobox
            End Get
            Set(value As Boolean)
                If value Then
                    _blnHasLayersInCombobox = value
                End If
            End Set
        End Property

        Public ReadOnly Property HasAutoCombobox As Boolean
            Get
                ' Derived from the filter-query store, so it follows SetDefQueryForLayer and
                ' DeSerialize without its own field.
                Return _lstLayersDefQuery.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Asks each handle in the own-geometry store in turn and stops at the first handle that
        ''' reports the layer as shared. It returns False when no handle does.
        ''' </summary>
        Friend ReadOnly Property IsLayerWithSharedGeometry(checkLayer As MVLayer) As Boolean
            Get
                For Each handleId As String In _lstLayersHasOwnGeometry.Keys
                    If IsLayerWithSharedGeometry(checkLayer, handleId) Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Checks run in this order: a layer that cannot share returns False; a slider returns
        ''' True; an ID in the own-geometry map returns False; an ID in the shared map returns True.
        ''' Otherwise the raw source is looked up among the shared sources. For example, combobox B
        ''' with source "roads", merged into root A where shared holds A="roads", returns True
        ''' through that last lookup.
        ''' </summary>
        Friend ReadOnly Property IsLayerWithSharedGeometry(checkLayer As MVLayer, handleId As String) As Boolean
            Get
                Dim lstLayersHasOwnGeometry As New Dictionary(Of String, String)
                Dim lstLayersHasSharedGeometry As New Dictionary(Of String, String)
                ' Unknown handles yield fresh empty dictionaries, so the lookups below simply find
                ' nothing instead of failing.
                DictionariesForHandle(handleId, lstLayersHasOwnGeometry, lstLayersHasSharedGeometry)
                If CanShareGeometry(checkLayer) = False Then
                    Return False
                ElseIf checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                    Return True
                ElseIf lstLayersHasOwnGeometry.ContainsKey(checkLayer.ID) Then
                    'Nur um die Geometrie am Server löschen zu können 
                    Return False
                ElseIf lstLayersHasSharedGeometry.ContainsKey(checkLayer.ID) Then
                    'Nur um die Geometrie am Server löschen zu können 
                    Return True
                Else
                    'auf die Quellen 
                    Dim strSource As String = AOHelpers.GetSourceFromLayer(checkLayer.Layer)

                    If lstLayersHasSharedGeometry.ContainsValue(strSource) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' When True, the map-tip, symbol and field comparisons in AddLayers pass without checking
        ''' details. The legend field must still exist in the root layer.
        ''' </summary>
        Public Property ForceOneGeometry As Boolean

        Public Property UseOwnTab As Boolean

        Public Property UseActivateButton As Boolean

        Public Property UseAnimation As Boolean

        ''' <summary>
        ''' Auto handling adds mv_showLegend calls and the noLeg class. AsArcMap gives the legend
        ''' label a for attribute that toggles the panel.
        ''' </summary>
        Public Property LegendHandling As LegendHandlingEnum

        Public Property LegendIsTurnable As Boolean

        Public Property LegendIsTurnedOn As Boolean

        Public Property LegendCanExpanded As Boolean

        Public Property LegendIsExpanded As Boolean

        ''' <summary>
        ''' When False, AddLayers, GetSharedLayerIDForLayer and NeedsTiling prefix a slider's source
        ''' with "#". Sliders then group only with sliders, never with combobox layers on the same
        ''' data.
        ''' </summary>
        Public Property SliderComboUseOneGeometry As Boolean
            Get
                Return _blnSliderComboUseOneGeometry
            End Get
            Set(value As Boolean)
                _blnSliderComboUseOneGeometry = value
                _blnSliderComboUseOneGeometryHasChanged = True
            End Set
        End Property

        Friend ReadOnly Property SliderComboUseOneGeometryHasChanged As Boolean
            Get
                Return _blnSliderComboUseOneGeometryHasChanged
            End Get
        End Property

        ''' <summary>
        ''' Only feature layers whose legend uses class-break or unique-value rendering can share
        ''' geometry. A layer without a legend returns False; the AndAlso guard prevents reading
        ''' RendererType in that case.
        ''' </summary>
        Public Shared Function CanShareGeometry(checkLayer As MVLayer) As Boolean
            If checkLayer.LayerType <> LayerTypeEnum.LayerTypeFeature Then
                Return False
            ElseIf checkLayer.Legend IsNot Nothing AndAlso (checkLayer.Legend.RendererType = RendererTypeEnum.RendererTypeClassBreak Or checkLayer.Legend.RendererType = RendererTypeEnum.RendererTypeUniqueValue) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Replaces any earlier list for the layer. Passing Nothing or an empty list therefore
        ''' removes the layer's entry, which can turn HasAutoCombobox off.
        ''' </summary>
        Public Sub SetDefQueryForLayer(strLayerId As String, lstDefQueries As List(Of ComboDefQuery))
            If _lstLayersDefQuery.ContainsKey(strLayerId) Then
                _lstLayersDefQuery.Remove(strLayerId)
            End If

            If lstDefQueries IsNot Nothing AndAlso lstDefQueries.Count > 0 Then
                _lstLayersDefQuery.Add(strLayerId, lstDefQueries)
            End If
        End Sub

        ''' <summary>
        ''' Returns the stored list itself when present. The empty list built for unknown IDs is not
        ''' stored, so adding items to it registers nothing.
        ''' </summary>
        Public Function GetDefQueryForLayer(strLayerId As String) As List(Of ComboDefQuery)
            If _lstLayersDefQuery.ContainsKey(strLayerId) Then
                Return _lstLayersDefQuery(strLayerId)
            Else
                Return New List(Of ComboDefQuery)
            End If
        End Function

        'Für Shared Legend 
        Friend Function GetSharedLayerIDForLayer(checkLayer As MVLayer) As String
            ' Returns the first non-empty answer across handles, or an empty string when no handle
            ' knows the layer.
            Dim result As String = String.Empty
            For Each handleId As String In _lstLayersHasOwnGeometry.Keys
                result = GetSharedLayerIDForLayer(checkLayer, handleId)
                If String.IsNullOrEmpty(result) = False Then
                    Return result
                End If
            Next
            Return result
        End Function

        'Für Shared Legend 
        Friend Function GetSharedLayerIDForLayer(checkLayer As MVLayer, handleId As String) As String
            ' Answers which layer's geometry and legend file this layer uses. A layer listed in
            ' either map under its own ID is its own root. Otherwise the root is the shared entry
            ' whose source equals the layer's source.
            Dim lstLayersHasOwnGeometry As New Dictionary(Of String, String)
            Dim lstLayersHasSharedGeometry As New Dictionary(Of String, String)
            DictionariesForHandle(handleId, lstLayersHasOwnGeometry, lstLayersHasSharedGeometry)
            If CanShareGeometry(checkLayer) = False Then
                Return String.Empty
            ElseIf lstLayersHasOwnGeometry.ContainsKey(checkLayer.ID) Then
                Return checkLayer.ID
            Else
                If lstLayersHasSharedGeometry.ContainsKey(checkLayer.ID) Then
                    Return checkLayer.ID
                End If
                Dim strSource As String = AOHelpers.GetSourceFromLayer(checkLayer.Layer)
                ' The slider prefix has to match the one AddLayers used. Otherwise a slider with
                ' separate geometry would be matched to a combobox root on the same source.
                If checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider And SliderComboUseOneGeometry = False Then 'einen Geometrie getrennt 
                    strSource = "#" & strSource
                End If
                If lstLayersHasSharedGeometry.ContainsValue(strSource) Then
                    ' AddLayers adds a source to the shared map only when it is absent, so exactly
                    ' one entry matches and Single returns it. For example, shared holding
                    ' A="roads" makes combobox B on "roads" return "A".
                    Return lstLayersHasSharedGeometry.Single(Function(layer As KeyValuePair(Of String, String)) layer.Value = strSource).Key
                End If
            End If
            Return String.Empty
        End Function

        'Für Shared Legend 
        Friend Function GetSharedLayerIDFieldForLayer(checkLayer As MVLayer, rootLayer As MVFeatureLayer, databaseSettings As DatabaseTool, lookForAutoCombobox As Boolean) As String()
            ' The two-element result holds the legend layer ID in slot 0 and the legend field
            ' number in slot 1. Both start as Nothing, and callers test slot 1 with IsNullOrEmpty.
            Dim result As String() = New String(1) {}
            Dim legendLayerId As String = GetSharedLayerIDForLayer(checkLayer)
            Dim useMainLayer As Boolean = False
            'Check fields
            If IsLayerWithSharedGeometry(checkLayer) And String.IsNullOrEmpty(legendLayerId) = False Then
                useMainLayer = True
            End If
            'Check Dabasetool 
            If databaseSettings.IsActivated() Then
                'für Datenbank-Export vorbereitet 
                Dim checkFLayer As MVFeatureLayer = TryCast(checkLayer, MVFeatureLayer)
                If checkFLayer IsNot Nothing Then
                    If checkFLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Or checkFLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Then
                        useMainLayer = True
                    End If
                End If
            End If
            If useMainLayer = False Then
                'Legende mit einem einzelnen Layer oder einem Group Layer 
                Dim defQueryLayer As MVDefQueriesLayer = TryCast(checkLayer, MVDefQueriesLayer)
                ' With lookForAutoCombobox, a filter-query layer reports its own LayerId, so the
                ' option value points at that filtered layer rather than its parent.
                If defQueryLayer IsNot Nothing And lookForAutoCombobox = True Then
                    result(0) = defQueryLayer.LayerId
                Else
                    result(0) = checkLayer.ID
                End If
            Else
                'Wenn die Legende auf einen anderen Layer als die Originallayer zugreifen muss
                Dim checkFLayer As MVFeatureLayer = TryCast(checkLayer, MVFeatureLayer)
                If checkFLayer IsNot Nothing Then
                    result(0) = legendLayerId
                    ' The field number is resolved against rootLayer when one is passed. A layer
                    ' that is its own root gets its number from its own fields.
                    result(1) = GetLegendFieldNumber(checkLayer, rootLayer, databaseSettings)
                Else
                    result(0) = checkLayer.ID
                End If
            End If
            Return result
        End Function

        Friend Sub AddLayers(sharedLayers As List(Of MVLayer))
            ' The handleless overload files layers under the key "default".
            AddLayers(sharedLayers, "default")
        End Sub


        ''' <summary>
        ''' Loads the handle's stored dictionaries, or empty ones, places each layer, and stores the
        ''' dictionaries back at the end. Layers added across several calls with the same handle
        ''' therefore accumulate. A layer ID already present in a dictionary makes Add throw
        ''' ArgumentException.
        ''' </summary>
        Friend Sub AddLayers(sharedLayers As List(Of MVLayer), handleId As String)
            Dim lstLayersHasSharedGeometry As New Dictionary(Of String, String)
            Dim lstLayersHasOwnGeometry As New Dictionary(Of String, String)
            DictionariesForHandle(handleId, lstLayersHasOwnGeometry, lstLayersHasSharedGeometry)

            'somebody has somehow guaranteed, that all given layers can, in principle, share the same geometry.
            For Each checkLayer As MVLayer In sharedLayers
                ' Group comboboxes are not placed themselves. Their usable sublayers are placed
                ' under a handle named after the group, so they only merge with each other.
                If checkLayer.LayerType = LayerTypeEnum.LayerTypeGroup And checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                    'for group combos, look for active and valid subplayers, that are no groups themselves
                    Dim lstLayers As List(Of MVLayer) = New List(Of MVLayer)(DirectCast(checkLayer, MVGroupLayer).SubLayers)
                    lstLayers = lstLayers.FindAll(Function(l As MVLayer) As Boolean
                                                      If Not l.IsActiveAndValid Then
                                                          Return False
                                                      End If
                                                      Return l.LayerType <> LayerTypeEnum.LayerTypeGroup
                                                  End Function)
                    AddLayers(lstLayers, checkLayer.ID)
                Else
                    'if check layer is a slider layer, his source name is marked with "#"
                    Dim strSource As String = AOHelpers.GetSourceFromLayer(checkLayer.Layer)
                    If Me.CanShareGeometry(checkLayer) Then
                        If checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider And SliderComboUseOneGeometry = False Then 'einen Geometrie getrennt 
                            strSource = "#" & strSource
                        End If
                        ' A source not yet seen under this handle starts a new group. A slider
                        ' becomes a shared root at once; any other layer becomes an own-geometry
                        ' root. For example, the first combobox layer A on "roads" yields own
                        ' A="roads".
                        If Not lstLayersHasOwnGeometry.ContainsValue(strSource) And Not lstLayersHasSharedGeometry.ContainsValue(strSource) Then
                            'source id not present in handle 
                            If checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                                lstLayersHasSharedGeometry.Add(checkLayer.ID, strSource) 'source id not present in sliders
                            Else
                                lstLayersHasOwnGeometry.Add(checkLayer.ID, strSource) 'source id not present in combobox
                            End If
                        Else
                            'this layer seems to be identical to a layer that was already put into the lstLayersHasOwnGeometry or lstLayersHasSharedGeometry
                            'check if layers coincide
                            Dim lstSameSourceLayers As New List(Of String)
                            ' Candidate roots are collected from the shared map when the source is
                            ' already there, otherwise from the own-geometry map.
                            If lstLayersHasSharedGeometry.ContainsValue(strSource) Then
                                Dim lstOtherSourceLayers = From layer In lstLayersHasSharedGeometry
                                                           Where layer.Value = strSource
                                                           Select layer
                                For Each layer As KeyValuePair(Of String, String) In lstOtherSourceLayers
                                    lstSameSourceLayers.Add(layer.Key)
                                Next
                            Else
                                Dim lstOtherSourceLayers = From layer In lstLayersHasOwnGeometry
                                                           Where layer.Value = strSource
                                                           Select layer
                                For Each layer As KeyValuePair(Of String, String) In lstOtherSourceLayers
                                    lstSameSourceLayers.Add(layer.Key)
                                Next
                            End If

                            Dim blnIdent As Boolean = False
                            Dim strIdentKey As String = String.Empty
                            ' CanShareGeometry passed, so the layer has feature type and is
                            ' treated as an MVFeatureLayer.
                            Dim objMVLayer As MVFeatureLayer = DirectCast(checkLayer, MVFeatureLayer)
                            For Each strKey As String In lstSameSourceLayers
                                strIdentKey = strKey
                                ' Candidate roots are looked up only in the list passed to this
                                ' call, so a root and the layers that merge into it must arrive
                                ' together.
                                Dim objRootLayer As MVFeatureLayer = DirectCast(sharedLayers.ToList.Find(Function(l As MVLayer) l.ID = strIdentKey), MVFeatureLayer)
                                ' Layers that belong to a datagraph never merge. Candidates whose
                                ' type is unique features are never used as roots.
                                If objMVLayer.IsPartOfDatagraph = False AndAlso objRootLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomUniqueFeatures Then
                                    ' All four comparisons run, since And does not short-circuit,
                                    ' and all must hold. The first candidate that passes becomes
                                    ' the root.
                                    If GeometriesAreIdentical(objMVLayer, objRootLayer) And FieldsAreIdentical(objMVLayer, objRootLayer) And SymbolsAreIdentical(objMVLayer, objRootLayer) And MapTipsAreIdentical(objMVLayer, objRootLayer) Then
                                        blnIdent = True
                                        Exit For
                                    End If
                                End If
                            Next

                            'objMVLayer is identical to layer with ID strIdentKey or not.

                            If blnIdent Then
                                'fügt den Slider in die lstLayersHasSharedGeometry 
                                If lstLayersHasSharedGeometry.ContainsValue(strSource) = False Then
                                    ' On a match, the root moves from the own-geometry map to the
                                    ' shared map under its own ID. The matching layer is added to
                                    ' neither map and is later found through its source. For
                                    ' example, own A="roads" plus an identical B becomes shared
                                    ' A="roads", with A removed from own.
                                    lstLayersHasSharedGeometry.Add(strIdentKey, strSource)
                                    'löscht den MainLayer aus lstLayersHasOwnGeometry 
                                    lstLayersHasOwnGeometry.Remove(strIdentKey)
                                End If
                            Else
                                ' A layer on a known source that differs from every candidate
                                ' keeps its own geometry, so several own entries can carry the
                                ' same source.
                                lstLayersHasOwnGeometry.Add(checkLayer.ID, strSource)
                            End If
                        End If
                    Else
                        ' Layers that cannot share are always recorded as own geometry under their
                        ' ID.
                        lstLayersHasOwnGeometry.Add(checkLayer.ID, strSource)
                    End If

                    ' Tiling is only ever switched on here and never reset, so a layer flagged in
                    ' an earlier call stays flagged.
                    If NeedsTiling(checkLayer, lstLayersHasOwnGeometry) = True Then
                        checkLayer.DoTile = True
                    End If
                End If
            Next
            ' Stores the dictionaries back, which creates the handle if it is new.
            _lstLayersHasOwnGeometry(handleId) = lstLayersHasOwnGeometry
            _lstLayersHasSharedGeometry(handleId) = lstLayersHasSharedGeometry
        End Sub

        Friend Sub WriteSymbologySettings(layerList As ReadOnlyCollection(Of MVLayer), databaseSettings As DatabaseTool)
            ' Uses the same "default" key as the handleless AddLayers.
            WriteSymbologySettings(layerList, databaseSettings, "default")
        End Sub

        ''' <summary>
        ''' Writes each relevant layer's color symbols as JSON, then closes the files with
        ''' EndWriteJsonFile. Own-geometry files close right after their layer is written.
        ''' Shared-root files close once after the loop, so every layer writing into a root's file
        ''' has finished before the closing bracket is added.
        ''' </summary>
        Friend Sub WriteSymbologySettings(layerList As ReadOnlyCollection(Of MVLayer), databaseSettings As DatabaseTool, handleId As String)
            Dim lstLayersHasSharedGeometry As New Dictionary(Of String, String)
            Dim lstLayersHasOwnGeometry As New Dictionary(Of String, String)
            DictionariesForHandle(handleId, lstLayersHasOwnGeometry, lstLayersHasSharedGeometry)
            ' The root persists across iterations. GetRootLayer only replaces it when a layer
            ' needs a different root, which saves repeated list searches.
            Dim rootLayer As MVFeatureLayer = Nothing

            For Each mvLayer As MVLayer In layerList
                If mvLayer.IsActiveAndValid = False Then
                    'do nothin'
                ElseIf mvLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing Then
                    'do nothin'
                ElseIf mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then
                    'fuer Scaled Legend: subplayer der nichtvisiblen Modellgruppenlayer werden einzeln abgearbeitet, wenn sie nicht datagraph sind 
                    For Each mvL As MVLayer In DirectCast(mvLayer, MVGroupLayer).SubLayers
                        WriteSymbologySettings(mvL, rootLayer, databaseSettings)
                        EndWriteJsonFile(mvL.ID)
                    Next
                ElseIf mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                    Dim lstLayers As List(Of MVLayer) = New List(Of MVLayer)(DirectCast(mvLayer, MVGroupLayer).SubLayers)
                    lstLayers = lstLayers.FindAll(Function(l As MVLayer) As Boolean
                                                      If Not l.IsActiveAndValid Then
                                                          Return False
                                                      End If
                                                      Return l.LayerType <> LayerTypeEnum.LayerTypeGroup
                                                  End Function)
                    ' Recurses with the group's ID as handle, mirroring how AddLayers filed the
                    ' sublayers.
                    WriteSymbologySettings(New ReadOnlyCollection(Of MVLayer)(lstLayers), databaseSettings, mvLayer.ID)
                Else
                    '##############################################################
                    'well, first check for new layer style
                    If mvLayer.LayerType = LayerTypeEnum.LayerTypeDefQueries Then
                        ' A filter-query layer is written through its root layer, so the loop
                        ' variable is replaced before the shared-geometry checks.
                        mvLayer = DirectCast(mvLayer, MVDefQueriesLayer).RootLayer
                    End If
                    If Me.IsLayerWithSharedGeometry(mvLayer) Then
                        GetRootLayer(mvLayer, layerList.ToList(), rootLayer)
                    End If
                    WriteSymbologySettings(mvLayer, rootLayer, databaseSettings)
                    ' Shared roots are skipped here because other layers may still append to their
                    ' files. The loop after this one closes them.
                    If lstLayersHasOwnGeometry.ContainsKey(mvLayer.ID) Then
                        EndWriteJsonFile(mvLayer.ID)
                    End If
                End If
            Next
            For Each handlerKey As String In lstLayersHasSharedGeometry.Keys
                EndWriteJsonFile(handlerKey)
            Next
        End Sub

        ''' <summary>
        ''' Writes to the legend file of the layer's root when the layer shares geometry, otherwise
        ''' to its own file. Layers without sharing and unique-feature layers are skipped. The field
        ''' number is filled in only for feature layers that either share geometry or have database
        ''' access.
        ''' </summary>
        Private Sub WriteSymbologySettings(objLayer As MVLayer, objRootLayer As MVFeatureLayer, objDatabaseTool As DatabaseTool)
            If objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing And objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomUniqueFeatures Then
                Dim objFLayer As MVFeatureLayer = TryCast(objLayer, MVFeatureLayer)
                Dim legendLayerId As String = objLayer.ID
                'If SharedGeometrie true, handle speziell behandeln ...

                Dim lstSymbols As List(Of SymbolValue) = New List(Of SymbolValue)
                If IsLayerWithSharedGeometry(objLayer) Then
                    'bei shared Geometrie die orinallegendid an NIL senden ...
                    legendLayerId = GetSharedLayerIDForLayer(objLayer)
                    ' IsLayerWithSharedGeometry returns True only after CanShareGeometry
                    ' succeeded, so Legend is not Nothing here.
                    lstSymbols = objLayer.Legend.GetColorList()
                End If

                Dim strLegendFieldNumber As String = String.Empty
                If objFLayer IsNot Nothing And lstSymbols.Count > 0 Then
                    strLegendFieldNumber = GetLegendFieldNumber(objFLayer, objRootLayer, objDatabaseTool)
                End If
                ' The AndAlso guard ensures objFLayer exists before its DatabaseAccess is read,
                ' even though the inner And evaluates both sides.
                If objFLayer IsNot Nothing AndAlso (objDatabaseTool IsNot Nothing And objFLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone) Then
                    strLegendFieldNumber = GetLegendFieldNumber(objFLayer, objRootLayer, objDatabaseTool)
                End If
                ' The path is legendLayerId followed by "col_json.js" in the embedded-files
                ' folder, which is the same name EndWriteJsonFile later closes.
                Dim strFilePath As String = Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), legendLayerId & "col_json.js")
                ' When that file is missing, non-group layers pass an empty path to
                ' WriteSymbolsAsJson instead.
                If Not File.Exists(strFilePath) And objLayer.LayerType <> LayerTypeEnum.LayerTypeGroup Then
                    strFilePath = String.Empty
                End If
                objLayer.Legend.WriteSymbolsAsJson(strLegendFieldNumber, True, strFilePath)
            End If
        End Sub

        ''' <summary>
        ''' Wraps Save's output in a Dojo ContentPane with fixed title and heading text. Nothing is
        ''' written unless sliders or combobox layers exist.
        ''' </summary>
        Friend Sub SaveInOwnTab(objWrite As StreamWriter, exportProject As MVProject)
            With objWrite
                If HasSliders Or HasLayersInCombobox Then
                    .WriteLine("<div data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'Titel Reiter'"">")
                    .WriteLine("<h2>Überschrift</h2>")
                    Me.Save(objWrite, exportProject)
                    .WriteLine("</div>")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Updates rootLayer only when the layer's shared ID differs from the layer's own ID and
        ''' from the current root. For example, a root layer keeps the previous value, and layer B
        ''' with root A loads A unless A is already set. Find yields Nothing when the ID is not in
        ''' layerList.
        ''' </summary>
        Friend Sub GetRootLayer(mvLayer As MVLayer, layerList As List(Of MVLayer), ByRef rootLayer As MVFeatureLayer)
            Dim HandleId As String = GetSharedLayerIDForLayer(mvLayer)
            If HandleId <> mvLayer.ID Then
                If rootLayer Is Nothing OrElse HandleId <> rootLayer.ID Then
                    rootLayer = DirectCast(layerList.Find(Function(l As MVLayer) l.ID = HandleId), MVFeatureLayer)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Turns a slider or combobox layer into a SharedLayerEntry and raises the description and
        ''' table flags. Group-combobox groups and the nothing, unique-feature and scaled-legend
        ''' types add no entry. objRootLayer is carried between calls by reference, like in the
        ''' writers.
        ''' </summary>
        Private Sub CheckLayer(objMVLayer As MVLayer, objProject As MVProject, lstSharedLayerEntries As List(Of SharedLayerEntry), ByRef objRootLayer As MVFeatureLayer, ByRef blnNeedsDescription As Boolean,
                               ByRef blnNeedsTable As Boolean)
            Select Case objMVLayer.SharedGeometryType
                Case SharedGeometryEnum.SharedGeomNothing
                    'Nix tun 
                Case SharedGeometryEnum.SharedGeomUniqueFeatures
                    'nix tun 
                Case SharedGeometryEnum.SharedGeomScaledLegend
                    'nix tun 
                Case Else
                    If objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox And objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                        'nix tun 
                    Else
                        If IsLayerWithSharedGeometry(objMVLayer) Then
                            GetRootLayer(objMVLayer, objProject.Layers(LayerTypeEnum.LayerTypeAllTypes, True, True).ToList(), objRootLayer)
                        End If

                        Dim appendLayerEntry As New SharedLayerEntry

                        appendLayerEntry.ID = objMVLayer.ID
                        appendLayerEntry.Name = objMVLayer.Name
                        ' Passing True makes filter-query layers report their own LayerId, which
                        ' keeps the option values consistent with WriteJSDocSettings.
                        appendLayerEntry.Fields = GetSharedLayerIDFieldForLayer(objMVLayer, objRootLayer, objProject.DatabaseSettings, True)
                        appendLayerEntry.Type = objMVLayer.SharedGeometryType

                        lstSharedLayerEntries.Add(appendLayerEntry)
                        ' The flags are only ever set to True here, so one layer with a
                        ' description or table is enough to add the button for the whole legend.
                        If String.IsNullOrEmpty(objMVLayer.Description) = False Then
                            blnNeedsDescription = True
                        End If

                        If objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                            If DirectCast(objMVLayer, MVFeatureLayer).HasTable Then
                                blnNeedsTable = True
                                'Excel-Tabelle-erzeugen ... 
                                If objProject.MainTemplate.ExcelExport = True Then
                                    ' The Excel table is written for the current root layer, and
                                    ' only when one has been resolved.
                                    If objRootLayer IsNot Nothing Then
                                        objRootLayer.WriteExcelTable()
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Collects entries from every project layer, and writes nothing when none qualify.
        ''' Otherwise it emits the legend block: an optional toggle button, a label or select, the
        ''' panel checkbox, the slider part, the legend container and the buttons. All element IDs
        ''' are suffixed with DefaultHandleId.
        ''' </summary>
        Friend Sub Save(writer As StreamWriter, exportProject As MVProject)
            If IsActivated = True Then
                Dim objLayerList As ReadOnlyCollection(Of MVLayer) = exportProject.Layers(LayerTypeEnum.LayerTypeAllTypes, True)
                Dim handleId As String = DefaultHandleId
                Dim blnNeedsDescription As Boolean = False
                Dim blnNeedsTable As Boolean = False
                Dim lstSharedLayerEntries As New List(Of SharedLayerEntry)
                Dim objRootLayer As MVFeatureLayer = Nothing
                Dim checkBoxClass As String = String.Empty
                For Each mvLayer As MVLayer In objLayerList
                    CheckLayer(mvLayer, exportProject, lstSharedLayerEntries, objRootLayer, blnNeedsDescription, blnNeedsTable)
                Next
                If lstSharedLayerEntries.Count = 0 Then
                    Exit Sub
                End If

                With writer
                    'Loop through and ready all nessassary layers ...
                    .WriteLine("<div id=""MVSharedLegend"" class=""MVlegC"">")

                    If LegendIsTurnable Then
                        Dim evt As String = String.Empty
                        ' The extra mv_showLegend call is added only for automatic handling with
                        ' an expandable legend.
                        If LegendHandling = LegendHandlingEnum.LegHandlingAuto And LegendCanExpanded Then
                            evt = "mv_showLegend('" & handleId & "');"
                        End If
                        ' Icon 0 of LayerActivatingIcons is used when the legend starts on, and
                        ' icon 1 when it starts off.
                        .WriteLine("<div id=""MVsharedCheck" & handleId & """ class=""MVcheckBut"" data-dojo-type=""dijit/form/ToggleButton"" data-dojo-props=""checked:" & LegendIsTurnedOn.ToString().ToLower() & ", onClick:function(){ mv_colorMapCheck(this); " & evt & "},iconClass:'" &
                                    IIf(LegendIsTurnedOn, exportProject.LegendTemplate.LayerActivatingIcons(0), exportProject.LegendTemplate.LayerActivatingIcons(1)).ToString & " fa-lg',showLabel:false"">" & "</div>")
                    End If

                    'Check for comboboxes and layer legends 
                    Dim complexLegend As String = String.Empty
                    Dim legendLayer As New StringBuilder

                    ' With one entry the label is its name, with apostrophes escaped for the
                    ' single-quoted JavaScript context. More than one entry replaces it with a
                    ' select below.
                    legendLayer.Append(lstSharedLayerEntries(0).Name.Replace("'", "\'"))
                    If lstSharedLayerEntries.Count > 1 Then

                        legendLayer = New StringBuilder
                        Dim w As String = (exportProject.MainTemplate.TabContainerInnerWidth - 120).ToString() & "px"
                        Dim h As String = exportProject.LegendTemplate.Width.ToString() & "px"

                        Dim isDisabledOption As String = String.Empty
                        If LegendIsTurnedOn = False Then
                            isDisabledOption = "disabled:true,"
                        End If
                        ' Changing the selection calls mv_colorMapChange with the option value and
                        ' the handle. mv_swapDatagraph is added only when datagraphs are always
                        ' visible and the project has some.
                        Dim strConnectSwap As String = "mv_colorMapChange(this.value,'" & handleId & "');"
                        If exportProject.MainTemplate.DatagraphsAlwaysVisible = True And exportProject.HasDatagraphs = True Then
                            strConnectSwap = strConnectSwap & " mv_swapDatagraph(this.value);"
                        End If
                        legendLayer.AppendLine("<select id=""MVsharedSel" & handleId & """ class=""MVselect MVselLabel"" data-dojo-type=""dijit/form/Select"" data-dojo-props=""" & isDisabledOption & " onChange:function(){ " & strConnectSwap & " }"" >")

                        ' Option values take the form "layerId[,field][,true]", where the trailing
                        ' ",true" marks a slider. For example, a slider entry with fields
                        ' ("L1","3") yields "L1,3,true". Entries of any other type produce no
                        ' option.
                        For Each objEntry As SharedLayerEntry In lstSharedLayerEntries
                            Select Case objEntry.Type
                                Case SharedGeometryEnum.SharedGeomAsSlider
                                    If String.IsNullOrEmpty(objEntry.Fields(1)) Then
                                        legendLayer.AppendLine("<option value=""" & objEntry.Fields(0) & ",true"">" & objEntry.Name & "</option>")
                                    Else
                                        legendLayer.AppendLine("<option value=""" & objEntry.Fields(0) & "," & objEntry.Fields(1) & ",true"">" & objEntry.Name & "</option>")
                                    End If
                                Case SharedGeometryEnum.SharedGeomAsCombobox, SharedGeometryEnum.SharedGeomGroupCombobox
                                    If String.IsNullOrEmpty(objEntry.Fields(1)) Then
                                        legendLayer.AppendLine("<option value=""" & objEntry.Fields(0) & """>" & objEntry.Name & "</option>")
                                    Else
                                        legendLayer.AppendLine("<option value=""" & objEntry.Fields(0) & "," & objEntry.Fields(1) & """>" & objEntry.Name & "</option>")
                                    End If
                            End Select
                        Next
                        legendLayer.AppendLine("</select>")
                        ' This line-height style is only used by the AsArcMap label further down.
                        complexLegend = "style=""line-height: 3"""
                    End If

                    'Now write the outer part of the legend ...
                    Dim grouped As String = String.Empty
                    ' Builds the checkbox attributes. For example, automatic handling with an
                    ' expanded legend gives 'class="noLeg" checked', and a plain expandable,
                    ' collapsed legend gives nothing.
                    If LegendCanExpanded = False Or LegendHandling = LegendHandlingEnum.LegHandlingAuto Then
                        grouped = "class=""noLeg"""
                    End If
                    If LegendIsExpanded Then
                        grouped = grouped & " checked"
                    End If

                    Dim panelHandleId As String = handleId & "Panel"
                    .WriteLine("<div class=""MVLegPanel"">")
                    ' The panel ID joins this checkbox to the label's for attribute, which lets
                    ' clicking the label expand or collapse the panel.
                    .WriteLine("<input id=""" & panelHandleId & """ type=""checkbox"" " & grouped & " name=""tabs"">")
                    '##############################################
                    'now for the legend
                    '##############################################
                    If LegendHandling = LegendHandlingEnum.LegHandlingAsArcMap Then
                        .WriteLine("<label for=""" & panelHandleId & """" & complexLegend & ">" & legendLayer.ToString() & "</label>")
                    Else
                        .WriteLine("<label>" & legendLayer.ToString() & "</label>")
                    End If

                    If LegendIsTurnedOn = False Then
                        .WriteLine("<div class=""MVLegPanel-content MVLegDisabled"">")
                    Else
                        .WriteLine("<div class=""MVLegPanel-content"">")
                    End If

                    ' WriteSliderPart checks HasSliders again, so this guard only avoids the call
                    ' itself.
                    If HasSliders Then
                        WriteSliderPart(writer, exportProject, handleId)
                    End If

                    Dim h2 As String = "style=""margin-top:8px;"""

                    If LegendCanExpanded Then
                        .WriteLine("<div id=""MVlegend" & handleId & """ " & h2 & "></div>")
                    End If
                    '##############################################
                    .WriteLine("</div>")
                    .WriteLine("</div>")

                    Dim buttonCount As Integer = 0
                    'Need the LayerId for the Button, or set for group
                    Dim buttonText As String = String.Empty
                    ' A single entry gets buttons bound to its own layer ID; several entries share
                    ' buttons bound to the handle.
                    If lstSharedLayerEntries.Count = 1 Then
                        buttonText = GetButtonText(exportProject, blnNeedsTable, blnNeedsDescription, buttonCount, lstSharedLayerEntries(0).ID)
                    Else
                        buttonText = GetButtonText(exportProject, blnNeedsTable, blnNeedsDescription, buttonCount, handleId)
                    End If

                    If String.IsNullOrEmpty(buttonText) = False Then
                        .WriteLine("<div class=""MVdivBut"">")
                        .WriteLine(buttonText)
                        .WriteLine("</div>")
                    End If
                    .WriteLine("</div>")
                End With
            End If
        End Sub

        ''' <summary>
        ''' Works like Save but for one group layer. Entries come only from its non-group sublayers,
        ''' the handle becomes the group ID, and the toggle, expansion and handling settings come
        ''' from the group's legend rather than from this tool's properties.
        ''' </summary>
        Friend Sub WriteSharedLegendForGrouplayer(objWrite As StreamWriter, exportProject As MVProject, groupLayer As MVGroupLayer)
            If IsActivated = True Then
                Dim objLegend As MVLegend = groupLayer.Legend
                ' A group without a legend produces no output.
                If objLegend Is Nothing Then Exit Sub
                Dim handleId As String = DefaultHandleId
                Dim blnNeedsDescription As Boolean = False
                Dim blnNeedsTable As Boolean = False
                Dim lstSharedLayerEntries As New List(Of SharedLayerEntry)
                Dim objRootLayer As MVFeatureLayer = Nothing

                For Each mvLayer As MVLayer In groupLayer.SubLayers
                    If mvLayer.LayerType <> LayerTypeEnum.LayerTypeGroup Then
                        CheckLayer(mvLayer, exportProject, lstSharedLayerEntries, objRootLayer, blnNeedsDescription, blnNeedsTable)
                    End If
                Next
                ' The handle is set after collecting, because CheckLayer does not use it and only
                ' the HTML below needs it.
                handleId = groupLayer.ID
                If lstSharedLayerEntries.Count = 0 Then
                    Exit Sub
                End If

                With objWrite
                    'Loop through and ready all nessassary layers ...
                    Dim idlayerVisChk As String = String.Empty
                    Dim idlayerVis As String = String.Empty
                    idlayerVis = "MV" & handleId & "Legend"
                    .WriteLine("<div id=""" & idlayerVis & """ class=""MVlegC"">")

                    If objLegend.IsTurnable Then
                        idlayerVisChk = handleId & "Check"
                        ' Unlike Save, the toggle calls mv_changeLayerVis, which switches the
                        ' group's visibility. Automatic handling adds mv_showLegend.
                        Dim evt As String = "mv_changeLayerVis(this);"
                        If objLegend.Handling = LegendHandlingEnum.LegHandlingAuto Then
                            evt = evt & " mv_showLegend('" & handleId & "');"
                        End If
                        .WriteLine("<div id=""" & idlayerVisChk & """ class=""MVcheckBut"" data-dojo-type=""dijit/form/ToggleButton"" data-dojo-props=""checked:" & objLegend.IsTurnedOn.ToString().ToLower() & ", onClick:function(){ " & evt & " },iconClass:'" &
                                   IIf(objLegend.IsTurnedOn, exportProject.LegendTemplate.LayerActivatingIcons(0), exportProject.LegendTemplate.LayerActivatingIcons(1)).ToString & " fa-lg',showLabel:false"">" & "</div>")
                    End If
                    '#############################################################################################################

                    'Check for comboboxes and layer legends 
                    Dim mylegend As New StringBuilder

                    ' The select is built only for several entries. With a single entry mylegend
                    ' stays empty, so the label or header shows just the name part.
                    If lstSharedLayerEntries.Count > 1 Then

                        Dim w As String = (exportProject.MainTemplate.TabContainerInnerWidth - 120).ToString() & "px"
                        Dim h As String = exportProject.LegendTemplate.Width.ToString() & "px"
                        Dim slist As String = String.Empty
                        If objLegend.IsTurnedOn = False Then
                            slist = "disabled:true,"
                        End If
                        If exportProject.MainTemplate.DatagraphsAlwaysVisible = True And exportProject.HasDatagraphs = True Then
                            mylegend.AppendLine("<select id=""MVsharedSel" & handleId & """ class=""MVselect MVselLabel"" data-dojo-type=""dijit/form/Select"" data-dojo-props=""" & slist & " onChange:function(){ mv_colorMapChange(this.value,'" & handleId & "'); mv_swapDatagraph(this.value);}"" >")
                        Else
                            mylegend.AppendLine("<select id=""MVsharedSel" & handleId & """ class=""MVselect MVselLabel"" data-dojo-type=""dijit/form/Select"" data-dojo-props=""" & slist & " onChange:function(){ mv_colorMapChange(this.value,'" & handleId & "'); }"" >")
                        End If

                        For Each objEntry As SharedLayerEntry In lstSharedLayerEntries
                            If objEntry.Type = SharedGeometryEnum.SharedGeomAsSlider Then
                                If String.IsNullOrEmpty(objEntry.Fields(1)) Then
                                    mylegend.AppendLine("<option value=""" & objEntry.Fields(0) & ",true"">" & objEntry.Name & "</option>")
                                Else
                                    mylegend.AppendLine("<option value=""" & objEntry.Fields(0) & "," & objEntry.Fields(1) & ",true"">" & objEntry.Name & "</option>")
                                End If
                            End If

                            If objEntry.Type = SharedGeometryEnum.SharedGeomAsCombobox OrElse
                                objEntry.Type = SharedGeometryEnum.SharedGeomGroupCombobox Then

                                If String.IsNullOrEmpty(objEntry.Fields(1)) Then
                                    mylegend.AppendLine("<option value=""" & objEntry.Fields(0) & """>" & objEntry.Name & "</option>")
                                Else
                                    mylegend.AppendLine("<option value=""" & objEntry.Fields(0) & "," & objEntry.Fields(1) & """>" & objEntry.Name & "</option>")
                                End If
                            End If
                        Next
                        mylegend.AppendLine("</select>")

                    End If

                    'Now write the outer part of the legend ...
                    Dim s1 As String = String.Empty
                    Dim s2 As String = String.Empty
                    ' With a header, the label shows the group name and the select is written
                    ' inside the panel. Without one, the select itself becomes the label, with a
                    ' larger line height.
                    If groupLayer.WithHeader Then
                        s1 = groupLayer.Name.Replace("'", "\'")
                    Else
                        s1 = mylegend.ToString()
                        s2 = " style=""line-height: 3;"""
                    End If

                    Dim grouped As String = String.Empty
                    If objLegend.CanExpanded = False Or objLegend.Handling = LegendHandlingEnum.LegHandlingAuto Then
                        grouped = "class=""noLeg"""
                    End If

                    If objLegend.IsExpanded Then
                        grouped = grouped & " checked"
                    End If


                    idlayerVis = handleId & "Panel"
                    .WriteLine("<div class=""MVLegPanel"">")
                    .WriteLine("<input id=""" & idlayerVis & """ type=""checkbox"" " & grouped & " name=""tabs"">")

                    ' The label toggles the panel only for ArcMap-style handling with an
                    ' expandable legend.
                    If objLegend.Handling = LegendHandlingEnum.LegHandlingAsArcMap And objLegend.CanExpanded Then
                        .WriteLine("<label for=""" & idlayerVis & """" & s2 & ">" & s1 & "</label>")
                    Else
                        .WriteLine("<label>" & s1 & "</label>")
                    End If
                    If objLegend.IsTurnedOn = False Then
                        .WriteLine("<div class=""MVLegPanel-content MVLegDisabled"">")
                    Else
                        .WriteLine("<div class=""MVLegPanel-content"">")
                    End If
                    'teste ob der Groupheader stimmt ... 
                    If groupLayer.WithHeader Then
                        .WriteLine(mylegend)
                    End If

                    'Hier write SliderPart 
                    If HasSliders Then
                        WriteSliderPart(objWrite, exportProject, handleId)
                    End If

                    Dim h2 As String = "style=""margin-top:8px;"""

                    If objLegend.CanExpanded Then
                        .WriteLine("<div id=""MVlegend" & handleId & """ " & h2 & "></div>")
                    End If
                    .WriteLine("</div>")
                    .WriteLine("</div>")

                    '####################################################################################

                    Dim buttonCount As Integer = 0
                    'Need the LayerId for the Button, or set for group
                    Dim buttonText As String = String.Empty
                    If lstSharedLayerEntries.Count = 1 Then
                        buttonText = GetButtonText(exportProject, blnNeedsTable, blnNeedsDescription, buttonCount, lstSharedLayerEntries(0).ID)
                    Else
                        buttonText = GetButtonText(exportProject, blnNeedsTable, blnNeedsDescription, buttonCount, handleId)
                    End If

                    If String.IsNullOrEmpty(buttonText) = False Then
                        .WriteLine("<div class=""MVdivBut"">")
                        .WriteLine(buttonText)
                        .WriteLine("</div>")
                    End If
                    .WriteLine("</div>")

                    '####################################################################################
                End With
            End If
        End Sub

        ''' <summary>
        ''' Writes the startup mv_colorMapChange calls, one per handle. Handles are JavaScript
        ''' literals: DefaultHandleId goes out unquoted as the number 1, while group and
        ''' filter-query IDs are wrapped in double quotes. Any exception ends the output for the
        ''' rest of the list and is traced, so the export goes on.
        ''' </summary>
        Friend Sub WriteJSDocSettings(writeStream As StreamWriter, exportProject As MVProject, printPage As Boolean, layerList As ReadOnlyCollection(Of MVLayer), grouplist As Boolean)
            Dim DatabaseTool As DatabaseTool = exportProject.DatabaseSettings
            Dim handleId As String = DefaultHandleId
            Dim prevHandleId As String = String.Empty
            Dim blnGroupLayerSet As Boolean = False

            Try
                If grouplist = False Then
                    Dim objRootLayer As MVFeatureLayer = Nothing
                    For Each mvLayer As MVLayer In layerList
                        ' The handle falls back to the numeric default for every layer and is only
                        ' replaced by a quoted ID for filter-query layers or groups.
                        handleId = DefaultHandleId
                        If mvLayer.IsActiveAndValid = True Then
                            ' A filter-query layer with its legend on gets its own quoted ID as
                            ' handle, so it does not share the default map's startup call.
                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeDefQueries And mvLayer.Legend.IsTurnedOn = True Then
                                handleId = """" & mvLayer.ID & """"
                            End If

                            Dim objGroupLayer As MVGroupLayer = Nothing
                            ' A non-slider group is represented by its first sublayer, with the
                            ' group's quoted ID as handle. An empty group makes SubLayers(0)
                            ' throw.
                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomAsSlider Then
                                objGroupLayer = DirectCast(mvLayer, MVGroupLayer)
                                mvLayer = objGroupLayer.SubLayers(0)
                                handleId = """" & objGroupLayer.ID & """"
                                ' Marks that the second pass below must walk the group's
                                ' sublayers.
                                blnGroupLayerSet = True
                            End If

                            If Me.IsLayerWithSharedGeometry(mvLayer) Then
                                GetRootLayer(mvLayer, layerList.ToList(), objRootLayer)
                            End If

                            ' Uses the same ID and field slots as the legend options, so the
                            ' startup call selects a value that exists in the select.
                            Dim arrFieldInfo() As String = GetSharedLayerIDFieldForLayer(mvLayer, objRootLayer, DatabaseTool, True)

                            ' Only the first qualifying layer of a run of equal handles writes a
                            ' call. For example, three default-handle layers yield one call. A
                            ' handle that appears again after another handle is written again.
                            If handleId <> prevHandleId And mvLayer.Legend.IsTurnedOn Then
                                Select Case mvLayer.SharedGeometryType
                                    ' Unique-feature layers get a call only when they are not
                                    ' standing in for a group.
                                    Case SharedGeometryEnum.SharedGeomUniqueFeatures
                                        If objGroupLayer Is Nothing Then
                                            writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & """," & handleId & ");")
                                            prevHandleId = handleId
                                        End If
                                    Case SharedGeometryEnum.SharedGeomAsSlider
                                        ' Print pages skip slider and combobox calls.
                                        ' Unique-feature calls are still written.
                                        If printPage = False Then
                                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeFeature Or mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                                                If String.IsNullOrEmpty(arrFieldInfo(1)) Then
                                                    ' For example, slider L1 with no field on the
                                                    ' default handle writes
                                                    ' mv_colorMapChange("L1,true",1);
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & ",true""," & handleId & ");")
                                                Else
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & "," & arrFieldInfo(1) & ",true""," & handleId & ");")
                                                End If
                                            End If
                                            ' The handle is recorded even when the layer type did
                                            ' not qualify, so later layers on the same handle
                                            ' write nothing.
                                            prevHandleId = handleId
                                        End If
                                    Case SharedGeometryEnum.SharedGeomAsCombobox, SharedGeometryEnum.SharedGeomGroupCombobox
                                        If printPage = False Then
                                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeFeature Or mvLayer.LayerType = LayerTypeEnum.LayerTypeRaster Then
                                                If mvLayer.LayerType = LayerTypeEnum.LayerTypeDefQueries Then
                                                    handleId = """" & mvLayer.ID & """"
                                                End If
                                                If String.IsNullOrEmpty(arrFieldInfo(1)) Then 'Ist Fieldinfo leer?
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & """," & handleId & ");")
                                                Else
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & "," & arrFieldInfo(1) & """," & handleId & ");")
                                                End If
                                            End If
                                            prevHandleId = handleId
                                        End If
                                End Select
                            End If
                        End If
                    Next
                    ' Called once after all color maps are set, when datagraphs are always shown.
                    If exportProject.MainTemplate.DatagraphsAlwaysVisible = True And exportProject.HasDatagraphs = True Then
                        writeStream.WriteLine("  mv_swapDatagraph();")
                    End If
                End If

                ' The second pass recurses into each active group other than a group combobox.
                ' Each recursive call runs a full first pass over that group's sublayers with its
                ' own handle tracking.
                If blnGroupLayerSet = True Then
                    For Each mvLayer As MVLayer In layerList
                        If mvLayer.IsActiveAndValid = True Then
                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomGroupCombobox Then
                                Dim objGroupLayer As MVGroupLayer = DirectCast(mvLayer, MVGroupLayer)
                                WriteJSDocSettings(writeStream, exportProject, printPage, objGroupLayer.SubLayers, False)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                Logging.TraceFunctions.TraceInformation("Error in SharedLayersTool.WriteJSDocSettings: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Follows WriteJSDocSettings with these differences: no filter-query handle, and
        ''' unique-feature layers outside groups are written before the legend and handle checks,
        ''' with the quoted layer ID as the second argument. Its second pass calls
        ''' WriteJSDocSettings, not itself.
        ''' </summary>
        Friend Sub _WriteJSDocSettings(writeStream As StreamWriter, exportProject As MVProject, printPage As Boolean, layerList As ReadOnlyCollection(Of MVLayer), grouplist As Boolean)
            Dim DatabaseTool As DatabaseTool = exportProject.DatabaseSettings
            Dim handleId As String = DefaultHandleId
            Dim prevHandleId As String = String.Empty
            Dim blnGroupLayerSet As Boolean = False
            Try
                If grouplist = False Then
                    Dim objRootLayer As MVFeatureLayer = Nothing
                    For Each mvLayer As MVLayer In layerList
                        handleId = DefaultHandleId
                        If mvLayer.IsActiveAndValid = True Then
                            Dim objGroupLayer As MVGroupLayer = Nothing

                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomAsSlider Then
                                objGroupLayer = DirectCast(mvLayer, MVGroupLayer)
                                mvLayer = objGroupLayer.SubLayers(0)
                                handleId = """" & objGroupLayer.ID & """"
                                blnGroupLayerSet = True
                            End If

                            If Me.IsLayerWithSharedGeometry(mvLayer) Then
                                GetRootLayer(mvLayer, layerList.ToList(), objRootLayer)
                            End If

                            Dim arrFieldInfo() As String = GetSharedLayerIDFieldForLayer(mvLayer, objRootLayer, DatabaseTool, True)

                            ' This call does not depend on the legend being on or on the previous
                            ' handle, but it still updates prevHandleId.
                            If mvLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then
                                If objGroupLayer Is Nothing Then
                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & """,""" & mvLayer.ID & """);")
                                    prevHandleId = handleId
                                End If
                            End If


                            If mvLayer.Legend.IsTurnedOn AndAlso handleId <> prevHandleId Then
                                Select Case mvLayer.SharedGeometryType
                                    Case SharedGeometryEnum.SharedGeomUniqueFeatures
                                    Case SharedGeometryEnum.SharedGeomAsSlider
                                        If printPage = False Then
                                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeFeature Or mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                                                If String.IsNullOrEmpty(arrFieldInfo(1)) Then
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & ",true""," & handleId & ");")
                                                Else
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & "," & arrFieldInfo(1) & ",true""," & handleId & ");")
                                                End If
                                            End If
                                            prevHandleId = handleId
                                        End If
                                    Case SharedGeometryEnum.SharedGeomAsCombobox, SharedGeometryEnum.SharedGeomGroupCombobox
                                        If printPage = False Then
                                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeFeature Or mvLayer.LayerType = LayerTypeEnum.LayerTypeRaster Then
                                                If mvLayer.LayerType = LayerTypeEnum.LayerTypeDefQueries Then
                                                    handleId = """" & mvLayer.ID & """"
                                                End If
                                                If String.IsNullOrEmpty(arrFieldInfo(1)) Then 'Ist Fieldinfo leer?
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & """," & handleId & ");")
                                                Else
                                                    writeStream.WriteLine("  mv_colorMapChange(""" & arrFieldInfo(0) & "," & arrFieldInfo(1) & """," & handleId & ");")
                                                End If
                                            End If
                                            prevHandleId = handleId
                                        End If
                                End Select
                            End If
                        End If
                    Next
                    If exportProject.MainTemplate.DatagraphsAlwaysVisible = True And exportProject.HasDatagraphs = True Then
                        writeStream.WriteLine("  mv_swapDatagraph();")
                    End If
                End If

                If blnGroupLayerSet = True Then
                    For Each mvLayer As MVLayer In layerList
                        If mvLayer.IsActiveAndValid = True Then
                            If mvLayer.LayerType = LayerTypeEnum.LayerTypeGroup And mvLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomGroupCombobox Then
                                Dim objGroupLayer As MVGroupLayer = DirectCast(mvLayer, MVGroupLayer)
                                WriteJSDocSettings(writeStream, exportProject, printPage, objGroupLayer.SubLayers, False)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                Logging.TraceFunctions.TraceInformation("Error in SharedLayersTool._WriteJSDocSettings: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Clears every handle and the slider and combobox flags. HasSharedLegend, the filter-query
        ''' lists and the slider geometry setting stay as they were.
        ''' </summary>
        Friend Sub Reset()
            _lstLayersHasOwnGeometry.Clear()
            _lstLayersHasSharedGeometry.Clear()
            _blnHasSliders = False
            _blnHasLayersInCombobox = False
        End Sub

        ''' <summary>
        ''' The handle must have been stored by AddLayers, otherwise the indexer throws
        ''' KeyNotFoundException. The dictionaries are emptied in place, so the handle key itself
        ''' remains.
        ''' </summary>
        Friend Sub Reset(handleId As String)
            _lstLayersHasOwnGeometry(handleId).Clear()
            _lstLayersHasSharedGeometry(handleId).Clear()
        End Sub

#End Region

#Region "methods"

        ''' <summary>
        ''' Hands back the stored dictionaries themselves, so callers that change them change the
        ''' tool's state. Unknown handles get new empty dictionaries that are not stored, which is
        ''' why AddLayers writes its dictionaries back explicitly.
        ''' </summary>
        Private Sub DictionariesForHandle(handleId As String, ByRef layersHasOwnGeometry As Dictionary(Of String, String), ByRef layersHasSharedGeometry As Dictionary(Of String, String))
            layersHasSharedGeometry = New Dictionary(Of String, String)
            layersHasOwnGeometry = New Dictionary(Of String, String)
            If _lstLayersHasSharedGeometry.ContainsKey(handleId) Then
                layersHasSharedGeometry = _lstLayersHasSharedGeometry(handleId)
            End If
            If _lstLayersHasOwnGeometry.ContainsKey(handleId) Then
                layersHasOwnGeometry = _lstLayersHasOwnGeometry(handleId)
            End If
            Return
        End Sub

        ''' <summary>
        ''' Finds the root by the layer's shared ID within objLayerList, then delegates to the
        ''' overload that takes a root layer. A layer that is its own root passes Nothing.
        ''' </summary>
        Private Function GetLegendFieldNumber(objCheckLayer As MVLayer, objLayerList As ReadOnlyCollection(Of MVLayer), databaseSettings As DatabaseTool) As String
            Dim objRootLayer As MVFeatureLayer = Nothing
            If IsLayerWithSharedGeometry(objCheckLayer) Then
                Dim legendLayerId As String = GetSharedLayerIDForLayer(objCheckLayer)
                If legendLayerId <> objCheckLayer.ID Then
                    If objRootLayer Is Nothing OrElse legendLayerId <> objRootLayer.ID Then
                        objRootLayer = DirectCast(objLayerList.ToList.Find(Function(l As MVLayer) l.ID = legendLayerId), MVFeatureLayer)
                    End If
                End If
            End If
            Return GetLegendFieldNumber(objCheckLayer, objRootLayer, databaseSettings)
        End Function

        ''' <summary>
        ''' Non-feature layers return an empty string. Database-backed layers use the destination
        ''' table's field list. Otherwise the layer's LegendFieldIndex is converted to an XML field
        ''' number, using the root's field list when a root is given, because the exported file
        ''' carries the root's fields.
        ''' </summary>
        Private Function GetLegendFieldNumber(objCheckLayer As MVLayer, objRootLayer As MVFeatureLayer, databaseSettings As DatabaseTool) As String
            Dim checkFLayer As MVFeatureLayer = TryCast(objCheckLayer, MVFeatureLayer)
            If checkFLayer Is Nothing Then
                Return String.Empty
            ElseIf databaseSettings IsNot Nothing And checkFLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
                Return GetDbLegendFieldNumber(checkFLayer, objRootLayer, databaseSettings)
            Else
                Dim strLegendFieldNumber As String = String.Empty
                If objRootLayer Is Nothing Then
                    strLegendFieldNumber = XMLExport.GetXmlFieldNumber(checkFLayer.Fields(), checkFLayer.LegendFieldIndex)
                Else
                    strLegendFieldNumber = XMLExport.GetXmlFieldNumber(objRootLayer.Fields(), checkFLayer.LegendFieldIndex)
                End If
                Return strLegendFieldNumber
            End If
        End Function

        ''' <summary>
        ''' Builds the destination table's field list, merges the layer's fields into it with the
        ''' relationship prefix, and finds the legend field by name. The prefix and a dot are
        ''' stripped from that name first; for example, prefix "rel" turns "rel.pop" into "pop". A
        ''' missing destination table returns an empty string.
        ''' </summary>
        Private Function GetDbLegendFieldNumber(objFLayer As MVFeatureLayer, objRootLayer As MVFeatureLayer, databaseSettings As DatabaseTool) As String
            Dim strLegendFieldNumber As String = String.Empty
            If objRootLayer Is Nothing Then
                Dim rootTable As ITable = TryCast(databaseSettings.DestinationTable(objFLayer), ITable)
                If rootTable Is Nothing Then
                    'Nix zu holen 
                Else
                    'malen nach Zahlen
                    Dim _legendName As String = String.Empty
                    Dim tmpLegendFieldInfo As MVFieldInfo = objFLayer.GetField(objFLayer.LegendFieldIndex)
                    Dim strPrefix As String = databaseSettings.RelationshipPrefix(objFLayer)
                    If tmpLegendFieldInfo IsNot Nothing Then
                        _legendName = tmpLegendFieldInfo.Name.Replace(strPrefix & ".", String.Empty)
                    End If
                    Dim lstRootFields = XMLExport.GetFieldList(rootTable)

                    XMLExport.CombineFieldLists(New List(Of MVFieldInfo)(objFLayer.Fields()), lstRootFields, strPrefix)
                    strLegendFieldNumber = XMLExport.GetXmlFieldNumber(lstRootFields, _legendName)
                End If
            Else
                Dim rootTable As ITable = TryCast(databaseSettings.DestinationTable(objRootLayer), ITable)
                If rootTable Is Nothing Then
                    'Nix zu holen
                Else
                    'malen nach Zahlen
                    Dim _legendName As String = String.Empty
                    ' The root's field is read at the checked layer's legend index, matching the
                    ' non-database path that also uses the checked layer's index.
                    Dim tmpLegendFieldInfo As MVFieldInfo = objRootLayer.GetField(objFLayer.LegendFieldIndex)
                    Dim strPrefix As String = databaseSettings.RelationshipPrefix(objRootLayer)
                    If tmpLegendFieldInfo IsNot Nothing Then
                        _legendName = tmpLegendFieldInfo.Name.Replace(strPrefix & ".", String.Empty)
                    End If
                    Dim lstRootFields = XMLExport.GetFieldList(rootTable)

                    XMLExport.CombineFieldLists(New List(Of MVFieldInfo)(objRootLayer.Fields()), lstRootFields, strPrefix)
                    strLegendFieldNumber = XMLExport.GetXmlFieldNumber(lstRootFields, _legendName)
                End If
            End If
            Return strLegendFieldNumber
        End Function

        'Add for buttons Description and Table from Shared Geometry Layers.
        'Hast du eine Tabelle oder Beschreibung, dann öffne einen Button für einen Dialog
        Private Function GetButtonText(exportProject As MVProject, blnNeedsTable As Boolean, blnNeedsDescription As Boolean, ByRef intButtonCount As Integer, strLayerID As String) As String
            Dim blnNeedsGroupActivate = False
            ' Only non-numeric IDs are looked up as layers, and those of unique-feature or
            ' group-combobox type add the group-activation argument.
            If IsNumeric(strLayerID) = False Then
                Dim tempLayer As MVLayer = exportProject.GetLayerById(strLayerID)
                If tempLayer IsNot Nothing Then
                    If tempLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Or tempLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                        blnNeedsGroupActivate = True
                    End If
                End If
                strLayerID = "'" & strLayerID & "'"
            End If
            Dim stringBuilder As New StringBuilder()
            With stringBuilder
                Dim stb As New StringBuilder
                Dim onCl As String = String.Empty
                'Has DB legendTable or Layer extensions, or is GroupCombo label
                If blnNeedsDescription Then
                    If blnNeedsGroupActivate Then
                        onCl = "onClick=""mv_layerInfo(this," & strLayerID & ",true);"""
                    Else
                        onCl = "onClick=""mv_layerInfo(this," & strLayerID & ");"""
                    End If
                    .AppendLine("<button class=""MVlegendButton"" type=""button""" & onCl & "><span class=""faMV""><i class=""fa fa-info""></i></span></button>")
                    intButtonCount = intButtonCount + 1
                End If
                If blnNeedsTable Then
                    If blnNeedsGroupActivate Then
                        onCl = "onClick=""mv_showTable(" & strLayerID & ",null,null,true);"""
                    Else
                        onCl = "onClick=""mv_showTable(" & strLayerID & ");"""
                    End If
                    .AppendLine("<button class=""MVlegendButton"" type=""button""" & onCl & "><span class=""faMV""><i class=""fa fa-th""></i></span></button>")
                    intButtonCount = intButtonCount + 1
                End If
            End With
            Return stringBuilder.ToString()
        End Function

        'Return true if layer needs to be tiles 
        Private Function NeedsTiling(checkLayer As MVLayer, lstLayersHasOwnGeometry As Dictionary(Of String, String)) As Boolean
            Try
                If Not checkLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                    Return False
                Else
                    Dim objLayer As MVFeatureLayer = DirectCast(checkLayer, MVFeatureLayer)

                    If objLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Or objLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Then
                        Return False
                    End If

                    If lstLayersHasOwnGeometry.Count > 0 Then

                        Dim strSource As String = AOHelpers.GetSourceFromLayer(checkLayer.Layer)
                        If checkLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider And SliderComboUseOneGeometry = False Then 'einen Geometrie getrennt 
                            strSource = "#" & strSource
                        End If

                        If lstLayersHasOwnGeometry.Keys(0) = checkLayer.ID Then
                            Return False 'es ist der Rootlayer 
                        End If

                    End If
                    Return True
                End If
            Catch ex As Exception
                Return False 'Fehler passiert
            End Try
        End Function


        ''' <summary>
        ''' ForceOneGeometry or no map tips on either layer means they match, and map tips on just
        ''' one layer means they do not. When both have map tips, the display expressions are
        ''' compared. Layers without IDisplayString fall back to comparing the first display field
        ''' index under ArcGIS 9.
        ''' </summary>
        Private Function MapTipsAreIdentical(objMVLayer As MVFeatureLayer, objRootLayer As MVFeatureLayer) As Boolean
            If ForceOneGeometry = True Then
                Return True
            ElseIf objMVLayer.HasMaptips = False And objRootLayer.HasMaptips = False Then
                Return True
            ElseIf objMVLayer.HasMaptips Xor objRootLayer.HasMaptips Then
                Return False
            Else
                'Hier die Abfrage machen 
                Dim objMVDispString As IDisplayString = TryCast(objMVLayer.Layer, IDisplayString)
                Dim objDispString As IDisplayString = TryCast(objRootLayer.Layer, IDisplayString)

                If objMVDispString Is Nothing Then
                    'Alter Style 
                    If AOHelpers.GetArcGISVersion().Major = 9 Then
                        Return objMVLayer.DisplayFieldIndex(0) = objRootLayer.DisplayFieldIndex(0)
                    ElseIf objDispString Is Nothing Then
                        Return True
                    Else
                        Return False 'MapTips sind schon gesetzt. 
                    End If
                Else
                    'Neuer Style 
                    Dim objMVDispExp As IDisplayExpressionProperties = objMVDispString.ExpressionProperties
                    Dim objDispExp As IDisplayExpressionProperties = objDispString.ExpressionProperties
                    If objMVDispExp Is Nothing And objDispExp Is Nothing Then
                        Return True
                    ElseIf objMVDispExp IsNot Nothing And objDispExp IsNot Nothing Then
                        'Hier gibt es den Display Expression Config ...
                        Dim mvExpr As String = objMVDispExp.Expression
                        Dim rtExpr As String = objDispExp.Expression
                        Return objMVDispExp.Expression = objDispExp.Expression
                    Else
                        Return False 'MapTips sind schon gesetzt. 
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns True whether or not ForceOneGeometry is set, so symbols never stop two layers
        ''' from merging.
        ''' </summary>
        Private Function SymbolsAreIdentical(objMVLayer As MVFeatureLayer, objRootLayer As MVFeatureLayer) As Boolean
            If ForceOneGeometry = True Then
                Return True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Compares the definition expressions after lower-casing. A layer without
        ''' IFeatureLayerDefinition2 counts as an empty expression, so two such layers match.
        ''' </summary>
        Private Function GeometriesAreIdentical(objMVLayer As MVFeatureLayer, objRootLayer As MVFeatureLayer) As Boolean
            Dim objMVDefQuery As IFeatureLayerDefinition2 = TryCast(objMVLayer.Layer, IFeatureLayerDefinition2)
            Dim objDefQuery As IFeatureLayerDefinition2 = TryCast(objRootLayer.Layer, IFeatureLayerDefinition2)
            Dim strMVDefQuery As String = String.Empty
            Dim strDefQuery As String = String.Empty

            If objMVDefQuery IsNot Nothing Then
                strMVDefQuery = objMVDefQuery.DefinitionExpression.ToLower()
            End If

            If objDefQuery IsNot Nothing Then
                strDefQuery = objDefQuery.DefinitionExpression.ToLower()
            End If

            Dim res As Integer = strMVDefQuery.CompareTo(strDefQuery)
            Return strMVDefQuery.CompareTo(strDefQuery) = 0
        End Function

        ''' <summary>
        ''' The legend field must exist in the root at the checked layer's index, even under
        ''' ForceOneGeometry. Otherwise the field counts, the field names in order, the join counts
        ''' and the join names in order must all agree.
        ''' </summary>
        Private Function FieldsAreIdentical(objMVLayer As MVFeatureLayer, objRootLayer As MVFeatureLayer) As Boolean
            If objRootLayer.GetField(objMVLayer.LegendFieldIndex) Is Nothing Then Return False
            If ForceOneGeometry = True Then
                Return True
            Else
                Dim bln As Boolean = True
                If objRootLayer.Fields().Count <> objMVLayer.Fields().Count Then
                    bln = False
                ElseIf IsFieldInfoEqual(objRootLayer.Fields(), objMVLayer.Fields()) = False Then
                    bln = False
                ElseIf objRootLayer.AvailableTableJoins().Count <> objMVLayer.AvailableTableJoins().Count Then
                    bln = False
                ElseIf IsJoinEqual(objRootLayer.AvailableTableJoins(), objMVLayer.AvailableTableJoins()) = False Then
                    bln = False
                End If
                Return bln
            End If
        End Function

        ''' <summary>
        ''' Compares names position by position. The caller checks the counts first, because a
        ''' shorter second list would be indexed past its end.
        ''' </summary>
        Private Function IsFieldInfoEqual(lstFieldInfos0 As ReadOnlyCollection(Of MVFieldInfo), lstFieldInfos1 As ReadOnlyCollection(Of MVFieldInfo)) As Boolean
            For i As Integer = 0 To lstFieldInfos0.Count - 1
                If lstFieldInfos0(i).Name <> lstFieldInfos1(i).Name Then
                    Return False
                End If
            Next
            Return True
        End Function

        Private Function IsJoinEqual(lstJoin0 As List(Of TableRelationship), lstJoin1 As List(Of TableRelationship)) As Boolean
            For i As Integer = 0 To lstJoin0.Count - 1
                If lstJoin0(i).Name <> lstJoin1(i).Name Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Writes a hidden container holding the slider element, plus optional animation and
        ''' activate buttons. Each ID is suffixed with the handle so the client script can find the
        ''' parts for a given legend.
        ''' </summary>
        Private Sub WriteSliderPart(objWrite As StreamWriter, objProject As MVProject, strHandleId As String)
            With objWrite
                If HasSliders Then
                    'IN SLIDERPART
                    .WriteLine("<div id=""MVslider" & strHandleId & """ style=""display:none;width:100%;"">")
                    Dim paddingtop = 0
                    paddingtop = 10
                    '----------------------------------------------------------------------------------------
                    .WriteLine("<div id=""MVsliderSlider" & strHandleId & """ style=""padding-top:" & paddingtop.ToString() & "px;padding-bottom:15px;width:100%;""></div>")
                    If UseAnimation Then
                        .WriteLine("<button class=""MVlegendButton"" type=""button"" id=""MVsliderAnimation" & strHandleId & """ onClick=""mv_sliderAnimation(this);""><span class=""faMV""><i class=""fa fa-play""></i></span></button>")
                    End If
                    If UseActivateButton Then
                        .WriteLine("<button class=""MVlegendButton"" type=""button"" id=""MVsliderButton" & strHandleId & """ style=""display: none;"" onClick=""mv_sliderEnableSlider(this);""><span>Slider einschalten</span></button>")
                    End If
                    .WriteLine("</div>")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Appends the closing bracket that ends the JSON array in the layer's color file, and does
        ''' nothing when the file does not exist. Each file must be closed once, after all writes,
        ''' since every call adds another bracket.
        ''' </summary>
        Private Sub EndWriteJsonFile(strLayerID As String)
            Dim strFilePath As String = Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), strLayerID & "col_json.js")

            If File.Exists(strFilePath) = True Then
                Using writer As TextWriter = New StreamWriter(strFilePath, True, IOHelpers.GetEncoding(EncodingEnum.EncodingUTf8))
                    writer.Write("]")
                End Using

            End If
        End Sub

        ''' <summary>
        ''' Reads properties from the SharedTool element, then rebuilds the filter-query lists. Each
        ''' layer is found by the name part of its id attribute first, then by the ID part, and
        ''' non-feature matches are skipped. Items get LayerIds of the form layer ID, "d", index.
        ''' For example, id "12_land_use" yields name "land_use", and its items become "12d0",
        ''' "12d1".
        ''' </summary>
        Friend Sub DeSerialize(rootEle As XElement, project As MVProject)


            Dim result As XElement = rootEle.Element("SharedTool")
            If result IsNot Nothing Then
                Helpers.IOHelpers.DoDeSerialize(Me, result)
                ' DoDeSerialize may assign SliderComboUseOneGeometry through its setter, so the
                ' change flag is cleared afterwards.
                _blnSliderComboUseOneGeometryHasChanged = False
                'DefQueries einlesen
                result = result.Element("DefQueries")
                If result IsNot Nothing Then
                    For Each xDefQueryLayer As XElement In result.Elements()
                        Dim ids As String() = xDefQueryLayer.Attribute("id").Value.Split("_"c)
                        ' Joins every piece after the first, so layer names that contain
                        ' underscores are restored whole.
                        Dim ln As String = String.Join("_", ids, 1, ids.Count - 1)
                        Dim _layer As MVLayer = project.GetLayerByName(ln.ToLower(), LayerTypeEnum.LayerTypeFeature)
                        If _layer Is Nothing Then
                            'Suche über id
                            _layer = project.GetLayerById(ids(0))
                            If _layer Is Nothing OrElse _layer.LayerType <> LayerTypeEnum.LayerTypeFeature Then
                                Continue For
                            End If
                        End If
                        Dim layerId As String = _layer.ID
                        Dim list As New List(Of ComboDefQuery)
                        Dim index As Integer = 0
                        For Each xItem As XElement In xDefQueryLayer.Elements()
                            Dim cdf As New ComboDefQuery
                            cdf.DeSerialize(xItem)
                            cdf.LayerId = layerId & "d" & index
                            list.Add(cdf)
                            index = index + 1
                        Next
                        ' A layer element with no items yields an empty list, and
                        ' SetDefQueryForLayer then stores nothing for it.
                        SetDefQueryForLayer(layerId, list)
                    Next
                End If
            End If


        End Sub

        ''' <summary>
        ''' Writes the properties and then one DefQueriesLayer per stored layer. Its id attribute is
        ''' the layer ID, an underscore and the lower-cased layer name, which is the form
        ''' DeSerialize splits.
        ''' </summary>
        Friend Sub Serialize(xmlWriter As XmlWriter, project As MVProject)
            With xmlWriter
                .WriteStartElement("SharedTool")

                Helpers.IOHelpers.DoSerialize(Me, xmlWriter)

                'DefQuery-Layer
                If _lstLayersDefQuery.Count > 0 Then
                    .WriteStartElement("DefQueries")
                    For Each layerId As String In _lstLayersDefQuery.Keys
                        .WriteStartElement("DefQueriesLayer")
                        Dim _layer As MVLayer = project.GetLayerById(layerId)
                        xmlWriter.WriteAttributeString("id", layerId & "_" & _layer.Name.ToLower())
                        Dim lst As List(Of ComboDefQuery) = _lstLayersDefQuery(layerId)
                        For Each cd As ComboDefQuery In lst
                            cd.Serialize(xmlWriter)
                        Next
                        .WriteEndElement() 'DefQueriesLayer
                    Next

                    .WriteEndElement() 'DefQueries
                End If
                .WriteEndElement() 'SharedTool
            End With
            xmlWriter.Flush()
        End Sub

#End Region

#Region "inner types"

        ''' <summary>
        ''' One legend option. Fields is the two-slot array from GetSharedLayerIDFieldForLayer, and
        ''' Type decides whether the option value gets the slider marker.
        ''' </summary>
        Private Structure SharedLayerEntry
            Friend ID As String
            Friend Name As String
            Friend Fields() As String
            Friend Type As SharedGeometryEnum
        End Structure

#End Region

    End Class

End Namespace
