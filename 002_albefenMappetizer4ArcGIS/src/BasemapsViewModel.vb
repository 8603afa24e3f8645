' Wraps a map layer as a node of a basemap tree view, exposing its name, tooltip colour,
' validation text, status icon and activation state for binding. When the layer is a
' grouped-basemap tile server, the constructor builds one child view model per sub-layer. The add
' and delete commands are created on first access and only raise AddBasemap or DeleteBasemap, so
' whoever handles those events does the actual work. Selecting a valid or custom tile server
' raises ShowLayerPage and then EnableDisableLayerPage, and each parent relays its children's
' ShowLayerPage, so a handler on the root sees selections anywhere below it. Activation state
' lives on the layer itself, so the owner calls Update after changing it elsewhere.
Imports System.Collections.ObjectModel
Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
    Public Class BasemapsViewModel
        Implements System.ComponentModel.INotifyPropertyChanged

#Region "Vars"

        ''' <summary>
        ''' Changed only through the Friend setter of CanActivate, which raises PropertyChanged only
        ''' when the value actually changes.
        ''' </summary>
        Private _blnCanActivate As Boolean
        Private _blnIsActivated As Boolean
        Private _blnIsSelected As Boolean
        ''' <summary>
        ''' The wrapped layer may be Nothing; Name, ToolTipBackground, the validation properties,
        ''' TypeImage and IsActivated then fall back to defaults.
        ''' </summary>
        Private _objLayer As Layers.MVLayer
        ''' <summary>
        ''' Filled once by the constructor, and only for grouped-basemap tile servers.
        ''' </summary>
        Private _lstChildren As ReadOnlyCollection(Of BasemapsViewModel)

        ''' <summary>
        ''' Both command fields are created on the first Get and cached, so every binding receives
        ''' the same command instance.
        ''' </summary>
        Private _cmdAddBasemapCommand As System.Windows.Input.ICommand
        Private _cmdDeleteBasemapCommand As System.Windows.Input.ICommand

#End Region

#Region "Events"

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' In this class it is only ever raised with True, right after a qualifying selection.
        ''' </summary>
        Public Event EnableDisableLayerPage(ByVal enablePage As Boolean)
        ''' <summary>
        ''' The sender is the selected node, which may be a descendant whose event was relayed by
        ''' its parent.
        ''' </summary>
        Public Event ShowLayerPage As EventHandler

        ''' <summary>
        ''' LayerTree Event (Add Basemap)
        ''' </summary>
        Public Event AddBasemap As EventHandler

        ''' <summary>
        ''' LayerTree Event (Delete Basemap)
        ''' </summary>
        Public Event DeleteBasemap As EventHandler

#End Region

#Region "Constructor"
        Public Sub New(ByVal layer As Layers.MVLayer)
            _objLayer = layer
            If _objLayer Is Nothing Then
                ' With no layer, the setter's tile-server check fails, so this line only raises a
                ' TypeImage change notification.
                Me.IsActivated = False
                Return
            End If
            ' _blnCanActivate already starts as False, so this assignment raises no event.
            Me.CanActivate = False

            ' Both checks are needed because SubLayers is reached through the tile-server cast.
            If TypeOf _objLayer Is Layers.MVMapTileServer AndAlso _objLayer.LayerType = LayerTypeEnum.LayerTypeGroupedBasemaps Then
                ' Build TreeView
                _lstChildren = GetChildBasemapsForTreeview(CType(_objLayer, Layers.MVMapTileServer).SubLayers)
            End If
        End Sub

#End Region

#Region "Command-Property (Add Basemap)"

        Public ReadOnly Property ItemAddBasemapCommand() As System.Windows.Input.ICommand
            Get
                If _cmdAddBasemapCommand Is Nothing Then
                    ' No predicate is given, so adding is offered for every node.
                    _cmdAddBasemapCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteAddBasemap))
                End If
                Return _cmdAddBasemapCommand
            End Get
        End Property

        ''' <summary>
        ''' The parameter is ignored; the sender is this node, which tells the handler where the
        ''' basemap should be added.
        ''' </summary>
        Private Sub ExecuteAddBasemap(ByVal param As Object)
            RaiseEvent AddBasemap(Me, New EventArgs)
        End Sub

#End Region

#Region "Command-Property (Delete Basemap)"

        Public ReadOnly Property ItemDeleteBasemapCommand() As System.Windows.Input.ICommand
            Get
                If _cmdDeleteBasemapCommand Is Nothing Then
                    ' The predicate lets bound controls disable deletion for any node that is not
                    ' a custom tile server.
                    _cmdDeleteBasemapCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteDeleteBasemap), New Predicate(Of Object)(AddressOf CanExecuteDeleteBasemap))
                End If
                Return _cmdDeleteBasemapCommand
            End Get
        End Property

        Private Sub ExecuteDeleteBasemap(ByVal param As Object)
            ' The IsCustom check is repeated here so a direct Execute call cannot delete a
            ' built-in basemap.
            If TypeOf _objLayer Is Layers.MVMapTileServer AndAlso CType(_objLayer, Layers.MVMapTileServer).IsCustom Then
                RaiseEvent DeleteBasemap(Me, New EventArgs)
            End If
        End Sub

        Private Function CanExecuteDeleteBasemap(ByVal param As Object) As Boolean
            If TypeOf _objLayer Is Layers.MVMapTileServer Then
                Return CType(_objLayer, Layers.MVMapTileServer).IsCustom
            Else
                Return False
            End If
        End Function

#End Region

#Region "Properties"

        Public Property Children() As ReadOnlyCollection(Of BasemapsViewModel)
            Get
                ' For layers that are not grouped, this returns Nothing even if the Friend setter
                ' stored a list.
                If _objLayer.LayerType <> LayerTypeEnum.LayerTypeGroupedBasemaps Then
                    Return Nothing
                Else
                    Return _lstChildren
                End If
            End Get
            Friend Set(ByVal value As ReadOnlyCollection(Of BasemapsViewModel))
                _lstChildren = value
            End Set
        End Property

        Public ReadOnly Property Name() As String
            Get
                If _objLayer Is Nothing Then Return "Unknown"
                Return _objLayer.Name
            End Get
        End Property

        Public ReadOnly Property ToolTipBackground As String
            Get
                ' Validity is tested first, so an invalid layer that also has warnings still gets
                ' the orange background.
                If Not _objLayer Is Nothing Then
                    If Not _objLayer.Valid Then
                        Return "#FA7E19" 'Orange
                    ElseIf _objLayer.HasWarnings Then
                        Return "#FAF219" 'Yellow
                    End If
                End If
                Return "white"
            End Get
        End Property

        Public ReadOnly Property HasValidationMessages As Boolean
            Get
                ' Only active layers report messages, so an inactive layer returns False even when
                ' it has messages.
                If Not _objLayer Is Nothing AndAlso _objLayer.IsActive Then
                    Return _objLayer.ValidationMessages.Count > 0
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property ValidationMessages() As String
            Get
                If Not _objLayer Is Nothing AndAlso _objLayer.ValidationMessages.Count > 0 AndAlso _objLayer.IsActive Then
                    ' Messages are joined with line breaks; for messages A and B, the result is
                    ' "A" followed by a line break, "B" and a trailing line break.
                    Dim strBuilder As New Text.StringBuilder
                    Dim intIndex As Integer = 0
                    For Each message As Coretools.ValidationMessage In _objLayer.ValidationMessages
                        If intIndex = 0 Then
                            strBuilder.Append(message.Message)
                        Else
                            strBuilder.AppendLine("" & vbCrLf & message.Message)
                        End If
                        intIndex += 1
                    Next
                    Return strBuilder.ToString
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property TypeImage() As System.Windows.Media.ImageSource
            Get
                If _objLayer Is Nothing Then Return Nothing
                ' The icon is rebuilt on every read, so raising TypeImage is enough to make the
                ' view pick up a changed status.
                Return GetTypeImageForLayer(_objLayer)
            End Get
        End Property

        Public Property CanActivate() As Boolean
            Get
                Return _blnCanActivate
            End Get
            Friend Set(ByVal value As Boolean)
                If value <> _blnCanActivate Then
                    _blnCanActivate = value
                    OnPropertyChanged("CanActivate")
                End If
            End Set
        End Property

        Public Property IsActivated() As Boolean
            Get
                ' There is no backing field here; the value is always read from the layer.
                If Not _objLayer Is Nothing Then
                    Return _objLayer.IsActive
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                ' Only tile servers can be toggled; for other layer types the value is ignored.
                If TypeOf _objLayer Is Layers.MVMapTileServer Then
                    CType(_objLayer, Layers.MVMapTileServer).SetIsActive(value)
                End If

                ' Only TypeImage is notified here, because the icon depends on the layer's
                ' IsActive state; IsActivated itself is announced through Update.
                OnPropertyChanged("TypeImage")
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _blnIsSelected
            End Get
            Set(ByVal value As Boolean)
                If value <> _blnIsSelected Then
                    ' The selection is stored only for tile servers; for other layers the
                    ' notification is still raised, but the stored value stays the same.
                    Dim objLayer As Layers.MVMapTileServer = TryCast(_objLayer, Layers.MVMapTileServer)
                    If objLayer IsNot Nothing Then
                        _blnIsSelected = value
                    End If

                    OnPropertyChanged("IsSelected")

                    ' _blnIsSelected can become True only when objLayer is non-null, so the second
                    ' operand is reached only for a tile server; Or evaluates both Valid and
                    ' IsCustom.
                    If _blnIsSelected AndAlso (objLayer.Valid Or objLayer.IsCustom) Then
                        ' The page is shown before it is enabled, so handlers receive the node
                        ' before the enable signal.
                        OnShowBasemapPage(Me)
                        OnEnableDisableBasemapPage(True)
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property Layer() As Layers.MVLayer
            Get
                Return _objLayer
            End Get
        End Property

#End Region

#Region "OnProperty&PageChanged"

        Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
        End Sub

        Protected Sub OnShowBasemapPage(ByVal sender As Object)
            RaiseEvent ShowLayerPage(sender, New EventArgs)
        End Sub

        Protected Sub OnEnableDisableBasemapPage(ByVal enablePage As Boolean)
            RaiseEvent EnableDisableLayerPage(enablePage)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' The owner calls this after changing a layer's activation from outside this view model,
        ''' so bindings re-read IsActivated.
        ''' </summary>
        Friend Sub Update()
            OnPropertyChanged("IsActivated")
        End Sub

        ''' <summary>
        ''' The child is passed on as the sender, so the parent's subscribers learn which node was
        ''' selected.
        ''' </summary>
        Private Sub OnShowChildLayerPage(ByVal sender As Object, ByVal e As EventArgs)
            OnShowBasemapPage(sender)
        End Sub

        ''' <summary>
        ''' Each child goes through the constructor, so grouped sub-layers build their own children
        ''' in turn.
        ''' </summary>
        Private Function GetChildBasemapsForTreeview(ByVal lstLayers As IList(Of Layers.MVMapTileServer)) As ReadOnlyCollection(Of BasemapsViewModel)
            Dim lstChildren As New List(Of BasemapsViewModel)
            For Each objLayer As Layers.MVMapTileServer In lstLayers
                Dim treeViewLayer As New BasemapsViewModel(objLayer)
                lstChildren.Add(treeViewLayer)
                ' Only ShowLayerPage is relayed from children; their other events are not wired to
                ' this node.
                AddHandler treeViewLayer.ShowLayerPage, AddressOf OnShowChildLayerPage
            Next
            Return New ReadOnlyCollection(Of BasemapsViewModel)(lstChildren)
        End Function

        Private Function GetTypeImageForLayer(ByVal objLayer As Layers.MVLayer) As Windows.Media.Imaging.BitmapImage
            Dim awesomeImage As New Windows.Media.Imaging.BitmapImage()
            Dim uriSource As System.Uri = Nothing
            Dim strValidationColour As String = String.Empty

            ' For example, an active layer that has messages but is still valid ends up with
            ' "_yellow"; invalidity is checked last, so red overrides yellow, and inactive layers
            ' get no suffix.
            If objLayer.IsActive Then
                strValidationColour = "_green"
                If objLayer.ValidationMessages.Count > 0 Then strValidationColour = "_yellow"
                If Not objLayer.Valid Then strValidationColour = "_red"
            Else
                ' Deactivated Layer
            End If

            Select Case objLayer.LayerType
                ' All of these layer types share the wmslayer icon, and any other type uses the
                ' default icon; an active, valid layer with no messages resolves to
                ' ".\images\wmslayer_green.png".
                Case LayerTypeEnum.LayerTypeWMS, LayerTypeEnum.LayerTypeTiledServer, LayerTypeEnum.LayerTypeArcGISOnline, LayerTypeEnum.LayerTypeOSM, LayerTypeEnum.LayerTypeGroupedBasemaps, LayerTypeEnum.LayerTypeWMTS, LayerTypeEnum.LayerTypeBingMap
                    uriSource = New System.Uri(".\images\wmslayer" + strValidationColour + ".png", UriKind.Relative)
                Case Else
                    uriSource = New System.Uri(".\images\default" + strValidationColour + ".png", UriKind.Relative)
            End Select


            ' BitmapImage properties such as UriSource must be set between BeginInit and EndInit,
            ' and loading begins when EndInit is called.
            awesomeImage.BeginInit()
            awesomeImage.UriSource = uriSource
            awesomeImage.EndInit()

            Return awesomeImage
        End Function

#End Region

    End Class
End Namespace
