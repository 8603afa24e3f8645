' Serves as the main view model of a WPF wizard window that configures an ArcGIS map project,
' exports it to a folder with an index.html, and opens the result in a browser. The constructor
' builds the Project through ProjectFactory, reads an ini file and the license data, and fills
' view-model lists for layers, basemaps, charts and web services. Left-column clicks come through
' ItemSelectedCommand and switch pages by setting CurrentPage, which reuses cached page view
' models. The export, save and open commands call into Project and route its progress events to
' OnShowMessage and OnChangeProgress. Layer order changed by drag and drop lives only in
' _lstLayers until UpdateLegendOrder writes it into legend positions before each export or save.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Documents
Imports System.Windows.Xps.Packaging
Imports Diagnostics = System.Diagnostics
Imports Threading = System.Threading
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Implements IDropTarget so the layer tree can reorder LayersViewModel items through DragOver and
''' Drop. Project, ValidationTextRule, OnPropertyChanged and the page members come from
''' WizardViewModelBase.
''' </summary>
Public Class WizardViewModel
    Inherits WizardViewModelBase
    Implements IDropTarget

    ''' <summary>
    ''' Event to close the windows for the Wizard.
    ''' </summary>
    Public Event RequestClose As EventHandler

#Region "Member variables"

    'Flags
    Private _blnExportSuccess As Nullable(Of Boolean) = Nothing
    ''' <summary>
    ''' Set to True after every export run, successful or not, and to False only in the constructor;
    ''' ExecuteClose offers to save while it is True.
    ''' </summary>
    Private _blnNeedSave As Boolean
    ''' <summary>
    ''' True only while ExportArcMapFrame runs. IsEnabled returns False during that time, so every
    ''' control bound to it is disabled for the whole export.
    ''' </summary>
    Private _blnExportIsRunning As Boolean
    Private _blnHardwareRendering As Boolean
    Private _blnMapToDiagram As Boolean
    ''' <summary>
    ''' Starts as True and is cleared only by the license check in the constructor; GetWelcomePage
    ''' passes it to each new WelcomePageViewModel.
    ''' </summary>
    Private _blnOutOfMaintanance As Boolean
    Private _blnIsInDiagnosticMode As Boolean
    ''' <summary>
    ''' Toggled by the Help and BrowserInfo items; while True the window is 200 units wider and the
    ''' current page's CurrentTabChanged event feeds OnPrepareHelpPage.
    ''' </summary>
    Private _blnIsHelpPageActive As Boolean
    ''' <summary>
    ''' Tells whether the help panel currently shows the browser-info document rather than help for
    ''' the current tab; the BrowserInfo case uses it to switch between the two.
    ''' </summary>
    Private _blnIsBrowserInfoPageActive As Boolean

    'only for active wizard command view (highlighting)
    Public Property BasemapCommandIsSelected As Boolean
    Public Property WebServiceCommandIsSelected As Boolean
    Public Property GraphCommandIsSelected As Boolean
    Public Property LayerCommandIsSelected As Boolean
    ''' <summary>
    ''' Determines if the project can be saved to an given filename
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SavingAllowed As Boolean

    'Commands_views
    Private _cmdExportCommand As ICommand
    Private _cmdCloseCommand As ICommand
    Private _cmdOpenFileCommand As ICommand
    Private _cmdOpenProjectCommand As ICommand
    Private _cmdSaveProjectCommand As ICommand
    Private _cmdItemSelectedCommand As ICommand
    Private _cmdShowExportedMapCommand As ICommand
    Private _cmdAddBasemapCommand As ICommand

    'Stringparameter
    Private _intWebServerPort As Integer = 8080

    'ObservableCollections for ViewModels 
    Private _lstWebServices As ReadOnlyCollection(Of WebServicesViewModel)
    Private _lstGraphs As ReadOnlyCollection(Of ChartsViewModel)
    Private _lstLayers As List(Of LayersViewModel)
    Private _lstBasemaps As List(Of BasemapsViewModel)
    ''' <summary>
    ''' Layer pages keyed by MVLayer.ID. Each page is created once by CreateNewLayerPage and then
    ''' reused, so its state and selected tab survive switching; _strLayerId names the page that
    ''' ShowLayersPage returns to.
    ''' </summary>
    Private _lstLayerPageViews As Dictionary(Of String, LayerPageViewModel)
    Private _lstOpenedFiles As ObservableCollection(Of LastOpenedFileEntry)
    Private _lstBrowsers As ObservableCollection(Of InstalledBrowsersEntry)

    'ViewModels 
    Private _objDocumentPageViewModel As DocumentPageViewModel = Nothing
    Private _objLayoutPageViewModel As LayoutPageViewModel = Nothing
    Private _objWelcomePageViewModel As WelcomePageViewModel = Nothing
    Private _objCurrentPage As WizardViewModelBase
    Private _objWizard As MappetizerWizard

    ''' <summary>
    ''' Empty until the first ExecuteShowExportedMap run. After that it holds the browser last used,
    ''' which feeds both DefaultBrowserIcon and later "Default" requests.
    ''' </summary>
    Private _strDefaultBrowser As String = String.Empty
    ''' <summary>
    ''' Save target and default name in the save dialog; set from the project's document folder in
    ''' the constructor, then by each successful .ampx load and each confirmed save dialog.
    ''' </summary>
    Private _strOpenProjectFile As String = String.Empty
    Private _strExportPath As String = String.Empty
    Private _strLayerId As String = String.Empty
    ''' <summary>
    ''' The document shown in the help panel. It is read from _objHelpXpsDocument, which therefore
    ''' stays open until a newer help document replaces it.
    ''' </summary>
    Private _objHelpPage As IDocumentPaginatorSource = Nothing
    Private _objHelpXpsDocument As XpsDocument = Nothing
    Private _strCurrentTool As String = String.Empty

#Region "Validation"

    'String parameters
    ''' <summary>
    ''' For Messages from Viewmodels
    ''' </summary>
    ''' <remarks></remarks>
    Private _strValidationMessages As String = String.Empty

#End Region
#End Region

    ''' <summary>
    ''' The order here matters: Project must exist before ReadIniSettings, which sets the Dojo
    ''' version on it. If CreateProject returns Nothing, the resulting exception in ReadIniSettings
    ''' is swallowed there, the If block below is skipped, and the list fields and pages stay unset.
    ''' </summary>
    Public Sub New(ByVal application As ESRI.ArcGIS.Framework.IApplication, ByVal wizard As MappetizerWizard)
        MyBase.New(Nothing)
        _objWizard = wizard
        ' Sets DiagnosticMode while Project is still Nothing. With no log listener yet, the trace
        ' listener list is not touched.
        DiagnosticMode = False
        CurrentCursor = Cursors.Arrow
        _blnExportIsRunning = False
        _blnOutOfMaintanance = True
        ShowDatabaseTool = False
        ShowSliderTool = False
        Dim objProjectFactory As New ProjectFactory
        ' ValidationMessages falls back to _strValidationMessages whenever the project reports no
        ' validation messages of its own.
        Project = objProjectFactory.CreateProject(application, _strValidationMessages)
        ReadIniSettings()
        If Not Project Is Nothing Then
            If String.IsNullOrEmpty(My.Settings.DojoSourcePath) Then
                My.Settings.DojoSourcePath = ProjectFactory.AddInPath(False)
            End If
            If Not Project.DocumentPath Is Nothing Then
                ' Only the file name is cleaned of invalid characters, so the folder part stays as
                ' the project reports it. Example: project "Roads" in folder D gives D\Roads.ampx.
                _strOpenProjectFile = System.IO.Path.Combine(Project.DocumentPath, IOHelpers.CheckPathForInvalidChars(Project.Name & ".ampx"))
            End If
            _lstLayerPageViews = New Dictionary(Of String, LayerPageViewModel)
            _lstLayers = GetLayersForView(Project)
            _lstBasemaps = GetBasemapsForView(Project)
            _lstGraphs = GetGraphsForView(Project)
            _lstWebServices = GetWebServicesForView(Project)
            _lstOpenedFiles = GetQueueFromString(My.Settings.LastOpenedFiles)
            _lstBrowsers = GetInstalledBrowsers()
            _blnNeedSave = False
            _blnIsHelpPageActive = False
            _blnIsBrowserInfoPageActive = False
            ' GetArcGISVersion is also used later by Update and GetBasemapsForView to branch on
            ' major version 9; here it is only called, and the result is dropped.
            AOHelpers.GetArcGISVersion()
            SavingAllowed = False
            OnPropertyChanged("SavingAllowed")
            Dim lstLicenseInfos As New List(Of String)
            Dim strLicenseName As String = Nothing
            Dim strLicenseOwner As String = Nothing
            ' The helper fills the list of license entries. The first entry decides the extra
            ' tools and the second the maintenance state.
            LicenseHelper.GetApplicationLicenseInfo(strLicenseName, lstLicenseInfos, strLicenseOwner)
            If lstLicenseInfos.Count > 0 Then
                ' Dim with upper bound 1 makes a two-element array: index 0 turns on the database
                ' tool and index 1 turns on the slider tool.
                Dim blnAdditionalTools(1) As Boolean
                LicenseHelper.CheckForAdditionalTools(lstLicenseInfos(0), blnAdditionalTools)
                ShowDatabaseTool = blnAdditionalTools(0)
                ShowSliderTool = blnAdditionalTools(1)
            End If
            ' With fewer than two license entries there is nothing to test, so the wizard is
            ' treated as out of maintenance.
            If lstLicenseInfos.Count > 1 Then
                _blnOutOfMaintanance = LicenseHelper.IsOutOfMaintanance(lstLicenseInfos(1))
            Else
                _blnOutOfMaintanance = True
            End If
            ' Clears the status text and sets the progress step to 0; a step of 0 does not make
            ' the progress bar visible.
            OnChangeProgress(String.Empty, 0)
            ' _lstLayerPageViews is still empty at this point, so this always shows the welcome
            ' page and any message it produced.
            ShowLayersPage = True
            ' The value is only stored. Export, folder deletion and browser launch all read
            ' Project.ExportPath instead.
            ExportPath = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments.ToString, "Mappetizer")
        End If
    End Sub

#Region "Properties"
#Region "HelpPage"

    ''' <summary>
    ''' Determine if the documentation is shown
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsHelpPageActive As Boolean
        Get
            ' Only ExecuteItemSelected changes this flag. The setter discards bound values, so a
            ' two-way binding cannot open or close the help panel.
            Return _blnIsHelpPageActive
        End Get
        Set(value As Boolean)
            'not allowed
        End Set
    End Property

    Public ReadOnly Property HelpPage As IDocumentPaginatorSource
        Get
            Return _objHelpPage
        End Get
    End Property

    ''' <summary>
    ''' Uses help.pdf next to the add-in if it exists; otherwise it uses the language-specific help
    ''' folder under the utilities path. The file is opened by the shell, and if the process cannot
    ''' be started the resulting Win32Exception is shown as a status message.
    ''' </summary>
    Private Sub ShowHelpManual()
        Dim strHelpFile As String = ProjectFactory.AddInPath(True) & "\help.pdf"
        If Not System.IO.File.Exists(strHelpFile) Then
            Dim strLanguage As String = Constants.CurrentLanguage(False)
            strHelpFile = IOHelpers.GetUtilitiesPath("help") & "\help_" & strLanguage & "\help.pdf"
        End If
        Try
            Process.Start(strHelpFile)
        Catch ex As System.ComponentModel.Win32Exception
            OnShowMessage("Can not show help.pdf: (" & ex.Message.ToString & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Handler for CurrentTabChanged, so tab names serve as anchors. Only the text before the first
    ''' underscore picks a subfolder. Example with language "en": "Layer_Symbols" gives
    ''' help\help_en\Layer\help.xps, "Basemaps" gives help\help_en\Basemaps\help.xps, and an empty
    ''' anchor gives help\help_en\help.xps. When the panel is closed, HelpPage is cleared without
    ''' raising a change.
    ''' </summary>
    Private Sub OnPrepareHelpPage(ByVal strAnchor As String)
        _objHelpPage = Nothing
        If (IsHelpPageActive) Then
            Dim strLanguage As String = Constants.CurrentLanguage(False)
            Dim strBuilder As New Text.StringBuilder
            strBuilder.Append(IOHelpers.GetUtilitiesPath("help") + "\help_" + strLanguage)
            Dim objDocument As FixedDocument
            If Not String.IsNullOrEmpty(strAnchor) Then
                Dim intPos As Integer = strAnchor.IndexOf("_")
                If intPos <> -1 Then
                    strBuilder.Append("\" + strAnchor.Substring(0, intPos))
                Else
                    strBuilder.Append("\" + strAnchor)
                End If
                strBuilder.Append("\help.xps")
            Else
                strBuilder.Append("\help.xps")
            End If
            Dim objXpsDocument As New XpsDocument(strBuilder.ToString, System.IO.FileAccess.Read)
            ' Only the first document of the fixed document sequence is shown; passing True to
            ' GetDocument forces it to be loaded fresh.
            objDocument = objXpsDocument.GetFixedDocumentSequence().References(0).GetDocument(True)
            _objHelpPage = objDocument
            OnPropertyChanged("HelpPage")
            ' The old package is closed only after the new document has been published, so the
            ' panel never shows a document whose package is already closed.
            If Not _objHelpXpsDocument Is Nothing Then _objHelpXpsDocument.Close()
            _objHelpXpsDocument = objXpsDocument
        End If
    End Sub

#End Region

#Region "Currenttool"
#End Region


#Region "Language"

    ''' <summary>
    ''' The getters show the current UI culture. The setters only store a preference in the
    ''' settings, and they store their own language whatever value is bound. Each raises a change
    ''' for the other option so both radio buttons refresh.
    ''' </summary>
    Public Property SelectLanguageDE As Boolean
        Get
            Return (Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower = "de")
        End Get
        Set(value As Boolean)
            OnPropertyChanged("SelectLanguageEN")
            My.Settings.Language = "de"
        End Set

    End Property
    Public Property SelectLanguageEN As Boolean
        Get
            Return (Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower = "en")
        End Get
        Set(value As Boolean)
            OnPropertyChanged("SelectLanguageDE")
            My.Settings.Language = "en"
        End Set
    End Property
#End Region

#Region "ExpertMode"
    ''' <summary>
    ''' Persisted in user settings. A change is pushed into the current page, which is then
    ''' refreshed. The document and layer pages receive the value again each time they are shown;
    ''' the layout page receives it only when it is created.
    ''' </summary>
    Public Overrides Property ExpertMode As Boolean
        Get
            Return My.Settings.ExpertMode
        End Get
        Set(thevalue As Boolean)
            My.Settings.ExpertMode = thevalue
            If (Not _objCurrentPage Is Nothing) Then
                _objCurrentPage.ExpertMode = thevalue
                _objCurrentPage.Update()
            End If
        End Set
    End Property
#End Region

#Region "DatabaseTool"

    ''' <summary>
    ''' Set from the license in the constructor and copied into the document page and each new layer
    ''' page.
    ''' </summary>
    Public Property ShowDatabaseTool As Boolean

#End Region

    ''' <summary>
    ''' Matches case-insensitive substrings in a fixed order, and the first hit wins. Icons load
    ''' from relative URIs under view\images; an unmatched name returns Nothing.
    ''' </summary>
    Public Shared Function GetBrowserIcon(browserName As String) As BitmapImage
        Dim browser As BitmapImage
        If browserName.ToLower.Contains("opera") Then
            browser = New BitmapImage(New Uri("..\view\images\16-opera.png", UriKind.Relative))
        ElseIf browserName.ToLower.Contains("firefox") Then
            browser = New BitmapImage(New Uri("..\view\images\16-firefox.gif", UriKind.Relative))
        ElseIf browserName.ToLower.Contains("chrome") Then
            browser = New BitmapImage(New Uri("..\view\images\16-chrome.gif", UriKind.Relative))
        ElseIf browserName.ToLower.Contains("safari") Then
            browser = New BitmapImage(New Uri("..\view\images\16-safari.png", UriKind.Relative))
        ElseIf browserName.ToLower.Contains("edge") Then
            browser = New BitmapImage(New Uri("..\view\images\16-edge.png", UriKind.Relative))
        ElseIf browserName.ToLower.Contains("explorer") Then
            browser = New BitmapImage(New Uri("..\view\images\16-ie.png", UriKind.Relative))
        Else
            browser = Nothing
        End If
        Return browser
    End Function

    Friend Property IsDemoVersion As Boolean

    ''' <summary>
    ''' Visible only when the welcome page's customer name matches one fixed name, ignoring case. It
    ''' reads the cached welcome page, which GetWelcomePage creates.
    ''' </summary>
    Public ReadOnly Property OnlyAlbefen As Visibility
        Get
            If _objWelcomePageViewModel.CustomerName.ToLower = "albefen" Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets if Validation messages exists in the validation handler
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasValidationMessages As Boolean
        Get
            ' Used by the view to flag validation problems; it is False when there is no project.
            If Not Project Is Nothing Then
                Return Project.ValidationMessages.Count > 0
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get if the background of the document button should be flashing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ChangeDocumentButtonBackground As Boolean
        Get
            ' Same test as HasValidationMessages. It drives a highlight on the document button so
            ' the user knows where the problems are.
            If Not Project Is Nothing AndAlso Project.ValidationMessages.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Gets the list of the validation messages added via the core
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ValidationMessages As String
        Get
            ' Joins the project's own messages when there are any; otherwise it returns the text
            ' captured during construction, which may be empty.
            If Not Project Is Nothing Then
                If Project.ValidationMessages.Count > 0 Then
                    Dim strBuilder As New Text.StringBuilder
                    Dim intCounter As Integer = 0
                    For Each setting As Coretools.ValidationMessage In Project.ValidationMessages
                        If intCounter = 0 Then
                            strBuilder.Append(setting.Message)
                        Else
                            strBuilder.AppendLine(setting.Message)
                        End If
                        intCounter += 1
                    Next
                    Return strBuilder.ToString
                End If
            End If
            Return _strValidationMessages
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Auto property without notification; ExecuteExport raises CurrentCursor itself after
    ''' switching between the wait cursor and the arrow.
    ''' </summary>
    Property CurrentCursor() As Windows.Input.Cursor

    ''' <summary>
    ''' The effective state is the base flag and no running export. The setter touches only the base
    ''' flag, so an export disables the wizard without losing the stored value.
    ''' </summary>
    Public Overrides Property IsEnabled() As Boolean
        Get
            If Not MyBase.IsEnabled Then
                Return False
            Else
                Return Not _blnExportIsRunning
            End If
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsEnabled = value
        End Set
    End Property
    'Listener
    Friend Property Listener() As Diagnostics.TextWriterTraceListener
    ''' <summary>
    ''' Turning this on deletes the old log in MyDocuments (deletion errors are ignored), saves and
    ''' removes the current trace listeners, and sends all Trace output to that file. Turning it off
    ''' while a log listener exists flushes and closes the trace listeners, then puts the saved ones
    ''' back. The project is told the new mode each time.
    ''' </summary>
    Public Property DiagnosticMode() As Boolean
        Get
            Return _blnIsInDiagnosticMode
        End Get
        Set(ByVal Value As Boolean)
            _blnIsInDiagnosticMode = Value
            If Not Project Is Nothing Then
                Project.SetDiagnosticMode(_blnIsInDiagnosticMode)
            End If
            ' Static keeps the saved listeners between calls of the setter; in an instance member,
            ' Visual Basic keeps one such list per WizardViewModel.
            Static aTraces As New List(Of Diagnostics.TraceListener)()

            If Value = True Then
                Dim protokollPath As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Mappetizer4ArcGIS.log"
                If System.IO.File.Exists(protokollPath) Then
                    Try
                        System.IO.File.Delete(protokollPath)
                    Catch ex As Exception

                    End Try

                End If

                ' The existing listeners are copied before Clear, so they can be restored when
                ' diagnostic mode ends.
                For Each objTraceListener As Diagnostics.TraceListener In Diagnostics.Trace.Listeners
                    aTraces.Add(objTraceListener)
                Next

                Diagnostics.Trace.Listeners.Clear()
                Listener = New Diagnostics.TextWriterTraceListener(protokollPath)

                Diagnostics.Trace.Listeners.Add(Listener)
            ElseIf Not Listener Is Nothing Then
                ' Flushing before Close makes sure buffered lines reach the log file before the
                ' file listener is closed.
                Diagnostics.Trace.Flush()
                Diagnostics.Trace.Close()
                Diagnostics.Trace.Listeners.Clear()

                ' close and reattach listeners 
                For Each objTraceListener As Diagnostics.TraceListener In aTraces
                    Diagnostics.Trace.Listeners.Add(objTraceListener)
                Next
                ' A new list replaces the restored one, so a later switch-on starts collecting
                ' listeners again from empty.
                aTraces = New List(Of Diagnostics.TraceListener)()
                Listener = Nothing
            End If

        End Set
    End Property

#Region "Commands"
    ''' <summary>
    ''' Each command is created on first access and then cached, so every binding gets the same
    ''' instance; the second delegate, where given, drives CanExecute.
    ''' </summary>
    Public ReadOnly Property AddBasemapCommand() As ICommand
        Get
            If _cmdAddBasemapCommand Is Nothing Then
                _cmdAddBasemapCommand = New RelayCommand(AddressOf ExecuteAddBasemap)
            End If
            Return _cmdAddBasemapCommand
        End Get
    End Property

    ''' <summary>
    ''' The command parameter is a string that names the left-column item; CanItemSelected and
    ''' ExecuteItemSelected compare it case-insensitively.
    ''' </summary>
    Public ReadOnly Property ItemSelectedCommand() As ICommand
        Get
            If (_cmdItemSelectedCommand Is Nothing) Then
                _cmdItemSelectedCommand = New RelayCommand(AddressOf ExecuteItemSelected, AddressOf CanItemSelected)
            End If
            Return _cmdItemSelectedCommand
        End Get
    End Property

    ''' <summary>
    ''' Available only while the project is valid and ValidationTextRule holds no errors.
    ''' </summary>
    Public ReadOnly Property ExportCommand() As ICommand
        Get
            If (_cmdExportCommand Is Nothing) Then
                _cmdExportCommand = New RelayCommand(AddressOf ExecuteExport, AddressOf CanExecuteExport)
            End If
            Return _cmdExportCommand
        End Get
    End Property

    Public ReadOnly Property OpenProjectCommand() As ICommand
        Get
            If (_cmdOpenFileCommand Is Nothing) Then
                _cmdOpenFileCommand = New RelayCommand(AddressOf ExecuteOpenProject, AddressOf CanExecuteOpenProject)
            End If
            Return _cmdOpenFileCommand
        End Get
    End Property

    Public ReadOnly Property LastOpenProjectCommand() As ICommand
        Get
            If (_cmdOpenProjectCommand Is Nothing) Then
                _cmdOpenProjectCommand = New RelayCommand(AddressOf ExecuteLastOpenProject, AddressOf CanExecuteLastOpenProject)
            End If
            Return _cmdOpenProjectCommand
        End Get
    End Property

    ''' <summary>
    ''' Closing is always allowed; ExecuteClose may first ask to save.
    ''' </summary>
    Public ReadOnly Property CloseCommand() As ICommand
        Get
            If (_cmdCloseCommand Is Nothing) Then
                _cmdCloseCommand = New RelayCommand(AddressOf ExecuteClose)
            End If
            Return _cmdCloseCommand
        End Get
    End Property

    Public ReadOnly Property SaveProjectCommand() As ICommand
        Get
            If (_cmdSaveProjectCommand Is Nothing) Then
                _cmdSaveProjectCommand = New RelayCommand(AddressOf ExecuteSaveProject, AddressOf CanExecuteSaveProject)
            End If
            Return _cmdSaveProjectCommand
        End Get
    End Property

    ''' <summary>
    ''' CanExecuteShowExportedMap turns this on after a successful export or when a database browser
    ''' URL is configured.
    ''' </summary>
    Public ReadOnly Property ShowExportedMapCommand() As ICommand
        Get
            If (_cmdShowExportedMapCommand Is Nothing) Then
                _cmdShowExportedMapCommand = New RelayCommand(AddressOf ExecuteShowExportedMap, AddressOf CanExecuteShowExportedMap)
            End If
            Return _cmdShowExportedMapCommand
        End Get
    End Property


#End Region

#Region "Public Properties"


#Region "Command's and Views"
    Public ReadOnly Property LastOpenedFiles() As ObservableCollection(Of LastOpenedFileEntry)
        Get
            Return _lstOpenedFiles
        End Get
    End Property

    Public ReadOnly Property InstalledBrowsers() As ObservableCollection(Of InstalledBrowsersEntry)
        Get
            Return _lstBrowsers
        End Get
    End Property

    ''' <summary>
    ''' Before any browser launch the icon reflects the system default browser; afterwards it
    ''' reflects the browser used last.
    ''' </summary>
    Public ReadOnly Property DefaultBrowserIcon() As BitmapImage
        Get
            If String.IsNullOrEmpty(_strDefaultBrowser) Then
                Return GetBrowserIcon(GeneralHelpers.GetDefaultBrowser)
            Else
                Return GetBrowserIcon(_strDefaultBrowser)
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only with two or more detected browsers, which is when a choice is worth offering.
    ''' </summary>
    Public ReadOnly Property HasSeveralBrowsers() As Boolean
        Get
            If _lstBrowsers Is Nothing OrElse _lstBrowsers.Count < 2 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' When the help panel is open, the CurrentTabChanged subscription moves from the old page to
    ''' the new one so the help follows tabs. Callers must pass a page; the old page must exist
    ''' whenever the panel is open.
    ''' </summary>
    Public Property CurrentPage() As WizardViewModelBase
        Get
            Return _objCurrentPage
        End Get
        Private Set(ByVal value As WizardViewModelBase)
            If (IsHelpPageActive) Then
                RemoveHandler _objCurrentPage.CurrentTabChanged, AddressOf OnPrepareHelpPage
                AddHandler value.CurrentTabChanged, AddressOf OnPrepareHelpPage
            End If
            _objCurrentPage = value
            ' A page that is shown is enabled: a page cached while disabled (by a layer
            ' deselection or OnShowLayerPage) would otherwise come back greyed.
            value.IsEnabled = True
            OnPropertyChanged("CurrentPage")
            ' ValidationTextRule.HasErrors blocks CanExecuteExport and CanExecuteSaveProject, so
            ' clearing it here stops errors from the page just left from keeping those commands
            ' disabled.
            ValidationTextRule.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Write-only trigger for the view: setting True shows the page, and False does nothing. The
    ''' page is created once; expert mode and the database tool flag are refreshed on every show.
    ''' </summary>
    Public WriteOnly Property ShowDocumentPage() As Boolean
        Set(value As Boolean)
            If value Then
                If (_objDocumentPageViewModel Is Nothing) Then
                    _objDocumentPageViewModel = New DocumentPageViewModel(Project)
                End If
                _objDocumentPageViewModel.ExpertMode = ExpertMode
                _objDocumentPageViewModel.ShowDatabaseTool = ShowDatabaseTool
                CurrentPage = _objDocumentPageViewModel
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting True selects the layer command. It returns to the layer page named by _strLayerId,
    ''' the one last created or shown; if no layer page exists yet, it shows the welcome page
    ''' instead.
    ''' </summary>
    Public WriteOnly Property ShowLayersPage() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                Me.WebServiceCommandIsSelected = False
                Me.GraphCommandIsSelected = False
                Me.BasemapCommandIsSelected = False
                Me.LayerCommandIsSelected = True
                OnPropertyChanged("WebServiceCommandIsSelected")
                OnPropertyChanged("GraphCommandIsSelected")
                OnPropertyChanged("LayerCommandIsSelected")
                OnPropertyChanged("BasemapCommandIsSelected")

                If (_lstLayerPageViews.Count > 0) Then
                    CurrentPage = _lstLayerPageViews(_strLayerId)
                Else
                    Dim strMessage As String = String.Empty
                    CurrentPage = GetWelcomePage(strMessage)
                    OnShowMessage(strMessage)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created on first show. Expert mode and the slider tool flag are copied only at that moment.
    ''' </summary>
    Public WriteOnly Property ShowLayoutPage() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                If (_objLayoutPageViewModel Is Nothing) Then
                    _objLayoutPageViewModel = New LayoutPageViewModel(Project)
                    _objLayoutPageViewModel.ExpertMode = ExpertMode
                    _objLayoutPageViewModel.ShowSliderTool = ShowSliderTool
                End If
                CurrentPage = _objLayoutPageViewModel
            End If
        End Set
    End Property

#End Region

    Public Property ExportPath() As String
        Get
            Return _strExportPath
        End Get
        Set(ByVal value As String)
            _strExportPath = value
        End Set
    End Property

    Private Delegate Sub NoArgDelegate()
    Private Delegate Sub OneArgDelegate(ByVal arg As String)
    Private Delegate Sub ManyArgDelegate(ByVal arg As String, ByVal arg1 As Integer, ByVal arg2 As Integer)

    ''' <summary>
    ''' The progress properties are plain auto properties; every writer raises OnPropertyChanged by
    ''' hand. ProgressStep holds the percentage from the ProgressEvent.
    ''' </summary>
    Public Property ProgressIndeterminate() As Boolean

    Public Property ProgressVisibility() As Visibility

    Public Property ProgressStep() As Integer

    'Beschreibung des Fortschritts
    Public Property WizardMessages As String

    ''' <summary>
    ''' Read from the HardwareRendering ini value; the default is True.
    ''' </summary>
    Friend ReadOnly Property HardwareRendering As Boolean
        Get
            Return _blnHardwareRendering
        End Get
    End Property

    ''' <summary>
    ''' Basemaps are offered only when the project's map uses Web Mercator or the WGS84 coordinate
    ''' system.
    ''' </summary>
    Public ReadOnly Property CanHaveBasemaps As Boolean
        Get
            If AOHelpers.IsWebMercator(Project) Or _
               AOHelpers.IsCoordinateSystem(Project, CoordinateSytemEnum.WGS84) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Public ReadOnly Property HasGraphs As Boolean
        Get
            If (_lstGraphs Is Nothing) Then
                Return False
            Else
                Return _lstGraphs.Count > 0
            End If
        End Get
    End Property

    Public ReadOnly Property Graphs As ReadOnlyCollection(Of ChartsViewModel)
        Get
            Return _lstGraphs
        End Get
    End Property

    ''' <summary>
    ''' _lstWebServices is built once in the constructor with three entries when web services can be
    ''' activated, so this mainly reflects the current CanActivated state.
    ''' </summary>
    Public ReadOnly Property HasWebServices As Boolean
        Get
            If Project Is Nothing Then
                Return False
            End If
            If Not Project.WebServices Is Nothing AndAlso _
                Project.WebServices.CanActivated Then
                Return _lstWebServices.Count > 0
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property WebServices As ReadOnlyCollection(Of WebServicesViewModel)
        Get
            Return _lstWebServices
        End Get
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            If Project Is Nothing Then
                Return False
            Else
                Return Project.IsValid
            End If
        End Get
    End Property


    ''' <summary>
    ''' Wraps _lstLayers in a new read-only collection on each call, so after Drop raises "Layers"
    ''' the view binds to a fresh wrapper showing the new order.
    ''' </summary>
    Public ReadOnly Property Layers As ReadOnlyCollection(Of LayersViewModel)
        Get
            If (_lstLayers Is Nothing) Then
                Return Nothing
            Else
                Return New ReadOnlyCollection(Of LayersViewModel)(_lstLayers)
            End If
        End Get
    End Property

    Public ReadOnly Property Basemaps As ReadOnlyCollection(Of BasemapsViewModel)
        Get
            If (_lstBasemaps Is Nothing) Then
                Return Nothing
            Else
                Return New ReadOnlyCollection(Of BasemapsViewModel)(_lstBasemaps)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Refreshes the cached pages first and then the current page, which may be one of them. The
    ''' layers and basemaps are then rebuilt from Project; charts and web services are only updated.
    ''' Rebuilding the layers orders them by legend position, so any drag order not yet written back
    ''' by UpdateLegendOrder is lost here.
    ''' </summary>
    Friend Overrides Sub Update()
        If Not _objDocumentPageViewModel Is Nothing Then
            _objDocumentPageViewModel.Update()
        End If
        If Not _objLayoutPageViewModel Is Nothing Then
            _objLayoutPageViewModel.Update()
        End If
        If (_lstLayerPageViews.Count > 0) Then
            For Each pageView In _lstLayerPageViews.Values
                pageView.Update()
            Next
        End If
        If Not _objCurrentPage Is Nothing Then
            _objCurrentPage.Update()
        End If
        _lstLayers = GetLayersForView(Project)
        OnPropertyChanged("Layers")

        _lstBasemaps = GetBasemapsForView(Project)
        ' The Basemaps change is raised only when at least one basemap exists, so rebuilding to an
        ' empty list does not notify the view.
        If _lstBasemaps.Count > 0 Then
            For Each basemap In _lstBasemaps
                basemap.Update()
            Next
            OnPropertyChanged("Basemaps")
        End If

        If (_lstGraphs.Count > 0) Then
            For Each graph In _lstGraphs
                graph.Update()
            Next
        End If

        If (_lstWebServices.Count > 0) Then
            For Each webService In _lstWebServices
                webService.Update()
            Next
        End If

        ' On major version 9 the layer whose name equals the localized base map group name gets
        ' one more Update after the rebuild.
        If AOHelpers.GetArcGISVersion.Major = 9 Then
            Dim listOfAllViewModels As New List(Of LayersViewModel)(_lstLayers)
            Dim lmOfBaseMapGroup = listOfAllViewModels.Find(Function(l) l.Name = My.Resources.Strings.LayersView_BaseMapGroup)
            If Not lmOfBaseMapGroup Is Nothing Then
                lmOfBaseMapGroup.Update()
            End If
        End If
    End Sub

    'ArcGIS will have only one Basemap
    Private Sub OnDeleteBasemap(sender As Object, e As EventArgs)

        ' Works on the basemap currently selected in the list. The view model is removed only when
        ' the project confirms that the layer was deleted, so the list and the project stay in
        ' step.
        Dim _objBasemapViewModel As BasemapsViewModel = _
            _lstBasemaps.Find(Function(l) l.IsSelected)
        If Project.DeleteBaseLayer(_objBasemapViewModel.Layer.Name) Then
            _lstBasemaps.Remove(_objBasemapViewModel)
            OnPropertyChanged("Basemaps")
        End If

    End Sub

    Private Sub OnAddBasemap(sender As Object, e As EventArgs)
        ExecuteAddBasemap(Nothing)
    End Sub

    ''' <summary>
    ''' Creates the layer in the project first, then wraps it and hooks the page, enable and delete
    ''' events. Selecting it only after the Basemaps notification lets the refreshed view show it as
    ''' selected.
    ''' </summary>
    Private Sub ExecuteAddBasemap(param As Object)
        Dim mvTile As MVMapTileServer = Project.CreateBaseLayer
        Dim newItem As New BasemapsViewModel(mvTile)
        AddHandler newItem.ShowLayerPage, AddressOf OnShowLayerPage
        AddHandler newItem.EnableDisableLayerPage, AddressOf OnEnableDisableCurrentPage
        AddHandler newItem.DeleteBasemap, AddressOf OnDeleteBasemap
        _lstBasemaps.Add(newItem)
        OnPropertyChanged("Basemaps")
        newItem.IsSelected = True
    End Sub
#End Region

#Region "Private methods"
#Region "LeftColumn"
    ''' <summary>
    ''' With no project everything is disabled. InfoItems stays available even for an invalid
    ''' project, an invalid project disables every other item, and GraphItems additionally needs the
    ''' main template's tab container to be visible.
    ''' </summary>
    Private Function CanItemSelected(ByVal param As Object) As Boolean
        If (Project Is Nothing) Then
            Return False
        ElseIf param.ToString.ToLower = "InfoItems".ToLower Then 'Exception
            Return True
        ElseIf Not Project.IsValid Then
            Return False
        Else
            If param.ToString.ToLower = "GraphItems".ToLower Then
                Return Project.MainTemplate.TabContainerIsVisible
            End If
        End If
        Return True
    End Function

    Private Sub ExecuteItemSelected(ByVal param As Object)
        ' Both sides are lowercased, so the item names match without regard to case.
        Select Case param.ToString.ToLower
            Case "BasemapItems".ToLower
                Me.BasemapCommandIsSelected = True
                Me.GraphCommandIsSelected = False
                Me.WebServiceCommandIsSelected = False
                Me.LayerCommandIsSelected = False
                ' Clears every basemap selection before the welcome page is shown, so no stale
                ' basemap stays highlighted; _strCurrentTool then gives the help anchor.
                ResetBasemapSelection()
                OnPropertyChanged("BasemapCommandIsSelected")
                OnPropertyChanged("WebServiceCommandIsSelected")
                OnPropertyChanged("GraphCommandIsSelected")
                OnPropertyChanged("LayerCommandIsSelected")
                Dim strMessage As String = String.Empty
                CurrentPage = GetWelcomePage(strMessage)
                _strCurrentTool = "Basemaps"
                OnPrepareHelpPage(_strCurrentTool)
            Case "WebServiceItems".ToLower
                Me.WebServiceCommandIsSelected = True
                Me.GraphCommandIsSelected = False
                Me.LayerCommandIsSelected = False
                Me.BasemapCommandIsSelected = False
                OnPropertyChanged("BasemapCommandIsSelected")
                OnPropertyChanged("WebServiceCommandIsSelected")
                OnPropertyChanged("GraphCommandIsSelected")
                OnPropertyChanged("LayerCommandIsSelected")
                'Update der Webservice(s), um sicherzustellen, dass alle Input korrekt in das ViewModel
                'gelangen
                If (_lstWebServices.Count > 0) Then
                    For Each service In _lstWebServices
                        service.Update()
                    Next
                End If
                Dim strMessage As String = String.Empty
                CurrentPage = GetWelcomePage(strMessage)
                _strCurrentTool = "WebServices"
                OnPrepareHelpPage(_strCurrentTool)
            Case "GraphItems".ToLower
                Me.GraphCommandIsSelected = True
                Me.WebServiceCommandIsSelected = False
                Me.LayerCommandIsSelected = False
                Me.BasemapCommandIsSelected = False
                OnPropertyChanged("BasemapCommandIsSelected")
                OnPropertyChanged("WebServiceCommandIsSelected")
                OnPropertyChanged("GraphCommandIsSelected")
                OnPropertyChanged("LayerCommandIsSelected")
                Dim strMessage As String = String.Empty
                CurrentPage = GetWelcomePage(strMessage)
                _strCurrentTool = "Graphs"
                OnPrepareHelpPage(_strCurrentTool)
            Case "DocumentItems".ToLower
                ShowDocumentPage = True
            Case "LayerItems".ToLower
                ShowLayersPage = True
                _strCurrentTool = "Layer"
                OnPrepareHelpPage(_strCurrentTool)
            Case "LayoutItems".ToLower
                ShowLayoutPage = True
            Case "InfoItems".ToLower 'Exception: Info should be active outside the project
                Dim strMessage As String = String.Empty
                ' Passing blnForce rebuilds the welcome page, so its license and maintenance
                ' message is worked out again.
                CurrentPage = GetWelcomePage(strMessage, True)
                OnShowMessage(strMessage)
                _strCurrentTool = String.Empty
            Case "Feedback".ToLower
                SendMail.SendMail("support@company.example", "Feedback Mappetizer Betatest")
            Case "HelpManual".ToLower
                ShowHelpManual()
            Case "Help".ToLower
                ' Opening the panel widens the wizard by 200, subscribes to the current page's tab
                ' changes and loads help for the page's tab, or for the current tool when the page
                ' has no tab name. Closing it shrinks the window back, unsubscribes and returns at
                ' once.
                _blnIsHelpPageActive = Not _blnIsHelpPageActive
                OnPropertyChanged("IsHelpPageActive")
                If (IsHelpPageActive) Then
                    AddHandler _objCurrentPage.CurrentTabChanged, AddressOf OnPrepareHelpPage
                    _objWizard.Width += 200
                Else
                    RemoveHandler _objCurrentPage.CurrentTabChanged, AddressOf OnPrepareHelpPage
                    _objWizard.Width -= 200
                    Exit Sub
                End If
                If Not String.IsNullOrEmpty(_objCurrentPage.TabName) Then
                    OnPrepareHelpPage(_objCurrentPage.TabName)
                Else
                    OnPrepareHelpPage(_strCurrentTool)
                End If
            Case "BrowserInfo".ToLower
                ' Trace with H for help open and B for browser info shown. Closed panel: B is
                ' forced False, H xor B is False, so H becomes True, B becomes True, and the
                ' window widens. Panel on tab help (H True, B False): H stays True, B becomes
                ' True, and the content switches. Panel on browser info (both True): both become
                ' False and the panel closes.
                Dim blnHelpPageVisibilityBefore As Boolean = _blnIsHelpPageActive
                If (Not _blnIsHelpPageActive) Then _blnIsBrowserInfoPageActive = False
                If Not (_blnIsHelpPageActive Xor _blnIsBrowserInfoPageActive) Then
                    _blnIsHelpPageActive = Not _blnIsHelpPageActive
                    OnPropertyChanged("IsHelpPageActive")
                End If
                _blnIsBrowserInfoPageActive = Not _blnIsBrowserInfoPageActive
                If (IsHelpPageActive) Then
                    If (Not blnHelpPageVisibilityBefore) Then
                        AddHandler _objCurrentPage.CurrentTabChanged, AddressOf OnPrepareHelpPage
                        _objWizard.Width += 200
                    End If
                Else
                    RemoveHandler _objCurrentPage.CurrentTabChanged, AddressOf OnPrepareHelpPage
                    _objWizard.Width -= 200
                    Exit Sub
                End If

                ' Loads help\help_<language>\BrowserInfo\help.xps through the same path logic as
                ' tab help.
                OnPrepareHelpPage("BrowserInfo")
            Case "License".ToLower
                ' Lets the user pick a single .lic file and installs it with visible result
                ' messages.
                Dim dlgOpenFile As New Microsoft.Win32.OpenFileDialog()
                dlgOpenFile.Filter = "License file  (*.lic)|*.lic"
                dlgOpenFile.Title = "Open"
                dlgOpenFile.Multiselect = False
                dlgOpenFile.CheckFileExists = True

                If dlgOpenFile.ShowDialog() Then
                    InstallLicense(dlgOpenFile.FileName, False)
                End If
            Case "ShowProgInformations".ToLower
                ' Shows a message box with the runtime and assembly versions, the current culture
                ' and UI culture, and the license text.
                Dim sB As New Text.StringBuilder
                sB.AppendLine(".NET framework version: " + Environment.Version.ToString + " (Compiled for .NET 3.5)")
                sB.AppendLine("mappetizer.dll version:  " + My.Application.Info.Version.ToString)
                sB.AppendLine("mappetizercore.dll version: " + Constants.DllVersion)
                sB.AppendLine("Language: " + Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower + " (" + Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLower + ")")
                sB.AppendLine("License: " + LicenseHelper.GetLicenseInformations)
                MessageBox.Show(sB.ToString)
            Case "SettingsGeneral".ToLower, "SettingsProject".ToLower
                ' Both settings items open the same modal dialog for the current project.
                Dim settingView As New SettingsViewModel(Project)
                settingView.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' If an export has run since construction, the user is asked whether to save, with Yes as the
    ''' default. An empty parameter means no forced Save As. RequestClose is raised afterwards in
    ''' every case, even if the save dialog was cancelled.
    ''' </summary>
    Private Sub ExecuteClose(param As Object)

        If _blnNeedSave Then
            If MessageBox.Show(My.Resources.Strings.WizardView_SaveProject, _
                               String.Empty, _
                               MessageBoxButton.YesNo, _
                               MessageBoxImage.Question, _
                               MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                ExecuteSaveProject(String.Empty)
            End If
        End If

        RaiseEvent RequestClose(Me, New EventArgs())
    End Sub
#End Region

#Region "ExportCommand"
    'Exportieren
    Private Function CanExecuteExport(ByVal param As Object) As Boolean
        ' Export needs a project, validity reported by the project and no pending text-validation
        ' errors.
        Dim blnCan As Boolean
        If (ValidationTextRule.HasErrors) Then
            blnCan = False
        ElseIf Not Project Is Nothing Then
            blnCan = Project.IsValid()
        Else
            blnCan = False
        End If

        Return blnCan
    End Function


    ''' <summary>
    ''' Runs the export synchronously on this thread. Settings are pushed into the project, the old
    ''' output folder may be cleared, and the wizard is then disabled while ExportArcMapFrame
    ''' reports progress through the project events.
    ''' </summary>
    Private Sub ExecuteExport(ByVal param As Object)
        ' The configured Dojo source folder is applied whenever Dojo is copied or referenced locally, not from the CDN.
        If Project.DojoTemplate.DojoUsage <> DojoTypeEnum.CDNServer Then
            Project.DojoTemplate.SetDojoSourcePathDirectory(My.Settings.DojoSourcePath)
        End If


        'Update focus
        UpdateFocus()

        ' User settings for the htaccess file, the map key and the map-to-diagram flag are copied
        ' into the project just before every export, so changes made in settings take effect
        ' without a reload.
        Project.MainTemplate.UseHtaccess = My.Settings.Htaccess
        Project.SetBingMapKey(My.Settings.BingMapKey)
        Project.SetMapToDiagram(_blnMapToDiagram)
        If (System.IO.Directory.Exists(Project.ExportPath)) Then
            ' A non-empty folder without embfiles\syslib.js is refused outright. Only a folder
            ' that holds that file from an earlier export, or an empty folder, may be deleted
            ' below.
            If Not IOHelpers.DirectoryIsEmpty(Project.ExportPath) AndAlso Not System.IO.File.Exists(Project.ExportPath & "\embfiles\syslib.js") Then
                MessageBox.Show(Project.ExportPath & Environment.NewLine & My.Resources.Strings.WizardView_ExportFolderNotAllowed, "Information", MessageBoxButton.OK, MessageBoxImage.Stop)
                Return
            End If
            If MessageBox.Show(Project.ExportPath & Environment.NewLine & My.Resources.Strings.WizardView_ExportFolderExists, _
                "Information", _
                MessageBoxButton.YesNo, _
                MessageBoxImage.Exclamation, _
                MessageBoxResult.Yes) = MessageBoxResult.No Then
                Exit Sub
            End If
            OnShowMessage(My.Resources.Strings.WizardView_DeleteProject & "...")

            ' Stops if the folder cannot be removed, so new output is never mixed into old files.
            If Not DeleteOldProject() Then Exit Sub

        End If
        ' Writes the current drag-and-drop order into the legend positions before the export reads
        ' them.
        UpdateLegendOrder()
        _blnExportIsRunning = True
        OnPropertyChanged("IsEnabled")
        CurrentCursor = Cursors.Wait
        OnShowMessage(My.Resources.Strings.WizardView_StartExport)
        ProgressVisibility = windows.Visibility.Visible
        ProgressIndeterminate = False
        OnPropertyChanged("CurrentCursor")
        OnPropertyChanged("ProgressVisibility")
        OnPropertyChanged("ProgressIndeterminate")


        Dim exportFactory As New Management.ExportFactory
        'Import Dialog in Hauptfenster anzeigen, Fortschritte anzeigen
        RemoveHandler Project.WorkTextEvent, AddressOf OnShowMessage
        RemoveHandler Project.ProgressEvent, AddressOf OnChangeProgress
        AddHandler Project.WorkTextEvent, AddressOf OnShowMessage
        AddHandler Project.ProgressEvent, AddressOf OnChangeProgress
        ' Nullable result: Nothing before the first export, True or False after it;
        ' CanExecuteShowExportedMap reads it as well.
        _blnExportSuccess = exportFactory.ExportArcMapFrame(Project)

        _blnExportIsRunning = False
        _blnNeedSave = True
        OnPropertyChanged("IsEnabled")
        ' Brings the wizard window back to the front and restores it after the long-running
        ' export.
        _objWizard.Activate()
        _objWizard.WindowState = WindowState.Normal


        CurrentCursor = Cursors.Arrow
        ProgressVisibility = windows.Visibility.Collapsed
        ProgressIndeterminate = False
        OnChangeProgress(String.Empty, 0)
        OnPropertyChanged("CurrentCursor")
        OnPropertyChanged("ProgressVisibility")
        OnPropertyChanged("ProgressIndeterminate")

        If (_blnExportSuccess) Then
            OnShowMessage(My.Resources.Strings.WizardView_ExportSuccessful)
        Else
            OnShowMessage(My.Resources.Strings.WizardView_ExportFailed)
        End If
        ' Diagnostic logging covers one export; switching it off here closes the log file and
        ' restores the normal listeners.
        If DiagnosticMode And Not Listener Is Nothing Then
            DiagnosticMode = False
            OnPropertyChanged("DiagnosticMode")
        End If
        'update focus
        UpdateFocus()
    End Sub
#End Region

#Region "OpenProjectCommands"
    Private Function CanExecuteOpenProject(ByVal param As Object) As Boolean
        If Not Project Is Nothing Then
            Return Project.IsValid
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The dialog starts in the project's document folder and pre-fills the default project file
    ''' when it exists. Besides .ampx it accepts .xml projects, which LoadProject converts first.
    ''' </summary>
    Private Sub ExecuteOpenProject(ByVal param As Object)
        Dim openFileDialg As New Microsoft.Win32.OpenFileDialog
        openFileDialg.InitialDirectory = Project.DocumentPath
        Dim strValidFileName As String = IOHelpers.CheckPathForInvalidChars(Project.Name & ".ampx")
        If System.IO.File.Exists(System.IO.Path.Combine(Project.DocumentPath, strValidFileName)) Then openFileDialg.FileName = strValidFileName Else openFileDialg.FileName = String.Empty
        openFileDialg.Filter = "Mappetizer " & My.Resources.Strings.WizardView_Files & " (*.ampx)|*.ampx|Mappetizer 8.x " & My.Resources.Strings.WizardView_Files & " (*.xml)|*.xml"
        openFileDialg.Title = "Mappetizer"
        openFileDialg.Multiselect = False
        openFileDialg.CheckFileExists = True
        If openFileDialg.ShowDialog Then
            LoadProject(openFileDialg.FileName)
        End If
    End Sub

    Private Function CanExecuteLastOpenProject(ByVal param As Object) As Boolean
        If Not Project Is Nothing Then
            Return Project.IsValid
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The parameter is the path of the chosen last-opened entry; a missing parameter is ignored.
    ''' </summary>
    Private Sub ExecuteLastOpenProject(ByVal param As Object)
        If Not param Is Nothing Then
            LoadProject(param.ToString)
        End If
    End Sub


#End Region

#Region "SaveCommands"

    ''' <summary>
    ''' Save the Project to the file
    ''' </summary>
    ''' <param name="param"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CanExecuteSaveProject(ByVal param As Object) As Boolean

        ' Besides validation errors and an invalid project, demo mode also disables saving.
        If (ValidationTextRule.HasErrors) Then
            Return False
        ElseIf Not Project Is Nothing AndAlso Project.IsInDemoMode Then
            Return False
        ElseIf Not Project Is Nothing Then
            Return Project.IsValid
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The parameter must not be Nothing, since it is turned into a string. Example: on the first
    ''' save SavingAllowed is False, so the dialog opens in MyDocuments with _strOpenProjectFile
    ''' pre-filled. After a successful write SavingAllowed is True, and a plain Save then writes
    ''' directly after asking whether to overwrite. "SaveAs" always opens the dialog.
    ''' </summary>
    Private Sub ExecuteSaveProject(ByVal param As Object)
        'Update focus
        UpdateFocus()
        UpdateLegendOrder()
        'If the Serialization failed, show a saving dialog
        If Not SavingAllowed Or param.ToString.ToLower = "SaveAs".ToLower Then
            Dim fileDialogSave As New Microsoft.Win32.SaveFileDialog
            fileDialogSave.Filter = "Mappetizer (*.ampx)|*.ampx"
            fileDialogSave.FileName = _strOpenProjectFile
            If Not SavingAllowed Then
                fileDialogSave.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Else
                fileDialogSave.InitialDirectory = Project.DocumentPath
            End If
            fileDialogSave.CheckPathExists = True
            If (Not fileDialogSave.ShowDialog()) Then Exit Sub
            _strOpenProjectFile = fileDialogSave.FileName
        ElseIf System.IO.File.Exists(_strOpenProjectFile) AndAlso MessageBox.Show("'" + _strOpenProjectFile + "' " + My.Resources.Strings.WizardView_MenuSaveExists, My.Resources.Strings.WizardView_MenuSave, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
            Exit Sub
        End If
        OnShowMessage("Saving project...")
        'Project is familiar with this dir, therefore use serialize
        If Not Project.Serialize(_strOpenProjectFile) Then
            OnShowMessage(My.Resources.Strings.WizardView_MenuSave_Err)
            Exit Sub
        End If
        OnShowMessage(String.Empty)
        SavingAllowed = True
        OnPropertyChanged("SavingAllowed")
        ' Remembers the folder of the saved file in the user settings, as LoadProject does for
        ' opened files.
        My.Settings.LastOpenSavePath = System.IO.Path.GetDirectoryName(_strOpenProjectFile)
    End Sub

#End Region

#Region "DeliverMap"
    ''' <summary>
    ''' Enabled after a successful export when database mode is off, or whenever a database browser
    ''' URL is configured. Before any export the Nullable flag is Nothing, which the If treats as
    ''' false.
    ''' </summary>
    Private Function CanExecuteShowExportedMap(ByVal param As Object) As Boolean
        If Project Is Nothing Then
            Return False
        Else
            If (Not Project.DatabaseSettings.IsActivated AndAlso _blnExportSuccess) OrElse _
            (Not String.IsNullOrEmpty(Project.DatabaseSettings.BrowserUrl)) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Public entry that asks for the "Default" browser, meaning the one used last or else the
    ''' system default.
    ''' </summary>
    Public Sub OnExecuteShowExportedMap()
        ExecuteShowExportedMap("Default")
    End Sub

    'Find default browser
    'open as singleton in tinyweb all types of files
    Private Sub ExecuteShowExportedMap(ByVal param As Object)
        ' A Win32Exception from starting the browser is shown as a message. Other exceptions
        ' propagate.
        Try
            Dim defaultBrowser As String = String.Empty
            If param Is Nothing OrElse param.ToString.ToLower = "Default".ToLower Then
                If String.IsNullOrEmpty(_strDefaultBrowser) Then
                    defaultBrowser = GeneralHelpers.GetDefaultBrowser()
                Else
                    defaultBrowser = _strDefaultBrowser
                End If
            Else
                ' Any parameter other than "Default" is taken as the browser to start and becomes
                ' the new remembered browser below.
                defaultBrowser = param.ToString
            End If
            _strDefaultBrowser = defaultBrowser
            OnPropertyChanged("DefaultBrowserIcon")

            Dim strBrowserURI As String = Project.ExportPath
            ' Clearing the browser name sends the database URL through the shell branch below,
            ' whatever browser was chosen.
            If Project.DatabaseSettings.IsActivated And Not String.IsNullOrEmpty(Project.DatabaseSettings.BrowserUrl) Then
                strBrowserURI = Project.DatabaseSettings.BrowserUrl
                defaultBrowser = String.Empty
            End If

            'Show Browserinfo
            If Not My.Settings.BrowserInfoWasShown And BrowserNeedWebServer(defaultBrowser) Then
                Dim browser As New BrowserInfo
                browser.ShowDialog()
                My.Settings.BrowserInfoWasShown = True
            End If

            If String.IsNullOrEmpty(defaultBrowser) Then
                Dim processInfoStartFile As New ProcessStartInfo
                Dim proc As New Process
                processInfoStartFile.UseShellExecute = True
                processInfoStartFile.FileName = System.IO.Path.Combine(strBrowserURI, "index.html")
                proc.StartInfo = processInfoStartFile
                proc.Start()
            Else
                ' Quoting keeps a path with spaces together as one command-line argument.
                Dim strFilename As String = """" + System.IO.Path.Combine(strBrowserURI, "index.html") + """"
                Dim strParam As String = String.Empty

                ' Each known browser name stores its short key as the default browser setting. If
                ' the local web server can be used, the file path is swapped for its localhost
                ' URL; otherwise the user sees the WizardView_InstallSVGMime message and the file
                ' path stays.
                If (defaultBrowser.ToLower.Contains("edge")) Then
                    If (My.Settings.DefaultBrowser <> "edge") Then My.Settings.DefaultBrowser = "edge"
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
                If (defaultBrowser.ToLower.Contains("ie")) Then
                    If (My.Settings.DefaultBrowser <> "ie") Then My.Settings.DefaultBrowser = "ie"
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If

                If (defaultBrowser.ToLower.Contains("safari")) Then
                    If (My.Settings.DefaultBrowser <> "safari") Then My.Settings.DefaultBrowser = "safari"
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
                If (defaultBrowser.ToLower.Contains("opera")) Then
                    If (My.Settings.DefaultBrowser <> "opera") Then My.Settings.DefaultBrowser = "opera"
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
                If (defaultBrowser.ToLower.Contains("chrome")) Then
                    If (My.Settings.DefaultBrowser <> "chrome") Then My.Settings.DefaultBrowser = "chrome"
                    'start WebServer singleton
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
                If (defaultBrowser.ToLower.Contains("firefox")) Then
                    If (My.Settings.DefaultBrowser <> "firefox") Then My.Settings.DefaultBrowser = "firefox"
                    If (TinyWeb.CanUseWebServer) Then
                        strFilename = UseWebServer()
                    Else
                        MessageBox.Show(My.Resources.Strings.WizardView_InstallSVGMime, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If

                ' Projects with WMTS layers, or with background layers in WGS84, always go through
                ' the web server, whatever the browser and without the CanUseWebServer check.
                If Project.HasWmtsLayers Or (Project.BackgroundLayers.Count > 0 And AOHelpers.IsCoordinateSystem(Project, CoordinateSytemEnum.WGS84)) Then strFilename = UseWebServer()

                strParam += strFilename

                If defaultBrowser.ToLower.Contains("edge") Then
                    ' The protocol handler opens the file or URL without a path to the browser's
                    ' executable.
                    Process.Start("microsoft-edge:" + strFilename)
                Else
                    Dim processInfo As New ProcessStartInfo
                    Dim proc As New Process
                    processInfo.UseShellExecute = True
                    processInfo.FileName = defaultBrowser
                    processInfo.Arguments = strParam
                    proc.StartInfo = processInfo
                    proc.Start()
                End If

            End If
        Catch ex As System.ComponentModel.Win32Exception
            OnShowMessage("Can not start browser: (" & ex.Message.ToString & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Checks if the passed browser is default and a webserver has to be started.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BrowserNeedWebServer(ByVal strBrowser As String) As Boolean
        ' Default
        Return True
    End Function

    ''' <summary>
    ''' Deselects every basemap and raises Basemaps once afterwards so the tree refreshes in one
    ''' step.
    ''' </summary>
    Private Sub ResetBasemapSelection()
        For Each basemap In _lstBasemaps
            basemap.IsSelected = False
        Next
        OnPropertyChanged("Basemaps")
    End Sub


    ''' <summary>
    ''' Lists detected browsers and checks the first one. With no browsers, indexing entry 0 throws
    ''' and the catch returns the empty collection; any other failure returns the entries added so
    ''' far.
    ''' </summary>
    Private Function GetInstalledBrowsers() As ObservableCollection(Of InstalledBrowsersEntry)
        Dim lstBrowser As New ObservableCollection(Of InstalledBrowsersEntry)
        Try
            For Each browser As KeyValuePair(Of String, String) In GeneralHelpers.GetAllInstalledBrowsers()
                Dim newEntry As New InstalledBrowsersEntry
                newEntry.BrowserName = browser.Key
                newEntry.Path = browser.Value
                newEntry.Checked = False
                lstBrowser.Add(newEntry)
            Next
            lstBrowser(0).Checked = True
        Catch ex As Exception

        End Try
        Return lstBrowser
    End Function

    Private Function UseWebServer() As String
        Dim webServer As TinyWeb = TinyWeb.GetWebServer
        webServer.RootPath = Project.ExportPath
        webServer.PortNumber = _intWebServerPort
        webServer.StartWebServer()
        Return "http://localhost:" + CStr(webServer.PortNumber) + "/index.html"
    End Function

#End Region

    ''' <summary>
    ''' The first delete ignores its result. A second attempt runs only if the folder still exists,
    ''' and failure is reported only when that attempt fails and the folder is still there. True
    ''' means the folder is gone.
    ''' </summary>
    Private Function DeleteOldProject() As Boolean
        IOHelpers.DeleteDirectory(Project.ExportPath)

        If IO.Directory.Exists(Project.ExportPath) Then
            Dim strDeletionError As String = String.Empty
            If Not IOHelpers.DeleteDirectory(Project.ExportPath, strDeletionError) Then
                If IO.Directory.Exists(Project.ExportPath) Then
                    OnShowMessage(My.Resources.Strings.WizardView_DeleteProjectFails + " (" + strDeletionError + ")")
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    Private Function GetWelcomePage(ByRef strErrorMessage As String) As WelcomePageViewModel
        Return GetWelcomePage(strErrorMessage, False)
    End Function

    ''' <summary>
    ''' Returns the cached welcome page unless forced. On reuse the stored error message is copied
    ''' back through strErrorMessage, so callers always get the page's message.
    ''' </summary>
    Private Function GetWelcomePage(ByRef strErrorMessage As String, ByVal blnForce As Boolean) As WelcomePageViewModel
        If (_objWelcomePageViewModel Is Nothing) Or blnForce Then
            _objWelcomePageViewModel = New WelcomePageViewModel(strErrorMessage, True, _blnOutOfMaintanance, True)
        Else
            strErrorMessage = _objWelcomePageViewModel.ErrorMessage
        End If
        Return _objWelcomePageViewModel
    End Function

    ''' <summary>
    ''' Produces WMS, WFS and WMTS entries in that order when web services can be activated, and an
    ''' empty list otherwise.
    ''' </summary>
    Private Function GetWebServicesForView(ByVal objMVProject As MVProject) As ReadOnlyCollection(Of WebServicesViewModel)
        Dim lstViewModels As New List(Of WebServicesViewModel)
        If Not objMVProject.WebServices Is Nothing AndAlso _
            objMVProject.WebServices.CanActivated Then
            lstViewModels.Add(New WebServicesViewModel(objMVProject, WebServiceTypeEnum.WMS))
            lstViewModels.Add(New WebServicesViewModel(objMVProject, WebServiceTypeEnum.WFS))
            lstViewModels.Add(New WebServicesViewModel(objMVProject, WebServiceTypeEnum.WMTS))
        End If
        Return New ReadOnlyCollection(Of WebServicesViewModel)(lstViewModels)
    End Function

    Private Function GetGraphsForView(ByVal objMVProject As MVProject) As ReadOnlyCollection(Of ChartsViewModel)
        Dim lstViewModels As New List(Of ChartsViewModel)
        Dim vmGraph As ChartsViewModel = Nothing
        ' Wraps each chart from DataGraphs(True) in its own view model, keeping the project's
        ' order.
        For Each objGraph In objMVProject.DataGraphs(True)
            vmGraph = New ChartsViewModel(objGraph)
            lstViewModels.Add(vmGraph)
        Next
        Return New ReadOnlyCollection(Of ChartsViewModel)(lstViewModels)
    End Function

    ''' <summary>
    ''' Returns the layers ordered
    ''' </summary>
    ''' <param name="objMVProject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _GetLayersForView(ByVal objMVProject As MVProject) As List(Of LayersViewModel)
        Dim lstViewModels As New List(Of LayersViewModel)
        Dim lstViewModelsNotInTOC As New List(Of LayersViewModel)
        Dim lmViewModel As LayersViewModel = Nothing
        For Each objLayer In objMVProject.Layers
            lmViewModel = New LayersViewModel(objLayer)
            AddHandler lmViewModel.ShowLayerPage, AddressOf OnShowLayerPage
            AddHandler lmViewModel.EnableDisableLayerPage, AddressOf OnEnableDisableCurrentPage
            If Not objLayer.Legend Is Nothing Then
                If lstViewModels.Count = 0 Then
                    lstViewModels.Add(lmViewModel)
                Else
                    Dim intPos As Integer = Math.Min(lstViewModels.Count, objLayer.Legend.Position)
                    lstViewModels.Insert(intPos, lmViewModel)
                End If
            Else
                lstViewModelsNotInTOC.Add(lmViewModel)
            End If
        Next
        lstViewModels.AddRange(lstViewModelsNotInTOC)
        Return lstViewModels
    End Function

    ''' <summary>
    ''' Returns Layer for View, ordered
    ''' </summary>
    ''' <param name="objMVProject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLayersForView(ByVal objMVProject As MVProject) As List(Of LayersViewModel)
        Dim lstViewModels As New List(Of LayersViewModel)
        Dim lstNodes As New List(Of LayersViewModel)
        For Each objLayer In objMVProject.Layers
            Dim vmLayer = New LayersViewModel(objLayer)
            AddHandler vmLayer.ShowLayerPage, AddressOf OnShowLayerPage
            AddHandler vmLayer.EnableDisableLayerPage, AddressOf OnEnableDisableCurrentPage
            If Not objLayer.Legend Is Nothing Then
                lstNodes.Add(vmLayer)
            Else
                lstViewModels.Add(vmLayer)
            End If
        Next

        For Each vmLayer In lstNodes
            Dim mvLayer As MVLayer = vmLayer.Layer
            If lstViewModels.Count = 0 Then
                lstViewModels.Add(vmLayer)
            Else
                Dim intPos As Integer = Math.Min(lstViewModels.Count, mvLayer.Legend.Position)
                lstViewModels.Insert(intPos, vmLayer)
            End If
        Next

        Return lstViewModels
    End Function

    ''' <summary>
    ''' Wraps each background layer and hooks the page, add, delete and enable events. On major
    ''' version 9 each basemap can be activated but starts deactivated.
    ''' </summary>
    Private Function GetBasemapsForView(ByVal objMVProject As MVProject) As List(Of BasemapsViewModel)
        Dim lstViewModels As New List(Of BasemapsViewModel)
        If (objMVProject.BackgroundLayers.Count > 0) Then
            Dim vmLayer As BasemapsViewModel = Nothing
            For Each objLayer In objMVProject.BackgroundLayers
                vmLayer = New BasemapsViewModel(objLayer)
                AddHandler vmLayer.ShowLayerPage, AddressOf OnShowLayerPage
                AddHandler vmLayer.AddBasemap, AddressOf OnAddBasemap
                AddHandler vmLayer.DeleteBasemap, AddressOf OnDeleteBasemap
                AddHandler vmLayer.EnableDisableLayerPage, AddressOf OnEnableDisableCurrentPage
                'ArcGIS 9.3.1
                If AOHelpers.GetArcGISVersion.Major = 9 Then
                    vmLayer.CanActivate = True
                    vmLayer.IsActivated = False
                End If
                lstViewModels.Add(vmLayer)
            Next
        End If
        Return lstViewModels
    End Function

    ''' <summary>
    ''' The silent flag suppresses both message boxes. The helper supplies the text in either case;
    ''' only the icon differs between success and error.
    ''' </summary>
    Private Function InstallLicense(ByVal strLicFile As String, ByVal blnSilent As Boolean) As Boolean
        Dim strWindowText As String = String.Empty
        If LicenseHelper.InstallLicense(strLicFile, strWindowText) Then
            If Not blnSilent Then
                MessageBox.Show(strWindowText, "Information", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Else
            If Not blnSilent Then
                MessageBox.Show(strWindowText, "Information", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Function

    ''' <summary>
    ''' A non-.ampx file is converted first and the returned file is loaded. Only successful .ampx
    ''' loads update the last-opened list, the remembered folder and the save target. SavingAllowed
    ''' and Update run after every load attempt on an existing file, successful or not.
    ''' </summary>
    Private Sub LoadProject(ByVal strFilename As String)
        If System.IO.File.Exists(strFilename) Then
            'if extension of strFilename.ToLower is not *.ampx,
            'convert it and save it in the same dir*.ampx
            'projectconverter returns filename of the new file
            If System.IO.Path.GetExtension(strFilename).ToLower <> ".ampx" Then
                Dim converter As New ProjectConverter(Project)
                strFilename = converter.Convert(strFilename)
                OnShowMessage("converting project...")
            End If
            OnShowMessage("loading project...")

            Dim errorMessage As String = String.Empty
            If Project.DeSerialize(strFilename, errorMessage) Then
                If System.IO.Path.GetExtension(strFilename).ToLower = ".ampx" Then
                    My.Settings.LastOpenSavePath = System.IO.Path.GetDirectoryName(strFilename)
                    HandleLastOpenedFiles(strFilename)
                    _strOpenProjectFile = strFilename
                End If
                ' On success the returned text is shown too; an empty text clears the status line.
                OnShowMessage(errorMessage)
            Else
                OnShowMessage(My.Resources.Strings.WizardView_MenuOpen_Err)
            End If
            SavingAllowed = True
            OnPropertyChanged("SavingAllowed")
            Update()
        Else
            OnShowMessage(My.Resources.Strings.WizardView_MenuOpen_Err + " (File does not exists)")
        End If
    End Sub

    Private Sub OnShowMessage(ByVal message As String)
        OnShowMessage(message, False)
    End Sub

    ''' <summary>
    ''' Shows the message in the status line, hides the progress bar if it is visible and pumps
    ''' events through DoEvents. During an export the WorkTextEvent messages therefore hide the bar
    ''' until OnChangeProgress shows it again.
    ''' </summary>
    Private Sub OnShowMessage(ByVal message As String, ByVal IsIndeterminate As Boolean)
        IsIndeterminate = False
        If IsIndeterminate Then
            If ProgressVisibility = Visibility.Collapsed Then
                ProgressVisibility = Visibility.Visible
                OnPropertyChanged("ProgressVisibility")
                ProgressIndeterminate = IsIndeterminate
                OnPropertyChanged("ProgressIndeterminate")
            End If
        Else
            If ProgressVisibility = Visibility.Visible Then
                ProgressVisibility = Visibility.Collapsed
                OnPropertyChanged("ProgressVisibility")
                ProgressIndeterminate = IsIndeterminate
                OnPropertyChanged("ProgressIndeterminate")
            End If
        End If

        WizardMessages = message
        OnPropertyChanged("WizardMessages")
        DoEvents()
    End Sub

    ''' <summary>
    ''' The message change is raised only when the text differs. A non-zero step makes the bar
    ''' visible, but nothing here hides it again; a step of 0 only resets the value.
    ''' </summary>
    Private Sub OnChangeProgress(ByVal message As String, ByVal percentStep As Integer)
        If WizardMessages <> message Then
            WizardMessages = message
            OnPropertyChanged("WizardMessages")
        End If
        If percentStep <> 0 And ProgressVisibility = Visibility.Collapsed Then
            ProgressVisibility = Visibility.Visible
            OnPropertyChanged("ProgressVisibility")
        End If
        ProgressStep = percentStep
        OnPropertyChanged("ProgressStep")
        DoEvents()
    End Sub

    ''' <summary>
    ''' The defaults are set before the Try, so a missing or unreadable ini keeps them. A missing
    ''' element throws, and the catch keeps whatever was parsed before it. Failed TryParse calls
    ''' write False or 0 into the field, so an unparsable WebServerPort sets the port to 0.
    ''' </summary>
    Private Sub ReadIniSettings()
        _blnHardwareRendering = True
        _blnMapToDiagram = False

        Try
            Dim iniPath As String = IO.Path.Combine(ProjectFactory.AddInPath(True), "Mappetizer4ArcGIS.ini")
            If IO.File.Exists(iniPath) Then
                Dim objDocument As XDocument = XDocument.Load(iniPath)
                Dim objGeneral As XElement = objDocument.Element("Mappetizer4ArcGIS").Element("General")
                Boolean.TryParse(objGeneral.Element("HardwareRendering").Value.ToString, _blnHardwareRendering)
                Dim strDojoVersion As String = objGeneral.Element("DefaultDojoVersion").Value.ToString
                If Not String.IsNullOrEmpty(strDojoVersion) Then
                    Project.DojoTemplate.SetDojoVersion(strDojoVersion)
                End If
                Integer.TryParse(objGeneral.Element("WebServerPort").Value, _intWebServerPort)
                'Mapping
                Boolean.TryParse(objDocument.Element("Mappetizer4ArcGIS").Element("Map").Element("MapToDiagram").Value.ToString, _blnMapToDiagram)
            End If

        Catch ex As Exception

        End Try
    End Sub

#Region "EventHandler Pages"
    ''' <summary>
    ''' Lets layer and basemap items grey out the current page while they work.
    ''' </summary>
    Private Sub OnEnableDisableCurrentPage(ByVal enablePage As Boolean)
        CurrentPage.IsEnabled = enablePage
    End Sub

    ''' <summary>
    ''' A full refresh rebuilds the basemaps from the project and reselects the one with the old
    ''' name; if none has that name, nothing is selected. A full refresh needs a selected basemap,
    ''' since its name is read.
    ''' </summary>
    Private Sub onRefreshTreeView(ByVal blnFullRefresh As Boolean)
        Dim _objBasemapViewModel As BasemapsViewModel = Nothing
        If blnFullRefresh Then
            _objBasemapViewModel = _
                _lstBasemaps.Find(Function(l) l.IsSelected)
            'Save old basemap name and and 
            'get new basemaps in to select the corresponding basemap
            'except 2 case
            '1. the selected one has been deleted
            '2. the selected is the default
            Dim objOldBasemapName As String = _objBasemapViewModel.Name
            _lstBasemaps = GetBasemapsForView(Project)
            _objBasemapViewModel = _lstBasemaps.Find(Function(l) l.Name = objOldBasemapName)
        End If
        OnPropertyChanged("Basemaps")
        If Not _objBasemapViewModel Is Nothing Then
            _objBasemapViewModel.IsSelected = True
        End If

    End Sub

    'create and show a new page
    Private Sub OnShowLayerPage(ByVal sender As Object, ByVal e As EventArgs)
        CurrentPage.IsEnabled = False
        Dim objLayer As MVLayer = Nothing
        If TypeOf sender Is LayersViewModel Then
            objLayer = CType(sender, LayersViewModel).Layer
            If Not objLayer Is Nothing Then
                'get old tabname from the old page
                Dim strTabName As String = String.Empty
                If TypeOf CurrentPage Is LayerPageViewModel Then
                    strTabName = CurrentPage.TabName
                End If
                If _lstLayerPageViews.ContainsKey(objLayer.ID) Then
                    _strLayerId = objLayer.ID
                    CurrentPage = _lstLayerPageViews(objLayer.ID)
                Else
                    CurrentPage = CreateNewLayerPage(objLayer)
                End If
                If Not String.IsNullOrEmpty(strTabName) Then
                    CurrentPage.TabName = strTabName
                End If
            End If
        ElseIf TypeOf sender Is BasemapsViewModel Then
            objLayer = CType(sender, BasemapsViewModel).Layer
            If Not objLayer Is Nothing Then
                Dim _objPageViewModel As New BasemapPageViewModel(Project, objLayer)
                AddHandler _objPageViewModel.RefreshTreeview, AddressOf onRefreshTreeView
                CurrentPage = _objPageViewModel
            End If

        End If

        CurrentPage.ExpertMode = ExpertMode
        CurrentPage.IsEnabled = True

    End Sub

    ''' <summary>
    ''' The caller must check ContainsKey first, because Dictionary.Add throws on a duplicate ID.
    ''' The new page also becomes the one ShowLayersPage returns to.
    ''' </summary>
    Private Function CreateNewLayerPage(ByVal objLayer As MVLayer) As LayerPageViewModel
        Dim result As New LayerPageViewModel(Project, objLayer)
        result.ExpertMode = ExpertMode
        result.ShowDatabaseTool = ShowDatabaseTool
        result.ShowSliderTool = ShowSliderTool
        _lstLayerPageViews.Add(objLayer.ID, result)
        _strLayerId = objLayer.ID
        Return result
    End Function


#End Region

#Region "DragAndDrop Wpf"
    ''' <summary>
    ''' Only top-level layer items, those without a parent, may be dragged; for any other data the
    ''' drop info is left as it is.
    ''' </summary>
    Public Sub DragOver(ByVal dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        Dim dragSource = TryCast(dropInfo.Data, LayersViewModel)
        If Not dragSource Is Nothing AndAlso _
           Not dragSource.hasParent _
            Then
            dropInfo.Effects = DragDropEffects.Move
            dropInfo.DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
        End If
    End Sub

    Public Sub Drop(ByVal dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.Drop
        ' Dropping onto a nested layer is refused; only top-level targets take part in reordering.
        Dim dropTarget = TryCast(dropInfo.TargetItem, LayersViewModel)
        If Not dropTarget Is Nothing Then
            If dropTarget.hasParent Then
                dropInfo.Effects = DragDropEffects.None
            Else
                Dim dragSource = TryCast(dropInfo.Data, LayersViewModel)
                If Not dragSource Is Nothing Then
                    ' InsertIndex counts positions with the dragged item still in the list. When
                    ' the item sits before that index, removing it shifts the target down by
                    ' one. Example: in [A, B, C, D], dragging A to insert index 3 gives 2, and
                    ' after removal [B, C, D] becomes [B, C, A, D].
                    Dim intNewIndex As Integer = dropInfo.InsertIndex
                    If _lstLayers.IndexOf(dragSource) < intNewIndex Then
                        intNewIndex = Math.Max(0, intNewIndex - 1)
                    End If
                    _lstLayers.Remove(dragSource)
                    ' An index past the end after removal appends the item instead of failing in
                    ' Insert.
                    If (_lstLayers.Count < intNewIndex) Then
                        _lstLayers.Add(dragSource)
                    Else
                        _lstLayers.Insert(intNewIndex, dragSource)
                    End If
                    OnPropertyChanged("Layers")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Iterates thru the layer view models and sets the legend.position value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateLegendOrder()
        ' The position is the item's index in _lstLayers, counting layers without a legend.
        ' Example: [P, X, Q] with no legend on X gives P=0 and Q=2. The loop stops at the first
        ' Nothing entry.
        Dim intIndex As Integer = 0
        For Each layerVM As LayersViewModel In _lstLayers
            If (layerVM Is Nothing) Then Exit Sub
            Dim objLayer As MVLayer = layerVM.Layer
            If Not objLayer Is Nothing Then
                If Not objLayer.Legend Is Nothing Then
                    objLayer.Legend.Position = intIndex
                End If
            End If
            intIndex += 1
        Next
    End Sub

#End Region

#Region "LastOpenedFiles"

    ''' <summary>
    ''' Keeps at most four entries, newest first. Example: [a, b, c, d] plus e gives [e, a, b, c].
    ''' An entry already present, as judged by LastOpenedFileEntry's equality, leaves the order
    ''' unchanged. Any exception empties the list in memory only.
    ''' </summary>
    Private Sub HandleLastOpenedFiles(ByVal strFilename As String)
        Try
            Dim lastOpenedFile As New LastOpenedFileEntry With {.Path = strFilename}
            If Not _lstOpenedFiles.Contains(lastOpenedFile) Then
                _lstOpenedFiles.Insert(0, lastOpenedFile)
                If (_lstOpenedFiles.Count > 4) Then
                    _lstOpenedFiles.RemoveAt(_lstOpenedFiles.Count - 1)
                End If
                My.Settings.LastOpenedFiles = GetStringFromQueue(_lstOpenedFiles)
            End If
        Catch ex As Exception
            _lstOpenedFiles = New ObservableCollection(Of LastOpenedFileEntry)()
        End Try
    End Sub

    ''' <summary>
    ''' Drops empty paths and files that no longer exist, and writes the cleaned list back to the
    ''' settings only when something was dropped. A Nothing collection gives an empty list.
    ''' </summary>
    Private Function GetQueueFromString(ByVal lstCollection As System.Collections.Specialized.StringCollection) As ObservableCollection(Of LastOpenedFileEntry)

        Dim result As New ObservableCollection(Of LastOpenedFileEntry)
        Dim blnRemovedSomething As Boolean = False
        If lstCollection IsNot Nothing Then
            For Each strFile As String In lstCollection
                If Not String.IsNullOrEmpty(strFile) AndAlso IO.File.Exists(strFile) Then
                    result.Add(New LastOpenedFileEntry With {.Path = strFile})
                Else
                    blnRemovedSomething = True
                End If
            Next
        End If
        If (blnRemovedSomething) Then
            My.Settings.LastOpenedFiles = GetStringFromQueue(result)
        End If
        Return result

    End Function

    ''' <summary>
    ''' Converts the entries back into paths for the user settings, keeping their order.
    ''' </summary>
    Private Function GetStringFromQueue(ByVal objQueue As ObservableCollection(Of LastOpenedFileEntry)) As System.Collections.Specialized.StringCollection
        Dim result As New System.Collections.Specialized.StringCollection
        For Each entry As LastOpenedFileEntry In objQueue
            result.Add(entry.Path)
        Next
        Return result
    End Function

#End Region
#End Region

    ''' <summary>
    ''' Set from the license in the constructor and copied into new layer pages and the layout page.
    ''' </summary>
    Public Property ShowSliderTool As Boolean

End Class
End Namespace
