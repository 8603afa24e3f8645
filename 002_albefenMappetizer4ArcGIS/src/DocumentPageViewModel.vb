Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' View model of the document page (project settings).
''' </summary>
Public Class DocumentPageViewModel
    Inherits WizardViewModelBase

    Public Sub New(ByVal newProject As MVProject)
        MyBase.New(newProject)
    End Sub

    Public Property ShowDatabaseTool As Boolean

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return Project.IsValid
        End Get
    End Property
End Class
End Namespace
