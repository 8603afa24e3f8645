' Holds a width and height pair as a value type, with a zero-size check and a copy method.
Namespace Coretools
''' <summary>
''' Describes the width and height of an object.
''' </summary>
''' <remarks></remarks>
Public Structure MVSize
    Public Sub New(ByVal width As Double, ByVal height As Double)
        Me.Width = width
        Me.Height = height
    End Sub

    Public Property Height() As Double

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' Empty only when both sides are exactly zero, so a 0 by 5 size is not empty.
            If (Me.Width = 0 And Me.Height = 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property Width() As Double

    Public Function Clone() As MVSize
        Return New MVSize(Me.Width, Me.Height)
    End Function
End Structure
End Namespace
