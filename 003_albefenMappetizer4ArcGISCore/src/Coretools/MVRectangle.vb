Namespace Coretools
''' <summary>
''' Describes the X and Y coordinates of a Rectangle, and its Width and Height.
''' </summary>
''' <remarks></remarks>
Friend Class MVRectangle

    ''' <summary>
    ''' Arguments come in the order left, top, width, height. Negative sizes are not checked.
    ''' </summary>
    Friend Sub New(ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double)
        Me.Width = width
        Me.Height = height
        Me.Left = left
        Me.Top = top
    End Sub

    ''' <summary>
    ''' Gets the height of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Height() As Double


    ''' <summary>
    ''' Gets the X coordinate of the left edge of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Left() As Double


    ''' <summary>
    ''' Gets the X coordinate of the right edge of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Right() As Double
        Get
            ' For example, left 10 and width 5 give right 15.
            Return Left + Width
        End Get
    End Property

    ''' <summary>
    ''' Gets the Y coordinate of the top edge of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Top() As Double


    ''' <summary>
    ''' Gets the Y coordinate of the bottom edge of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Bottom() As Double
        Get
            ' Bottom lies below top by the height, so y grows upward here. Top 100 and height 40
            ' give bottom 60.
            Return Top - Height
        End Get
    End Property


    ''' <summary>
    ''' Gets the width of this Rect structure.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Width() As Double


    ''' <summary>
    ''' Creates a deep copy
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Clone() As MVRectangle
        ' The new rectangle holds copies of the four values and shares no state with this one.
        Return New MVRectangle(Left, Top, Width, Height)
    End Function

End Class
End Namespace
