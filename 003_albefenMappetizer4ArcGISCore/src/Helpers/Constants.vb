Namespace Helpers

    ''' <summary>
    ''' Fixed values of the core: product names, versions, temporary folders, scale limits and
    ''' widths.
    ''' </summary>
    Public NotInheritable Class Constants
        Private Sub New()
        End Sub

        Public Const VersionDate As String = "05.2012"
        Public Const MaxStrokeWidth As Double = 10
        Public Const UpperScalerangeValue As Long = 1000000000
        Public Const LowerScalerangeValue As Long = 0
        Public Const TabContainerDefaultWidth As Integer = 300
        Public Const TabContainerWidthSlider As Integer = 350
        Public Const TabContainerWithQueryWidth As Integer = 400
        Public Const TabContainerWithChartsWidth As Integer = 450
        Public Const TabContainerWithWebserviceWidth As Integer = 350

        ''' <summary>False gives the name of the data folder and licence file; True the name shown to users.</summary>
        Public Shared Function SoftwareName(Optional displayName As Boolean = False) As String
            Return If(displayName, "Mappetizer for ArcGIS", "Mappetizer4ArcGIS")
        End Function

        ''' <summary>Lowercase two-letter code of the UI culture (True) or of the current culture (False).</summary>
        Public Shared Function CurrentLanguage(uiCulture As Boolean) As String
            Dim culture = If(uiCulture, Globalization.CultureInfo.CurrentUICulture, Globalization.CultureInfo.CurrentCulture)
            ' The invariant culture ("iv") counts as English.
            Return If(culture.Equals(Globalization.CultureInfo.InvariantCulture), "en", culture.TwoLetterISOLanguageName.ToLower)
        End Function

        Public Shared ReadOnly Property DllVersion As String
            Get
                Return GetType(Constants).Assembly.GetName.Version.ToString
            End Get
        End Property

        ''' <summary>Base address of the update server, without a trailing "/".</summary>
        Public Shared ReadOnly Property DownloadAddress As String
            Get
                Return My.Settings.DownloadAddress.TrimEnd("/"c)
            End Get
        End Property

        ''' <summary>The product's folder in the user's temp folder; created when missing.</summary>
        Public Shared ReadOnly Property TempPath As String
            Get
                Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, SoftwareName())).FullName
            End Get
        End Property

        ''' <summary>Folder that holds the temporary file geodatabase; created when missing.</summary>
        Public Shared ReadOnly Property TempFgdbName As String
            Get
                Return IO.Directory.CreateDirectory(IO.Path.Combine(TempPath, "TempFgdb")).FullName
            End Get
        End Property
    End Class
End Namespace
