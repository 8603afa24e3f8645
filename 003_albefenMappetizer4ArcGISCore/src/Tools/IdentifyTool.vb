' Holds one feature layer's identify settings: whether identifying is on, chart type, axis labels
' and the fields charted, and reads and writes them as XML. Chart value fields are kept in memory
' as field IDs but written as a comma-separated list of field names. DeSerialize turns those names
' back into IDs through the parent layer, and it also accepts a list of numeric IDs.
' ChartTypeAsText and IsDatagraphSupported cover the same five chart types.
Imports System.Xml
Imports System.Collections.Generic
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Text
Imports System.Xml.Linq

Namespace Tools

    ''' <summary>
    ''' Represents the identify tool 
    ''' </summary>
    Public Class IdentifyTool
        Inherits BaseTool

        ''' <summary>
        ''' IDs of the fields plotted in the chart, in plotting order. Rebuilt on every DeSerialize.
        ''' </summary>
        Private _lstValueFieldIds As New List(Of Integer)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Active for every identify type except IdentifyNone. Assigning to the property has no
        ''' effect.
        ''' </summary>
        Public Overrides Property IsActivated() As Boolean
            Get
                Return Not IdentifyType = IdentifyTypeEnum.IdentifyNone
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Private _LeftAxisLabel As String
        Public Property LeftAxisLabel As String
            Get
                Return _LeftAxisLabel
            End Get
            Set(ByVal value As String)
                _LeftAxisLabel = value
            End Set
        End Property
        Private _BottomAxisLabel As String
        Public Property BottomAxisLabel() As String
            Get
                Return _BottomAxisLabel
            End Get
            Set(ByVal value As String)
                _BottomAxisLabel = value
            End Set
        End Property

        Private _IdentifyType As IdentifyTypeEnum = IdentifyTypeEnum.IdentifyNone
        Public Property IdentifyType() As IdentifyTypeEnum
            Get
                Return _IdentifyType
            End Get
            Set(ByVal value As IdentifyTypeEnum)
                _IdentifyType = value
            End Set
        End Property

        Private _ChartType As DatagraphTypeEnum = DatagraphTypeEnum.BarColumnGraph
        Public Property ChartType() As DatagraphTypeEnum
            Get
                Return _ChartType
            End Get
            Set(ByVal value As DatagraphTypeEnum)
                _ChartType = value
            End Set
        End Property

        Private _HideFieldNameColumn As Boolean = False
        Friend Property HideFieldNameColumn As Boolean
            Get
                Return _HideFieldNameColumn
            End Get
            Set(ByVal value As Boolean)
                _HideFieldNameColumn = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the chart type's text label. MarkerOnlyGraph, FunctionGraph and any other type
        ''' give an empty string.
        ''' </summary>
        Friend ReadOnly Property ChartTypeAsText As String
            Get
                Select Case ChartType
                    Case DatagraphTypeEnum.AreaGraph
                        Return "Areas"
                    Case DatagraphTypeEnum.BarColumnGraph
                        Return "Columns"
                    Case DatagraphTypeEnum.BarRowGraph
                        Return "Bars"
                    Case DatagraphTypeEnum.LineGraph
                        Return "Lines"
                    Case DatagraphTypeEnum.PieGraph
                        Return "Pie"
                    Case Else
                        Return String.Empty

                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list itself, so callers add or remove chart fields by changing it
        ''' directly.
        ''' </summary>
        Public ReadOnly Property ChartValueFieldIDs As List(Of Integer)
            Get
                Return _lstValueFieldIds
            End Get
        End Property

        ''' <summary>
        ''' Joins the names of the chart fields with commas and no spaces. For IDs [3, 7] on a layer
        ''' whose fields 3 and 7 are "Pop" and "Area", the result is "Pop,Area". An empty list gives
        ''' an empty string.
        ''' </summary>
        Private Function GetValueFieldsAsText(ByVal objFeatureLayer As MVFeatureLayer) As String
            If ChartValueFieldIDs.Count = 0 Then
                Return String.Empty
            End If

            Dim stringBuilder As New StringBuilder
            Dim blnFirstField As Boolean = True

            For Each fieldID In ChartValueFieldIDs
                Dim strFieldName = objFeatureLayer.GetField(fieldID).Name
                If blnFirstField Then
                    stringBuilder.Append(strFieldName)
                    blnFirstField = False
                Else
                    stringBuilder.Append("," & strFieldName)
                End If

            Next
            Return stringBuilder.ToString()
        End Function


        ''' <summary>
        ''' Accepts the current element name or the older lowercase "identify". Without either
        ''' element, every setting keeps its current value, including the chart field list.
        ''' </summary>
        Friend Sub DeSerialize(ByVal rootEle As System.Xml.Linq.XElement, ByVal parent As MVFeatureLayer)

            Dim toolEle = rootEle.Element("IdentifyTool")

            If (toolEle Is Nothing) Then
                toolEle = rootEle.Element("identify")
            End If

            If toolEle Is Nothing Then Return

            IOHelpers.DoDeSerialize(Me, toolEle)

            ' collect the IDs of the value fields
            Dim eleChartValueFields As XElement = Nothing

            Try
                eleChartValueFields = toolEle.Element("ChartValueFields")
            Catch ex As Exception

            End Try
            ' Cleared only after a tool element is found, so the list never mixes old and new IDs.
            _lstValueFieldIds.Clear()

            If eleChartValueFields IsNot Nothing Then
                For Each strFieldID In eleChartValueFields.Value.Split(","c)
                    ' Numeric-ID form: entries that are not numeric are skipped, so "4,x,9" gives
                    ' [4, 9].
                    If ConvertHelpers.IsNumeric(strFieldID) Then
                        _lstValueFieldIds.Add(CType(strFieldID, Integer))
                    End If
                Next
            Else
                ' Name form, which Serialize writes: empty entries and names the parent layer does
                ' not have are skipped. A missing element leaves the list empty.
                eleChartValueFields = toolEle.Element("ChartValueFieldNames")
                For Each strFieldName In If(eleChartValueFields Is Nothing, String.Empty, eleChartValueFields.Value).Split(","c)
                    If Not String.IsNullOrEmpty(strFieldName) Then
                        Dim objField = parent.GetField(strFieldName)
                        If objField IsNot Nothing Then
                            _lstValueFieldIds.Add(objField.ID)
                        End If
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Takes the parent layer because the chart field IDs are stored as that layer's field
        ''' names.
        ''' </summary>
        Friend Sub Serialize(ByVal xmlWriter As XmlWriter, ByVal parent As MVFeatureLayer)


            xmlWriter.WriteStartElement("IdentifyTool")

            With xmlWriter
                IOHelpers.DoSerialize(Me, xmlWriter)
                ' Written after the reflected properties, still inside the IdentifyTool element.
                .WriteElementString("ChartValueFieldNames", GetValueFieldsAsText(parent))
                .WriteEndElement()
            End With
            xmlWriter.Flush()
        End Sub

        ''' <summary>
        ''' True exactly for the five types that ChartTypeAsText gives a non-empty label for.
        ''' Marker-only, function and unknown types return False.
        ''' </summary>
        Public Shared Function IsDatagraphSupported(datagraphType As DatagraphTypeEnum) As Boolean
            Select Case datagraphType
                Case DatagraphTypeEnum.BarColumnGraph, DatagraphTypeEnum.BarRowGraph, DatagraphTypeEnum.PieGraph,
                    DatagraphTypeEnum.LineGraph, DatagraphTypeEnum.AreaGraph
                    Return True

                Case DatagraphTypeEnum.MarkerOnlyGraph, DatagraphTypeEnum.FunctionGraph
                    Return False

                Case Else
                    Return False

            End Select
        End Function
    End Class



End Namespace
