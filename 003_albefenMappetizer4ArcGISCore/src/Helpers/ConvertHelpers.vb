Imports System.Drawing
Imports System.Globalization
Imports System.Xml
Imports ESRI.ArcGIS.Display

Namespace Helpers

    ''' <summary>
    ''' Conversions between numbers, texts and colours (ArcObjects, GDI+ and HTML).
    ''' </summary>
    Public NotInheritable Class ConvertHelpers
        Private Sub New()
        End Sub

        Public Shared Function ConvertToInteger(value As Double) As Integer
            Return CInt(Math.Round(value, MidpointRounding.AwayFromZero))
        End Function

        Public Shared Function ConvertToLong(value As Double) As Long
            Return CLng(Math.Round(value, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>Parses with the invariant culture ("0.5"); NaN when the text is no number.</summary>
        Public Shared Function StringToDouble(value As String) As Double
            Dim result As Double
            If Double.TryParse(value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then Return result
            Return Double.NaN
        End Function

        Public Shared Function IsNumeric(value As String) As Boolean
            Dim result As Double
            Return Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result)
        End Function

        ''' <summary>Rounds to the given decimals; a non-zero value never becomes 0 (0.001 at 2 gives 0.01).</summary>
        Public Shared Function RoundPreventZero(value As Double, precision As Integer) As Double
            Dim result As Double = Math.Round(value, precision, MidpointRounding.AwayFromZero)
            If result = 0 AndAlso value <> 0 Then result = Math.Sign(value) * Math.Pow(10, -precision)
            Return result
        End Function

        ''' <summary>ArcObjects transparency (0 = clear, 255 = opaque) as an opacity from 0 to 1.</summary>
        Public Shared Function ConvertOpacityToPercent(transparency As Double) As Double
            Return Math.Round(transparency / 255, 2)
        End Function

        ''' <summary>IColor.RGB holds red in the low byte, then green, then blue.</summary>
        Public Shared Function GetColorFromRGB(color As IColor) As Color
            Dim rgb As Integer = color.RGB
            Return Drawing.Color.FromArgb(rgb And &HFF, (rgb >> 8) And &HFF, (rgb >> 16) And &HFF)
        End Function

        Public Shared Function GetRGBStringFromColor(color As IColor) As String
            Dim c As Color = GetColorFromRGB(color)
            Return "rgb(" & c.R & "," & c.G & "," & c.B & ")"
        End Function

        ''' <summary>The colour of a marker, line or fill symbol; empty for other symbols.</summary>
        Public Shared Function GetRGBStringFromColor(symbol As ISymbol) As String
            If TypeOf symbol Is IMarkerSymbol Then Return GetRGBStringFromColor(CType(symbol, IMarkerSymbol).Color)
            If TypeOf symbol Is ILineSymbol Then Return GetRGBStringFromColor(CType(symbol, ILineSymbol).Color)
            If TypeOf symbol Is IFillSymbol Then Return GetRGBStringFromColor(CType(symbol, IFillSymbol).Color)
            Return String.Empty
        End Function

        Public Shared Function Color2HTMLText(color As Color) As String
            Return ColorTranslator.ToHtml(color)
        End Function

        ''' <summary>An HTML colour ("red", "#444", "#A0B0C0") as a colour; Color.Empty when not readable.</summary>
        Public Shared Function Text2Color(text As String) As Color
            Try
                Return ColorTranslator.FromHtml(text)
            Catch ex As Exception
                Return Color.Empty
            End Try
        End Function

        ''' <summary>The colour of the element colorName (e.g. "Background") of a colour scheme.</summary>
        Public Shared Function GetColorFromColorScheme(schemeName As String, colorName As String) As Color
            Dim node As XmlNode = GetColorSchemeNode(schemeName)
            If node IsNot Nothing Then node = node.SelectSingleNode(colorName)
            If node Is Nothing Then Return Color.Empty
            Return Text2Color(node.InnerText)
        End Function

        ''' <summary>
        ''' The ColorScheme element with the given name attribute, from the user's design file
        ''' first, then from the shipped one; Nothing when neither holds it.
        ''' </summary>
        Public Shared Function GetColorSchemeNode(name As String) As XmlNode
            Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .IgnoreWhitespace = True, .IgnoreComments = True}
            For Each forUser As Boolean In {True, False}
                Dim strPath As String = IOHelpers.DesignManagementFilePath(forUser)
                If IO.File.Exists(strPath) Then
                    Using reader As XmlReader = XmlReader.Create(strPath, settings)
                        While reader.Read()
                            If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "ColorScheme" AndAlso reader.GetAttribute("name") = name Then
                                Return New XmlDocument().ReadNode(reader)
                            End If
                        End While
                    End Using
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The text drawn in black on a white bitmap just large enough for it.</summary>
        Public Shared Function StringToBitmap(text As String) As Bitmap
            Using font As New Font("Arial", 8)
                Dim bmp As New Bitmap(Math.Max(1, StringHelpers.GetTextLength(text, font)), Math.Max(1, StringHelpers.GetTextHeight(text, font)))
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.DrawString(text, font, Brushes.Black, 0, 0)
                End Using
                Return bmp
            End Using
        End Function
    End Class
End Namespace
