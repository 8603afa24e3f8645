Imports System.Globalization
Imports albefen.Mappetizer4ArcGIS.Core.Management

''' <summary>
''' Helpers for exporting XML, formatting numbers and cleaning text for the map export files.
''' </summary>
Friend Module MVRuntimeExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function CleanUpNS(el As XElement) As XElement
        Return CleanUpNS(el, False)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CleanUpNS(el As XElement, all As Boolean) As XElement
        If el Is Nothing Then Return el

        Dim nsMapp As String = "http://www.mapservice.example"
        Dim attr, [next] As XAttribute

        attr = el.LastAttribute
        Do While (attr IsNot Nothing)
            ' Taken before Remove because a detached attribute has no parent, so its
            ' PreviousAttribute would end the loop early.
            [next] = attr.PreviousAttribute
            If attr.IsNamespaceDeclaration AndAlso el.Name.Namespace.NamespaceName = attr.Value Then
                attr.Remove()
                If all Then
                    ' continue through the rest of the namespaces...
                    attr = [next]
                    Continue Do
                Else
                    'just remove this namespace...
                    Return el
                End If
            ElseIf all AndAlso attr.IsNamespaceDeclaration AndAlso nsMapp = attr.Value Then
                attr.Remove()
            End If
            attr = [next]
        Loop
        Return el
    End Function


    ''' Removes xmlns declaration from root element and sets the
    ''' default namespace. 
    <Runtime.CompilerServices.Extension()>
    Public Function CleanUpNSForce(el As XElement) As XElement
        CleanUpNS(el)
        ' Assigning a bare local name puts the element in no namespace. Child elements keep their
        ' own names.
        el.Name = el.Name.LocalName
        Return el
    End Function

#Region "XML Strings"

    ''' <summary>
    ''' Converts a double value to a string using transformation rules with default rounding. This is equivalent to lib.toXmlString(dbl, true).
    ''' </summary>
    ''' <param name="dbl">double number to be converted</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXmlString(dbl As Double) As String
        Return ToXmlString(dbl, True)
    End Function

    ''' <summary>
    ''' Converts a double value to a string using transformation rules with option for rounding. 
    ''' </summary>
    ''' <param name="dbl">double number to be converted</param>
    ''' <param name="useRounding">Boolean to control rounding (Option to consider num as rounded or calculate rounding here)</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXmlString(dbl As Double, useRounding As Boolean) As String
        Dim prec As Integer = ProjectFactory.GetProject().Precision
        Dim fs As String = "0." + New String("#"c, prec)
        ' A value that rounds to zero at the project precision falls back to 15 decimals, so small
        ' non-zero numbers do not print as 0. Example at precision 2: 0.125 gives "0.13", 0.004
        ' gives "0.004".
        If useRounding Then
            Dim s_alt As Double = Math.Round(dbl, prec, MidpointRounding.AwayFromZero)
            If s_alt <> 0 Then
                Return s_alt.ToXmlString(fs)
            End If
        End If
        fs = "0." + New String("#"c, 15)

        Return dbl.ToXmlString(fs)
    End Function

    ''' <summary>
    ''' Converts a double value to a string using a format string using en-US as default format provider. 
    ''' </summary>
    ''' <param name="dbl">double number to be converted</param>
    ''' <param name="formatString">Format string</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXmlString(dbl As Double, formatString As String) As String
        ' False ignores user overrides of the regional settings, so the decimal separator is
        ' always a point.
        Dim en_us As New CultureInfo("en-US", False)
        Return dbl.ToString(formatString, en_us)
    End Function
#End Region

#Region "HELPERS"
    <Runtime.CompilerServices.Extension()>
    Public Function RemoveInvalidXmlChars(inString As String) As String
        ' Keeps only characters XML 1.0 allows: tab, LF, CR, U+0020 to U+D7FF and U+E000 to
        ' U+FFFD. Surrogate halves are dropped too, so characters outside the Basic Multilingual
        ' Plane disappear.
        Return New String(inString.Where(Function(value As Char)
                                             Return (value = ChrW(9) OrElse value = ChrW(10) OrElse value = ChrW(13) OrElse (value >= ChrW(32) AndAlso value <= ChrW(55295)) OrElse (value >= ChrW(57344) AndAlso value <= ChrW(65533)))
                                         End Function).ToArray())
    End Function
#End Region

End Module
