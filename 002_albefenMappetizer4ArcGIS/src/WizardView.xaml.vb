' Handles wizard-window input that bindings don't cover: Ctrl+N is swallowed in the browser, F6
' toggles a hidden menu, a menu click goes to the wizard view model, a left click in the tree
' deselects a basemap, and a right click selects the item under the pointer through an upward tree
' search.
Imports System.Windows
Imports System.Windows.Controls

Namespace albefen.Mappetizer4ArcGIS
Public Class WizardView

#Region "Eventhandlers"

    Private Sub webBrowser_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Only exactly Control plus N is swallowed, so Ctrl+Shift+N still passes.
        e.Handled = (e.Key = System.Windows.Input.Key.N And e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Control)
    End Sub

    Private Sub WizardRoot_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.F6 Then
            ' Any state other than Collapsed, Hidden included, becomes Collapsed.
            If menuAlbefen.Visibility = Windows.Visibility.Collapsed Then
                menuAlbefen.Visibility = Windows.Visibility.Visible
            Else
                menuAlbefen.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub mnuBrowsers_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If CType(sender, MenuItem).IsPressed Then
            ' A data context of any other type is ignored.
            Dim vm = TryCast(Me.DataContext, WizardViewModel)
            If vm IsNot Nothing Then
                vm.OnExecuteShowExportedMap()
            End If
        End If
    End Sub

    Private Sub TreeView_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim tv = CType(sender, TreeView)
        If tv IsNot Nothing Then
            ' Only a selected basemap item is deselected, and the tree gets focus either way.
            Dim vm = TryCast(tv.SelectedItem, BasemapsViewModel)
            If vm IsNot Nothing Then
                vm.IsSelected = False
            End If
            tv.Focus()
        End If
    End Sub

    Private Sub TreeViewItem_PreviewMouseRightButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Starts from the element actually hit, which may be nested inside the item's template.
        Dim item = VisualUpwardSearch(Of TreeViewItem)(TryCast(e.OriginalSource, DependencyObject))
        If item IsNot Nothing Then
            item.IsSelected = True
            e.Handled = True
        End If
    End Sub

#End Region

    Private Function VisualUpwardSearch(Of T As DependencyObject)(ByVal source As DependencyObject) As T
        Dim dObj As DependencyObject = source
        ' Returns source itself if it is already a T, else the nearest T ancestor, or Nothing;
        ' non-visual nodes and visuals without a visual parent step to their logical parent.
        While dObj IsNot Nothing AndAlso TypeOf dObj IsNot T
            Dim tmp As DependencyObject = Nothing
            If (TypeOf dObj Is Media.Visual OrElse TypeOf dObj Is Media.Media3D.Visual3D) Then
                tmp = Media.VisualTreeHelper.GetParent(dObj)
            End If
            If tmp Is Nothing Then
                dObj = LogicalTreeHelper.GetParent(dObj)
            Else
                dObj = tmp
            End If
        End While
        Return TryCast(dObj, T)
    End Function

End Class
End Namespace
