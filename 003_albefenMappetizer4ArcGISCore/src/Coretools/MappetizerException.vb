Namespace Coretools
    ''' <summary>
    ''' Represents an error in the Mappetizer framework. For showing this exception
    ''' in a message box MessageBoxHelper.ShowException should be used to show 
    ''' additional debug information.
    ''' </summary>
    ''' <remarks>MessageBoxHelper.ShowException ist zu verwenden!</remarks>
    Public Class MappetizerException
        Inherits System.Exception

        ''' <summary>
        ''' Only a message is taken; no inner exception is kept.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
