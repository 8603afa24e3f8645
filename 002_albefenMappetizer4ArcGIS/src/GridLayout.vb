' A Grid subclass that spaces its children by giving each a margin derived from ChildMargin. Inner
' sides get half the margin and sides on the outer edge of the occupied cells get none, so
' children line up flush with the grid's border. Margins are recomputed at the start of every
' measure pass and whenever ChildMargin is set through its property.
Imports System.Windows
Imports System.Windows.Controls

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Represents a Grid which arranges its children with a margin between each child.
''' </summary>
''' <remarks>In comparison to a StackPanel no space is wasted below the last (or rightmost) child.</remarks>
Public Class GridLayout
    Inherits Grid

    ''' <summary>
    ''' Changing the value through XAML or a binding calls SetValue directly and skips the property
    ''' setter, but AffectsMeasure forces a new measure pass, and MeasureOverride then recomputes
    ''' the margins.
    ''' </summary>
    Public Shared ReadOnly ChildMarginProperty As DependencyProperty = DependencyProperty.Register("ChildMargin", GetType(Thickness), GetType(GridLayout), New FrameworkPropertyMetadata(New Thickness(5)) With {.AffectsArrange = True, .AffectsMeasure = True})

    ''' <summary>
    ''' Distance between the children.
    ''' </summary>
    ''' <remarks>Default value = 5</remarks>
    Public Property ChildMargin() As Thickness
        Get
            Return CType(GetValue(ChildMarginProperty), Thickness)
        End Get
        Set(ByVal value As Thickness)
            SetValue(ChildMarginProperty, value)

            UpdateChildMargins()
        End Set
    End Property

    ''' <summary>
    ''' Updates the margin values for the children.
    ''' </summary>
    Public Sub UpdateChildMargins()
        ' The first pass finds the occupied extent: maxrow and maxcolumn end up one past the last
        ' row and column that any child covers. The extent comes from the children's attached
        ' properties, not from RowDefinitions or ColumnDefinitions.
        Dim maxcolumn As Integer = 0
        Dim maxrow As Integer = 0
        For Each uie As UIElement In Me.InternalChildren
            Dim row As Integer = Grid.GetRow(uie)
            Dim rowspan As Integer = Grid.GetRowSpan(uie)
            Dim column As Integer = Grid.GetColumn(uie)
            Dim columnspan As Integer = Grid.GetColumnSpan(uie)

            If (row + rowspan > maxrow) Then
                maxrow = row + rowspan
            End If
            If (column + columnspan > maxcolumn) Then
                maxcolumn = column + columnspan
            End If
        Next

        For Each uie As UIElement In Me.InternalChildren
            ' Children that are not FrameworkElements have no Margin, so they are skipped here,
            ' but they still counted toward the extent in the first pass.
            Dim fe As FrameworkElement = TryCast(uie, FrameworkElement)
            If Not fe Is Nothing Then

                Dim row As Integer = Grid.GetRow(fe)
                Dim rowspan As Integer = Grid.GetRowSpan(fe)
                Dim column As Integer = Grid.GetColumn(fe)
                Dim columnspan As Integer = Grid.GetColumnSpan(fe)

                ' These are factors applied to ChildMargin. Each inner side gets half, so two
                ' neighbours add up to one full gap. For example, with ChildMargin 5 and children
                ' in columns 0 and 1, the first child gets right 2.5 and the second gets left 2.5,
                ' which makes a gap of 5.
                Dim left As Double = 0.5
                Dim top As Double = 0.5
                Dim right As Double = 0.5
                Dim bottom As Double = 0.5

                If (row = 0) Then
                    top = 0
                End If
                ' A child whose span reaches the last occupied row gets no bottom margin. The same
                ' rule applies below to the last column and the right margin.
                If (row + rowspan >= maxrow) Then
                    bottom = 0
                End If

                If (column = 0) Then
                    left = 0
                End If
                If (column + columnspan >= maxcolumn) Then
                    right = 0
                End If
                fe.Margin = New Thickness(ChildMargin.Left * left, ChildMargin.Top * top, ChildMargin.Right * right, ChildMargin.Bottom * bottom)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The margins are refreshed before the base Grid measures, so the sizes it computes already
    ''' include them.
    ''' </summary>
    Protected Overrides Function MeasureOverride(ByVal availableSize As Size) As Size
        UpdateChildMargins()
        Return MyBase.MeasureOverride(availableSize)
    End Function
End Class
End Namespace
