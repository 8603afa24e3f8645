Imports System.IO
Imports albefen.LicenseCore.General.IO

Namespace Security
    ''' <summary>
    ''' Carries the Base64 license terms and their Base64 signature; it is stored as XML through its
    ''' public properties, so the parameterless constructor must stay.
    ''' </summary>
    Public Class License

        Public Sub New()
            ' Both strings start empty, not Nothing, so a freshly created License serializes
            ' without null members.
            _strLicTerms = String.Empty
            _strSignature = String.Empty
        End Sub

        Private _strLicTerms As String
        ''' <summary>
        ''' Contains the string representation of LicenseTerms
        ''' </summary>
        Public Property LicenseTerms() As String
            Get
                Return Me._strLicTerms
            End Get
            Set(ByVal value As String)
                Me._strLicTerms = value
            End Set
        End Property

        Private _strSignature As String
        ''' <summary>
        ''' Contains the DSA Signture to validate the LIcense Terms against the corresponding Public Key
        ''' </summary>
        Public Property Signature() As String
            Get
                Return Me._strSignature
            End Get
            Set(ByVal value As String)
                Me._strSignature = value
            End Set
        End Property

        Public Sub Save(ByVal fileName As String)
            ' Any existing file is removed first, so the written file holds only this license's
            ' XML.
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If
            Serializer.Save(Me, fileName)
        End Sub

        Public Sub Save(ByVal stream As Stream)
            ' Writes at the stream's current position and leaves the stream open for the caller.
            Serializer.Save(Me, stream)
        End Sub

        Public Shared Function Load(ByVal fileName As String) As License
            ' Serializer opens this file with FileMode.Open, so a missing path throws instead of
            ' returning Nothing.
            Dim fInfo As FileInfo = New FileInfo(fileName)
            Return Serializer.Load(Of License)(fInfo)
        End Function

        Public Shared Function Load(ByVal data As Stream) As License
            ' Reads from the stream's current position; an XML error surfaces as an exception from
            ' the serializer.
            Return Serializer.Load(Of License)(data)
        End Function
    End Class
End Namespace
