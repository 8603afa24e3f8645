Imports System.IO

Namespace Templates
    ''' <summary>
    ''' Where the web page loads Dojo and Font Awesome from. CDNServer uses the Google CDN,
    ''' CopyDojo the copies in dojoroot and font-awesome beside index.html, ReferenceDojo the Dojo
    ''' release folder in DojoSourcePath as it stands. Only DojoUsage and DojoTheme are saved.
    ''' </summary>
    Public Class TemplateDojo
        Private Const CdnBase As String = "https://ajax.googleapis.com/ajax/libs/dojo/"
        Private Const FontAwesomeCdn As String = "https://use.fontawesome.com/releases/v5.15.4"
        Private _objDojoVersion As New Version(1, 13, 0)
        Private _strDojoSourceDirectory As String = String.Empty

        Public Sub New()
            DojoUsage = DojoTypeEnum.CopyDojo
            DojoTheme = DojoThemeEnum.Claro
        End Sub

        Public Property DojoUsage As DojoTypeEnum
        Public Property DojoTheme As DojoThemeEnum

        ''' <summary>
        ''' The folder dojo-release-&lt;version&gt; (holding dojo, dijit and dojox) inside the folder
        ''' given to SetDojoSourcePathDirectory; empty while none was given.
        ''' </summary>
        Public ReadOnly Property DojoSourcePath As String
            Get
                If String.IsNullOrEmpty(_strDojoSourceDirectory) Then Return String.Empty
                Return Path.Combine(_strDojoSourceDirectory, "dojo-release-" & _objDojoVersion.ToString)
            End Get
        End Property

        ''' <summary>
        ''' Base path of Dojo in the page, without a trailing slash, for example "dojoroot".
        ''' </summary>
        Friend ReadOnly Property DojoPathForExport As String
            Get
                Select Case DojoUsage
                    Case DojoTypeEnum.CopyDojo
                        Return "dojoroot"
                    Case DojoTypeEnum.ReferenceDojo
                        Return DojoSourcePath.Replace("\", "/")
                    Case Else
                        Return CdnBase & _objDojoVersion.ToString
                End Select
            End Get
        End Property

        Friend ReadOnly Property DojoCorePath As String
            Get
                Return DojoPathForExport & "/dojo/dojo.js"
            End Get
        End Property

        Friend ReadOnly Property DojoThemePath As String
            Get
                Dim strTheme As String = DojoTheme.ToString.ToLower
                Return String.Format("{0}/dijit/themes/{1}/{1}.css", DojoPathForExport, strTheme)
            End Get
        End Property

        Friend ReadOnly Property RobotoPathForExport As String
            Get
                Return "https://fonts.googleapis.com/css?family=Roboto"
            End Get
        End Property

        ''' <summary>
        ''' Complete link lines for Font Awesome 5 and its shims for the version 4 class names.
        ''' </summary>
        Friend ReadOnly Property FontAwesomePathForExport As String
            Get
                Dim strBase As String = FontAwesomeCdn
                If DojoUsage = DojoTypeEnum.CopyDojo Then strBase = "font-awesome"
                Return String.Format("<link rel=""stylesheet"" href=""{0}/css/all.css"">{1}<link rel=""stylesheet"" href=""{0}/css/v4-shims.css"">", strBase, vbCrLf)
            End Get
        End Property

        Public Sub SetDojoSourcePathDirectory(ByVal directory As String)
            _strDojoSourceDirectory = If(directory, String.Empty)
        End Sub

        Public Function GetDojoVersion() As Version
            Return _objDojoVersion
        End Function

        ''' <summary>
        ''' Text that Version cannot parse, such as "latest", keeps the current version.
        ''' </summary>
        Public Sub SetDojoVersion(ByVal strVersion As String)
            Dim objVersion As Version = Nothing
            If Version.TryParse(strVersion, objVersion) Then _objDojoVersion = objVersion
        End Sub

        Friend Sub DeSerialize(rootEle As XElement)
            Helpers.IOHelpers.DoDeSerialize(Me, rootEle.Element("DojoTemplate"))
        End Sub

        Friend Sub Serialize(xmlWriter As System.Xml.XmlWriter)
            xmlWriter.WriteStartElement("DojoTemplate")
            Helpers.IOHelpers.DoSerialize(Me, xmlWriter)
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub
    End Class
End Namespace
