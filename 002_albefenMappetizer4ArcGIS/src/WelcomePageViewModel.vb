Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Windows
Imports System.Windows.Input
Imports System.Threading

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Welcome page of the wizard, showing the licence holder, the version and an optional update link.
''' The update check runs on a background thread started by the constructor.
''' </summary>
Public Class WelcomePageViewModel
    Inherits WizardViewModelBase

#Region "variables"
    Private _blnIsOutOfMaintanance As Boolean
    Private _cmdRunHyperlinkCommand As ICommand
    ''' <summary>
    ''' -1 stands for no update info, and it stays so until GetUpdateInfo gets a different result.
    ''' While it is -1, the maintenance check in ExecuteRunHyperlink does not block.
    ''' </summary>
    Private _intUpdateType As UpdateTypeEnum = -1
    Private _strAuthor As String
    Private _strErrorMessage As String
    Private _strUpdateText As String = String.Empty
    ''' <summary>
    ''' Installer file names. Index 0 is used for ArcGIS 9 and index 1 for every other major
    ''' version, and the array is also passed to the update check.
    ''' </summary>
    Private _strURL() As String = {"MV10_ArcGIS9setup.exe", "MV10_ArcGIS10setup.exe"}

#End Region

#Region "construction"
    ''' <summary>
    ''' errMessage is overwritten only in demo mode or on an exception. Otherwise the caller's value
    ''' is kept and stored as ErrorMessage.
    ''' </summary>
    Public Sub New(ByRef errMessage As String, ByVal showUpdateMessage As Boolean, ByVal isOutOfMaintanance As Boolean, ByVal showAsSplash As Boolean)
        MyBase.new(Nothing)

        _blnIsOutOfMaintanance = isOutOfMaintanance

        IsUpdateAvailable = Windows.Visibility.Collapsed

        If showUpdateMessage Then
            ' Runs on its own thread so the constructor does not wait for the update check, and as
            ' a background thread it does not keep the process alive at exit.
            Dim updThread As New Thread(New ThreadStart(AddressOf GetUpdateInfo))
            updThread.Name = "GetUpdateInfo"
            updThread.IsBackground = True
            updThread.Start()
        End If

        If showAsSplash = True Then
            Me.ShowAsSplash = Windows.Visibility.Visible
        Else
            Me.ShowAsSplash = Windows.Visibility.Collapsed
        End If

        _strAuthor = "Demo Version"

        Try
            Dim strRefCode = String.Empty
            LicenseHelper.GetApplicationLicenseInfo(_strAuthor, Nothing, strRefCode)

            'Get Output info
            If String.IsNullOrEmpty(_strAuthor) Then
                ' An empty author after the licence call means demo mode, so the reference code is
                ' added to the message and the author text is set back to "Demo Version".
                errMessage = My.Resources.Strings.WelcomePageView_DemoMode & " (" & strRefCode & ")"
                _strAuthor = "Demo Version"
            Else
                If _blnIsOutOfMaintanance = True Then

                    ' When out of maintenance, the suffix depends on IsDemoVersion, with one text
                    ' for a result of True and the maintenance text otherwise.
                    If LicenseHelper.IsDemoVersion(_blnIsOutOfMaintanance) = True Then
                        _strAuthor &= " (" & My.Resources.Strings.WelcomePageView_UpdateNotAllowed & ")"
                    Else
                        _strAuthor &= " (" & My.Resources.Strings.WelcomePageView_Maintanance & ")"
                    End If

                End If
            End If
        Catch ex As Exception
            ' On any exception the page is still built, and the author keeps whatever value it had
            ' at that point.
            errMessage = My.Resources.Strings.WelcomePageView_DemoMode & " (error: " & ex.Message.ToString & ")"
        End Try

        _strErrorMessage = errMessage

    End Sub

#End Region

#Region "properties"

    Public Property ShowAsSplash() As Windows.Visibility

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _strErrorMessage
        End Get

    End Property

    Public ReadOnly Property CustomerName() As String
        Get
            Return _strAuthor
        End Get
    End Property

    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return "Version " & StringHelpers.CurrentSoftwareVersionShort
        End Get
    End Property

    Public Property IsUpdateAvailable() As Windows.Visibility

    Public ReadOnly Property RunHyperlinkCommand() As ICommand
        Get
            If _cmdRunHyperlinkCommand Is Nothing Then
                _cmdRunHyperlinkCommand = New RelayCommand(AddressOf ExecuteRunHyperlink)
            End If

            Return _cmdRunHyperlinkCommand
        End Get
    End Property

#End Region

#Region "methods"
    ''' <summary>
    ''' An empty or missing parameter means the update link, and any other parameter text is opened
    ''' through the shell as given.
    ''' </summary>
    Private Sub ExecuteRunHyperlink(ByVal param As Object)

        'Check If param is null, then Hyperlink is for update

        If param Is Nothing OrElse String.IsNullOrEmpty(param.ToString) = True Then

            'check if user is allowed and has to do an update to get support from the mappetizer team
            If _blnIsOutOfMaintanance = True And (_intUpdateType = UpdateTypeEnum.MajorUpdate Or _intUpdateType = UpdateTypeEnum.MinorUpdate) Then

                ' Out-of-maintenance users get an error message instead of the installer when the
                ' pending update is major or minor.
                MessageBox.Show(My.Resources.Strings.WelcomePageView_MaintananceWarning, "OutOfMaintanance", MessageBoxButton.OK, MessageBoxImage.Error)

                Exit Sub
            End If

            'setup path
            If AOHelpers.GetArcGISVersion.Major = 9 Then
                param = "http://www.downloads.example/download/" & _strURL(0)
            Else
                param = "http://www.downloads.example/download/" & _strURL(1)
            End If

        End If

        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(param.ToString))

    End Sub

    ''' <summary>
    ''' Runs on the background thread started in the constructor, so PropertyChanged for
    ''' IsUpdateAvailable is raised from that thread. Nothing changes when the check returns -1.
    ''' </summary>
    Private Sub GetUpdateInfo()
        _intUpdateType = LicenseHelper.IsUpdateAvailable(_strURL)

        If _intUpdateType <> -1 Then
            IsUpdateAvailable = Windows.Visibility.Visible
            OnPropertyChanged("IsUpdateAvailable")
        End If
    End Sub
#End Region
End Class
End Namespace
