' Builds a scale bar and a scale or zoom selector for an exported web map, and reads and writes
' the tool's settings as XML. GetSVGCode first runs SetExtent, which turns the project's viewbox
' width, window width and units into a rounded bar length, a segment count, a label step and a
' segment width in pixels, all stored in fields. GetScalebarAsSvg then reads those fields to draw
' alternating rectangles with labels. SaveScaleInput writes HTML straight to a stream and does not
' use the extent fields. SymbolValue is a separate record of symbol attributes whose Reset marks
' every field as unset.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Tools
Public Class ScalingTool
    Inherits BaseTool

    Private _blnMapscaleChangeable As Boolean
    ''' <summary>
    ''' Set only by SetExtent; the bar values stay at zero until it has run, which GetSVGCode does
    ''' before drawing.
    ''' </summary>
    Private _dblMassGesamtLength As Double
    Private _dblDiffValue As Double
    Private _dblSegmentWidth As Double
    Private _dblUnitFakt As Double
    Private _intSegmentsCount As Integer


    ''' <summary>
    ''' A tool that cannot be displayed is forced inactive, and its map scale is made unchangeable
    ''' whatever canChangeMapscale says.
    ''' </summary>
    Public Sub New(ByVal canDisplay As Boolean, ByVal canChangeMapscale As Boolean)
        Me.CanActivated = canDisplay
        If canDisplay Then
            Me.IsActivated = True
            Me.MapscaleChangeable = canChangeMapscale
        Else
            Me.IsActivated = False
            Me.MapscaleChangeable = False
        End If
    End Sub
    Public Property MapscaleChangeable As Boolean
    Friend ReadOnly Property DifferenceValue As Double
        Get
            Return _dblDiffValue
        End Get
    End Property
    Friend ReadOnly Property SegmentsCount As Integer
        Get
            Return _intSegmentsCount
        End Get
    End Property
    Friend ReadOnly Property SegmentWidth As Double
        Get
            Return _dblSegmentWidth
        End Get
    End Property
    Friend Property LineColor As String = "black"
    ''' <summary>
    ''' Width of the bar area in pixels; SetExtent leaves one pixel on each side, so the default of
    ''' 100 gives a 98-pixel bar.
    ''' </summary>
    Friend Property Width As Integer = 100

    Friend Sub SetExtent(ByVal objMVProject As MVProject)
        Dim barWidth As Integer = Me.Width - 2

        Dim plotWidth As Integer = CInt(objMVProject.MapTemplate.MapWindowSize.Width)
        Dim unitFakt As Double = 1

        If objMVProject.DistanceUnits <> objMVProject.MapUnits Then
            unitFakt = AOHelpers.ConvertUnits(objMVProject.DistanceUnits, objMVProject.MapUnits)
        End If

        ' Map units per pixel, converted to distance units and multiplied by the bar's pixel
        ' width, gives the ground length that the full bar would span.
        Dim tmpPlotMeterValue As Double = (objMVProject.ViewboxExtent.Width / plotWidth / unitFakt) * barWidth

        tmpPlotMeterValue = Math.Max(tmpPlotMeterValue, 100) 'if smaler then 100m

        Dim multiplikator As Long 'Multiplikator der 1 als Mantisse hat und somit als 10ner Exponent daherkommt
        Dim diffValue As Double 'Wert der Grundlage fuer die Skalierung ist
        Dim segmentWith As Double 'Wert der pro Segment in Map-Units zur Verwendung kommt

        If CLng(Math.Floor(tmpPlotMeterValue)).ToString.Length = 1 Then
            multiplikator = CLng(tmpPlotMeterValue)
            diffValue = 1.0
        Else
            ' diffValue becomes ten to the power of the digit count minus one, so 734 gives 100
            ' and 4200 gives 1000.
            diffValue = 1.0
            For i As Integer = 1 To CLng(Math.Floor(tmpPlotMeterValue)).ToString.Length - 1 Step 1
                diffValue *= 10.0
            Next
        End If
        ' Rounds the length to a multiple of diffValue; if that rounding went above the length,
        ' one step is taken back so the result does not exceed the computed length.
        If ConvertHelpers.ConvertToLong((tmpPlotMeterValue) / (diffValue)) * diffValue > tmpPlotMeterValue Then
            tmpPlotMeterValue = (ConvertHelpers.ConvertToLong((tmpPlotMeterValue) / (diffValue)) * diffValue) - diffValue
        Else
            tmpPlotMeterValue = ConvertHelpers.ConvertToLong((tmpPlotMeterValue) / (diffValue)) * diffValue
        End If

        multiplikator = CLng(tmpPlotMeterValue / diffValue) 'z.b: 100.000m => 1, or 500.000m => 5
        ' Four or more segments are halved and the step is doubled. CLng rounds halves to even, so
        ' 523 becomes 500, and its 5 segments become 2 segments of 200, a 400 bar; 7 segments
        ' become 4 of 200, an 800 bar.
        If multiplikator >= 4 Then
            multiplikator = CLng(multiplikator / 2)
            diffValue *= 2.0
            tmpPlotMeterValue = multiplikator * diffValue
        End If
        ' A single segment is split into two of half the step; for example 150 rounds to 100 and
        ' becomes two segments of 50.
        If multiplikator = 1 Then
            multiplikator = multiplikator * 2
            diffValue = diffValue / 2.0
            tmpPlotMeterValue = multiplikator * diffValue
        End If

        ' Converts the bar length back to map units, divides by map units per pixel to get pixels,
        ' and splits that evenly across the segments, rounded to the project's precision.
        segmentWith = Math.Round((((tmpPlotMeterValue * unitFakt) / (objMVProject.ViewboxExtent.Width / plotWidth)) / multiplikator), objMVProject.Precision)

        Dim segmentsCount As Integer = CInt(multiplikator) 'Anzahl der Segmente

        _intSegmentsCount = segmentsCount
        _dblMassGesamtLength = tmpPlotMeterValue
        _dblSegmentWidth = segmentWith
        _dblDiffValue = diffValue
        _dblUnitFakt = unitFakt
    End Sub

    ''' <summary>
    ''' Recomputes the extent first, so the bar matches the project's current viewbox.
    ''' </summary>
    Friend Function GetSVGCode(ByVal mvProject As MVProject) As XElement
        SetExtent(mvProject)

        ' Places the bar 20 pixels above the bottom of the map window, counting the border on both
        ' sides.
        Dim top As String = (CInt(mvProject.MapTemplate.MapWindowSize.Height + mvProject.MapTemplate.BoundingBoxThickness * 2) - 20).ToString
        Dim scalebar As New XElement(XName.Get("svg", "http://www.w3.org/2000/svg"))

        scalebar.Add(New XAttribute(XName.Get("id"), "scalebar"))
        scalebar.Add(New XAttribute(XName.Get("x"), "7"))
        scalebar.Add(New XAttribute(XName.Get("y"), top))
        scalebar.Add(New XAttribute(XName.Get("xmlns"), XNamespace.Get("http://www.w3.org/2000/svg")))

        scalebar.Add(GetScalebarAsSvg(AOHelpers.GetUnitAsText(mvProject.DistanceUnits)))

        Return scalebar
    End Function

    ''' <summary>
    ''' Writes a scale combo box when the map units are valid and a fixed zoom-percentage select
    ''' otherwise; their onChange handlers call the page scripts mv_zoomToScale or mv_zoomPercent.
    ''' </summary>
    Friend Sub SaveScaleInput(ByVal htmlWriter As StreamWriter, ByVal exportProject As MVProject)
        Dim strScale As New StringBuilder

        If exportProject.HasValidMapUnits Then
            With htmlWriter
                .WriteLine(StringHelpers.GetLanguageText(exportProject.Language, "IndexFile/Scale") & " 1:&nbsp;&nbsp;")
                .WriteLine("<div id=""MVmassstab"" class=""MVselect MVselLabel"" style=""width:calc(100% - 80px);"" data-dojo-type=""dijit/form/ComboBox"" data-dojo-props=""hasDownArrow:false, onChange:function(){ mv_zoomToScale(this.value); }"" >")
                Dim arrScales() As Integer = New Integer(11) {1000, 5000, 10000, 25000, 50000, 100000, 250000, 500000, 750000, 1000000, 5000000, 10000000}

                For Each intScale As Integer In arrScales
                    ' A scale is offered only if it is strictly larger than MaximumScale and no
                    ' larger than MinimumScale; with 5000 and 100000 the list runs from 10000 to
                    ' 100000.
                    If exportProject.MaximumScale < intScale And exportProject.MinimumScale >= intScale Then
                        .WriteLine("  <option>" & intScale.ToString & "</option>")
                    End If
                Next

                .WriteLine("</div>")
            End With
        Else
            With htmlWriter
                .WriteLine("Zoom&nbsp;&nbsp;")
                .WriteLine("<div id=""MVmassstab"" data-dojo-type=""dijit/form/Select"" style=""outline:none; width:150px"" data-dojo-props=""name:'MVlistZoom', onChange:function(){ mv_zoomPercent(this.value); }"" >")
                .WriteLine("  <option value=""1"" selected>100%</option>")
                .WriteLine("  <option value=""2"">200%</option>")
                .WriteLine("  <option value=""2.5"">250%</option>")
                .WriteLine("  <option value=""3"">300%</option>")
                .WriteLine("  <option value=""4"">400%</option>")
                .WriteLine("  <option value=""5"">500%</option>")
                .WriteLine("  <option value=""6"">600%</option>")
                .WriteLine("  <option value=""8"">800%</option>")
                .WriteLine("  <option value=""10"">1000%</option>")
                .WriteLine("</div>")
            End With
        End If
    End Sub

    Friend Overrides Sub DeSerialize(rootEle As System.Xml.Linq.XElement)
        ' Falls back to a "scaling" element when there is no "ScalingTool" element; if neither
        ' exists, the tool keeps its current values.
        Dim scalingEle As XElement = rootEle.Element("ScalingTool")
        If scalingEle Is Nothing Then
            scalingEle = rootEle.Element("scaling")
        End If

        If scalingEle IsNot Nothing Then
            IOHelpers.DoDeSerialize(Me, scalingEle)
        End If
    End Sub

    Friend Overrides Sub Serialize(xmlWriter As System.Xml.XmlWriter)
        ' Writes under the "ScalingTool" name, which is the name DeSerialize looks for first.
        xmlWriter.WriteStartElement("ScalingTool")
        With xmlWriter
            IOHelpers.DoSerialize(Me, xmlWriter)
            .WriteEndElement()
        End With
        xmlWriter.Flush()
    End Sub

    Private Function GetScalebarAsSvg(ByVal strUnitText As String) As List(Of XElement)
        Dim onOff As Boolean = True
        Dim diffValue As Double = _dblDiffValue
        Dim segmentLeft As Double = 0

        Dim coll As New List(Of XElement)()
        Dim secType As String = String.Empty

        ' Draws one rectangle per segment, alternating the massOn and massOff classes; with zero
        ' segments the list stays empty.
        For i As Integer = 1 To _intSegmentsCount
            If onOff = True Then
                secType = "massOn"
                onOff = False
            Else
                secType = "massOff"
                onOff = True
            End If

            coll.Add(CleanUpNS(New XElement(XName.Get("rect", "http://www.w3.org/2000/svg"), New XAttribute(XName.Get("id"), "massrect" & i.ToString), New XAttribute(XName.Get("x"), segmentLeft.ToXmlString), New XAttribute(XName.Get("y"), "0"), New XAttribute(XName.Get("height"), 10.ToString), New XAttribute(XName.Get("width"), _dblSegmentWidth), New XAttribute(XName.Get("class"), secType), New XAttribute(XName.Get("xmlns"), XNamespace.Get("http://www.w3.org/2000/svg")))))
            ' The unit name is written only once, inside the first segment near its left edge.
            If i = 1 Then
                coll.Add(CleanUpNS(New XElement(XName.Get("text", "http://www.w3.org/2000/svg"), New XAttribute(XName.Get("x"), (segmentLeft + 2).ToXmlString), New XAttribute(XName.Get("y"), 9), New XAttribute(XName.Get("class"), "massTxt"), strUnitText, New XAttribute(XName.Get("xmlns"), XNamespace.Get("http://www.w3.org/2000/svg")))))
            End If

            segmentLeft += _dblSegmentWidth
            ' Each segment's end label is right-aligned two pixels left of the boundary and shows
            ' the running total, so two segments with a step of 200 read 200 and 400.
            coll.Add(CleanUpNS(New XElement(XName.Get("text", "http://www.w3.org/2000/svg"), New XAttribute(XName.Get("id"), "masstext" & i.ToString), New XAttribute(XName.Get("x"), (segmentLeft - 2).ToXmlString), New XAttribute(XName.Get("y"), 9), New XAttribute(XName.Get("class"), "massTxt"), New XAttribute(XName.Get("style"), "text-anchor:end"), diffValue.ToXmlString(), New XAttribute(XName.Get("xmlns"), XNamespace.Get("http://www.w3.org/2000/svg")))))
            diffValue += _dblDiffValue
        Next

        Return coll
    End Function

End Class

#Region "TOC"

''' <summary>
''' Holds the drawing attributes of one legend symbol; the same structure serves the different layer
''' types.
''' </summary>
Friend Structure SymbolValue
    Friend Type As String
    Friend Shape As String
    Friend Radius As Double
    Friend Width As Double
    Friend Height As Double
    Friend Source As String
    Friend StrokeWidth As Double
    Friend Stroke As String
    Friend Fill As String
    ' for catagory layer
    Friend Value As String
    ' for graduated color & symbol layer
    Friend FromValue As Double
    Friend ToValue As Double

    ''' <summary>
    ''' Clears the structure for reuse: strings become Nothing and numbers become NaN, so an unset
    ''' size can be told apart from a real zero.
    ''' </summary>
    Friend Sub Reset()
        Type = Nothing
        Shape = Nothing
        Source = Nothing
        Radius = Double.NaN
        Width = Double.NaN
        Height = Double.NaN
        StrokeWidth = Double.NaN
        Stroke = Nothing
        Fill = Nothing
        Value = Nothing
        FromValue = Double.NaN
        ToValue = Double.NaN
    End Sub
End Structure

#End Region

End Namespace
