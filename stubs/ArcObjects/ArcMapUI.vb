' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the ArcMap document with its map, document info and data graphs.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        ReadOnly Property FocusMap As IMap
        ReadOnly Property ActiveView As IActiveView
        ReadOnly Property TableProperties As ITableProperties
    End Interface

    ''' <summary>A document with one map shown in data view, so the map is the active view.</summary>
    Public Class MxDocument
        Implements IMxDocument, IDocument, IMapDocument, IDocumentInfo, IDocumentInfo2, IDataGraphCollection
        Private ReadOnly _dataGraphs As New List(Of Object)

        Public Sub New(map As IMap, Optional documentFilename As String = "")
            FocusMap = map
            Me.DocumentFilename = documentFilename
        End Sub

        Public Property FocusMap As IMap Implements IMxDocument.FocusMap

        ''' <summary>
        ''' This stub never switches views: ArcMap returns the page layout here while in layout
        ''' view, but this stub always answers with the focus map.
        ''' </summary>
        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return CType(FocusMap, IActiveView)
            End Get
        End Property

        Public Property TableProperties As ITableProperties Implements IMxDocument.TableProperties
        Public Property DocumentFilename As String Implements IMapDocument.DocumentFilename
        Public Property PageLayout As IPageLayout = New PageLayoutClass Implements IMapDocument.PageLayout
        Public Property Comments As String = String.Empty Implements IDocumentInfo.Comments
        Public Property Author As String = String.Empty Implements IDocumentInfo.Author
        Public Property HyperlinkBase As String = String.Empty Implements IDocumentInfo.HyperlinkBase
        Public Property Credits As String = String.Empty Implements IDocumentInfo2.Credits

        Public ReadOnly Property DataGraphCount As Integer Implements IDataGraphCollection.DataGraphCount
            Get
                Return _dataGraphs.Count
            End Get
        End Property

        Public ReadOnly Property DataGraph(index As Integer) As Object Implements IDataGraphCollection.DataGraph
            Get
                Return _dataGraphs(index)
            End Get
        End Property

        Public Sub AddDataGraph(dataGraph As Object) Implements IDataGraphCollection.AddDataGraph
            _dataGraphs.Add(dataGraph)
        End Sub
    End Class

End Namespace
