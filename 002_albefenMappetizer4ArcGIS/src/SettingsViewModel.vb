Imports albefen.Mappetizer4ArcGIS.Core
Imports System.Windows
Imports System.Windows.Input
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports System.Security.Permissions
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading.Thread
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' View model behind the settings dialog. ShowDialog binds it to SettingsView. Precision and
''' normalisation are written straight into the project, and CDN and htaccess straight into
''' My.Settings. The Dojo source path is saved to My.Settings only when the dialog ends with "ok".
''' </summary>
Public Class SettingsViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "variables"
    Private _cmdEndCommand As ICommand
    Private _cmdDojoPathCommand As ICommand
    Private _cmdPrecisionResetCommand As ICommand
    ''' <summary>
    ''' Created in ShowDialog and closed by ExecuteEnd, so EndCommand only works after ShowDialog
    ''' has run.
    ''' </summary>
    Private _objSettingsView As SettingsView
    Private _objProject As MVProject
    ''' <summary>
    ''' Status text for the Dojo download. UpdateFeedback is the only writer, and an empty string
    ''' clears the message after a successful unzip.
    ''' </summary>
    Private _strLoadDojoFeedback As String = String.Empty
    Private _DojoSource As String
    Private _CurrentCursor As Cursor
#End Region

#Region "construction"
    Public Sub New(ByVal mvProject As MVProject)

        _objProject = mvProject

        DojoSource = String.Empty

        ' The saved path is taken over only when dojo-release-<version>\dojo\dojo.js exists
        ' beneath it. Otherwise DojoSource stays empty, which CanExecuteEnd accepts.
        If File.Exists(Path.Combine(My.Settings.DojoSourcePath, "dojo-release-" + _objProject.DojoTemplate.GetDojoVersion().ToString) + "\dojo\dojo.js") Then
            DojoSource = My.Settings.DojoSourcePath
        End If

    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property EndCommand() As ICommand
        Get
            If _cmdEndCommand Is Nothing Then
                _cmdEndCommand = New RelayCommand(AddressOf ExecuteEnd, AddressOf CanExecuteEnd)
            End If

            Return _cmdEndCommand
        End Get
    End Property

    Public ReadOnly Property DojoPathCommand() As ICommand
        Get
            If _cmdDojoPathCommand Is Nothing Then
                _cmdDojoPathCommand = New RelayCommand(AddressOf ExecuteDojoPath, AddressOf CanExecuteDojoPath)
            End If

            Return _cmdDojoPathCommand
        End Get
    End Property

    Public ReadOnly Property DojoPathButtonText() As String
        Get
            Return My.Resources.Strings.SettingsView_DojoInstall
        End Get
    End Property


    Public ReadOnly Property CDNs As IList(Of String)
        Get
            ' A new list is built on each read, and CDN relies on its order, with index 0 being
            ' the Google entry.
            Return New List(Of String) From {"Google CDN", "Yandex CDN (Europe)"}
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the first entry of CDNs for every stored value. The setter changes
    ''' My.Settings.CDN only when the chosen text contains "google" in any case, so any other choice
    ''' leaves the stored value as it was.
    ''' </summary>
    Public Property CDN As String
        Get
            Select Case My.Settings.CDN
                Case DojoCDNEnum.Google
                    Return CDNs.Item(0)
                Case Else
                    Return CDNs.Item(0)
            End Select
        End Get
        Set(value As String)

            If value.ToLower.Contains("google") Then
                My.Settings.CDN = DojoCDNEnum.Google
            End If


        End Set
    End Property


    ''' <summary>
    ''' Reads and writes My.Settings directly, so a change stays even if the dialog is later closed
    ''' without "ok".
    ''' </summary>
    Public Property UseHtaccess As Boolean
        Get
            Return My.Settings.Htaccess
        End Get
        Set(value As Boolean)
            My.Settings.Htaccess = value
        End Set
    End Property

    Public ReadOnly Property PrecisionResetCommand As ICommand
        Get
            If _cmdPrecisionResetCommand Is Nothing Then
                _cmdPrecisionResetCommand = New RelayCommand(AddressOf ExecutePrecisionReset, AddressOf CanExecutePrecisionReset)
            End If

            Return _cmdPrecisionResetCommand
        End Get
    End Property

    ''' <summary>
    ''' The setter raises no change notification, so code that assigns it calls
    ''' OnPropertyChanged("DojoSource") itself.
    ''' </summary>
    Public Property DojoSource() As String
        Get
            Return _DojoSource
        End Get
        Set(ByVal value As String)
            _DojoSource = value
        End Set
    End Property

    Public ReadOnly Property LoadDojoFeedback() As String
        Get
            Return _strLoadDojoFeedback
        End Get
    End Property

    ''' <summary>
    ''' Written straight to the project, so closing with a parameter other than "ok" does not undo
    ''' an edit.
    ''' </summary>
    Public Property MapPrecision() As Integer
        Get
            Return _objProject.Precision
        End Get
        Set(ByVal value As Integer)
            _objProject.Precision = value
        End Set
    End Property

    Public Property MapNormalisation() As Integer
        Get
            Return _objProject.MapTemplate.NormalisationBase
        End Get
        Set(ByVal value As Integer)
            _objProject.MapTemplate.NormalisationBase = value
        End Set
    End Property

    ''' <summary>
    ''' Like DojoSource, the setter does not notify, so LoadDojoSource raises "CurrentCursor" after
    ''' each assignment.
    ''' </summary>
    Public Property CurrentCursor() As Cursor
        Get
            Return _CurrentCursor
        End Get
        Set(ByVal value As Cursor)
            _CurrentCursor = value
        End Set
    End Property
#End Region

#Region "methods"
    ''' <summary>
    ''' Blocks until the window closes, and the view reads all its bindings from this instance.
    ''' </summary>
    Public Sub ShowDialog()
        _objSettingsView = New SettingsView
        _objSettingsView.DataContext = Me
        _objSettingsView.ShowDialog()
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub


    ''' <summary>
    ''' Enabled when there is no project, when no source path has been chosen, or when dojo.js is
    ''' found at the expected place. For example, DojoSource "C:\Dojo" with version text "1.8"
    ''' checks "C:\Dojo\dojo-release-1.8\dojo\dojo.js", and a path without that file disables the
    ''' command.
    ''' </summary>
    Private Function CanExecuteEnd(ByVal param As Object) As Boolean
        If _objProject Is Nothing Then
            Return True
        End If

        'check if path exist
        If String.IsNullOrEmpty(DojoSource) Then
            Return True
        End If

        'check if Dojo is available
        If File.Exists(Path.Combine(DojoSource, "dojo-release-" + _objProject.DojoTemplate.GetDojoVersion().ToString()) + "\dojo\dojo.js") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The command parameter is compared with "ok" without regard to case, and only then is
    ''' DojoSource persisted. Any other parameter just closes the window.
    ''' </summary>
    Private Sub ExecuteEnd(ByVal param As Object)
        If (param.ToString.ToLower = "ok") Then
            My.Settings.DojoSourcePath = DojoSource
        End If

        _objSettingsView.Close()
    End Sub

    Private Function CanExecutePrecisionReset(ByVal param As Object) As Boolean
        If _objProject Is Nothing Then
            Return False
        End If

        Return _objProject.IsValid

    End Function

    ''' <summary>
    ''' The property setters raise no notifications, so both names are raised here for the bound
    ''' controls to show the reset values.
    ''' </summary>
    Private Sub ExecutePrecisionReset(ByVal param As Object)
        MapNormalisation = 10000
        MapPrecision = 3

        OnPropertyChanged("MapNormalisation")
        OnPropertyChanged("MapPrecision")
    End Sub

    ''' <summary>
    ''' Both the download and the folder picker need the project's DojoTemplate for the version and
    ''' the start path, so they are disabled without a valid project.
    ''' </summary>
    Private Function CanExecuteDojoPath(ByVal param As Object) As Boolean
        If _objProject Is Nothing Then
            Return False
        End If

        Return _objProject.IsValid

    End Function

    ''' <summary>
    ''' The parameter is matched without regard to case, and values other than LoadDojo and LoadPath
    ''' do nothing.
    ''' </summary>
    Private Sub ExecuteDojoPath(ByVal param As Object)
        Select Case param.ToString.ToLower
            Case "LoadDojo".ToLower
                LoadDojoSource()
            Case "LoadPath".ToLower
                SelectDojoSource()
        End Select

    End Sub

    ''' <summary>
    ''' Runs synchronously on the UI thread. It removes any old dojo-release-&lt;version&gt; folder
    ''' under the add-in path, downloads the release zip into the temp path, unzips it into the
    ''' add-in path and points DojoSource there. UpdateFeedback pumps the dispatcher between steps
    ''' so that the status text and wait cursor get drawn.
    ''' </summary>
    Private Sub LoadDojoSource()
        ' Without a network the method returns before the cursor or the feedback changes, so the
        ' user sees nothing.
        If My.Computer.Network.IsAvailable = False Then
            Exit Sub
        End If

        CurrentCursor = Cursors.Wait
        OnPropertyChanged("CurrentCursor")

        Dim strVersion As String = _objProject.DojoTemplate.GetDojoVersion.ToString

        Dim strDirectory As String = Path.Combine(ProjectFactory.AddInPath, "dojo-release-" & strVersion)
        Dim strMessage As String = String.Empty

        'Try to delete dojo directory (will forate save in case of error)
        If Directory.Exists(strDirectory) Then

            ' delete files
            UpdateFeedback("Dojo " & strVersion & ": deleting directory...")
            ' If the helper reports failure, a recursive delete is tried. If that throws too, only
            ' the feedback is set and the download still goes ahead.
            If IOHelpers.DeleteDirectory(strDirectory, strMessage) = False Then
                ' delete without checking delete error
                Try
                    Directory.Delete(strDirectory, True)
                Catch ex As Exception
                    UpdateFeedback("Dojo " & strVersion & ": deleting fails")
                End Try
            End If
        End If

        'Download Zip File from dojotoolkit
        UpdateFeedback("Dojo " & strVersion & ": downloading zip file...")

        Dim strZipFile As String = Constants.TempPath & "\dojo.zip"

        Try
            Using _objWebClient As New WebClient()

                _objWebClient.DownloadFile("https://download.dojotoolkit.org/release-" & strVersion & "/dojo-release-" & strVersion & ".zip", strZipFile)
            End Using

            ' A missing file after a download without an exception is handled like a failed
            ' download, and the arrow cursor is restored before returning.
            If File.Exists(strZipFile) = False Then
                UpdateFeedback("Dojo " & strVersion & ": download fails")
                CurrentCursor = Cursors.Arrow
                OnPropertyChanged("CurrentCursor")
                Exit Sub
            End If
        Catch ex As System.Exception
            UpdateFeedback("Dojo " & strVersion & ": download fails")
            CurrentCursor = Cursors.Arrow
            OnPropertyChanged("CurrentCursor")
            Exit Sub
        End Try

        'Unzip ZipFile
        UpdateFeedback("Dojo " & strVersion & ": unzipping...")
        strMessage = String.Empty
        ' The zip is deleted on both branches, so a failed unzip leaves no archive behind for a
        ' later try.
        If IOHelpers.UnzipDojoFile(strZipFile, ProjectFactory.AddInPath, strMessage) = True Then
            'delete zip file
            File.Delete(strZipFile)

            'set work path
            DojoSource = ProjectFactory.AddInPath
            ' DojoSource is now the add-in path, the same parent folder from which the
            ' dojo-release-<version> folder was removed above, which is the layout CanExecuteEnd
            ' checks.
            OnPropertyChanged("DojoSource")

            UpdateFeedback(String.Empty)
        Else
            'delete zip file
            File.Delete(strZipFile)
            UpdateFeedback("Dojo " & strVersion & ": unzip fails (" & strMessage & ")")
        End If

        CurrentCursor = Cursors.Arrow
        OnPropertyChanged("CurrentCursor")
    End Sub

    ''' <summary>
    ''' Sets the status text, notifies the binding and then lets the dispatcher render it before the
    ''' caller's next blocking step.
    ''' </summary>
    Private Sub UpdateFeedback(ByVal strMessage As String)
        _strLoadDojoFeedback = strMessage
        OnPropertyChanged("LoadDojoFeedback")
        Me.DoEvents()
    End Sub


    ''' <summary>
    ''' Runs a nested message loop. A callback queued at Background priority ends the frame, so
    ''' pending work of higher priority, such as layout and rendering, is processed first and
    ''' control then returns to the caller.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Public Sub DoEvents()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf OnExitFrame), frame)
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Setting Continue to False makes Dispatcher.PushFrame in DoEvents return.
    ''' </summary>
    Friend Function OnExitFrame(ByVal f As Object) As Object
        CType(f, DispatcherFrame).Continue = False

        Return Nothing
    End Function

    ''' <summary>
    ''' Moves keyboard focus to the previous element and then gives it back to the element that had
    ''' it. Nothing happens when no UIElement has focus.
    ''' </summary>
    Protected Sub UpdateFocus()
        Dim fne As FocusNavigationDirection = FocusNavigationDirection.Previous
        Dim request As New TraversalRequest(fne)
        Dim elementWithFocus As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
        If elementWithFocus IsNot Nothing Then
            elementWithFocus.MoveFocus(request)
            elementWithFocus.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The folder browser opens at the template's DojoSourcePath. OK takes the selected folder as
    ''' DojoSource and cancel leaves it unchanged, and both end the loop after one pass.
    ''' </summary>
    Private Sub SelectDojoSource()
        Dim fdlg As New Forms.FolderBrowserDialog

        Dim blnValid As Boolean = False

        While blnValid = False
            fdlg.SelectedPath = _objProject.DojoTemplate.DojoSourcePath

            If fdlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                DojoSource = fdlg.SelectedPath
                OnPropertyChanged("DojoSource")
                blnValid = True
            Else
                blnValid = True
            End If
        End While
    End Sub


#End Region

End Class
End Namespace
