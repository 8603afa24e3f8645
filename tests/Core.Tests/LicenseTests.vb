Imports System.Security.Cryptography
Imports albefen.LicenseCore.General.Security
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management

''' <summary>
''' Checks licence refusal and the parsing of licence parameters through LicenseHelper.
''' </summary>
Public Class LicenseTests

    <Fact>
    Public Sub ALicenceSignedWithAnotherKeyIsRefusedAndTheDemoStays()
        ' Terms that would pass every other check: right product, an owner, not expired.
        Dim terms As New LicenseAuthorization.LicenseTerms With {
            .ProductName = "Mappetizer4ArcGIS_10", .UserName = "Tester", .Parameters = "3|12.2099",
            .StartDate = Date.Today, .EndDate = Date.Today.AddYears(1)}
        Dim license As New License With {.LicenseTerms = terms.GetLicenseString()}
        Using foreignKey As New DSACryptoServiceProvider()
            ' Signed with a newly made DSA key instead of the product's, so only the signature
            ' check fails.
            license.Signature = Convert.ToBase64String(foreignKey.SignData(terms.GetLicenseData()))
        End Using
        Dim fileName = Path.GetTempFileName()
        license.Save(fileName)

        Dim message As String = Nothing
        ' Refused: InstallLicense returns False, reports the failed signature and copies no
        ' licence file into the add-in folder.
        Assert.False(LicenseHelper.InstallLicense(fileName, message))
        Assert.Equal("The licence is not valid. (Signature Not Verified!)", message)
        Assert.False(File.Exists(Path.Combine(ProjectFactory.AddInPath, "Mappetizer4ArcGIS.lic")))
        ' With no licence installed the program stays a demo for either argument.
        Assert.True(LicenseHelper.IsDemoVersion(False))
        Assert.True(LicenseHelper.IsDemoVersion(True))
        ' With no licence installed the licence date reads 0 and both flags are true.
        Assert.Equal("Software date: 05.2012 license date: 0 out of maintanance: true license is older then software: true",
                     LicenseHelper.GetLicenseInformations())
        File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub LicenceParametersGiveToolsAndMaintenance()
        ' Parameter 0: binary digits of a decimal number, the last digit for tool 0.
        Dim tools = {False, True, False}
        ' Worked example: "5" is binary 101; the last digit sets tool 0, so tools 0 and 2 turn on
        ' and tool 1 turns off although it was True.
        LicenseHelper.CheckForAdditionalTools("5", tools)
        Assert.Equal({True, False, True}, tools)
        ' "x" is no number, so the array is left as it was.
        LicenseHelper.CheckForAdditionalTools("x", tools)
        Assert.Equal({True, False, True}, tools)
        ' Parameter 1: the maintenance month, in force to its end.
        Assert.True(LicenseHelper.IsOutOfMaintanance("05.2012"))
        ' The current month is still within maintenance.
        Assert.False(LicenseHelper.IsOutOfMaintanance(Date.Today.ToString("MM.yyyy", Globalization.CultureInfo.InvariantCulture)))
    End Sub
End Class
