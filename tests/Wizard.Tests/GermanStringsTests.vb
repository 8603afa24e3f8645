Imports System.Globalization
Imports System.Threading

Public Class GermanStringsTests

    <Fact>
    Public Sub TheGermanUiCultureGetsTheGermanTexts()
        ' The current UI culture is saved so the finally block can restore it for other tests on
        ' this thread.
        Dim before = Thread.CurrentThread.CurrentUICulture
        Try
            ' The neutral culture "de" selects the German resources.
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de")
            Assert.Equal("Deutsch", Global.My.Resources.Strings.WizardView_MenuLanguageDe)
        Finally
            Thread.CurrentThread.CurrentUICulture = before
        End Try
    End Sub
End Class
