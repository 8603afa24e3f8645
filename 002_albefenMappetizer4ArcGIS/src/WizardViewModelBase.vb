Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
    ''' <summary>
    ''' Visual Basic copy of WizardViewModelBase.cs (the C# file stays out of the build): the base of every wizard page.
    ''' </summary>
    Public MustInherit Class WizardViewModelBase
        Implements INotifyPropertyChanged, IDataErrorInfo

        ''' <summary>
        ''' Each page states whether its input is complete; DocumentPageViewModel, for example,
        ''' passes on Project.IsValid.
        ''' </summary>
        Public MustOverride ReadOnly Property IsValid As Boolean

        Protected Sub New(newProject As MVProject)
            Project = newProject
            IsEnabled = True
            ' Setting TabName through its setter raises PropertyChanged and CurrentTabChanged; in
            ' the constructor nothing has subscribed yet.
            TabName = ""
        End Sub

        Private _strTabName As String

        Protected Friend Property Project As MVProject

        ''' <summary>
        ''' SetVisibilityAdvancedSettings depends on this property but raises no change of its own
        ''' when it changes; Update refreshes it together with every other property.
        ''' </summary>
        Public Overridable Property ExpertMode As Boolean

        Public Overridable Property IsEnabled As Boolean

        Public Overridable Property TabName As String
            Get
                Return _strTabName
            End Get
            Set(value As String)
                _strTabName = value
                OnPropertyChanged("TabName")
                ' Raised on every set, even when the name is unchanged.
                RaiseEvent CurrentTabChanged(_strTabName)
            End Set
        End Property

        Public Event CurrentTabChanged(tabName As String)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Conditional("DEBUG") removes every call to this from release builds; a wrong name throws
        ''' only when ThrowOnInvalidPropertyName is True, which it is not by default.
        ''' </summary>
        <Conditional("DEBUG"), DebuggerStepThrough()>
        Public Sub VerifyPropertyName(propertyName As String)
            ' Verify that the property name matches a real,
            ' public, instance property on this object.
            If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                Dim msg As String = "Invalid property name: " & propertyName
                If ThrowOnInvalidPropertyName Then Throw New Exception(msg)
            End If
        End Sub

        Protected Overridable Property ThrowOnInvalidPropertyName As Boolean

        Public ReadOnly Property SetVisibilityAdvancedSettings As String
            Get
                ' Returns the name of a Visibility value, which a WPF binding converts from the
                ' string.
                If ExpertMode = True Then Return "Visible" Else Return "Collapsed"
            End Get
        End Property

        Friend Overridable Sub Update()
            ' GetType gives the runtime type, so the properties of the derived page are included,
            ' and every binding to this object reads its value again.
            For Each t As PropertyInfo In [GetType]().GetProperties()
                OnPropertyChanged(t.Name)
            Next
        End Sub

        Protected Sub OnPropertyChanged(strPropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
        End Sub

        Public Sub DoEvents()
            Dim frame As New DispatcherFrame()
            ' The callback runs at Background priority, after queued work of higher priority such
            ' as input and rendering; it ends the frame, so PushFrame returns once that work is
            ' done.
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf OnExitFrame), frame)
            Dispatcher.PushFrame(frame)
        End Sub

        Friend Function OnExitFrame(f As Object) As Object
            CType(f, DispatcherFrame).Continue = False
            Return Nothing
        End Function

        Protected Sub UpdateFocus()
            Dim elementWithFocus = TryCast(Keyboard.FocusedElement, UIElement)
            Dim request As New TraversalRequest(FocusNavigationDirection.Previous)
            If elementWithFocus IsNot Nothing Then
                ' Moving focus away and back makes the element lose focus, which pushes a pending
                ' binding update, for example from a TextBox, to its source.
                elementWithFocus.MoveFocus(request)
                elementWithFocus.Focus()
            End If
        End Sub

        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Overridable so that a page can report errors per field; an empty string means no error.
        ''' </summary>
        Default Public Overridable ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Return String.Empty
            End Get
        End Property
    End Class
End Namespace
