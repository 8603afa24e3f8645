' Builds an SVG linearGradient or radialGradient element from an ArcGIS colour ramp, using
' gradient settings the caller places in the properties first. GetSVGCode picks the element by
' GradientType: linear gradients take direction percentages from GetGradientValues and stops from
' the GetColorRamp pair, while every other style gets radial stops from GetRadialRamp. The two
' GetColorRamp overloads share the step-size field, so the outer overload must set it before the
' inner one builds offsets. All stop offsets are percentages rounded to two places with midpoints
' rounded away from zero.
Imports ESRI.ArcGIS.Display
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Symbols
    Friend Class Gradients

        ''' <summary>
        ''' Width in percent of one ramp segment; the initial 100 is replaced by GetColorRamp each
        ''' time before any linear stops are built.
        ''' </summary>
        Private _dblGradientStepSize As Double = 100.0#
        ''' <summary>
        ''' Fraction of the gradient the colours span, multiplied by 100 to get percent, so 1
        ''' spreads a single ramp over 0% to 100%.
        ''' </summary>
        Private _GradientPercentage As Double
        ''' <summary>
        ''' Angle in degrees; GetGradientValues may store a normalised value back into it.
        ''' </summary>
        Private _GradientAngle As Double
        Private _ColorRamp As IColorRamp
        Private _GradientType As esriGradientFillStyle


        Friend Property GradientPercentage() As Double
            Get
                Return _GradientPercentage
            End Get
            Set(ByVal value As Double)
                _GradientPercentage = value
            End Set
        End Property

        Friend Property GradientAngle() As Double
            Get
                Return _GradientAngle
            End Get
            Set(ByVal value As Double)
                _GradientAngle = value
            End Set
        End Property

        Friend Property ColorRamp() As IColorRamp
            Get
                Return _ColorRamp
            End Get
            Set(ByVal value As IColorRamp)
                _ColorRamp = value
            End Set
        End Property

        Friend Property GradientType() As esriGradientFillStyle
            Get
                Return _GradientType
            End Get
            Set(ByVal value As esriGradientFillStyle)
                _GradientType = value
            End Set
        End Property


        ''' <summary>
        ''' onlyFirstLast affects linear gradients only, since the radial branch ignores it. ID
        ''' becomes the element's id attribute for referencing.
        ''' </summary>
        Friend Function GetSVGCode(ByVal ID As String, ByVal onlyFirstLast As Boolean) As XElement

            Dim xeRamp As XElement = Nothing

            If GradientType = esriGradientFillStyle.esriGFSLinear Then

                'Bestimme x1 umd y1, x2 und y2
                Dim intX1 As Integer = 0
                Dim intY1 As Integer = 0
                Dim intX2 As Integer = 0
                Dim intY2 As Integer = 0


                GetGradientValues(intX1, intY1, intX2, intY2)

                Dim strX1 As String = intX1.ToString & "%"
                Dim strY1 As String = intY1.ToString & "%"
                Dim strX2 As String = intX2.ToString & "%"
                Dim strY2 As String = intY2.ToString & "%"

                xeRamp = <linearGradient id=<%= ID %> x1=<%= strX1 %> y1=<%= strY1 %> x2=<%= strX2 %> y2=<%= strY2 %>
                             xmlns="http://www.w3.org/2000/svg">
                             <%= From objXElement In GetColorRamp(onlyFirstLast) Select objXElement %>
                         </linearGradient>

            Else

                xeRamp = <radialGradient id=<%= ID %>
                             xmlns="http://www.w3.org/2000/svg">
                             <%= From objXElement In GetRadialRamp() Select objXElement %>
                         </radialGradient>

            End If

            Return xeRamp.CleanUpNS

        End Function

        ''' <summary>
        ''' A multi-part ramp overrides the percentage: the step becomes 100 divided by the part
        ''' count, so three parts give steps of 33.33 and part i starts at 33.33 times i. Each part
        ''' is then expanded in order and its stops appended. Any other ramp is expanded once as
        ''' step 0.
        ''' </summary>
        Private Function GetColorRamp(ByVal blnOnlyFirstLast As Boolean) As List(Of XElement)

            _dblGradientStepSize = 100.0# * Me.GradientPercentage


            If TypeOf ColorRamp Is IMultiPartColorRamp Then

                Dim lstRamps As New List(Of XElement)
                Dim objMultiPartColorRamp As IMultiPartColorRamp = ColorRamp

                _dblGradientStepSize = 100.0# / objMultiPartColorRamp.NumberOfRamps

                For i As Integer = 0 To objMultiPartColorRamp.NumberOfRamps - 1
                    lstRamps.AddRange(GetColorRamp(objMultiPartColorRamp.Ramp(i), blnOnlyFirstLast, i))
                Next

                Return lstRamps

            Else

                Return GetColorRamp(ColorRamp, blnOnlyFirstLast, 0)

            End If

        End Function

        ''' <summary>
        ''' intStep shifts this ramp by whole step widths, placing its stops between step times
        ''' intStep and step times (intStep + 1).
        ''' </summary>
        Private Function GetColorRamp(ByVal objColorRamp As IColorRamp, ByVal blnOnlyFirstLast As Boolean, ByVal intStep As Integer) As List(Of XElement)

            Dim lstRamp As New List(Of XElement)

            ' Algorithmic ramps give just their From and To colours as two stops, whatever
            ' blnOnlyFirstLast says. The end offset is capped at 100, e.g. step 33.33 at intStep 2
            ' gives 66.67% and 100%.
            If TypeOf objColorRamp Is IAlgorithmicColorRamp Then
                Dim strOffset As String = Math.Round(_dblGradientStepSize * intStep, 2, MidpointRounding.AwayFromZero).ToXmlString & "%"
                Dim strOffset1 As String = Math.Round(Math.Min(_dblGradientStepSize * (intStep + 1), 100), 2, MidpointRounding.AwayFromZero).ToXmlString & "%"
                Dim objAlgorithmicColorRamp As IAlgorithmicColorRamp = objColorRamp

                Dim strStyle As String = "stop-color:" & ConvertHelpers.GetRGBStringFromColor(objAlgorithmicColorRamp.FromColor)

                lstRamp.Add(<stop offset=<%= strOffset %> style=<%= strStyle %>
                            xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)

                strStyle = "stop-color:" & ConvertHelpers.GetRGBStringFromColor(objAlgorithmicColorRamp.ToColor)

                lstRamp.Add(<stop offset=<%= strOffset1 %> style=<%= strStyle %>
                            xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)

                Return lstRamp
            End If

            For i As Integer = 0 To objColorRamp.Size - 1
                ' And binds tighter than Or, so this keeps index 0 and the last index when
                ' blnOnlyFirstLast is set, and every index otherwise.
                If blnOnlyFirstLast And i = 0 Or blnOnlyFirstLast And i = objColorRamp.Size - 1 Or Not blnOnlyFirstLast Then
                    ' Stops are spaced evenly across the step width: with step 100, intStep 0 and
                    ' Size 5, offsets are 0%, 25%, 50%, 75% and 100%.
                    Dim strOffset As String = Math.Round(_dblGradientStepSize * intStep + (_dblGradientStepSize / (objColorRamp.Size - 1)) * i, 2, MidpointRounding.AwayFromZero).ToXmlString & "%"
                    Dim strStyle As String = "stop-color:" & ConvertHelpers.GetRGBStringFromColor(objColorRamp.Color(i))

                    lstRamp.Add(<stop offset=<%= strOffset %> style=<%= strStyle %>
                                xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)
                End If
            Next

            Return lstRamp

        End Function

        Private Function GetRadialRamp() As List(Of XElement)

            Dim lstRamp As New List(Of XElement)

            ' Runs from the last colour down so that the offsets rise, since SVG expects
            ' non-decreasing stop offsets. Example: Size 3, GradientPercentage 0.6 gives 40%, 70%,
            ' 100%. The first ramp colour sits at 100%.
            For i As Integer = ColorRamp.Size - 1 To 0 Step -1
                Dim strOffset As String = (100.0 - Math.Round((((100.0# * GradientPercentage) / (ColorRamp.Size - 1)) * i), 2, MidpointRounding.AwayFromZero)).ToXmlString & "%"
                Dim strStyle As String = "stop-color:" & ConvertHelpers.GetRGBStringFromColor(ColorRamp.Color(i))

                lstRamp.Add(<stop offset=<%= strOffset %> style=<%= strStyle %>
                            xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)
            Next

            Return lstRamp

        End Function

        ''' <summary>
        ''' Maps GradientAngle in degrees to SVG x1, y1, x2, y2 percentages, with one branch per
        ''' 45-degree sector and tan or its reciprocal giving the varying coordinate. The ByRef
        ''' values keep their incoming values when no branch matches.
        ''' </summary>
        Private Sub GetGradientValues(ByRef intX1 As Integer, ByRef intY1 As Integer, ByRef intX2 As Integer, ByRef intY2 As Integer)

            ' A factor that converts degrees to radians, not an angle itself.
            Dim dblGradientAngle As Double = 2.0 * Math.PI / 360.0 'Winkel in Radianten

            ' A single 360 is added and written back into the property, so -90 becomes 270 for
            ' this and later calls; values still outside 0 to 360 fall through every branch.
            If GradientAngle < 0.0 Then GradientAngle += 360.0

            If GradientAngle >= 0.0 And GradientAngle <= 45.0 Then

                ' At 45 degrees tan is 1, giving (100%, 0%) to (0%, 100%); at 0 degrees the line
                ' runs from (100%, 100%) to (0%, 100%).
                intX1 = 100
                intY1 = 100 - ConvertHelpers.ConvertToInteger(Math.Tan(GradientAngle * dblGradientAngle) * 100.0)
                intX2 = 0
                intY2 = 100

            ElseIf GradientAngle > 45.0 And GradientAngle < 90.0 Then

                intX1 = ConvertHelpers.ConvertToInteger(100.0 / Math.Tan(GradientAngle * dblGradientAngle))
                intY1 = 0
                intX2 = 0
                intY2 = 100

            ElseIf GradientAngle = 90.0 Then

                intX1 = 0
                intY1 = 0
                intX2 = 0
                intY2 = 100

            ElseIf GradientAngle > 90.0 And GradientAngle <= 135.0 Then

                intX1 = 0
                intY1 = 0
                ' At 135 degrees 100 / tan(45) is 100, giving (0%, 0%) to (100%, 100%).
                intX2 = ConvertHelpers.ConvertToInteger(100.0 / Math.Tan((180.0 - GradientAngle) * dblGradientAngle))
                intY2 = 100

            ElseIf GradientAngle > 135.0 And GradientAngle <= 180.0 Then

                intX1 = 0
                intY1 = 0
                intX2 = 100
                ' At 180 degrees tan(0) is 0, so the gradient runs from (0%, 0%) to (100%, 0%).
                intY2 = ConvertHelpers.ConvertToInteger(Math.Tan((180.0 - GradientAngle) * dblGradientAngle) * 100.0)

            ElseIf GradientAngle > 180.0 And GradientAngle <= 225.0 Then

                intX1 = 0
                intY1 = 100
                intX2 = 100
                intY2 = 100 - ConvertHelpers.ConvertToInteger(Math.Tan((GradientAngle - 180.0) * dblGradientAngle) * 100.0)

            ElseIf GradientAngle > 225.0 And GradientAngle < 270.0 Then

                intX1 = 0
                intY1 = 100
                intX2 = ConvertHelpers.ConvertToInteger(100.0 / Math.Tan((GradientAngle - 180.0) * dblGradientAngle))
                intY2 = 0

            ElseIf GradientAngle = 270.0 Then

                intX1 = 0
                intY1 = 100
                intX2 = 0
                intY2 = 0


            ElseIf GradientAngle > 270.0 And GradientAngle <= 315.0 Then

                intX1 = 100
                intY1 = 100
                ' At 315 degrees 100 / tan(45) is 100, so x2 is 0% and the line runs from (100%,
                ' 100%) to (0%, 0%).
                intX2 = 100 - ConvertHelpers.ConvertToInteger(100.0 / Math.Tan((360.0 - GradientAngle) * dblGradientAngle))
                intY2 = 0

            ElseIf GradientAngle > 315.0 And GradientAngle <= 360.0 Then

                intX1 = 100
                intY1 = ConvertHelpers.ConvertToInteger(Math.Tan((360.0 - GradientAngle) * dblGradientAngle) * 100.0)
                intX2 = 0
                intY2 = 0

            End If

        End Sub

    End Class

End Namespace
