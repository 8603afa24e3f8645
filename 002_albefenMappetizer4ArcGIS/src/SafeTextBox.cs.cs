/*
 * A TextBox subclass that, when the base keyboard-focus handling throws, catches the exception and
 * uses reflection on internal TextBoxBase members to refresh the caret and highlight of the
 * current selection.
 */
using System;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
namespace albefen.Mappetizer4ArcGIS
{
	// 
	//  SafeTextBox
	//  
	//  Refreshes the caret through reflection when gaining keyboard focus fails
	internal class SafeTextBox : TextBox
	{
		
		public SafeTextBox()
		{
		}
		
		protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			try
			{
				base.OnGotKeyboardFocus(e);
			}
			catch(Exception ___Exception)
			{
				ProjectData.SetProjectError(___Exception);
				object _textEditor;
				Exception exc = ___Exception;
				// This reads the non-public _textEditor field of TextBoxBase and then that
				// editor's _selection field; if either is absent, InvokeMember throws out of this
				// catch block.
				_textEditor = typeof(TextBoxBase).InvokeMember("_textEditor", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.GetField, null, this, null);
				Type tTextSelection;
				object objTextSelection = _textEditor.GetType().InvokeMember("_selection", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.GetField, null, _textEditor, null);
				tTextSelection = Type.GetType("System.Windows.Documents.ITextSelection, PresentationFramework, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35");
				// Both calls go through the ITextSelection type resolved above, and RefreshCaret
				// runs before UpdateCaretAndHighlight.
				tTextSelection.InvokeMember("RefreshCaret", BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod, null, objTextSelection, null);
				tTextSelection.InvokeMember("UpdateCaretAndHighlight", BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod, null, objTextSelection, null);
				ProjectData.ClearProjectError();
			}
		}
	}
}
