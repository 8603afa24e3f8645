' Abstract base for tiling schemes: holds the tile grid size (columns, rows, zoom-folder count),
' the file extension and the covered area's top-left X/Y with its width and height, which the
' constructor starts at zero. Subclasses override the geometry-writing and script-settings hooks
' and report progress through WorkTextEvent by calling DoWorkingText.
Imports ESRI.ArcGIS.Geometry
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Layers

Namespace Tiling

    Public MustInherit Class BaseTilingScheme
        Protected Sub New()
            Height = 0
            Width = 0
            X = 0
            Y = 0
        End Sub

#Region "Properties"

        Public Property CountColumns() As Integer

        Public Property CountRows() As Integer

        Public Property TileFoldersCount() As Integer

        Protected Friend Property Ext() As String

        Protected Friend Property Height() As Double

        Protected Friend Property Width() As Double

        Protected Friend Property X() As Double

        Protected Friend Property Y() As Double

#End Region

#Region "Public Methods"

        Friend Overridable Sub WriteGeometryIntoTile(ByVal shape As IGeometry, ByVal svgCode As List(Of XElement))
        End Sub

        ''' <summary>
        ''' Default path: hands the record's SVG elements to the list overload, which does nothing
        ''' here unless a subclass overrides it.
        ''' </summary>
        Friend Overridable Sub WriteGeometryIntoTile(ByVal vectorShape As ESRI.ArcGIS.Geometry.IGeometry, ByVal objSVGRecord As MVRecord)
            Me.WriteGeometryIntoTile(vectorShape, objSVGRecord.GetSVGCode)
        End Sub

        Friend Overridable Function GetJSSettings() As String
            Return String.Empty
        End Function

#End Region

#Region "Protected Methods"


        Protected Function CalculateColumns(ByVal intFCount As Integer) As Integer
            ' Square root of count/75, rounded by CInt and clamped to 1..125; e.g. 30000 gives
            ' sqrt(400) = 20 columns, 0 gives 1, and 2,000,000 gives 163, capped at 125.
            Return Math.Min(Math.Max(CInt(Math.Sqrt(intFCount / 75)), 1), 125)
        End Function

#End Region

#Region "Events"
        Public Event WorkTextEvent(ByVal message As String, ByVal isIndeterminate As Boolean)
#End Region

#Region "Message"

        Protected Sub DoWorkingText(ByVal message As String, ByVal isIndeterminate As Boolean)
            RaiseEvent WorkTextEvent(message, isIndeterminate)
        End Sub

#End Region

    End Class

End Namespace
