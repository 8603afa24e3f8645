' Builds the list of cluster bands that a web map uses to draw grouped point features, and stores
' the tool's settings as XML. DefineClusterSettings has to run before PointClusters is read. It
' replaces the list, deactivates the tool for non-point layers and chooses one of three builders
' according to ClusterType. The builders share a table of count thresholds and a parallel table of
' colors. Each new band starts at the previous band's Max, and bands are added until they cover
' the layer's maximum feature count.
Imports System.Xml.Serialization
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Helpers


Namespace Tools
Public Class PointClusterTool
    Inherits BaseTool

#Region "Properties"
    ''' <summary>
    ''' Becomes True when a layer with maptips is processed, and this class never sets it back to
    ''' False.
    ''' </summary>
    Dim _blnNeedTooltip As Boolean
    ''' <summary>
    ''' Stays Nothing until DefineClusterSettings creates it.
    ''' </summary>
    Dim _lstClusters As List(Of PointCluster)
    Private _CanTypeCluster As Boolean
    Private _ClusterType As ClusterTypeEnum

    Public Sub New(ByVal objMVFeaturelayer As MVFeatureLayer)
        ' Only point and multipoint layers may be activated.
        Select Case objMVFeaturelayer.ShapeType
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                Me.CanActivated = True
            Case Else
                Me.CanActivated = False
        End Select
        Me.CanTypeCluster = False
        Me.ClusterType = ClusterTypeEnum.ClusterTypeImage
        _blnNeedTooltip = False
    End Sub

    Friend ReadOnly Property PointClusters() As List(Of PointCluster)
        Get
            Return Me._lstClusters
        End Get

    End Property

    <XmlIgnore()> _
    Public Property CanTypeCluster() As Boolean
        Get
            Return Me._CanTypeCluster
        End Get
        Set(ByVal value As Boolean)
            Me._CanTypeCluster = value
        End Set
    End Property

    Public Property ClusterType() As ClusterTypeEnum
        Get
            Return Me._ClusterType
        End Get
        Set(ByVal value As ClusterTypeEnum)
            Me._ClusterType = value
        End Set
    End Property

    Public ReadOnly Property NeedTooltip As Boolean
        Get
            Return _blnNeedTooltip
        End Get
    End Property


#End Region 'Properties

#Region "Public functions"

    Friend Sub DefineClusterSettings(ByVal mvFeatureLayer As MVFeatureLayer)
        Me._lstClusters = New List(Of PointCluster)
        ' Only plain point layers keep the tool active here, so multipoint layers end up
        ' deactivated even though the constructor allows them.
        If mvFeatureLayer.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
            Me.IsActivated = False
        End If
        If Not Me.IsActivated Then
            Exit Sub
        End If

        ' Each band runs from one entry to the next. strColors holds one color per entry, at the
        ' same index.
        Dim intClusterSteps() As Integer = New Integer() {2, 10, 50, 250, 500, 1000, 10000000}
        Dim strColors() As String = {"cyan", "blue", "mediumorchid", "lime", "gold", "orange", "red"}


        If mvFeatureLayer.HasMaptips Then
            _blnNeedTooltip = True
        End If

        Dim strClickEvent As String = "zoom"

        Select Case Me.ClusterType
            Case ClusterTypeEnum.ClusterTypeCluster
                ' The maximum feature count comes from the layer's default member called with
                ' Nothing, and it decides how many bands are made.
                Me.DefineClusterClusters(strClickEvent, mvFeatureLayer(Nothing), intClusterSteps)
            Case ClusterTypeEnum.ClusterTypeImage
                Me.DefineImageClusters(strClickEvent, mvFeatureLayer(Nothing), intClusterSteps, strColors)
            Case ClusterTypeEnum.CluterTypeCircle
                Me.DefineCircleClusters(strClickEvent, mvFeatureLayer(Nothing), intClusterSteps, strColors)
            Case Else
                'DO nothing
        End Select
    End Sub


    Private Sub DefineCircleClusters(ByVal strClickEvent As String, ByVal intMaxFeatures As Integer, ByVal intClusterSteps() As Integer, ByVal strColors() As String)
        Dim Min As Integer = intClusterSteps(0)
        Dim Max As Integer = intClusterSteps(1)
        Dim intWH As Integer = 30
        Dim strColor As String = strColors(0)
        Dim strStyle As String = "fill-opacity:0.8;filter:url(#clusterFilter);stroke:black;stroke-width:2"

        ' The first band keeps the caller's click event. Every later band always uses "zoom".
        Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .Width = intWH, .Height = intWH, .Color = strColor, .Style = strStyle, .ClickEvent = strClickEvent, .Type = "circle"})

        Dim i As Integer = 2
        ' Each pass adds the next band and grows the symbol size by 10, capped at 60. Example: a
        ' maximum of 300 gives the bands 2–10 (30), 10–50 (40), 50–250 (50) and 250–500 (60).
        While Max < intMaxFeatures
            Min = Max
            Max = intClusterSteps(i)
            intWH = Math.Min(intWH + 10, 60)
            strColor = strColors(i)
            Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .Width = intWH, .Height = intWH, .Color = strColor, .Style = strStyle, .ClickEvent = "zoom", .Type = "circle"})
            i += 1
        End While
    End Sub


    Private Sub DefineClusterClusters(ByVal strClickEvent As String, ByVal intMaxFeatures As Integer, ByVal intClusterSteps() As Integer)
        Dim Min As Integer = intClusterSteps(0)
        ' By default there is one band from 2 to one above the maximum, which covers every cluster
        ' size.
        Dim Max As Integer = intMaxFeatures + 1
        ' With "identify", the range is split at 10: smaller clusters identify and larger ones
        ' zoom.
        If strClickEvent = "identify" Then
            Max = intClusterSteps(1)
        End If
        Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .ClickEvent = strClickEvent, .Type = "cluster"})
        If strClickEvent = "identify" Then
            Min = Max
            Max = intMaxFeatures + 1
            Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .ClickEvent = "zoom", .Type = "cluster"})
        End If
    End Sub

    Private Sub DefineImageClusters(ByVal strClickEvent As String, ByVal intMaxFeatures As Integer, ByVal intClusterSteps() As Integer, ByVal strColors() As String)

        Dim Min As Integer, Max As Integer, intWH As Integer, strColor As String
        Min = intClusterSteps(0)
        Max = intClusterSteps(1)
        intWH = 30
        strColor = strColors(0)
        ' The image path combines color and size, for example "clustersym/cyan_30cl.png" for the
        ' first band.
        Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .Width = intWH, .Height = intWH, .Source = String.Format("clustersym/{0}_{1}cl.png", strColor, intWH.ToString), .ClickEvent = strClickEvent, .Type = "image"})
        Dim i As Integer = 2
        While Max < intMaxFeatures
            Min = Max
            Max = intClusterSteps(i)
            intWH = Math.Min(intWH + 10, 60)
            strColor = strColors(i)
            Me._lstClusters.Add(New PointCluster With {.Min = Min, .Max = Max, .Width = intWH, .Height = intWH, .Source = String.Format("clustersym/{0}_{1}cl.png", strColor, intWH.ToString), .ClickEvent = "zoom", .Type = "image"})
            i += 1
        End While
    End Sub

    Friend Overrides Sub DeSerialize(rootEle As XElement)
        Dim toolEle As XElement = rootEle.Element("PointClusterTool")
        If Not toolEle Is Nothing Then
            ' Settings are read only when a PointClusterTool element exists. Otherwise they stay
            ' unchanged.
            IOHelpers.DoDeSerialize(Me, toolEle)
        End If
    End Sub

    Friend Overrides Sub Serialize(xmlWriter As System.Xml.XmlWriter)

        xmlWriter.WriteStartElement("PointClusterTool")
        With xmlWriter
            ' The properties are written inside the PointClusterTool element that DeSerialize
            ' looks for.
            IOHelpers.DoSerialize(Me, xmlWriter)
            .WriteEndElement()
        End With
        xmlWriter.Flush()
    End Sub
#End Region 'Public functions

End Class
End Namespace
