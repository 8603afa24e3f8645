Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Layers

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' View model of the document page (project settings). The page binds the project's tools and
''' templates through Document; members here cover what needs more than a plain value.
''' </summary>
Public Class DocumentPageViewModel
    Inherits WizardViewModelBase

    Private _cmdDocumentCommand As ICommand

    Public Sub New(ByVal newProject As MVProject)
        MyBase.New(newProject)
    End Sub

    Public Property ShowDatabaseTool As Boolean

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return Project.IsValid
        End Get
    End Property

    ''' <summary>
    ''' The project whose site information, toolbar, search tools, scales, Dojo use and database
    ''' settings the page edits.
    ''' </summary>
    Public ReadOnly Property Document As MVProject
        Get
            Return Project
        End Get
    End Property

    ''' <summary>
    ''' Two-letter code of the language of the exported map.
    ''' </summary>
    Public Property ExportLanguage As String
        Get
            Return Project.Language
        End Get
        Set(value As String)
            Project.Language = value
        End Set
    End Property

    Public ReadOnly Property FeatureLayers As ReadOnlyCollection(Of MVLayer)
        Get
            Return Project.Layers(LayerTypeEnum.LayerTypeFeature, False, True)
        End Get
    End Property

    ''' <summary>
    ''' Choosing the layer lets the gazetteer pick its address fields from the field aliases.
    ''' </summary>
    Public Property GazetteerLayer As MVLayer
        Get
            Return Project.GetLayerById(Project.Gazetteer.SearchLayerID)
        End Get
        Set(value As MVLayer)
            Project.Gazetteer.SetSearchLayer(TryCast(value, MVFeatureLayer))
            OnPropertyChanged("Document")
        End Set
    End Property

    Public Property ParcelLayer As MVLayer
        Get
            Return Project.GetLayerById(Project.ParcelSearch.SearchLayerID)
        End Get
        Set(value As MVLayer)
            Project.ParcelSearch.SetSearchLayer(TryCast(value, MVFeatureLayer))
            OnPropertyChanged("Document")
        End Set
    End Property

    ''' <summary>
    ''' Parameters: AddLogo, RemoveLogo, ScaleRangeNone.
    ''' </summary>
    Public ReadOnly Property DocumentCommand As ICommand
        Get
            If _cmdDocumentCommand Is Nothing Then _cmdDocumentCommand = New RelayCommand(AddressOf ExecuteDocument)
            Return _cmdDocumentCommand
        End Get
    End Property

    Private Sub ExecuteDocument(ByVal param As Object)
        Select Case param.ToString.ToLower
            Case "addlogo"
                Dim dlgFileSelection As New Microsoft.Win32.OpenFileDialog
                dlgFileSelection.Filter = "Logo (*.jpg, *.gif, *.png)|*.jpg;*.gif;*.png"
                dlgFileSelection.CheckFileExists = True
                If dlgFileSelection.ShowDialog Then Project.SiteInfo.LogoPath = dlgFileSelection.FileName
            Case "removelogo"
                Project.SiteInfo.LogoPath = String.Empty
            Case "scalerangenone"
                Project.ResetScaleRange()
        End Select
        ' The tools raise no change events, so the page reads them again.
        OnPropertyChanged("Document")
    End Sub
End Class
End Namespace
