Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property BingMapKey() As String
            Get
                Return CType(Me("BingMapKey"), String)
            End Get
            Set(ByVal value As String)
                Me("BingMapKey") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property BrowserInfoWasShown() As Boolean
            Get
                Return CType(Me("BrowserInfoWasShown"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("BrowserInfoWasShown") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Google")> _
        Public Property CDN() As Global.albefen.Mappetizer4ArcGIS.Core.DojoCDNEnum
            Get
                Return CType(Me("CDN"), Global.albefen.Mappetizer4ArcGIS.Core.DojoCDNEnum)
            End Get
            Set(ByVal value As Global.albefen.Mappetizer4ArcGIS.Core.DojoCDNEnum)
                Me("CDN") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DefaultBrowser() As String
            Get
                Return CType(Me("DefaultBrowser"), String)
            End Get
            Set(ByVal value As String)
                Me("DefaultBrowser") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DojoSourcePath() As String
            Get
                Return CType(Me("DojoSourcePath"), String)
            End Get
            Set(ByVal value As String)
                Me("DojoSourcePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property ExpertMode() As Boolean
            Get
                Return CType(Me("ExpertMode"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("ExpertMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property Htaccess() As Boolean
            Get
                Return CType(Me("Htaccess"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("Htaccess") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("en")> _
        Public Property Language() As String
            Get
                Return CType(Me("Language"), String)
            End Get
            Set(ByVal value As String)
                Me("Language") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property LastOpenSavePath() As String
            Get
                Return CType(Me("LastOpenSavePath"), String)
            End Get
            Set(ByVal value As String)
                Me("LastOpenSavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property LastOpenedFiles() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("LastOpenedFiles"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set(ByVal value As Global.System.Collections.Specialized.StringCollection)
                Me("LastOpenedFiles") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
