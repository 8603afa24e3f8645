Imports ESRI.ArcGIS.Framework

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' The ArcMap command: ArcMap creates it and hands it the application; a click opens the wizard on
''' the current map document.
''' </summary>
Public Class ArcMapCommand
    Implements ESRI.ArcGIS.SystemUI.ICommand

    Private _objApplication As IApplication

    Public ReadOnly Property Caption As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return My.Resources.Strings.ArcMapCommand_Caption
        End Get
    End Property

    Public ReadOnly Property Tooltip As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return My.Resources.Strings.ArcMapCommand_Tooltip
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return _objApplication IsNot Nothing
        End Get
    End Property

    Public Sub OnCreate(hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        _objApplication = TryCast(hook, IApplication)
    End Sub

    ''' <summary>
    ''' The language chosen in the wizard applies from the next opening, since the views read their
    ''' texts when they are built. The splash screen shows while the view model is built, and a major or
    ''' minor update opens the update window before the wizard. The settings are saved when the wizard closes.
    ''' </summary>
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        If Not String.IsNullOrEmpty(My.Settings.Language) Then
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(My.Settings.Language)
        End If
        Dim splash As New SplashScreen
        splash.Show()
        Dim wizard As New MappetizerWizard
        Dim viewModel As New WizardViewModel(_objApplication, wizard)
        splash.Close()
        Dim updateType = Core.Helpers.LicenseHelper.IsUpdateAvailable()
        If updateType = Core.UpdateTypeEnum.MajorUpdate OrElse updateType = Core.UpdateTypeEnum.MinorUpdate Then
            Call New UpdateView(Core.Helpers.LicenseHelper.IsDemoVersion(Core.Helpers.LicenseHelper.IsOutOfMaintanance)).ShowDialog()
        End If
        If Not viewModel.HardwareRendering Then Windows.Media.RenderOptions.ProcessRenderMode = Windows.Interop.RenderMode.SoftwareOnly
        AddHandler viewModel.RequestClose, Sub(sender, e) wizard.Close()
        wizard.DataContext = viewModel
        wizard.ShowDialog()
        My.Settings.Save()
    End Sub
End Class
End Namespace
