Imports System.Drawing.Imaging
Imports System.Runtime.Serialization
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports System.Globalization
Imports System.Drawing
Imports System.IO
Imports System.Xml.Linq

Namespace Tools
    Public Class SiteInfoTool
        Inherits BaseTool

        ''' <summary>
        ''' Upper limit in pixels for the logo width written into the web layout. When a logo is
        ''' wider, its height is scaled by the same factor so the aspect ratio is kept.
        ''' </summary>
        Const MaxWidth As Integer = 300


#Region "Internal variables"

        ''' <summary>
        ''' Logo size in pixels, set by the LogoPath setter. SaveSiteinfoForHtml reads these values
        ''' only while LogoPath is non-empty.
        ''' </summary>
        Private _intLogoWidth As Integer = 0
        Private _intLogoHeight As Integer = 0
        Private _strLogoPath As String = String.Empty
        ''' <summary>
        ''' Backing array for Email. It starts as a single empty entry, so the getter returns an
        ''' empty string until an address list is assigned.
        ''' </summary>
        Private _strEmail As String() = String.Empty.Split(";".ToCharArray)
#End Region

        ''' <summary>
        ''' A new tool starts activated, with today's date and empty text fields. Legend text is
        ''' placed below the legend by default.
        ''' </summary>
        Sub New()
            MyBase.IsActivated = True
            SetDate()
            LegendTextPath = String.Empty
            IsTextBelowLegend = True
            Author = String.Empty
            Comment = String.Empty
            Copyright = String.Empty
        End Sub

#Region "Public properties"

        Public Property Author As String
        Public Property Comment As String
        Public Property Copyright As String

        ''' <summary>
        ''' Kept out of XML serialization. SetDate fills it in the constructor and again after
        ''' DeSerialize.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Property CurrentDate As String

        Public Property Email As String
            Get
                Return String.Join("; ", _strEmail)
            End Get
            Set(value As String)
                ' Commas are accepted as separators by turning them into semicolons before the
                ' split.
                value = value.Replace(",", ";")
                _strEmail = value.Split(";".ToCharArray)
                For x As Integer = 0 To _strEmail.Length - 1
                    ' Each entry is trimmed. Empty entries are kept: "a;;b" reads back as "a; ;
                    ' b".
                    _strEmail(x) = Trim(_strEmail(x))
                Next
            End Set
        End Property

        ''' <summary>
        ''' Only an existing file that GeneralHelpers.IsHtmlImage accepts is stored; any other value
        ''' clears the path. The save methods therefore test LogoPath for emptiness to decide
        ''' whether a logo is shown.
        ''' </summary>
        Public Property LogoPath As String
            Get
                Return _strLogoPath
            End Get
            Set(value As String)

                If IO.File.Exists(value) AndAlso GeneralHelpers.IsHtmlImage(value) Then
                    _strLogoPath = value
                    ' The image file is opened only to read its size. Using disposes the bitmap
                    ' right away, which releases the lock a Bitmap holds on its source file.
                    Using objImage As Bitmap = New Bitmap(value)
                        _intLogoWidth = objImage.Width
                        _intLogoHeight = objImage.Height
                    End Using

                    ' Maximal MaxWidth Pixel breit!
                    If _intLogoWidth > MaxWidth Then
                        ' Scales the height by MaxWidth / width. Example: a 600×200 logo gives
                        ' CInt(200*300/600) = 100, so it is written as 300×100.
                        _intLogoHeight = CInt(CDbl(_intLogoHeight * MaxWidth) / _intLogoWidth)
                        _intLogoWidth = MaxWidth
                    End If
                Else
                    _strLogoPath = String.Empty
                End If
            End Set
        End Property

        Public Property Projection As String

        Public Property LegendTextPath As String

        Public Property LegendHtmlText As String

        ''' <summary>
        ''' Decides which of the two SaveLegendMetaText calls (belowLegend True or False) actually
        ''' writes the legend text.
        ''' </summary>
        Public Property IsTextBelowLegend As Boolean

#End Region

#Region "Internals"

        Friend Function GetLegendTextURL(relative As Boolean) As String
            Dim strPath As String = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathLinks), IO.Path.GetFileName(Me.LegendTextPath).ToLower)

            Dim RetVal As String
            If relative Then
                RetVal = "./" & Path.GetFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathLinks)) & "/" & IO.Path.GetFileName(strPath)
            Else
                RetVal = strPath
            End If

            Return RetVal
        End Function


        ''' <summary>
        ''' The logo URL always uses the name "logo" plus the original extension in lower case,
        ''' inside the images export folder. Example: "Firm.PNG" in a folder named images gives
        ''' "./images/logo.png".
        ''' </summary>
        Friend Function GetLogoPathAsUrl(relative As Boolean) As String
            Dim strPath As String = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages), "logo" & IO.Path.GetExtension(Me.LogoPath).ToLower)

            Dim RetVal As String
            If relative Then
                RetVal = "./" & Path.GetFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages)) & "/" & IO.Path.GetFileName(strPath)
            Else
                RetVal = strPath
            End If

            Return RetVal
        End Function

        ''' <summary>
        ''' printPage selects the compact print layout; otherwise the full web layout is written.
        ''' </summary>
        Friend Sub Save(ByVal htmlWriter As System.IO.StreamWriter, ByVal exportProject As MVProject, printPage As Boolean)
            If printPage Then
                SaveSiteinfoForPrint(htmlWriter, exportProject)
            Else
                SaveSiteinfoForHtml(htmlWriter, exportProject)
            End If
        End Sub



        ''' <summary>
        ''' Writes something only when a legend file or inline HTML is set, and only when
        ''' belowLegend equals IsTextBelowLegend. So of two calls, one with each flag, exactly one
        ''' produces the block.
        ''' </summary>
        Friend Sub SaveLegendMetaText(ByVal htmlWriter As System.IO.StreamWriter, belowLegend As Boolean)
            If (Not String.IsNullOrEmpty(Me.LegendTextPath)) Or (Not String.IsNullOrEmpty(Me.LegendHtmlText)) Then
                If belowLegend = Me.IsTextBelowLegend Then
                    With htmlWriter

                        .WriteLine("<div style=""margin:10px 0 10px 0"">")
                        ' A linked file takes precedence over inline HTML. The file is loaded by a
                        ' dijit LinkPane from the relative URL; otherwise LegendHtmlText is
                        ' written as it stands.
                        If Not String.IsNullOrEmpty(Me.LegendTextPath) Then
                            .WriteLine("<a href=""" & GetLegendTextURL(True) & """ data-dojo-type=""dijit/layout/LinkPane""></a>")
                        Else
                            .WriteLine(Me.LegendHtmlText)
                        End If
                        .WriteLine("</div>")
                    End With

                End If
            End If

        End Sub


#End Region

#Region "Private"

        ''' <summary>
        ''' Web layout: a first paragraph with the logo at its measured size, the author, the e-mail
        ''' links and the date. Then come the comment paragraph, the credits and a fixed creation
        ''' note.
        ''' </summary>
        Private Sub SaveSiteinfoForHtml(ByVal htmlWriter As System.IO.StreamWriter, ByVal exportProject As MVProject)
            With htmlWriter
                .WriteLine("<p>")

                If Not String.IsNullOrEmpty(Me.LogoPath) Then
                    'falls das Bild als Attribut zu gross, soll es angezeigt werden; musss ins XML
                    .Write("<br>" & "<img src=""" & GetLogoPathAsUrl(True) & """" & " width=""" & _intLogoWidth.ToString & """ height=""" & _intLogoHeight.ToString & """ alt=""""><br><br>")
                End If


                If Not String.IsNullOrEmpty(Me.Author) Then
                    ' Autor
                    .Write(GetLanguageText(exportProject.Language, "Siteinformations/Author") & ": " & Me.Author)
                    .Write("<br>")
                    .WriteLine()
                End If

                ' Email is the joined getter value, so it is empty when no address is set.
                ' Splitting on ";" and trimming removes the space the getter inserted. With more
                ' than one address, a line break after the label puts every address on its own
                ' line as a mailto link.
                If Not String.IsNullOrEmpty(Me.Email) Then
                    ' E-Mail
                    Dim strMail As String() = Me.Email.Split(";".ToCharArray)
                    .Write(GetLanguageText(exportProject.Language, "Siteinformations/Email") & ": ")

                    If strMail.Length > 1 Then
                        .Write("<br>")
                    End If

                    For i = 0 To strMail.Length - 1
                        strMail(i) = strMail(i).Trim
                        .Write("<a href=""mailto:" & strMail(i) & """>" & strMail(i) & "</a>")
                        .Write("<br>")
                    Next
                    .WriteLine()
                End If

                If Not String.IsNullOrEmpty(Me.CurrentDate) Then
                    ' Erstelldatum
                    .Write(GetLanguageText(exportProject.Language, "Siteinformations/Date") & ": " & Me.CurrentDate)
                End If


                .WriteLine("</p>")

                ' The comment paragraph is skipped when Comment is empty.
                If Me.Comment.Length <> 0 Then
                    If Not String.IsNullOrEmpty(Me.Comment.Chars(0)) Then
                        .WriteLine("<p>")

                        ' Comment
                        Dim strComment As String = Me.Comment.Replace(vbCrLf, Convert.ToChar(10))

                        For Each strRow As String In strComment.Split(Convert.ToChar(10))
                            .Write(strRow)
                            .Write("<br>")
                        Next

                        .WriteLine("</p>")
                    End If
                End If

                ' Credits are placed between the comment and the creation note.
                SaveCredits(htmlWriter, exportProject)

                .WriteLine("<p>")
                .Write("Created with Mappetizer by ")
                .Write("<a href=""https://www.webmapexport.example/"" target=""_blank"">albefen</a>")

                .WriteLine("</p>")

            End With
        End Sub


        ''' <summary>
        ''' Print layout: the logo is capped by CSS at 50px height instead of using the measured
        ''' size, and the author appears in larger type without a label. Addresses are plain text
        ''' rather than links, followed by the date. There is no comment, credit block, creation
        ''' note or enclosing paragraph.
        ''' </summary>
        Private Sub SaveSiteinfoForPrint(ByVal htmlWriter As System.IO.StreamWriter, ByVal exportProject As MVProject)
            With htmlWriter

                If Not String.IsNullOrEmpty(Me.LogoPath) Then
                    'falls das Bild als Attribut zu gross, soll es angezeigt werden; musss ins XML
                    .WriteLine("<img src=""" & GetLogoPathAsUrl(True) & """" & " style=""max-height:50px"" width=""auto"" height=""auto"" alt="""">" & "<br>")
                End If


                If Not String.IsNullOrEmpty(Me.Author) Then
                    ' Autor
                    .Write("<span style=""font-size:1.2rem"">" & Me.Author & "</span>")
                    .Write("<br>")
                    .WriteLine()
                End If

                If Not String.IsNullOrEmpty(Me.Email) Then
                    ' E-Mail
                    Dim strMail As String() = Me.Email.Split(";".ToCharArray)
                    .Write(GetLanguageText(exportProject.Language, "Siteinformations/Email") & ": ")

                    If strMail.Length > 1 Then
                        .Write("<br>")
                    End If

                    For i = 0 To strMail.Length - 1
                        strMail(i) = strMail(i).Trim
                        .Write(strMail(i))
                        .Write("<br>")
                    Next
                    .WriteLine()
                End If

                If Not String.IsNullOrEmpty(Me.CurrentDate) Then
                    ' Erstelldatum
                    .Write(GetLanguageText(exportProject.Language, "Siteinformations/Date") & ": " & Me.CurrentDate)
                End If

            End With
        End Sub


        ''' <summary>
        ''' Collects credit text from the web services when they are activated, then from active and
        ''' valid background layers and ordinary layers. The HashSet drops exact duplicates, so a
        ''' credit shared by several layers is listed once.
        ''' </summary>
        Private Sub SaveCredits(ByVal htmlWriter As System.IO.StreamWriter, ByVal exportProject As MVProject)
            Dim strCredits As Generic.HashSet(Of String)
            strCredits = New Generic.HashSet(Of String)

            ' Sammle alle Copyrights von Layern und Webservices
            If Not exportProject.WebServices Is Nothing Then
                If exportProject.WebServices.IsActivated Then
                    If Not String.IsNullOrEmpty(exportProject.WebServices.Credits) Then
                        strCredits.Add(exportProject.WebServices.Credits)
                    End If
                End If
            End If

            For Each Layer As MVLayer In exportProject.BackgroundLayers
                If Layer.IsActiveAndValid Then
                    If Not String.IsNullOrEmpty(Layer.Credits) Then
                        strCredits.Add(Layer.Credits)
                    End If
                End If
            Next


            For Each Layer As MVLayer In exportProject.Layers
                If Layer.IsActiveAndValid Then
                    If Not String.IsNullOrEmpty(Layer.Credits) Then
                        strCredits.Add(Layer.Credits)
                    End If
                End If
            Next

            ' Schreibe Ergebnis ins File
            If Not strCredits.Count = 0 Then
                With htmlWriter
                    .WriteLine("<p>")
                    .Write("Copyrights:" & "<br>")
                    .Write(String.Join("<br>", strCredits.ToArray))
                    .WriteLine("</p>")
                End With
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Formats the current local time with the "d" (short date) pattern of a clone of the
        ''' current culture.
        ''' </summary>
        Private Sub SetDate()
            Dim strDateInfo As DateTimeFormatInfo = DirectCast(CultureInfo.CurrentCulture.Clone, CultureInfo).DateTimeFormat
            Dim cd As DateTime = DateTime.Now
            CurrentDate = cd.ToString("d", strDateInfo)

        End Sub

        ''' <summary>
        ''' Deserialize the site information
        ''' </summary>
        ''' <param name="rootEle"></param>
        ''' <remarks>Added in v13</remarks>
        Friend Overrides Sub DeSerialize(rootEle As XElement)
            ' The current element name is tried first, then the older "siteinfo". If neither
            ' exists, all properties keep their present values.
            Dim ele As XElement = rootEle.Element("SiteinfoTool")

            If ele Is Nothing Then
                ele = rootEle.Element("siteinfo")
            End If

            If ele IsNot Nothing Then

                Helpers.IOHelpers.DoDeSerialize(Me, ele)

                ' Refreshes the date after loading, since CurrentDate is not read from the XML.
                SetDate()

            End If
        End Sub


        ''' <summary>
        ''' Writes the serializable properties inside a SiteinfoTool element, the name DeSerialize
        ''' looks for first, and then flushes the writer.
        ''' </summary>
        Friend Overrides Sub Serialize(xmlWriter As XmlWriter)

            xmlWriter.WriteStartElement("SiteinfoTool")

            With xmlWriter


                Helpers.IOHelpers.DoSerialize(Me, xmlWriter)

                .WriteEndElement()
                xmlWriter.Flush()
            End With

        End Sub

    End Class

End Namespace
