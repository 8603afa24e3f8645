' Wraps a data graph as a bindable list entry, exposing its name, tooltip colour, validity flags,
' joined validation text, status icon and activation flag. Both constructors go through
' NewSettings, which falls back to the name "Unknown" and no icon when no graph is given. The
' name-only constructor then replaces that fallback name. The icon is built once at construction,
' while activation is read from and written to the graph directly, so callers use Update to
' refresh bindings.
Imports System.ComponentModel
Imports System.Text
Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
    Public Class ChartsViewModel
        Implements INotifyPropertyChanged

#Region "Fields"

        Private _blnCanActivate As Boolean
        Private _blnIsActivated As Boolean

        Private _objGraph As Datagraphs.MVGraph
        Private _objTypeImage As System.Windows.Media.ImageSource
        Private _strName As String

#End Region

#Region "Events"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Constructor"

        Public Sub New(ByVal name As String, ByVal doActivate As Boolean)
            ' NewSettings sets the name to "Unknown"; the next line then replaces it with the
            ' given name.
            NewSettings(Nothing)
            _strName = name
        End Sub

        Public Sub New(ByVal graph As Datagraphs.MVGraph)
            NewSettings(graph)
        End Sub

        Private Sub NewSettings(ByVal graph As Datagraphs.MVGraph)
            _objGraph = graph

            If _objGraph Is Nothing Then
                _strName = "Unknown"
                ' With no graph, the IsActivated setter returns at once, so this has no effect.
                Me.IsActivated = False
                Return
            End If

            _strName = _objGraph.Name
            ' The icon is computed only here, so later validity changes on the graph do not change
            ' TypeImage.
            _objTypeImage = GetTypeImageForGraph(graph)
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Name() As String
            Get
                Return _strName
            End Get
        End Property

        Public ReadOnly Property ToolTipBackground As String
            Get
                If Not _objGraph Is Nothing Then
                    ' Validity is tested first, so an invalid graph with warnings still shows
                    ' orange.
                    If Not _objGraph.Valid Then
                        Return "#FA7E19" 'Orange
                    ElseIf _objGraph.HasWarnings Then
                        Return "#FAF219" 'Yellow
                    End If
                End If
                Return "white"
            End Get
        End Property

        Public ReadOnly Property IsNotValid As Boolean
            Get
                ' This is based on the message count, not on the graph's Valid flag.
                If Not _objGraph Is Nothing Then Return _objGraph.ValidationMessages.Count > 0
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Hidden, rather than Collapsed, keeps the element's layout space when it is not shown.
        ''' </summary>
        Public ReadOnly Property ValidVisibility() As System.Windows.Visibility
            Get
                If Not _objGraph Is Nothing Then
                    If _objGraph.Valid Then Return Windows.Visibility.Visible
                    Return Windows.Visibility.Hidden
                End If
                Return Windows.Visibility.Hidden
            End Get
        End Property

        Public ReadOnly Property ValidationMessages() As String
            Get
                If Not _objGraph Is Nothing AndAlso _objGraph.ValidationMessages.Count > 0 Then
                    Dim strBuilder As New StringBuilder
                    Dim intIndex As Integer = 0
                    For Each message As Coretools.ValidationMessage In _objGraph.ValidationMessages
                        If intIndex = 0 Then
                            strBuilder.Append(message.Message)
                        Else
                            ' AppendLine before each later message leaves no trailing break; for
                            ' messages A, B and C the result is A, B and C on three lines.
                            strBuilder.AppendLine().Append(message.Message)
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
                Return _objTypeImage
            End Get
        End Property

        ''' <summary>
        ''' There is no backing field; both accessors go straight to the graph.
        ''' </summary>
        Public Property IsActivated() As Boolean
            Get
                If _objGraph Is Nothing Then Return False
                Return _objGraph.IsActivated
            End Get
            Set(ByVal value As Boolean)
                If _objGraph Is Nothing Then Return
                _objGraph.IsActivated = value
            End Set
        End Property

#End Region

#Region "Methods"

        Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
        End Sub

        ''' <summary>
        ''' Callers use this after changing the graph's activation elsewhere, so bindings re-read
        ''' IsActivated.
        ''' </summary>
        Public Sub Update()
            OnPropertyChanged("IsActivated")
        End Sub

        Private Function GetTypeImageForGraph(ByVal objGraph As Datagraphs.MVGraph) As Windows.Media.Imaging.BitmapImage
            Dim awesomeImage As New Windows.Media.Imaging.BitmapImage()
            Dim uriSource As System.Uri = Nothing

            ' Red overrides yellow because the Valid check runs last; a valid graph with warnings
            ' resolves to ".\images\graph_yellow.png".
            Dim strValidationColour As String = "_green"
            If objGraph.HasWarnings Then strValidationColour = "_yellow"
            If Not objGraph.Valid Then strValidationColour = "_red"
            uriSource = New System.Uri(".\images\graph" + strValidationColour + ".png", UriKind.Relative)

            ' Every listed case builds the same path as the line above, so the icon depends only
            ' on validity.
            Select Case objGraph.GraphType
                Case DatagraphTypeEnum.LineGraph
                    uriSource = New System.Uri(".\images\graph" + strValidationColour + ".png", UriKind.Relative)
                Case DatagraphTypeEnum.PieGraph
                    uriSource = New System.Uri(".\images\graph" + strValidationColour + ".png", UriKind.Relative)
                Case DatagraphTypeEnum.MarkerGraph
                    uriSource = New System.Uri(".\images\graph" + strValidationColour + ".png", UriKind.Relative)
                Case DatagraphTypeEnum.BarColumnGraph
                    uriSource = New System.Uri(".\images\graph" + strValidationColour + ".png", UriKind.Relative)
            End Select

            ' UriSource must be assigned between BeginInit and EndInit for the BitmapImage to load
            ' from it.
            awesomeImage.BeginInit()
            awesomeImage.UriSource = uriSource
            awesomeImage.EndInit()
            Return awesomeImage
        End Function

#End Region
    End Class
End Namespace
