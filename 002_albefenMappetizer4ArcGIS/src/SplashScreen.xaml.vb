' Splash window whose data context is a welcome-page view model built from an empty string and
' three false flags, with StatusbarMessage showing a status line.
Imports System.Windows

Namespace albefen.Mappetizer4ArcGIS
    Partial Public Class SplashScreen
        Public Sub New()
            InitializeComponent()
            Dim str As String = String.Empty
            Dim v As New WelcomePageView()
            Me.DataContext = New WelcomePageViewModel(str, False, False, False)
        End Sub

        Friend Sub StatusbarMessage(ByVal message As String)
            txtStatus.Text = message
        End Sub
    End Class

End Namespace
