' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the ArcMap application that hosts the add-in.
Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
    End Interface

    Public Interface ITemplates
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As String
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property Templates As ITemplates
    End Interface

    ''' <summary>Paths of the loaded templates; the last one is the document's own.</summary>
    Public Class TemplatesClass
        Implements ITemplates
        Private ReadOnly _paths As List(Of String)

        Public Sub New(ParamArray paths As String())
            _paths = paths.ToList()
        End Sub

        Public ReadOnly Property Count As Integer Implements ITemplates.Count
            Get
                Return _paths.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As String Implements ITemplates.Item
            Get
                Return _paths(index)
            End Get
        End Property
    End Class

    Public Class Application
        Implements IApplication

        Public Sub New(document As IDocument, ParamArray templatePaths As String())
            Me.Document = document
            Templates = New TemplatesClass(templatePaths)
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
        Public ReadOnly Property Templates As ITemplates Implements IApplication.Templates
    End Class

End Namespace
