Imports System.Collections.ObjectModel
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Tools
    ''' <summary>
    ''' The overview map: embfiles/overview.svg with the geometries of the layers marked
    ''' DoLayerInOverview, in the map's own coordinates, so the page can draw the current view on
    ''' it. A base layer marked for the overview is drawn by the page as tiles behind it. The tool is
    ''' active only while at least one such layer was added since the last Reset.
    ''' </summary>
    Public Class OverviewTool
        Inherits BaseTool

        Private ReadOnly _lstLayers As New List(Of MVLayer)

        Public Sub New()
            Width = 200
        End Sub

        Public Property Width As Integer
        ''' <summary>
        ''' Set by Save from Width and the map's aspect ratio.
        ''' </summary>
        Friend Property Height As Integer
        Friend Property BackgroundLayer As MVLayer

        Friend Sub Reset()
            _lstLayers.Clear()
            BackgroundLayer = Nothing
            IsActivated = False
        End Sub

        ''' <summary>
        ''' Groups are resolved; a group marked for the overview brings in all its sublayers.
        ''' </summary>
        Friend Sub AddOverviewLayers(ByVal layers As ReadOnlyCollection(Of MVLayer), Optional ByVal wholeGroup As Boolean = False)
            For Each objLayer As MVLayer In layers
                If Not objLayer.Valid Then Continue For
                If TypeOf objLayer Is MVGroupLayer Then
                    AddOverviewLayers(DirectCast(objLayer, MVGroupLayer).SubLayers, wholeGroup Or objLayer.DoLayerInOverview)
                ElseIf wholeGroup Or objLayer.DoLayerInOverview Then
                    _lstLayers.Add(objLayer)
                    IsActivated = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' Takes the first valid base layer marked for the overview.
        ''' </summary>
        Friend Sub AddBackgroundLayer(ByVal layers As ReadOnlyCollection(Of MVLayer))
            BackgroundLayer = layers.FirstOrDefault(Function(l) l.Valid AndAlso l.DoLayerInOverview)
            If BackgroundLayer IsNot Nothing Then IsActivated = True
        End Sub

        ''' <summary>
        ''' Tiled layers are left out: their geometries go into the map's tiles only.
        ''' </summary>
        Friend Sub Save(ByVal exportProject As MVProject)
            If Not IsActivated Then Return
            Dim dblFactor As Double = exportProject.NormalizeFactor
            Dim strViewBox As String
            With exportProject.ViewboxExtent
                If .Width > 0 Then Height = ConvertHelpers.ConvertToInteger(Width * .Height / .Width)
                strViewBox = String.Format("{0} {1} {2} {3}", (.Left * dblFactor).ToXmlString, (.Top * dblFactor).ToXmlString,
                                           (.Width * dblFactor).ToXmlString, (.Height * dblFactor).ToXmlString)
            End With

            Dim lstDefs As New List(Of XElement)
            Dim lstStyles As List(Of String) = ExportFactory.GetBaseStyles(StyleTypeEnum.StyleForMap, exportProject)
            Dim objContent As XElement = <g id="overviewContent" xmlns="http://www.w3.org/2000/svg"/>
            For Each objLayer As MVLayer In _lstLayers
                If objLayer.DoTile OrElse objLayer.Legend Is Nothing Then Continue For
                lstDefs.AddRange(objLayer.Legend.GetDefSymbols(False))
                lstStyles.AddRange(objLayer.Legend.GetCSSStyles(False))
                objContent.AddFirst(<g id=<%= "ov" & objLayer.ID %> xmlns="http://www.w3.org/2000/svg"><%= objLayer.GetGeometriesAsSvg(exportProject) %></g>)
            Next

            Dim objParser As MVParser = MVParser.Instance(Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), "overview.svg"))
            objParser.StartDocumentWriting(False, New List(Of XAttribute) From {New XAttribute("viewBox", strViewBox), New XAttribute("preserveAspectRatio", "xMinYMin")})
            objParser.AddElement(MVParser.GetSVGElement("defs", lstDefs))
            objParser.AddElement(<style type="text/css" xmlns="http://www.w3.org/2000/svg"><%= New XCData(StringHelpers.ConvertListToString(lstStyles).ToString) %></style>.CleanUpNS)
            objParser.AddElement(objContent.CleanUpNS)
            objParser.StopDocumentWriting()
        End Sub

        Friend Overrides Sub DeSerialize(rootEle As XElement)
            IOHelpers.DoDeSerialize(Me, rootEle.Element("OverviewTool"))
        End Sub

        Friend Overrides Sub Serialize(xmlWriter As System.Xml.XmlWriter)
            xmlWriter.WriteStartElement("OverviewTool")
            IOHelpers.DoSerialize(Me, xmlWriter)
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub
    End Class
End Namespace
