Imports System.Windows.Controls
Imports System.Windows


Namespace albefen.Mappetizer4ArcGIS

    ''' <summary>
    ''' TextBox whose focus handling falls back to refreshing the caret by reflection whenever the
    ''' base OnGotKeyboardFocus throws, so the exception does not leave the control.
    ''' </summary>
    Class SafeTextBox
        Inherits TextBox

        Protected Overrides Sub OnGotKeyboardFocus(ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
            Try
                MyBase.OnGotKeyboardFocus(e)
            Catch ex As Exception
                Dim _textEditor As Object
                Dim selection As Object
                Dim textSelectionType As Type
                ' Reads TextBoxBase's non-public _textEditor field by name, so this recovery
                ' depends on WPF internals staying as they are.
                _textEditor = GetType(System.Windows.Controls.Primitives.TextBoxBase).InvokeMember("_textEditor", _
                                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetField Or Reflection.BindingFlags.NonPublic, _
                                Nothing, Me, Nothing)

                ' The editor's non-public _selection field holds the object that the two caret
                ' methods below are invoked on.
                selection = _textEditor.GetType.InvokeMember("_selection", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetField Or Reflection.BindingFlags.NonPublic, Nothing, _textEditor, Nothing)

                ' Type.GetType needs the assembly-qualified name, because a bare name only
                ' searches this assembly and mscorlib.
                textSelectionType = Type.GetType("System.Windows.Documents.ITextSelection, PresentationFramework, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35")
                ' Both methods are looked up on the ITextSelection interface type and invoked on
                ' the selection object, caret refresh first, then caret and highlight update.
                textSelectionType.InvokeMember("RefreshCaret", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, selection, Nothing)
                textSelectionType.InvokeMember("UpdateCaretAndHighlight", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, selection, Nothing)

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Pairs an MVFieldInfo with a selection flag; both are plain auto-properties without change
    ''' notification.
    ''' </summary>
    Public Class SelectableFieldInfo
        Public Property IsSelected As Boolean
        Public Property FieldInfo As Core.Attributes.MVFieldInfo

    End Class


    Public Class SendMail

        Public Shared Sub SendMail(ByVal strTo As String, ByVal strSubject As String)
            Try
                Dim objProcess As New System.Diagnostics.Process()
                ' Shell execution lets a mailto: target open in the user's default mail program.
                objProcess.StartInfo.UseShellExecute = True
                ' Arguments are joined as given, without encoding: strTo "x" and strSubject "Map"
                ' give "mailto:x?subject=Map".
                objProcess.StartInfo.FileName = "mailto:" + strTo + "?subject=" + strSubject
                ' If Start fails, the empty Catch swallows it and the caller gets no signal.
                objProcess.Start()
            Catch
            End Try
        End Sub
    End Class


End Namespace
