' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the runtime binding of ArcGIS Desktop.
Namespace ESRI.ArcGIS

    Public Enum ProductCode
        Desktop
    End Enum

    Public Class RuntimeInfo
        Public Sub New(version As String)
            Me.Version = version
        End Sub
        Public ReadOnly Property Version As String
    End Class

    Public NotInheritable Class RuntimeManager
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property ActiveRuntime As RuntimeInfo

        ''' <summary>The stand-in host is ArcGIS Desktop 10.8, so binding Desktop succeeds.</summary>
        Public Shared Function Bind(product As ProductCode) As Boolean
            _ActiveRuntime = New RuntimeInfo("10.8")
            Return True
        End Function
    End Class

End Namespace
