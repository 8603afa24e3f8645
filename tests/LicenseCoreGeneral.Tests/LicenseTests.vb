Imports System.Security
Imports System.Security.Cryptography
Imports albefen.LicenseCore.General.Security

Public Class LicenseTests

    <Fact>
    Public Sub SavedLicenseLoadsBackAndAForeignSignatureIsRefused()
        Dim terms As New LicenseAuthorization.LicenseTerms With {
            .ProductName = "Mappetizer", .UserName = "Tester", .StartDate = Date.Today, .EndDate = Date.Today.AddYears(1)}
        Dim license As New License With {.LicenseTerms = terms.GetLicenseString()}
        Using foreignKey As New DSACryptoServiceProvider()
            license.Signature = Convert.ToBase64String(foreignKey.SignData(terms.GetLicenseData()))
        End Using
        Dim fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".lic")
        Try
            license.Save(fileName)
            Dim loaded = License.Load(fileName)
            Assert.Equal(license.LicenseTerms, loaded.LicenseTerms)
            Assert.Equal(license.Signature, loaded.Signature)

            Dim owner As String = "unchanged", parameters As String = "unchanged"
            Dim refused = Assert.Throws(Of SecurityException)(
                Sub() LicenseAuthorization.ValidateLicense(loaded, "Mappetizer", String.Empty, owner, parameters))
            Assert.Equal("Signature Not Verified!", refused.Message)
            Assert.Equal(String.Empty, owner)
        Finally
            File.Delete(fileName)
        End Try
    End Sub
End Class
