Imports Microsoft.Win32

Namespace Helpers

    ''' <summary>
    ''' Small general helpers: value limits, file types and the browsers of the machine.
    ''' </summary>
    Public NotInheritable Class GeneralHelpers
        Private Sub New()
        End Sub

        ''' <summary>The value kept within minimum and maximum.</summary>
        Public Shared Function Between(value As Double, minimum As Double, maximum As Double) As Double
            Return Math.Max(minimum, Math.Min(maximum, value))
        End Function

        ''' <summary>True for the image types a browser shows (png, jpg, jpeg, gif, svg).</summary>
        Public Shared Function IsHtmlImage(path As String) As Boolean
            Return {".png", ".jpg", ".jpeg", ".gif", ".svg"}.Contains(IO.Path.GetExtension(path).ToLower)
        End Function

        ''' <summary>Program path of the default web browser; empty when the registry names none.</summary>
        Public Shared Function GetDefaultBrowser() As String
            Try
                Using choice As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\http\UserChoice")
                    Dim progId As String = If(choice Is Nothing, "http", CStr(choice.GetValue("ProgId")))
                    Return GetCommandPath(Registry.ClassesRoot, progId & "\shell\open\command")
                End Using
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>Name and program path of every browser registered under StartMenuInternet.</summary>
        Public Shared Function GetAllInstalledBrowsers() As Dictionary(Of String, String)
            Dim browsers As New Dictionary(Of String, String)
            Try
                Using clients As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Clients\StartMenuInternet")
                    If clients Is Nothing Then Return browsers
                    For Each strKey As String In clients.GetSubKeyNames
                        Using browser As RegistryKey = clients.OpenSubKey(strKey)
                            Dim strName As String = CStr(browser.GetValue(Nothing, strKey))
                            Dim strPath As String = GetCommandPath(browser, "shell\open\command")
                            If Not String.IsNullOrEmpty(strPath) AndAlso Not browsers.ContainsKey(strName) Then browsers.Add(strName, strPath)
                        End Using
                    Next
                End Using
            Catch ex As Exception
            End Try
            Return browsers
        End Function

        ''' <summary>The program of a shell command such as "C:\x\b.exe" -url "%1", without quotes and arguments.</summary>
        Private Shared Function GetCommandPath(root As RegistryKey, subKey As String) As String
            Using key As RegistryKey = root.OpenSubKey(subKey)
                If key Is Nothing Then Return String.Empty
                Dim strCommand As String = CStr(key.GetValue(Nothing, String.Empty)).Trim
                If strCommand.StartsWith("""") Then Return strCommand.Substring(1).Split(""""c)(0)
                Return strCommand.Split(" "c)(0)
            End Using
        End Function
    End Class
End Namespace
