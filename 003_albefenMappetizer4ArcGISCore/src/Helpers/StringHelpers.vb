Imports System.Xml
Imports System.Drawing
Imports System.Windows.Forms

Namespace Helpers


    ''' <summary>
    ''' String either manipulates Strings or do converts.
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class StringHelpers

#Region "Constructors"

        ''' <remarks>
        ''' It is important to have a private constructor to disable the standard constructor.
        ''' </remarks>
        Private Sub New()
        End Sub

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Replaces large blanks with a single blank.
        ''' </summary>
        ''' <param name="value">Text contains large blanks.</param>
        ''' <returns>Text contains only single blanks.</returns>
        ''' <remarks></remarks>
        Public Shared Function RemoveDoubleBlanks(value As String) As String
            ' Each pass halves runs of spaces, so the loop repeats until none are left. For
            ' example, four spaces become two and then one. Only the space character is handled,
            ' not tabs.
            Do
                value = value.Replace("  ", " ")
            Loop While value.Contains("  ")
            Return value
        End Function

        ''' <summary>
        ''' Retrieve a string in the format: YEAR-MONTH-DAY.
        ''' </summary>
        ''' <param name="value">May be either of type string or date.</param>
        ''' <returns>String conatins a formatted date.</returns>
        ''' <remarks></remarks>
        Public Shared Function DateToString(ByVal value As Object) As String
            Dim tmpDateTime As New DateTime
            ' Parsing uses the current culture. On failure TryParse sets DateTime.MinValue, which
            ' equals Nothing below, so unparseable input returns an empty string. A null value
            ' throws.
            DateTime.TryParse(value.ToString, tmpDateTime)
            Dim strDateTime As String = String.Empty
            If tmpDateTime = Nothing Then
                Return strDateTime
            Else
                strDateTime = tmpDateTime.ToString("yyyy-MM-dd", _
                                                   System.Globalization.CultureInfo.InvariantCulture)
                Return strDateTime
            End If
        End Function

        ''' <summary>
        ''' Prepares the query string for later usage in access or sql database.
        ''' </summary>
        ''' <param name="queryString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CheckQuerySonderzeichen(ByVal queryString As String) As String
            queryString = queryString.Trim()
            ' Only the two-character "<>" sequence is removed; a single "<" or ">" stays.
            ' CheckForInvalidCharacters removes both characters.
            queryString = queryString.Replace("<>", String.Empty)
            Return queryString
        End Function


        ''' <summary>
        ''' Remove all invalid characters.
        ''' </summary>
        ''' <param name="queryString">Unchecked string.</param>
        ''' <returns>Checked string.</returns>
        ''' <remarks></remarks>
        Public Shared Function CheckForInvalidCharacters(queryString As String) As String
            queryString = queryString.Trim()
            queryString = queryString.Replace("<", String.Empty)
            queryString = queryString.Replace(">", String.Empty)
            Return queryString
        End Function


        ''' <summary>
        ''' Gives the graphType as text. This method is used for displaying card texts. Change or use it carefully.
        ''' </summary>
        ''' <param name="datagraphType">Type is enum DatagraphTypeEnum.</param>
        ''' <returns>Text containing the graph description.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetGraphTypeAsText(datagraphType As DatagraphTypeEnum) As String
            ' These fixed English tokens do not depend on the UI language. Unlisted enum values
            ' return an empty string.
            Select Case datagraphType
                Case DatagraphTypeEnum.AreaGraph
                    Return "Areas"
                Case DatagraphTypeEnum.BarColumnGraph
                    Return "Columns"
                Case DatagraphTypeEnum.BarRowGraph
                    Return "Bars"
                Case DatagraphTypeEnum.LineGraph
                    Return "Lines"
                Case DatagraphTypeEnum.PieGraph
                    Return "Pie"
                Case DatagraphTypeEnum.ScatterPlotMatrix
                    Return "Scatter"
                Case DatagraphTypeEnum.MarkerOnlyGraph
                    Return "MarkersOnly"
                Case DatagraphTypeEnum.MarkerGraph
                    Return "Markers"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Retrieves the text information of the specified language from the languagefile.
        ''' </summary>
        ''' <param name="languageIndex"></param>
        ''' <param name="inputText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLanguageText(languageIndex As String, inputText As String) As String
            Dim sourcepath As String = IOHelpers.LanguageFilePath
            Dim xmlDoc As New XmlDocument
            ' Without a resolver, external DTDs and entities in the language file are not fetched.
            xmlDoc.XmlResolver = Nothing
            ' The file is loaded again on every call.
            xmlDoc.Load(sourcepath)
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode("Language")
            If xmlNode Is Nothing Then
                Return String.Empty
            End If
            ' inputText is evaluated as an XPath expression relative to the Language element.
            Dim xmlNodeSearchResultList As XmlNodeList = xmlNode.SelectNodes(inputText)

            If xmlNodeSearchResultList Is Nothing OrElse xmlNodeSearchResultList.Count = 0 Then
                Return String.Empty
            End If

            For Each xml_node As XmlNode In xmlNodeSearchResultList
                ' Every matched node needs a lang attribute. The attribute is lowercased but
                ' languageIndex is not, so callers must pass lowercase codes.
                If xml_node.Attributes.GetNamedItem("lang").InnerText.ToLower = languageIndex Then
                    Return xml_node.InnerText
                End If
            Next xml_node

            ' if language not available, then default to English
            For Each xml_node As XmlNode In xmlNodeSearchResultList
                If xml_node.Attributes.GetNamedItem("lang").InnerText.ToLower = "en" Then
                    Return xml_node.InnerText
                End If
            Next xml_node

            Return String.Empty
        End Function

        ''' <summary>
        ''' Converts the type enum in the text for displaying or database.
        ''' </summary>
        ''' <param name="intLayerType">Type from enum LayerTypeEnum.</param>
        Public Shared Function GetLayerTypeAsText(intLayerType As LayerTypeEnum) As String
            Select Case intLayerType
                Case LayerTypeEnum.LayerTypeFeature
                    Return "FeatureLayer"
                Case LayerTypeEnum.LayerTypeGroup
                    Return "GroupLayer"
                Case LayerTypeEnum.LayerTypeRaster
                    Return "RasterLayer"
                Case LayerTypeEnum.LayerTypeRasterCatalog
                    ' Raster catalogs are written as "GroupLayer" too, so the text cannot be
                    ' mapped back to a single enum value.
                    Return "GroupLayer"
                Case LayerTypeEnum.LayerTypeWMS
                    Return "WMSLayer"
                Case LayerTypeEnum.LayerTypeWMTS
                    Return "WMTSLayer"

                Case Else
                    Return String.Empty
            End Select
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gives the referenced version.
        ''' </summary>
        ''' <returns>Returns a String with a dotted version number.</returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CurrentSoftwareVersionShort As String
            Get
                Dim vBuilder As New System.Text.StringBuilder()
                vBuilder.Append(My.Application.Info.Version.Major & ".")
                vBuilder.Append(My.Application.Info.Version.Minor & ".")
                vBuilder.Append(My.Application.Info.Version.Build)

                Return vBuilder.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Converts the given list of string into a stringbuilder.
        ''' </summary>
        ''' <param name="fromList">List contains string.</param>
        ''' <returns>A stringbuilder with a line for each entry in the list.</returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertListToString(ByVal fromList As List(Of String)) As System.Text.StringBuilder
            Dim currentList As New System.Text.StringBuilder
            ' The result always starts with an empty line. For example, {"a","b"} gives a blank
            ' line, then "a", then "b", each followed by a line break.
            currentList.AppendLine(String.Empty)

            For Each word As String In fromList
                currentList.AppendLine(word)
            Next

            Return currentList
        End Function

#End Region

#Region "Shared Methods | Measure"

        Public Shared Function GetTextLength(text As String, usedFont As stdole.IFontDisp) As Integer
            ' Only name and size are taken over. Style such as bold or italic is lost, so measured
            ' widths can be smaller than the rendered text.
            Using newFont As New System.Drawing.Font(usedFont.Name, Convert.ToSingle(usedFont.Size))
                Return GetTextLength(text, newFont)
            End Using
        End Function

        ' Measured with GDI+ (TextRenderer needs a display under Mono).
        Private Shared ReadOnly _objMeasure As Graphics = Graphics.FromImage(New Bitmap(1, 1))

        Public Shared Function GetTextLength(text As String, usedFont As Font) As Integer
            Return Size.Ceiling(_objMeasure.MeasureString(text, usedFont)).Width
        End Function

        Public Shared Function GetTextHeight(text As String, fontFamily As String, fontSize As Double) As Integer
            ' The size is at least 1 and rounded to whole points with banker's rounding. For
            ' example, 0.4 gives 1, 10.5 gives 10 and 11.5 gives 12.
            Using newFont As New System.Drawing.Font(fontFamily, CInt(Math.Max(fontSize, 1)))
                Return GetTextHeight(text, newFont)
            End Using
        End Function

        Public Shared Function GetTextHeight(text As String, usedFont As stdole.IFontDisp) As Integer
            Using newFont As New System.Drawing.Font(usedFont.Name, Convert.ToSingle(usedFont.Size))
                Return GetTextHeight(text, newFont)
            End Using
        End Function

        Public Shared Function GetTextHeight(text As String, usedFont As Font) As Integer
            Return Size.Ceiling(_objMeasure.MeasureString(text, usedFont)).Height
        End Function

        Public Shared Function NumberTrim(inNumber As String) As String
            ' Text without "." or "," is returned unchanged, so "100" keeps its zeros.
            If inNumber.Contains(".") = False And inNumber.Contains(",") = False Then
                Return inNumber
            End If
            ' Trailing zeros are stripped, then one trailing separator. For example, "12.500"
            ' gives "12.5" and "3.000" gives "3". A comma counts as a decimal separator, so
            ' "1,000" becomes "1".
            While inNumber.Last() = "0"
                inNumber = inNumber.Substring(0, inNumber.Length - 1)
            End While
            If inNumber.Last() = "." Or inNumber.Last() = "," Then
                inNumber = inNumber.Substring(0, inNumber.Length - 1)
            End If

            Return inNumber
        End Function
        Private Shared Function GetStringPixelWidth(text As String, usedFont As System.Drawing.Font) As Integer
            Dim graphicsOffScreen As Graphics = Nothing
            ' The 1 by 1 bitmap only supplies a graphics context for measuring.
            Dim bitmap As New Bitmap(1, 1)
            graphicsOffScreen = Graphics.FromImage(bitmap)
            Dim stringFormat As New System.Drawing.StringFormat()

            ' Measuring happens inside a 1000 by 1000 layout box, so longer text is measured as
            ' wrapped within it.
            Dim rectfOriginalSize As New System.Drawing.RectangleF(0, 0, 1000, 1000)
            Dim arrayStringCharacter As CharacterRange() = {New CharacterRange(0, text.Length)}
            Dim arrayStringRegions As Region() = New Region(1) {}
            stringFormat.SetMeasurableCharacterRanges(arrayStringCharacter)

            Dim boundsMeasured As System.Drawing.RectangleF = graphicsOffScreen.MeasureCharacterRanges(text, usedFont, rectfOriginalSize, stringFormat)(0).GetBounds(graphicsOffScreen)
            Return CInt(boundsMeasured.Right + 1)
        End Function

#End Region

    End Class
End Namespace
