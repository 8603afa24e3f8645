' Wraps an MVLayer as a node of a WPF layer tree, exposing display values (name, tooltip colour,
' validation text, type icon) and raising PropertyChanged so bindings refresh. Construction builds
' a child node for each sublayer of a group layer, except a collapsed WMS group. Each child
' forwards its ShowLayerPage and EnableDisableLayerPage events to its parent, so a listener on the
' root node hears selections from anywhere in the tree. Update pushes an IsActivated refresh down
' the tree. Nodes whose parent layer shares geometry as a slider hide their children and cannot be
' selected.
Imports albefen.Mappetizer4ArcGIS.Core
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Media.Imaging
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Media
Imports System.Text
Imports ESRI.ArcGIS.Geometry
Imports CM = MappetizerCore.MVClassManagement
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows

Namespace albefen.Mappetizer4ArcGIS
Public Class LayersViewModel : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Root-node constructor: with no parent layer, hasParent and UseSlider are both False.
    ''' </summary>
    Sub New(ByVal layer As Layers.MVLayer)
        NewSettings(layer)
    End Sub

    ''' <summary>
    ''' Child-node constructor, called from GetLayersForTreeview with the parent node's layer.
    ''' </summary>
    Sub New(ByVal layer As Layers.MVLayer, ByVal parent As Layers.MVLayer)
        NewSettings(layer)
        _objParent = parent
    End Sub

    ''' <summary>
    ''' With a Nothing layer the node shows "Unknown", has no children and returns before
    ''' CanActivate is touched.
    ''' </summary>
    Private Sub NewSettings(ByVal layer As Layers.MVLayer)

        _objLayer = layer
        If _objLayer Is Nothing Then
            ' For a Nothing layer this only raises a TypeImage change; the getter still yields
            ' False.
            Me.IsActivated = False
            Exit Sub
        End If

        Me.CanActivate = False

        Dim objGroupLayer As Layers.MVGroupLayer = TryCast(_objLayer, Layers.MVGroupLayer)
        ' A group layer gets children unless it is a WMS group that is not expanded, e.g. a
        ' collapsed WMS group keeps _lstChildren as Nothing.
        If objGroupLayer IsNot Nothing AndAlso Not (objGroupLayer.IsWMSGroup And objGroupLayer.Expanded = False) Then
            _lstChildren = GetLayersForTreeview(objGroupLayer.SubLayers)
        End If
    End Sub

#Region "Properties"

    Public ReadOnly Property hasParent As Boolean
        Get
            Return _objParent IsNot Nothing
        End Get
    End Property

    Public Property Children As ReadOnlyCollection(Of LayersViewModel)
        Get
            ' Under a slider parent the children stay hidden from the tree even if they were
            ' built.
            If Me.UseSlider Then Return Nothing
            Return Me._lstChildren
        End Get
        Friend Set(value As ReadOnlyCollection(Of LayersViewModel))
            Me._lstChildren = value
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            If _objLayer Is Nothing Then
                Return "Unknown"
            Else
                Return _objLayer.Name
            End If
        End Get
    End Property

    Public ReadOnly Property ToolTipBackground As String
        Get
            If _objLayer IsNot Nothing Then
                ' Orange for an invalid layer wins over yellow for warnings; anything else,
                ' including a Nothing layer, is white.
                If _objLayer.Valid = False Then Return "#FA7E19"
                If _objLayer.HasWarnings Then Return "#FAF219"
            End If
            Return "white"
        End Get
    End Property

    Public ReadOnly Property HasValidationMessages As Boolean
        Get
            ' Messages of inactive layers are treated as absent, matching ValidationMessages
            ' below.
            If _objLayer IsNot Nothing AndAlso _objLayer.IsActive Then
                Return _objLayer.ValidationMessages.Count > 0
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property ValidationMessages As String
        Get
            If _objLayer IsNot Nothing AndAlso _objLayer.ValidationMessages.Count > 0 AndAlso _objLayer.IsActive Then
                Dim sb As New StringBuilder
                Dim count As Integer = 0
                For Each msg As Coretools.ValidationMessage In _objLayer.ValidationMessages
                    ' The first message is appended without a leading line break, and each later
                    ' one gets a line break before it.
                    If count = 0 Then
                        sb.Append(msg.Message)
                    Else
                        sb.AppendLine(vbCrLf & msg.Message)
                    End If
                    count += 1
                Next
                Return sb.ToString
            End If

            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property TypeImage As ImageSource
        Get
            If _objLayer Is Nothing Then Return Nothing
            Return GetTypeImageForLayer(_objLayer)
        End Get
    End Property

    Public Property CanActivate As Boolean
        Get
            Return _blnCanActivate
        End Get
        Friend Set(value As Boolean)
            If value <> _blnCanActivate Then
                _blnCanActivate = value
                OnPropertyChanged("CanActivate")
            End If
        End Set
    End Property

    Public Property IsActivated As Boolean
        Get
            ' Read live from the layer, so the view learns of changes only when IsActivated is
            ' raised, as Update does.
            If _objLayer IsNot Nothing Then
                Return _objLayer.IsActive
            End If
            Return False
        End Get

        Set(value As Boolean)
            ' Change in the GUI throws an activate event
            Dim objTileServer As Layers.MVMapTileServer = TryCast(_objLayer, Layers.MVMapTileServer)
            ' Only map tile server layers are switched from here; for other types the layer state
            ' is left unchanged, yet the icon is still refreshed.
            If objTileServer IsNot Nothing Then
                objTileServer.SetIsActive(value)
            End If

            ' Change is handled -> update GUI
            OnPropertyChanged("TypeImage")
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return _blnIsExpanded
        End Get
        Set(value As Boolean)
            ' Raises only on a real change, so repeated assignments from the tree do not loop.
            If value <> _blnIsExpanded Then
                _blnIsExpanded = value
                OnPropertyChanged("IsExpanded")
            End If
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _blnIsSelected
        End Get
        Set(value As Boolean)
            ' Under slider selection isn't supported
            If UseSlider Then value = False

            ' Every change first disables the layer page; it is re-enabled and shown only when the
            ' node becomes selected and its layer is valid, so deselecting or selecting an invalid
            ' layer leaves the page disabled.
            If value <> _blnIsSelected Then
                OnEnableDisableLayerPage(False)
                ' With a Nothing layer the selection flag stays unchanged, though the disable
                ' event has already fired.
                If _objLayer IsNot Nothing Then
                    _blnIsSelected = value
                    If value And _objLayer.Valid Then
                        OnShowLayerPage(Me)
                        OnEnableDisableLayerPage(True)
                    End If
                End If
            End If

            ' Raised even without a change, so a value forced to False under a slider is pushed
            ' back to the bound control.
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Public ReadOnly Property Layer As Layers.MVLayer
        Get
            Return _objLayer
        End Get
    End Property

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Children's events are re-raised on their parent through handlers attached in
    ''' GetLayersForTreeview, so these bubble up to the root.
    ''' </summary>
    Public Event EnableDisableLayerPage(ByVal enablePage As Boolean)
    Event ShowLayerPage As EventHandler

#End Region

#Region "Protected methods"

    Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub OnShowLayerPage(ByVal sender As Object)
        ' sender is the node originally selected, because OnShowChildLayerPage passes the child's
        ' sender on unchanged.
        RaiseEvent ShowLayerPage(sender, New EventArgs)
    End Sub

    Protected Sub OnEnableDisableLayerPage(ByVal enablePage As Boolean)
        RaiseEvent EnableDisableLayerPage(enablePage)
    End Sub

#End Region

#End Region

#Region "Friend methods"

    ' Updates the object
    Friend Sub Update()

        ' Refreshes the activation check box binding for this node before recursing.
        OnPropertyChanged("IsActivated")

        ' Update childs too
        If Me.Children IsNot Nothing AndAlso Me.Children.Count > 0 Then
            For Each objChildLayersViewModeL As LayersViewModel In Me.Children
                objChildLayersViewModeL.Update()
            Next
        End If
    End Sub

#End Region

#Region "Private methods"

    Private Sub OnShowChildLayerPage(ByVal sender As Object, ByVal e As EventArgs)
        OnShowLayerPage(sender)
    End Sub

    ''' <summary>
    ''' Each child node gets this node's layer as parent, which drives its UseSlider check.
    ''' </summary>
    Private Function GetLayersForTreeview(ByVal lstLayers As IList(Of Layers.MVLayer)) As ReadOnlyCollection(Of LayersViewModel)
        Dim lstLayerViewModels As New List(Of LayersViewModel)
        For Each objLayer As Layers.MVLayer In lstLayers
            Dim objLayerViewModel As New LayersViewModel(objLayer, Me.Layer)
            ' Forwarding handlers chain each child's events into this node's own events.
            AddHandler objLayerViewModel.ShowLayerPage, AddressOf OnShowChildLayerPage
            AddHandler objLayerViewModel.EnableDisableLayerPage, AddressOf OnEnableDisableLayerPage
            lstLayerViewModels.Add(objLayerViewModel)
        Next
        Return New ReadOnlyCollection(Of LayersViewModel)(lstLayerViewModels)
    End Function

    Private Function GetTypeImageForLayer(ByVal objLayer As Layers.MVLayer) As BitmapImage
        Dim BitImg As New BitmapImage
        Dim uriSource As Uri = Nothing

        ' Suffix rules: inactive gives none; active gives "_green", "_yellow" if there are any
        ' messages, and "_red" if invalid, overriding both. Example: an active, valid point layer
        ' with two messages yields pointlayer_yellow.png.
        Dim strActiveAmendment As String = String.Empty
        If objLayer.IsActive Then
            strActiveAmendment = "_green"
            If objLayer.ValidationMessages.Count > 0 Then strActiveAmendment = "_yellow"
            If Not objLayer.Valid Then strActiveAmendment = "_red"
        End If

        Select Case objLayer.LayerType
            Case LayerTypeEnum.LayerTypeAnnotation
                uriSource = New Uri(".\images\annolayer" & strActiveAmendment & ".png", UriKind.Relative)
            Case LayerTypeEnum.LayerTypeFeature
                ' Any layer reporting LayerTypeFeature must be an MVFeatureLayer instance, or this
                ' cast throws.
                Select Case CType(objLayer, Layers.MVFeatureLayer).ShapeType
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                        uriSource = New Uri(".\images\pointlayer" & strActiveAmendment & ".png", UriKind.Relative)
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine
                        uriSource = New Uri(".\images\linelayer" & strActiveAmendment & ".png", UriKind.Relative)
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                        uriSource = New Uri(".\images\polygonlayer" & strActiveAmendment & ".png", UriKind.Relative)
                    Case Else
                        uriSource = New Uri(".\images\default" & strActiveAmendment & ".png", UriKind.Relative)
                End Select
            Case LayerTypeEnum.LayerTypeGroup
                uriSource = New Uri(".\images\grouplayer" & strActiveAmendment & ".png", UriKind.Relative)
            Case LayerTypeEnum.LayerTypeRaster
                uriSource = New Uri(".\images\rasterlayer" & strActiveAmendment & ".png", UriKind.Relative)
            Case LayerTypeEnum.LayerTypeRasterCatalog
                uriSource = New Uri(".\images\rastercataloglayer" & strActiveAmendment & ".png", UriKind.Relative)
            ' All service and basemap layer types share the WMS icon.
            Case LayerTypeEnum.LayerTypeWMS, LayerTypeEnum.LayerTypeWMTS, LayerTypeEnum.LayerTypeTiledServer, LayerTypeEnum.LayerTypeBingMap, LayerTypeEnum.LayerTypeArcGISOnline, LayerTypeEnum.LayerTypeOSM, LayerTypeEnum.LayerTypeGroupedBasemaps
                uriSource = New Uri(".\images\wmslayer" & strActiveAmendment & ".png", UriKind.Relative)
            Case Else
                uriSource = New Uri(".\images\default" & strActiveAmendment & ".png", UriKind.Relative)
        End Select

        ' UriSource can only be assigned between BeginInit and EndInit; a fresh image is built on
        ' every TypeImage read.
        BitImg.BeginInit()
        BitImg.UriSource = uriSource
        BitImg.EndInit()

        Return BitImg
    End Function

    ''' <summary>
    ''' True only for a child node whose parent layer shares its geometry as a slider.
    ''' </summary>
    Private ReadOnly Property UseSlider As Boolean
        Get
            If _objParent IsNot Nothing Then
                Return Me._objParent.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider
            End If
            Return False
        End Get
    End Property

#End Region

#Region "Members"

    Private _blnCanActivate As Boolean
    Private _blnIsActivated As Boolean
    Private _blnIsExpanded As Boolean
    Private _blnIsSelected As Boolean
    ''' <summary>
    ''' Built once in NewSettings; Nothing for non-group layers and collapsed WMS groups.
    ''' </summary>
    Private _lstChildren As ReadOnlyCollection(Of LayersViewModel)
    ''' <summary>
    ''' Holds the parent's layer, not the parent view model.
    ''' </summary>
    Private _objParent As Layers.MVLayer
    Private _objLayer As Layers.MVLayer

#End Region

End Class
End Namespace
