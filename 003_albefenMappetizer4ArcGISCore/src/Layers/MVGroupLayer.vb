Imports System.Collections.ObjectModel
Imports ESRI.ArcGIS.Carto
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Layers
Public Class MVGroupLayer
  Inherits MVLayer

  Private _blnHasGraphicsInSubLayers As Boolean
  Private _blnUseSlider As Boolean
  Private _intSubLayerInComboCount As Integer
  Private _lstSubLayers As New List(Of MVLayer)
  Private _WithHeader As Boolean

  Sub New(pLayer As ILayer, ID As String)
    MyBase.New(pLayer, LayerTypeEnum.LayerTypeGroup, ID)

    If Not Valid Then Exit Sub

    ' An empty composite only adds a validation error; construction continues.
    If TypeOf Layer Is ICompositeLayer AndAlso CType(Layer, ICompositeLayer).Count = 0 Then
      Me.ValidationMessages.Add(New Coretools.ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_CatalogEmpty})
    End If

    Me.CanTile = False
    _blnHasGraphicsInSubLayers = False
    _blnUseSlider = False
    _intSubLayerInComboCount = 0

    Me.WithHeader = True
  End Sub

  Private Sub HasGraphicsChangedHandler(ByVal hasGraphics As Boolean)
    If hasGraphics Then
      _blnHasGraphicsInSubLayers = True
      Me.DoHasGraphicsChanged(True)
    End If
  End Sub

  Public ReadOnly Property CanUseScaledLegend As Boolean
    Get
      ' An empty group returns True here, and likewise in CanUseSlider.
      For Each lyr In SubLayers
        If Not lyr.HasScaleRange Then Return False
      Next
      Return True
    End Get
  End Property

  Overrides ReadOnly Property CanUseSlider As Boolean
    Get
      For Each lyr In SubLayers
        If Not TypeOf lyr Is MVRasterLayer Then Return False
      Next
      Return True
    End Get
  End Property

  Overrides ReadOnly Property CanUseInCombobox As Boolean
    Get
      If MyBase.CanUseInCombobox Then
        ' The group can only be a combobox when more than one sublayer was combobox-capable at the
        ' time it was added.
        Return _intSubLayerInComboCount > 1
      Else
        Return False
      End If
    End Get
  End Property

  Public Overrides Property CanLayerPartOfLegend As Boolean
    Get
      Return MyBase.CanLayerPartOfLegend
    End Get
    Friend Set(ByVal value As Boolean)
      MyBase.CanLayerPartOfLegend = value
      For Each lyr In _lstSubLayers
        lyr.CanLayerPartOfLegend = value
      Next
    End Set
  End Property

  Public Property WithHeader As Boolean
    Get
      Return _WithHeader
    End Get
    Set(value As Boolean)
      _WithHeader = Value
    End Set
  End Property

  Public ReadOnly Property Expanded As Boolean
    Get
      If TypeOf Layer Is IGroupLayer Then
        Return CType(Layer, IGroupLayer).Expanded
      ElseIf TypeOf Layer Is IWMSGroupLayer Then
        Return CType(Layer, IWMSGroupLayer).Expanded
      Else
        Return True
      End If
    End Get
  End Property

  Friend Overrides Property NeedsClipping As Boolean
    Get
      ' Only the first sublayer is read. The setter keeps all sublayers equal, and an empty group
      ' falls back to the base value.
      If _lstSubLayers.Count > 0 Then
        Return _lstSubLayers(0).NeedsClipping
      Else
        Return MyBase.NeedsClipping
      End If
    End Get
    Set(ByVal value As Boolean)
      For Each lyr In _lstSubLayers
        lyr.NeedsClipping = value
      Next
      MyBase.NeedsClipping = value
    End Set
  End Property

  Public ReadOnly Property SubLayers As ReadOnlyCollection(Of MVLayer)
    Get
      Return New ReadOnlyCollection(Of MVLayer)(_lstSubLayers)
    End Get
  End Property

  Public Overrides Property IsLayerPartOfLegend() As Boolean
    Get
      Return MyBase.IsLayerPartOfLegend
    End Get
    Set(value As Boolean)
      MyBase.IsLayerPartOfLegend = value
      ' Removing the group from the legend also makes its sublayers unable to appear there.
      For Each lyr In _lstSubLayers
        lyr.CanLayerPartOfLegend = value
      Next
    End Set
  End Property

  Default Public Overrides ReadOnly Property IsLayerVisible(ByVal mapScale As Double) As Boolean
    Get
      Dim blnAnySubVisible As Boolean = False
      For Each ly In _lstSubLayers
        Dim blnSubVisible As Boolean = ly.IsLayerVisible(mapScale)
        If blnSubVisible Then blnAnySubVisible = True
      Next
      ' The group is visible at mapScale only if the base check passes and a sublayer is visible.
      Return blnAnySubVisible AndAlso MyBase.IsLayerVisible(mapScale)
    End Get
  End Property

  Public ReadOnly Property IsWMSGroup As Boolean
    Get
      Return TypeOf Layer Is IWMSGroupLayer
    End Get
  End Property

  <System.Xml.Serialization.XmlIgnore()> _
  Public Overrides Property Legend As Legend.MVLegend
    Get
      ' A slider group shows the legend of its first sublayer and needs at least one sublayer.
      If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
        Return Me.SubLayers(0).Legend
      Else
        Return MyBase.Legend
      End If
    End Get
    Set(value As Legend.MVLegend)
      MyBase.Legend = value
    End Set
  End Property

  ''' <summary>
  ''' Check if layer needs Tiling
  ''' </summary>
  ''' <param name="objMVProject">MVProject object</param>
  ''' <returns>TRUE if Layer needs Tiling; otherwise, FALSE.</returns>
  Friend Overrides Function CheckTiling(objMVProject As MVProject) As Boolean
    Dim blnReturnValue As Boolean = False

    ' If the group is not visible at the initial scale, the whole group tiles, and the DoTile
    ' setter pushes True to every sublayer. The loop below does not stop early, so every sublayer
    ' is checked.
    If Not Me(objMVProject.GetInitialMapScale()) Then
      DoTile = True
      Return True
    Else
      For Each Sublayer As MVLayer In _lstSubLayers
        If Sublayer.CheckTiling(objMVProject) = True Then
          blnReturnValue = True
        End If
      Next
      Return blnReturnValue
    End If

  End Function


  ''' <summary>
  ''' The group itself never reports tiling. Setting the value only forwards it to the sublayers.
  ''' </summary>
  Friend Overrides Property DoTile As Boolean
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
      For Each Sublayer As MVLayer In _lstSubLayers
        Sublayer.DoTile = value
      Next
    End Set
  End Property

  Friend Overrides ReadOnly Property HasGraphicsLayer As Boolean
    Get
      Return _blnHasGraphicsInSubLayers
    End Get
  End Property

  Public Overrides Property SharedGeometryType As SharedGeometryEnum
    Get
      Return MyBase.SharedGeometryType
    End Get
    Set(ByVal value As SharedGeometryEnum)
      If Me.SubLayers IsNot Nothing Then
        If value = SharedGeometryEnum.SharedGeomGroupCombobox Then
          For Each lyr In Me.SubLayers

            If Not lyr.LayerType = LayerTypeEnum.LayerTypeGroup Then
              'Der Layer muss dann so in der Legende erscheinen; muss aber in die Combobox
              lyr.SetCanUseInCombobox(True)
              lyr.SharedGeometryType = value
            Else
              'Der Layer kann 8berhaupt nicht in der Combobox stehen. Seine Sublayer, die alle in
              'auch in der Combobox stehen d,rfen sind von "Me.CanUseInCombobox" aber <> 0 also True.
              lyr.SetCanUseInCombobox(False)
              lyr.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
            End If
          Next
        Else
          For Each lyr In Me.SubLayers
            lyr.SetCanUseInCombobox(False)
            lyr.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
          Next
        End If

        ' With a scaled legend, sublayers take the group's value, overriding the combobox settings
        ' made above.
        If value = SharedGeometryEnum.SharedGeomScaledLegend Or (Me._lstSubLayers.Count > 0 AndAlso Me._lstSubLayers(0).SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend) Then
          '--> Unterlayer an Übergeordneten Layer anpassen
          For Each lyr In Me.SubLayers
            lyr.SharedGeometryType = value
          Next
        End If
      End If

      MyBase.SharedGeometryType = value

    End Set
  End Property
''' <summary>
''' ENH-0043
''' Wenn ein Layer eine DefQuery haben soll, dann müssen diese bevor die Kombobox initialisiert wird
''' als MVDefQueriesLayer in der Layer-Liste stehen
''' Die hier vorher als MVFeatureLayer enthalten sind.
''' </summary>
  Friend Sub ResetLayersWithAutoCombo()
    Dim pLstLayer As New List(Of MVFeatureLayer)
    ' This reverses HandleLayersWithComboForUniqueFeatures. Active, valid def-query layers are
    ' swapped back for their root feature layers.
    For Each pLayer As MVLayer In _lstSubLayers.FindAll(Function(l) l.IsActiveAndValid AndAlso l.LayerType = LayerTypeEnum.LayerTypeDefQueries)
      pLstLayer.Add(CType(pLayer, MVDefQueriesLayer).RootLayer)
    Next
    If pLstLayer.Count <> 0 Then
      _lstSubLayers.RemoveAll(Function(l) l.IsActiveAndValid AndAlso l.LayerType = LayerTypeEnum.LayerTypeDefQueries)
      For Each lyr As MVFeatureLayer In pLstLayer
        ' IDNumber is used as the list position. Past the end of the list the layer is appended.
        If lyr.IDNumber < _lstSubLayers.Count Then
          _lstSubLayers.Insert(lyr.IDNumber, lyr)
        Else
          _lstSubLayers.Add(lyr)
        End If
      Next
    End If
  End Sub


  ''' <summary>
  ''' If the Layer Combobox auto is enabled, a MVDefQuerieLayer must be created
  ''' to distinct between the layers.
  ''' </summary>
  ''' <remarks>
  ''' ENH-0043
  ''' </remarks>
  Friend Sub HandleLayersWithComboForUniqueFeatures(ByVal objSharedLayers As Tools.SharedLayersTool)

    'Prepare one MVDefQueriesLayer for every layer with the same defquery so that every group can be shown in the TOC (Themenliste)
    Dim dicLayerToAdd As New Dictionary(Of Integer, MVLayer) 'used as stack
    Dim intIndex As Integer = 0

    ' SubLayers wraps the live list rather than copying it, so removal has to wait until after
    ' this loop. Removing while enumerating would throw. Nested groups are handled recursively
    ' before this group's own list changes.
    For Each lyr In Me.SubLayers
      If lyr.LayerType = LayerTypeEnum.LayerTypeFeature Then
        If objSharedLayers.GetDefQueryForLayer(lyr.ID).Count > 0 Then
          dicLayerToAdd.Add(intIndex, lyr)
        End If
        ' intIndex counts every sublayer. Each dictionary key is the position a layer's
        ' def-query replacement is inserted at.
      End If
      If lyr.LayerType = LayerTypeEnum.LayerTypeGroup Then
        CType(lyr, MVGroupLayer).HandleLayersWithComboForUniqueFeatures(objSharedLayers)
      End If
      intIndex += 1
    Next

    ' All feature layers are removed before any insertion, so the keys apply to the shortened
    ' list. With keys 0 and 2, insertion goes to index 0 and then to index 2.
    For Each pLayer As MVLayer In dicLayerToAdd.Values
      'removes the feature layers from the project
      _lstSubLayers.Remove(pLayer)
    Next

    'Add defquery layers at the proper position
    For Each lay As Integer In dicLayerToAdd.Keys
      Dim objLayer As MVFeatureLayer = CType(dicLayerToAdd(lay), MVFeatureLayer)
      Dim DefLayer As New MVDefQueriesLayer(objLayer, objLayer.ID, objSharedLayers.GetDefQueryForLayer(objLayer.ID))
      If lay < _lstSubLayers.Count Then
        _lstSubLayers.Insert(lay, DefLayer)
      Else
        _lstSubLayers.Add(DefLayer)
      End If
    Next
  End Sub

  Friend Sub AddSubLayer(ByVal subLayer As MVLayer)

    If subLayer.IsActiveAndValid Then
      'if we add a sublayer, the group has to be at least at the same scale range as the last one added
      subLayer.MinimumScale = Math.Min(Me.MinimumScale, subLayer.MinimumScale)
      subLayer.MaximumScale = Math.Max(Me.MaximumScale, subLayer.MaximumScale)

      ' This must run before SetCanUseInCombobox(False) below. Otherwise every sublayer would stop
      ' counting toward CanUseInCombobox.
      If subLayer.CanUseInCombobox Then
        _intSubLayerInComboCount += 1
      End If

      subLayer.CanLayerPartOfLegend = Me.CanLayerPartOfLegend
      subLayer.SetCanUseSlider(False)

      'bei sublayer auf jeden gefallen auf "nothing" setzen; ergibt sonst Bug
      subLayer.SetCanUseInCombobox(False)

      'wenn eine Gruppen in einer Gruppe auftaucht, dann soll keiner der
      ' Sublayer in einer Combobox stehen
      If subLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
        '--> Ist leider falsch - nur Gruppen sollen auch in Combobox erscheinen können
        Me.SetCanUseInCombobox(False)
      End If

      'if we add a sublayer which contains graphics, then the main groups should call the handler if it is added to the project 
      If subLayer.HasGraphicsLayer Then
        _blnHasGraphicsInSubLayers = True
        Me.DoHasGraphicsChanged(True)
      Else
        AddHandler subLayer.HasGraphicsChangedEvent, AddressOf HasGraphicsChangedHandler
      End If

      If subLayer.IsActiveAndValid Then
        AddHandler subLayer.WorkTextEvent, AddressOf DoWorkingText
        AddHandler subLayer.ProgressEvent, AddressOf Me.DoProgressStep
      End If
    End If

    ' Inactive or invalid sublayers are still listed, but without scale, combobox count or event
    ' wiring.
    Me._lstSubLayers.Add(subLayer)
  End Sub

  Public Function GetLayer(ByVal layerIndex As String) As MVLayer
    For Each lyr In _lstSubLayers
      ' Nested groups are searched before their own ID is compared, so a match inside wins.
      ' Nothing is returned when no layer matches.
      If lyr.LayerType = LayerTypeEnum.LayerTypeGroup Then
        Dim clyr = CType(lyr, MVGroupLayer).GetLayer(layerIndex)
        If clyr IsNot Nothing Then Return clyr
      End If
      If lyr.ID = layerIndex Then
        Return lyr
      End If
    Next
    Return Nothing
  End Function


  Friend Overrides Function GetJSSettings() As String
    If (Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider) Then
      Return GetJSSettingsForSlider()
    Else
      Dim jssettings As New System.Text.StringBuilder()
      If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then
        jssettings.AppendLine(GetJSSettings("grp"))
        'MappetizerThema: bei einem Überlagerten Layer werden die Sublayer oben gesetzt; 
        'dazu ist aber ein neues Gruppenobjekt nötig
        'Darum MVGroup aktivieren und nicht Object
        jssettings.AppendLine("  grp.ScaleRange = true;")
      Else
        jssettings.AppendLine(MyBase.GetJSSettings())
      End If
      For Each Layer As MVLayer In _lstSubLayers
        jssettings.AppendLine(Layer.GetJSSettings())
      Next
      Return jssettings.ToString()
    End If
  End Function

  Overrides Function GetSvgCode(mvProject As MVProject) As List(Of System.Xml.Linq.XElement)

    Dim lstEles As List(Of System.Xml.Linq.XElement) = MyBase.GetSvgCode(mvProject)
    ' Sublayer markup goes into the second element the base returns, so that list needs at least
    ' two entries.
    Dim pGGroup As System.Xml.Linq.XElement = lstEles(1)
    pGGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", String.Empty))
    pGGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", String.Empty)) 'For JQuery
    If (Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider) Then
      'Dadurch kann die Vorgaben des CSS mConfig.css überschrieben werden, was dort für "Layer" gilt
      pGGroup.Add(New XAttribute("shape-rendering", "crispEdges"))
      ' The cast relies on CanUseSlider, which holds only when every sublayer is a raster layer.
      If Not CType(SubLayers(0), MVRasterLayer).OptimizeQualityRendering Then
        pGGroup.Add(New XAttribute("image-rendering", "optimizeSpeed"))
        pGGroup.Add(New XAttribute("class", "thImg"))
      End If
    End If

    ' Reverse order puts the first sublayer last in the SVG, so it is painted on top.
    For intCounter As Integer = SubLayers.Count - 1 To 0 Step -1

      Dim objLayer As MVLayer = SubLayers(intCounter)

      If objLayer.IsActiveAndValid Then
        If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
          ' Slider rasters are exported as files instead of inline markup.
          CType(objLayer, MVRasterLayer).ExportRaster()
        Else
          pGGroup.Add(objLayer.GetSvgCode(mvProject))
        End If
      End If

    Next

    CleanUpNS(pGGroup)


    Return lstEles

  End Function

  Friend Overrides Function GetSvgCodeForGraphics(mvProject As MVProject) As List(Of System.Xml.Linq.XElement)

    If Not _blnHasGraphicsInSubLayers Then
      Return New List(Of System.Xml.Linq.XElement)()
    End If

    ' For example, ID "L3" gives "L3txt0", keeping the graphics group apart from the layer group.
    Dim lstEles As List(Of System.Xml.Linq.XElement) = MyBase.GetSvgCode(mvProject, String.Format("{0}txt{1}", ID, "0"))
    Dim pGGroup As System.Xml.Linq.XElement = lstEles(1)
    pGGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", String.Empty))
    pGGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", String.Empty)) 'For JQuery

    pGGroup.Add(MyBase.GetSvgCodeForGraphics(mvProject))

    For intCounter As Integer = SubLayers.Count - 1 To 0 Step -1
      Dim objLayer As MVLayer = SubLayers(intCounter)
      pGGroup.Add(objLayer.GetSvgCodeForGraphics(mvProject))
    Next

    Return lstEles

  End Function

  Private Function GetJSSettingsForSlider() As String
    ' An empty string results when there is no sublayer or the first one is not a raster.
    If _lstSubLayers.Count = 0 Then Return String.Empty
    Dim dzrLayer As MVRasterLayer = TryCast(_lstSubLayers(0), MVRasterLayer)
    If dzrLayer Is Nothing Then Return String.Empty

    Dim jssettings As New System.Text.StringBuilder()
    Dim jssGrp As String = "  new MV.Layer(""" + ID + """,{InLegend:false,TurnedOn:false,Visible:false,Layertype:""TileLayer""});"

    jssettings.AppendLine(jssGrp)
    jssettings.AppendLine(dzrLayer.GetJSSettings(True))

    'DZR
    jssettings.AppendLine("  dzr.FolderBase = """ & _lstSubLayers(0).ID & "_files"";")
    Return jssettings.ToString()
  End Function

  Friend Overrides Sub DeSerialize(rootEle As XElement)
    ' Sublayers of a skipped group are not restored either.
    If Not Me.IsActiveAndValid Then
      '-->Inaktive Layer (InActive / InTOC) dürfen u.U. "Xml" nicht haben!
      Exit Sub
    End If

    MyBase.DeSerialize(rootEle)
    For Each lyrEle As XElement In rootEle.Element("layers").Elements()
      ' Only the part before the first "_" is matched, so "12_a" looks up ID "12". ID and type
      ' must both match, which separates a feature layer from the def-query layer built with the
      ' same ID. Elements with no matching sublayer are skipped, and unmatched sublayers keep
      ' their state.
      Dim strLayerId = lyrEle.Attribute("id").Value.Split("_"c)(0)
      Dim lType As LayerTypeEnum = CType([Enum].Parse(GetType(LayerTypeEnum), lyrEle.Attribute("type").Value), LayerTypeEnum)
      Dim objSubLayer As MVLayer = _lstSubLayers.Find(Function(l) l.ID = strLayerId And
                                                      l.LayerType = lType)
      If objSubLayer IsNot Nothing Then
        objSubLayer.DeSerialize(lyrEle)
      End If
    Next
  End Sub


  Friend Overrides Sub Serialize(xmlWriter As System.Xml.XmlWriter)
    If Not Me.IsActiveAndValid Then
      '-->aktive Layer (Active), die Valid sind müssen serialisiert werden
      Exit Sub
    End If
    MyBase.Serialize(xmlWriter)
    xmlWriter.WriteStartElement("layers")
    For Each lyr In Me.SubLayers
      lyr.Serialize(xmlWriter)
    Next
    xmlWriter.WriteEndElement()
    ' Only one element is started here, so the second end element closes the one still open from
    ' MyBase.Serialize. The "layers" list therefore ends up inside this layer's own element.
    xmlWriter.WriteEndElement()
  End Sub

End Class
End Namespace
