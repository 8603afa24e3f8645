Namespace Helpers

    ''' <summary>
    ''' Frees memory between the large steps of an export.
    ''' </summary>
    Public NotInheritable Class MemoryManagement
        Private Sub New()
        End Sub

        Public Shared Sub FlushMemory()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End Sub
    End Class
End Namespace
