Imports albefen.LicenseCore.General.Security
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Helpers

    ''' <summary>
    ''' Helperclass for managing the licensing issues.
    ''' </summary>
    Public NotInheritable Class LicenseHelper

#Region "Public Methods"

        ''' <summary>
        ''' Checks if the license is expired or outdated.
        ''' </summary>
        ''' <param name="outOfMaintanance">If true, the method is checked for a outdated license. If false, the method is checked for a expired license.</param>
        ''' <returns>If true, the license is outdated or expired.</returns>
        ''' <remarks>If the license file is wrong or corrupted the function return true to deactivate the addin.</remarks>
        Public Shared Function IsDemoVersion(outOfMaintanance As Boolean) As Boolean
            ' IsModuleLicensed holds the negation of the parse result, so it is True whenever the
            ' licence could not be loaded, failed validation or has no owner.
            Dim lstParameters As New List(Of String)
            Dim IsModuleLicensed As Boolean
            Dim strLicenseOwner As String = Nothing
            Dim strMessage As String = Nothing
            IsModuleLicensed = Not GetApplicationLicenseInfo(strLicenseOwner, lstParameters, strMessage)
            ' The maintenance date is only checked for a licence that loaded with an owner and
            ' only when the caller asks for it.
            If Not IsModuleLicensed And outOfMaintanance Then
                If lstParameters.Count > 1 Then
                    ' Index 1 holds the maintenance date. The result stays False only while that
                    ' date is not earlier than the software version date; otherwise the add-in is
                    ' treated as a demo.
                    If Not IsSoftwareVersionNewerThanLicense(lstParameters(1)) Then
                        Return IsModuleLicensed
                    End If
                    Return True
                Else
                    Return True
                End If
            End If

            ' Without the maintenance check, the result reflects only whether the licence could be
            ' read with an owner.
            Return IsModuleLicensed
        End Function

        ''' <summary>
        ''' Checks if the version is expired. 
        ''' If you buy the software every version you can use is listed with the licensedate. 
        ''' This method is checking if your actual software version has this date or if this version is outdated.
        ''' </summary>
        ''' <returns>If the return value is true, the license is expired.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsOutOfMaintanance() As Boolean
            Dim lstParameters As New List(Of String)
            Dim strLicenseOwner As String = Nothing
            Dim strMessage As String = Nothing
            ' The result is ignored. A licence that fails to load leaves the list empty, so this
            ' reports out of maintenance.
            GetApplicationLicenseInfo(strLicenseOwner, lstParameters, strMessage)

            If lstParameters.Count > 1 Then
                Return IsOutOfMaintanance(lstParameters(1))
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Checks if the given dateString is after the current date.
        ''' </summary>
        ''' <param name="maintananceDate">None-empty string with a date in the format MMyyyy.</param>
        ''' <returns>If the return value is true the given date is before the current date.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsOutOfMaintanance(maintananceDate As String) As Boolean
            ' Maintenance holds only while now is strictly before the shifted date; equal or later
            ' counts as out of maintenance.
            If DateTime.Now() < GetMaintananceAsDate(maintananceDate) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Formatted to one string the information from the license file.
        ''' </summary>
        ''' <returns>A formatted string.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetLicenseInformations() As String
            Dim strBuilder As New Text.StringBuilder
            Dim lstParameters As New List(Of String)
            Dim strLicenseOwner As String = Nothing
            Dim strMessage As String = Nothing

            GetApplicationLicenseInfo(strLicenseOwner, lstParameters, strMessage)

            strBuilder.Append("Software date: " & Constants.VersionDate)

            If lstParameters.Count > 1 Then
                ' The DateTime is concatenated with the current culture's format, so this text
                ' differs between machines.
                strBuilder.Append(" license date: " & GetMaintananceAsDate(lstParameters(1)))
                strBuilder.Append(" out of maintanance: " & IsOutOfMaintanance(lstParameters(1)).ToString)
                strBuilder.Append(" license is older then software: " & IsSoftwareVersionNewerThanLicense(lstParameters(1)).ToString)
            Else
                ' Fixed fallback values for when no date parameter was read.
                strBuilder.Append(" license date: 0")
                strBuilder.Append(" out of maintanance: true")
                strBuilder.Append(" license is older then software: true")
            End If

            Return strBuilder.ToString
        End Function

        ''' <summary>
        ''' Copies the given license in the license directory.
        ''' </summary>
        ''' <param name="strLicFile">The source file.</param>
        ''' <param name="strMessage">This message contains the resulting message.</param>
        ''' <returns>Returns true, if successful.</returns>
        ''' <remarks></remarks>
        Public Shared Function InstallLicense(ByVal strLicFile As String, ByRef strMessage As String) As Boolean
            strMessage = String.Empty
            Dim strNewLicFile As String = String.Empty
            Try
                Dim strLicPath As String
                ' The licence is written to UserAppDataPath, then "albefen", then SoftwareName,
                ' then "SoftwareName.lic". Each missing folder is created first.
                strLicPath = System.IO.Path.Combine(IOHelpers.UserAppDataPath, "albefen")
                If Not IO.Directory.Exists(strLicPath) Then
                    IO.Directory.CreateDirectory(strLicPath)
                End If
                strLicPath = System.IO.Path.Combine(strLicPath, Constants.SoftwareName)
                If Not IO.Directory.Exists(strLicPath) Then
                    IO.Directory.CreateDirectory(strLicPath)
                End If
                strNewLicFile = System.IO.Path.Combine(strLicPath, Constants.SoftwareName & ".lic")
                ' With the old file deleted first, a failed copy leaves no earlier licence at the
                ' target.
                If IO.File.Exists(strNewLicFile) Then
                    IO.File.Delete(strNewLicFile)
                End If
                System.IO.File.Copy(strLicFile, strNewLicFile, True)

                If IO.File.Exists(strNewLicFile) Then
                    Dim strFailMessage As String = String.Empty
                    Dim strLicOwner As String = String.Empty

                    ' Now we have to reset the software installation date to fix a problem with the 
                    ' license library.
                    ResetCurrentDate()

                    Dim lstParameters As List(Of String) = Nothing
                    ' The copied file is validated right away. A failure is thrown so the catch
                    ' block deletes the copy and no invalid licence stays installed.
                    If GetApplicationLicenseInfo(strLicOwner, lstParameters, strFailMessage) Then
                        strMessage = My.Resources.Strings.LicenseHelper_LicenseSuccess & " " & strLicOwner & _
                                     vbNewLine & My.Resources.Strings.LicenseHelper_LicenseRestart
                        Return True
                    Else
                        Throw New ApplicationException(strFailMessage)
                    End If
                Else
                    strMessage = My.Resources.Strings.LicenseHelper_LicenseNotCopied _
                                 & " " & strNewLicFile
                    Return False
                End If
            Catch ex As Exception
                ' Any failure, including the validation message thrown above, ends up in
                ' strMessage behind the generic failure text.
                strMessage = My.Resources.Strings.LicenseHelper_LicenseFails & " (" & ex.Message.ToString & ")"
                ' strNewLicFile is still empty if the exception came before the path was built.
                ' File.Exists returns False for an empty path.
                If IO.File.Exists(strNewLicFile) Then
                    IO.File.Delete(strNewLicFile)
                End If
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gives the name of the license owner.
        ''' </summary>
        ''' <returns>Contains a string with the name or string.empty.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetLicenseOwner() As String
            Dim strLicenseOwner As String = String.Empty
            Dim lstParameters As List(Of String) = Nothing
            Dim strMessage As String = String.Empty
            ' The success flag is ignored; only the owner out-parameter is used.
            GetApplicationLicenseInfo(strLicenseOwner, lstParameters, strMessage)
            Return strLicenseOwner
        End Function

#End Region

#Region "Internal Methods"

        Friend Shared Sub ResetCurrentDate()
            LicenseAuthorization.ResetDate()
        End Sub

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Retrieve settings stored in the Mappetizer license file. Parameters are located in a license dialog
        ''' and separated by pipes.
        ''' </summary>
        ''' <param name="strLicenseOwner">Mandatory. Single line containing the name of the license owner.</param>
        ''' <param name="lstParameters">Following lines containing optional parameters (empty or specific to version).</param>
        ''' <param name="strMessage">Error message to help admins setting up the license file.</param>
        ''' <returns>Success of license parsing attempt.</returns>
        ''' <remarks></remarks>
        <Logging.Logging> _
        Public Shared Function GetApplicationLicenseInfo(ByRef strLicenseOwner As String, ByRef lstParameters As List(Of String), ByRef strMessage As String) As Boolean
            ' All outputs are reset first so callers never see values from an earlier call.
            ' strMessage starts as the generic failure text.
            Dim strInformation As String = String.Empty
            lstParameters = New List(Of String)
            strLicenseOwner = String.Empty
            strMessage = My.Resources.Strings.LicenseHelper_LicenseFails

            ' The licence is read from the add-in folder as "SoftwareName.lic".
            Dim strDirLic As String = IO.Path.Combine( _
                ProjectFactory.AddInPath, Constants.SoftwareName & ".lic")

            TraceFunctions.TraceInformation("License file: " & strDirLic)

            If IO.File.Exists(strDirLic) Then
                Try
                    ' A throw from loading or validating becomes the returned message. Owner and
                    ' information are only used when no exception occurs.
                    LicenseAuthorization.ValidateLicense(License.Load(strDirLic), _
                                                         Constants.SoftwareName & "_10", _
                                                         "{F3B508C9-91C1-46DC-9871-A0DA0C3CA112}", _
                                                         strLicenseOwner, strInformation)

                    ' The owner is stored in the settings only after validation returned without
                    ' an exception.
                    My.Settings.LicenseAuthor = strLicenseOwner
                Catch ex As Exception
                    strMessage = ex.Message.ToString()
                    Return False
                End Try
            Else
                strMessage = My.Resources.Strings.LicenseHelper_LicenseMissing
                Return False
            End If
            ' Parameters are separated by "|". An empty information string still yields one empty
            ' entry.
            For Each param As String In strInformation.Split(CChar("|"))
                lstParameters.Add(param)
            Next
            ' A single entry gets a default maintenance date, so after a successful load index 1
            ' always exists.
            If lstParameters.Count = 1 Then lstParameters.Add("05.2012")

            ' A licence that validates but has no owner still fails, although lstParameters stays
            ' filled.
            If Not String.IsNullOrEmpty(strLicenseOwner) Then
                strMessage = String.Empty
                Return True
            Else
                strMessage = My.Resources.Strings.LicenseHelper_LicenseNullOwner
                Return False
            End If
        End Function

        ''' <summary>
        ''' Checks if an update is available by looking up information on the webserver.
        ''' </summary>
        ''' <returns>Details on the update.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsUpdateAvailable() As UpdateTypeEnum
            Dim newVersion As String = String.Empty
            ' Two elements, matching the two URL fields copied from the server response.
            Dim strUrl(1) As String

            Return IsUpdateAvailable(newVersion, strUrl)
        End Function

        ''' <summary>
        ''' Checks if an update is available by looking up information on the webserver.
        ''' </summary>
        ''' <returns>Details on the update.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsUpdateAvailable(ByRef strUrl() As String) As UpdateTypeEnum
            Dim newVersion As String = String.Empty

            Return IsUpdateAvailable(newVersion, strUrl)
        End Function

        ''' <summary>
        ''' Checks if an update is available by looking up information on the webserver.
        ''' </summary>
        ''' <param name="newVersion">Current version available from server.</param>
        ''' <param name="strUrl">Array with download information from the server.</param>
        ''' <returns>Details on the update.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsUpdateAvailable(ByRef newVersion As String, ByRef strUrl() As String) As UpdateTypeEnum

            ' Once the setting is False, no further checks are made.
            If Not My.Settings.HasNetworkAccess Then
                Return UpdateTypeEnum.NoUpdate
            End If
            Dim strt As IO.StreamReader = Nothing
            Try
                ' The flag is cleared before the availability test, so when no network is found it
                ' stays False for later calls.
                My.Settings.HasNetworkAccess = False
                If Not My.Computer.Network.IsAvailable Then
                    ' Network connection is not available.
                    Return UpdateTypeEnum.NoUpdate
                End If
                ' From here on, download or parse failures do not clear the flag; only a missing
                ' network does.
                My.Settings.HasNetworkAccess = True
                ' Check for newer version.
                Dim wbc As New Net.WebClient
                Dim strm As IO.Stream = wbc.OpenRead(Constants.DownloadAddress & "/download/versionArcGIS11.asp")
                If strm Is Nothing Then
                    ' Network connection to webserver failed.
                    Return UpdateTypeEnum.NoUpdate
                End If
                strt = New IO.StreamReader(strm)
                ' The first line is expected as "version,url1,url2". If the stream is empty,
                ' ReadLine returns Nothing and the exception leads to NoUpdate.
                Dim arrVersion() As String = strt.ReadLine().Split(CChar(","))
                If arrVersion.Count() > 1 Then
                    Try
                        ' If fewer than two URL fields arrive, or strUrl is too short, Array.Copy
                        ' throws before copying. The error is swallowed and strUrl stays as it
                        ' was.
                        Array.Copy(arrVersion, 1, strUrl, 0, 2)
                    Catch ex As Exception

                    End Try
                End If
                ' A version text that cannot be parsed throws and yields NoUpdate.
                Dim NewestVersionAsVersion As New Version(arrVersion(0))
                Dim currentVersion As New Version(My.Application.Info.Version.ToString)

                ' Set the new version to the actuall updatable version.
                newVersion = NewestVersionAsVersion.ToString

                ' The first component that is lower decides the kind of update. For example, 4.3.5
                ' against 4.4.0 gives MinorUpdate, and 4.3.5 against 5.0.0 gives MajorUpdate.
                If currentVersion < NewestVersionAsVersion Then
                    ' New version available - try to update.
                    If currentVersion.Major < NewestVersionAsVersion.Major Then
                        ' Major version update available.
                        Return UpdateTypeEnum.MajorUpdate
                    ElseIf currentVersion.Minor < NewestVersionAsVersion.Minor Then
                        ' Minor version update available.
                        Return UpdateTypeEnum.MinorUpdate
                    ElseIf currentVersion.Build < NewestVersionAsVersion.Build Then
                        ' Build version update available.
                        Return UpdateTypeEnum.BuildUpdate
                    ElseIf currentVersion.Revision < NewestVersionAsVersion.Revision Then
                        ' Revision version update available.
                        Return UpdateTypeEnum.RevisionUpdate
                    End If
                End If
                Return UpdateTypeEnum.NoUpdate
            Catch ex As Exception
                ' Any network, stream or parse error is reported as NoUpdate.
                Return UpdateTypeEnum.NoUpdate
            Finally
                ' Closing the reader also closes the underlying web stream.
                If strt IsNot Nothing Then
                    strt.Close()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Checks if ADDITIONAL modules have been activated.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub CheckForAdditionalTools(ByVal toolState As String, ByVal toolIsActivated() As Boolean)
            ' toolState is a decimal number whose binary digits are the tool flags. Text that does
            ' not parse leaves the array untouched.
            Dim tmpNumber As Int64
            ' Interpret as binary string.
            If (Int64.TryParse(toolState, tmpNumber)) Then
                Dim strBinary As String = String.Empty
                Do
                    ' The digits are built most significant first. For example, 5 becomes "101"
                    ' and 0 becomes "0".
                    strBinary = CStr(tmpNumber Mod 2) & strBinary
                    tmpNumber \= 2
                Loop While tmpNumber >= 1

                Dim j As Integer
                ' Entries beyond the number of binary digits are never written.
                Dim length As Integer = Math.Min(toolIsActivated.Length, strBinary.Length)
                j = 0
                ' When the array is at least as long as the digit string, the last digit maps to
                ' index 0. For example, "101" sets tools 0 and 2 and clears tool 1.
                For i As Integer = length - 1 To 0 Step -1
                    If strBinary.Substring(i, 1) = "1" Then
                        toolIsActivated(j) = True
                    Else
                        toolIsActivated(j) = False
                    End If
                    j += 1
                Next i
            End If
        End Sub

#End Region

#Region "Private Methods"

        Private Shared Function IsSoftwareVersionNewerThanLicense(strMaintananceDate As String) As Boolean
            ' TryParse sets the value to DateTime.MinValue on failure, so the initial Now is
            ' overwritten. If VersionDate cannot be parsed, no licence counts as older than the
            ' software.
            Dim datVersion As DateTime = DateTime.Now()
            DateTime.TryParse(Constants.VersionDate, _
                              System.Globalization.CultureInfo.InvariantCulture, _
                              Globalization.DateTimeStyles.NoCurrentDateDefault, _
                              datVersion)
            ' True when the shifted maintenance date falls before the software version date.
            If GetMaintananceAsDate(strMaintananceDate) < datVersion Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' This function converts the given maintanance date into a date.
        ''' </summary>
        ''' <param name="strMaintananceDate">The string date is in the format MMyyyy.</param>
        Private Shared Function GetMaintananceAsDate(strMaintananceDate As String) As DateTime
            ' A maintenance text that cannot be parsed yields DateTime.MinValue here, and the
            ' result then becomes 0001-02-01, which is always in the past.
            Dim datMaintanance As DateTime = DateTime.Now()
            ' Modify date variable to contain a valid date.
            DateTime.TryParse(strMaintananceDate, _
                              System.Globalization.CultureInfo.InvariantCulture, _
                              Globalization.DateTimeStyles.NoCurrentDateDefault, _
                              datMaintanance)
            ' Modified so the program works until the end of the month.
            ' Set the date to the end of the saved month.
            datMaintanance = datMaintanance.AddDays(DateTime.DaysInMonth(datMaintanance.Year, datMaintanance.Month))

            Return datMaintanance
        End Function

#End Region

    End Class
End Namespace
