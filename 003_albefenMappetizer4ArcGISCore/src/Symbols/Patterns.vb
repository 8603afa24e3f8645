Namespace Symbols
    ''' <summary>
    ''' An SVG pattern tile for hatch fills and picture fills or lines. Sizes are in points at
    ''' ratio 1; GetSVGCode scales them by the ratio given.
    ''' </summary>
    Friend Class Patterns
        Private _dblWidth As Double
        Private _dblHeight As Double

        Friend Sub New()
            XScale = 1
            YScale = 1
        End Sub

        ''' <summary>
        ''' Line width of the hatch lines.
        ''' </summary>
        Friend Property Offset As Double
        Friend Property Rotation As Double
        Friend Property XScale As Double
        Friend Property YScale As Double
        Friend Property XSeparation As Double
        Friend Property YSeparation As Double
        Friend Property ImageUri As String

        Friend ReadOnly Property Width As Double
            Get
                Return _dblWidth
            End Get
        End Property

        Friend ReadOnly Property Height As Double
            Get
                Return _dblHeight
            End Get
        End Property

        ''' <summary>
        ''' A picture width is multiplied by XScale and widened by XSeparation; a scaled value,
        ''' such as a hatch separation, is taken as it is.
        ''' </summary>
        Friend Sub SetWidth(ByVal value As Double, Optional ByVal isScaled As Boolean = False)
            _dblWidth = If(isScaled, value, value * XScale + XSeparation)
        End Sub

        Friend Sub SetHeight(ByVal value As Double, Optional ByVal isScaled As Boolean = False)
            _dblHeight = If(isScaled, value, value * YScale + YSeparation)
        End Sub

        ''' <summary>
        ''' The pattern element with a background in fillColor (left out for "none" or an empty
        ''' colour) and the picture when ImageUri is set. Hatch lines are added by the caller.
        ''' </summary>
        Friend Function GetSVGCode(ByVal ID As String, ByVal ratio As Double, ByVal fillColor As String, ByVal fillOpacity As Double) As XElement
            Dim strWidth As String = (Width * ratio).ToXmlString
            Dim strHeight As String = (Height * ratio).ToXmlString
            Dim objPattern As XElement = <pattern id=<%= ID %> patternUnits="userSpaceOnUse" x="0" y="0" width=<%= strWidth %> height=<%= strHeight %>
                                             xmlns="http://www.w3.org/2000/svg"/>
            If Rotation <> 0 Then objPattern.Add(New XAttribute("patternTransform", "rotate(" & (-Rotation).ToXmlString & ")"))
            If Not String.IsNullOrEmpty(fillColor) AndAlso fillColor <> "none" Then
                objPattern.Add(<rect x="0" y="0" width=<%= strWidth %> height=<%= strHeight %> fill=<%= fillColor %> fill-opacity=<%= fillOpacity.ToXmlString %>
                                   xmlns="http://www.w3.org/2000/svg"/>)
            End If
            If Not String.IsNullOrEmpty(ImageUri) Then
                objPattern.Add(<image x="0" y="0" width=<%= ((Width - XSeparation) * ratio).ToXmlString %> height=<%= ((Height - YSeparation) * ratio).ToXmlString %>
                                   xlink:href=<%= ImageUri %> preserveAspectRatio="none"
                                   xmlns:xlink="http://www.w3.org/1999/xlink" xmlns="http://www.w3.org/2000/svg"/>)
            End If
            Return objPattern
        End Function
    End Class
End Namespace
