' Holds one shared list of threads so callers can register threads and later block until they
' finish; Instance creates that single object on first use, and the protected constructor stops
' outside code from making another.
Namespace Management
Public Class ThreadFactory

    Private Shared _objInstance As ThreadFactory
    Private _lstThreads As New List(Of System.Threading.Thread)
    Private _Indent As Boolean

    Protected Sub New()

    End Sub

    Friend Property Indent() As Boolean
        Get
            Return Me._Indent
        End Get
        Set(value As Boolean)
            Me._Indent = value
        End Set
    End Property

    Friend Shared Function Instance() As ThreadFactory
        If _objInstance Is Nothing Then
            _objInstance = New ThreadFactory
        End If
        Return _objInstance
    End Function

    Public Sub AddThread(ByVal newThread As System.Threading.Thread)
        Me._lstThreads.Add(newThread)
    End Sub

    ''' <summary>
    ''' Joins each registered thread that is still alive, in the order added, so this returns only
    ''' after every one has ended.
    ''' </summary>
    Public Sub WaitForThreads()
        For Each objThread As System.Threading.Thread In Me._lstThreads
            If objThread.IsAlive Then
                objThread.Join()
            End If
        Next
    End Sub

End Class
End Namespace
