Namespace Symbols
    ''' <summary>
    ''' Arrow heads at the start and end of a line, written as SVG markers. Without a flip the
    ''' start arrow points along the line; FlipFirst turns it round, FlipAll turns both.
    ''' </summary>
    Friend Class LineDecorations
        ''' <summary>
        ''' Arrow length along the line, in points.
        ''' </summary>
        Friend Property Width As Double
        ''' <summary>
        ''' Arrow width across the line, in points.
        ''' </summary>
        Friend Property Height As Double
        Friend Property Color As String
        Friend Property FlipFirst As Boolean
        Friend Property FlipAll As Boolean
        Friend Property PositionStart As Boolean
        Friend Property PositionEnd As Boolean

        ''' <summary>
        ''' Markers ID + "S" and ID + "E", the names MVRecord refers to, one for each position set.
        ''' </summary>
        Friend Function GetSVGCode(ByVal ID As String, ByVal ratio As Double) As List(Of XElement)
            Dim lstMarkers As New List(Of XElement)
            If PositionStart Then lstMarkers.Add(GetMarker(ID & "S", ratio, FlipFirst Xor FlipAll))
            If PositionEnd Then lstMarkers.Add(GetMarker(ID & "E", ratio, FlipAll))
            Return lstMarkers
        End Function

        ''' <summary>
        ''' The tip lies on the line's end point: at x = Width for a forward arrow, at x = 0 for a
        ''' flipped one.
        ''' </summary>
        Private Function GetMarker(ByVal ID As String, ByVal ratio As Double, ByVal flipped As Boolean) As XElement
            Dim dblW As Double = Width * ratio
            Dim dblH As Double = Height * ratio
            Dim strHalf As String = (dblH / 2).ToXmlString
            Dim strPath As String
            If flipped Then
                strPath = String.Format("M {0} 0 L 0 {1} L {0} {2} z", dblW.ToXmlString, strHalf, dblH.ToXmlString)
            Else
                strPath = String.Format("M 0 0 L {0} {1} L 0 {2} z", dblW.ToXmlString, strHalf, dblH.ToXmlString)
            End If
            Dim strRefX As String = If(flipped, "0", dblW.ToXmlString)
            Return <marker id=<%= ID %> markerUnits="userSpaceOnUse" orient="auto" refX=<%= strRefX %> refY=<%= strHalf %>
                       markerWidth=<%= dblW.ToXmlString %> markerHeight=<%= dblH.ToXmlString %>
                       xmlns="http://www.w3.org/2000/svg">
                       <path d=<%= strPath %> fill=<%= Color %> stroke="none"/>
                   </marker>
        End Function
    End Class
End Namespace
