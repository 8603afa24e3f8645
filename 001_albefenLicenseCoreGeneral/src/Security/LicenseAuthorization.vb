Imports System
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Reflection


Namespace Security
    ''' <summary>
    ''' Checks a signed License against the embedded public key, a stored last-seen date, the expiry
    ''' date and the product name.
    ''' </summary>
    Public Class LicenseAuthorization

        ''' <summary>
        ''' Stores the current local time in the user settings, so that a later
        ''' validation can detect a system clock that was set back
        ''' </summary>
        Public Shared Sub ResetDate()
            My.Settings.CurDate = System.DateTime.Now
            My.Settings.Save()
        End Sub

        ''' <summary>
        ''' Returns normally only when every check passes; each failure throws a SecurityException.
        ''' On success the owner and parameters are copied out of the verified terms.
        ''' </summary>
        Public Shared Sub ValidateLicense(ByVal license As License, ByVal productName As String, ByVal hardwareKey As String, ByRef licenseOwner As String, ByRef parameters As String)
            Dim strPubKey As String
            strPubKey = My.Resources.publickey
            ' Outputs are cleared first, so a caller that catches an exception never sees values
            ' from an earlier call.
            licenseOwner = String.Empty
            parameters = String.Empty
            Dim terms As LicenseTerms
            ' A bad signature throws inside GetValidTerms, so execution below this point only
            ' continues with verified terms.
            terms = LicenseAuthorization.GetValidTerms(license, strPubKey)
            ''Logic to expire using both System Date and Local User Settings

            If Not terms Is Nothing Then
                ' Reload re-reads the persisted settings, so a date saved by another run or
                ' instance is compared, not a cached copy.
                My.Settings.Reload()
                ' A stored date later than now means the clock went back. For example, a stored
                ' time of 10:00 and a current time of 09:00 give a negative CompareTo, and the
                ' check throws.
                If System.DateTime.Now.CompareTo(My.Settings.CurDate) < 0 Then
                    Throw New System.Security.SecurityException("Current date is not valid")
                End If
                ' The new time is saved only after the clock check passes, so the next validation
                ' compares against this moment.
                ResetDate()
                ' The comparison includes the time of day, and equality passes. An EndDate at
                ' midnight therefore rejects any later time on that same day.
                If System.DateTime.Now.CompareTo(terms.EndDate) <= 0 Then
                    ' Ordinal, case-sensitive comparison: "App" and "app" do not match.
                    If productName = terms.ProductName Then
                        licenseOwner = terms.UserName()
                        parameters = terms.Parameters
                        Return
                    Else
                        Throw New System.Security.SecurityException("Invalid Product Name: " & terms.ProductName)
                    End If

                End If
                ' Reached only when the current time is past EndDate.
                Throw New System.Security.SecurityException("License Terms Expired On: " & terms.EndDate.ToShortDateString())
            End If
            Throw New System.Security.SecurityException("Invalid License File!")
        End Sub


        ''' <summary>
        ''' Loads the public key from its XML form and decodes both Base64 strings; malformed Base64
        ''' throws a FormatException before verification.
        ''' </summary>
        Friend Shared Function GetValidTerms(ByVal license As License, ByVal publicKey As String) As LicenseTerms
            Dim dss As DSACryptoServiceProvider = New DSACryptoServiceProvider()
            dss.FromXmlString(publicKey)
            Dim sig() As Byte
            Dim data() As Byte
            data = Convert.FromBase64String(license.LicenseTerms)
            sig = Convert.FromBase64String(license.Signature)
            ' VerifyData hashes the decoded term bytes and checks the DSA signature against that
            ' hash. Only then is the same Base64 string deserialized.
            If dss.VerifyData(data, sig) Then
                Return LicenseTerms.FromString(license.LicenseTerms)
            End If
            Throw New System.Security.SecurityException("Signature Not Verified!")
        End Function

        ''' <summary>
        ''' BinaryFormatter requires this attribute; every field below is written, including ones
        ''' that ValidateLicense does not read.
        ''' </summary>
        <Serializable()> _
        Public Class LicenseTerms
            Private _StartDate As System.DateTime
            Public Property StartDate() As System.DateTime
                Get
                    Return Me._StartDate
                End Get
                Set(ByVal value As System.DateTime)
                    Me._StartDate = value
                End Set
            End Property

            Private _UserName As String
            Public Property UserName() As String
                Get
                    Return Me._UserName
                End Get
                Set(ByVal value As String)
                    Me._UserName = value
                End Set
            End Property

            Private _LicenseCount As Int32
            Public Property LicenseCount() As Int32
                Get
                    Return Me._LicenseCount
                End Get
                Set(ByVal value As Int32)
                    Me._LicenseCount = value
                End Set
            End Property

            Private _HardwareKey As String
            Public Property HardwareKey() As String
                Get
                    Return Me._HardwareKey
                End Get
                Set(ByVal value As String)
                    Me._HardwareKey = value
                End Set
            End Property

            Private _Parameters As String
            Public Property Parameters() As String
                Get
                    Return Me._Parameters
                End Get
                Set(ByVal value As String)
                    Me._Parameters = value
                End Set
            End Property

            Private _ProductName As String
            Public Property ProductName() As String
                Get
                    Return Me._ProductName
                End Get
                Set(ByVal value As String)
                    Me._ProductName = value
                End Set
            End Property

            Private _EndDate As System.DateTime
            Public Property EndDate() As System.DateTime
                Get
                    Return Me._EndDate
                End Get
                Set(ByVal value As System.DateTime)
                    Me._EndDate = value
                End Set
            End Property

            Public Function GetLicenseString() As String
                Dim licString As String
                Using s = New MemoryStream
                    Dim f As New BinaryFormatter
                    f.Serialize(s, Me)
                    ' GetBuffer returns the stream's whole internal array, which can run past the
                    ' written length with trailing zero bytes; the Base64 text covers all of it.
                    licString = Convert.ToBase64String(s.GetBuffer)
                End Using
                Return licString
            End Function

            ''' <summary>
            ''' Returns the same bytes that GetLicenseString encodes, so a signature made over these
            ''' bytes verifies against a License whose LicenseTerms is GetLicenseString().
            ''' </summary>
            Public Function GetLicenseData() As Byte()
                Dim licData() As Byte
                Using s = New MemoryStream
                    Dim f As New BinaryFormatter
                    f.Serialize(s, Me)
                    licData = s.GetBuffer
                End Using
                Return licData
            End Function

            Friend Shared Function FromString(ByVal licenseTerms As String) As LicenseTerms
                Dim terms As Object
                Using s = New MemoryStream(Convert.FromBase64String(licenseTerms))
                    Dim b As New BinaryFormatter
                    ' The binder redirects every type lookup to the executing assembly, so terms
                    ' written by another build of this assembly still resolve.
                    b.Binder = New AllowAllAssemblyVersionsDeserializationBinder()
                    terms = b.Deserialize(s)
                End Using
                ' Any other deserialized object is rejected here instead of failing later in a
                ' cast.
                If (TypeOf terms Is LicenseTerms) Then
                    Return CType(terms, LicenseTerms)
                Else
                    Throw New ApplicationException("Invalid Type!")
                End If
            End Function

            Public NotInheritable Class AllowAllAssemblyVersionsDeserializationBinder
                Inherits SerializationBinder
                ''' <summary>
                ''' Replaces the recorded assembly name with this assembly's full name and resolves
                ''' typeName there. Type.GetType returns Nothing when the type is not found, and
                ''' BinaryFormatter then falls back to its default binding.
                ''' </summary>
                Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
                    Dim typeToDeserialize As Type = Nothing
                    ' For each assemblyName/typeName that you want to deserialize to
                    ' a different type, set typeToDeserialize to the desired type.
                    Dim overridedAssembly As String
                    ' FullName includes the version, culture and public key token, so a lookup
                    ' always targets exactly the running build.
                    overridedAssembly = Assembly.GetExecutingAssembly.FullName
                    ' The following line of code returns the type. 
                    assemblyName = overridedAssembly
                    typeToDeserialize = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))
                    Return typeToDeserialize
                End Function
            End Class
        End Class

    End Class
End Namespace
