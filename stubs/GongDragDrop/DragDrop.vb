' Stand-in for gong-wpf-dragdrop (not served by any registry here): only the members the wizard calls
' or sets in XAML, so that its drop handlers compile. It starts no drag and shows no adorner.
Imports System.Windows

Namespace GongSolutions.Wpf.DragDrop

    ''' <summary>What a drop target is told while an item is dragged over it and when it is dropped.</summary>
    Public Interface IDropTarget
        Sub DragOver(dropInfo As IDropInfo)
        Sub Drop(dropInfo As IDropInfo)
    End Interface

    ''' <summary>The drag under way: where it came from.</summary>
    Public Class DragInfo
        Public Property SourceCollection As IEnumerable
        Public Property VisualSource As UIElement
    End Class

    ''' <summary>The drop under way: the dragged data, the target and the place of insertion.</summary>
    Public Interface IDropInfo
        ReadOnly Property Data As Object
        ReadOnly Property DragInfo As DragInfo
        ReadOnly Property TargetItem As Object
        ReadOnly Property TargetCollection As IEnumerable
        ReadOnly Property InsertIndex As Integer
        ReadOnly Property VisualTarget As UIElement
        Property Effects As DragDropEffects
        Property DropTargetAdorner As Type
    End Interface

    ''' <summary>The kinds of marker a drop target can ask for.</summary>
    Public NotInheritable Class DropTargetAdorners
        Public Shared ReadOnly Property Insert As Type = GetType(DropTargetAdorners)
    End Class

    ''' <summary>The attached properties that mark a control as drag source or drop target; plain values here.</summary>
    Public NotInheritable Class DragDrop
        Public Shared ReadOnly IsDragSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsDragSource", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False))
        Public Shared ReadOnly IsDropTargetProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsDropTarget", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False))
        Public Shared ReadOnly DropHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached("DropHandler", GetType(IDropTarget), GetType(DragDrop))

        Public Shared Function GetIsDragSource(target As UIElement) As Boolean
            Return CBool(target.GetValue(IsDragSourceProperty))
        End Function

        Public Shared Sub SetIsDragSource(target As UIElement, value As Boolean)
            target.SetValue(IsDragSourceProperty, value)
        End Sub

        Public Shared Function GetIsDropTarget(target As UIElement) As Boolean
            Return CBool(target.GetValue(IsDropTargetProperty))
        End Function

        Public Shared Sub SetIsDropTarget(target As UIElement, value As Boolean)
            target.SetValue(IsDropTargetProperty, value)
        End Sub

        Public Shared Function GetDropHandler(target As UIElement) As IDropTarget
            Return CType(target.GetValue(DropHandlerProperty), IDropTarget)
        End Function

        Public Shared Sub SetDropHandler(target As UIElement, value As IDropTarget)
            target.SetValue(DropHandlerProperty, value)
        End Sub
    End Class
End Namespace
