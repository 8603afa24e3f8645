' Exports the rows of an annotation layer or annotation sublayer as SVG, either returning the
' elements or writing them into tiles. Each constructor builds a row filter and rejects the layer
' when no row passes it. The name, annotation class ID and base-sublayer flag set at construction
' decide the where clause used for every later cursor. At export, GetGeometriesAsSvg opens a
' cursor through the same filter logic. GetSVGFromCursor then clones, projects and clips each
' annotation element.
Option Strict Off
Option Explicit On 

Imports System.Collections.Generic
Imports System.Xml.Linq

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Layers
    Public Class MVAnnotationLayer
        Inherits MVGraphicsLayer

        ''' <summary>
        ''' Stays -1 for the layer-level constructor, so its filter is built without a
        ''' class-specific choice unless the base-sublayer flag is set.
        ''' </summary>
        Private _intAnnotationClassID As Integer
        Private _strName As String = String.Empty
        ''' <summary>
        ''' Set only by the first constructor; the sublayer constructor leaves it False.
        ''' </summary>
        Private _blnIsBaseSubLayer As Boolean

        Public Sub New(ByVal layer As ILayer, ByVal ID As String, ByVal isBaseSubLayer As Boolean)
            MyBase.New(layer, LayerTypeEnum.LayerTypeAnnotation, ID)
            _intAnnotationClassID = -1
            _blnIsBaseSubLayer = isBaseSubLayer
            ' The row check runs before the base-sublayer name is set, so an empty layer gets no
            ' "Default" name and cannot be tiled.
            CheckIfLayerIsValid()

            If MyBase.Valid Then
                If isBaseSubLayer Then
                    _strName = "Default"
                End If

                CanTile = True
            End If
        End Sub

        Public Sub New(ByVal layer As IAnnotationSublayer, ByVal ID As String)
            ' Base construction uses the parent annotation layer; the sublayer itself only
            ' supplies the name, class ID and scale range.
            MyBase.New(DirectCast(layer.Parent, ILayer), LayerTypeEnum.LayerTypeAnnotation, ID)

            If MyBase.Valid Then
                Dim theLayer As ILayer = DirectCast(layer, ILayer)
                _strName = theLayer.Name

                _intAnnotationClassID = layer.AnnotationClassID

                ' Rechecked after the class ID is set, so a sublayer whose class has no Status 0
                ' rows becomes invalid.
                CheckIfLayerIsValid()

                If MyBase.Valid Then
                    ' A scale of 0 means no limit and is skipped. Otherwise the maximum is raised
                    ' to at least LowerScalerangeValue, and the minimum below is capped at
                    ' UpperScalerangeValue.
                    If theLayer.MaximumScale > 0 Then
                        MaximumScale = Math.Max(Constants.LowerScalerangeValue, CLng(theLayer.MaximumScale))
                    End If

                    If theLayer.MinimumScale > 0 Then
                        MinimumScale = Math.Min(Constants.UpperScalerangeValue, CLng(theLayer.MinimumScale))
                    End If

                    CanTile = True
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                ' The base layer name is used whenever no sublayer or "Default" name was stored.
                If Not String.IsNullOrEmpty(_strName) Then
                    Return _strName
                Else
                    Return MyBase.Name
                End If
            End Get
        End Property

        Friend Overrides Function GetSvgCodeForGraphics(ByVal mvProject As MVProject) As List(Of XElement)
            ' Yields no elements, so annotation output comes only from GetGeometriesAsSvg.
            Return New List(Of XElement)()
        End Function

        Friend Overrides Function GetGeometriesAsSvg(ByVal mvProject As MVProject) As List(Of XElement)
            Dim result As List(Of XElement) = MyBase.GetGeometriesAsSvg(mvProject)

            Dim objSpatialFilter As ISpatialFilter = DefineSpatialFilter(mvProject, Layer)
            Dim objCursor As ICursor = GetCursor(objSpatialFilter)

            If (Not objCursor Is Nothing) Then
                ' When the base call already produced elements, the annotation elements are nested
                ' inside the first one instead of being added beside it.
                If result.Count > 0 Then
                    result(0).Add(GetSVGFromCursor(mvProject, objCursor))
                Else
                    result.AddRange(GetSVGFromCursor(mvProject, objCursor))
                End If
            End If

            Return result
        End Function

        Private Function GetSVGFromCursor(ByVal objMVProject As MVProject, ByVal objCursor As ESRI.ArcGIS.Geodatabase.ICursor) As List(Of XElement)
            Dim result As New List(Of XElement)()

            ' The legend entry is cleared before export.
            _objLegendEntry = Nothing
            Dim objArcMapClipGeo As IGeometry = objMVProject.ArcGisHook.FocusMap.ClipGeometry

            ' The progress total counts all rows with no filter. For example, with 200 rows the
            ' 50th element reports 50*100/200 = 25 percent.
            Dim intAllFeaturesCount As Integer = Me.FeatureCount(Nothing)
            Dim objAnnotationFeature As IAnnotationFeature = TryCast(objCursor.NextRow(), IAnnotationFeature)
            Dim intCurFeatureNum As Integer = 0

            While Not objAnnotationFeature Is Nothing
                DoProgressStep(Name & ": exporting annotations", CInt(intCurFeatureNum * 100 / intAllFeaturesCount))
                intCurFeatureNum += 1

                Dim objElement As IElement = objAnnotationFeature.Annotation
                If Not objElement Is Nothing Then

                    ' Cloned so that unlocking and reprojecting do not alter the annotation stored
                    ' on the feature.
                    objElement = DirectCast(DirectCast(objAnnotationFeature.Annotation, IClone).Clone(), IElement)
                    objElement.Locked = False

                    Dim theGeometry As IGeometry = objElement.Geometry
                    ' Brings the text geometry into the project's spatial reference before
                    ' clipping or tiling.
                    theGeometry.Project(objMVProject.SpatialReference)
                    objElement.Geometry = theGeometry

                    If DoTile Then
                        ' In tiling mode the clipped elements go to the tile found from the text
                        ' coordinates, and the returned list stays empty.
                        _objTilingScheme.WriteGeometryIntoTile(GetTextCoordinates(DirectCast(objElement, ITextElement)), CheckElement(objElement, objArcMapClipGeo))
                    Else
                        result.AddRange(CheckElement(objElement, objArcMapClipGeo))
                    End If
                End If
                objAnnotationFeature = DirectCast(objCursor.NextRow(), IAnnotationFeature)
            End While

            Return result
        End Function

        Friend Overrides ReadOnly Property FeatureCount(ByVal queryFilter As IQueryFilter) As Integer
            Get
                If Not Layer Is Nothing Then

                    ' The layer is queried as a table, so the count follows the filter's where
                    ' clause. A missing layer reports -1.
                    Return CType(Layer, ITable).RowCount(queryFilter)
                Else
                    Return -1
                End If
            End Get
        End Property

        Private Sub CheckIfLayerIsValid()
            ' No project is passed, so the check never uses the clipping filter and tests only the
            ' attribute filter.
            Dim objSpatialFilter As ISpatialFilter = DefineSpatialFilter(Nothing, Layer)
            Dim objCursor As ICursor = GetCursor(objSpatialFilter)
            If objCursor IsNot Nothing Then
                ' One matching row is enough to keep the layer valid. If no cursor is obtained,
                ' Valid is left as it was.
                If objCursor.NextRow() Is Nothing Then
                    Valid = False
                End If
                If System.Runtime.InteropServices.Marshal.IsComObject(objCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objCursor)
            End If
        End Sub

        Private Function DefineSpatialFilter(ByVal objProject As MVProject, ByVal objFLayer As IFeatureLayer) As ISpatialFilter
            Dim objSpatialFilter As ISpatialFilter = Nothing

            ' With clipping, the project's spatial filter is used as is, and no Status or
            ' AnnotationClassID condition is added here.
            If NeedsClipping And (Not objProject Is Nothing) Then
                objSpatialFilter = objProject.SpatialFilter
            End If

            If Not objSpatialFilter Is Nothing Then
                ' Makes returned shapes come back in the project's spatial reference, read from
                ' the layer's shape field.
                objSpatialFilter.OutputSpatialReference(objFLayer.FeatureClass.ShapeFieldName) = objProject.SpatialReference
                objSpatialFilter.GeometryField = objFLayer.FeatureClass.ShapeFieldName
            Else
                Try
                    ' Any exception while inspecting fields is swallowed and Nothing is returned,
                    ' which makes the cursor search unfiltered.
                    If TypeOf (objFLayer) Is ITable Then
                        If (CType(objFLayer, ITable).FindField("Status") <> -1) And (CType(objFLayer, ITable).FindField("AnnotationClassID") <> -1) Then
                            objSpatialFilter = New SpatialFilter()
                            ' Limit rows to Status 0 and, when a class is set, to this annotation
                            ' class, only when both fields exist. The base sublayer keeps class -1,
                            ' which no row has, as its classes are exported by their own sublayers.
                            If _intAnnotationClassID = -1 And Not _blnIsBaseSubLayer Then
                                objSpatialFilter.WhereClause = "Status = 0"
                            Else
                                objSpatialFilter.WhereClause = "AnnotationClassID = " & _intAnnotationClassID & " and Status = 0"
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            Return objSpatialFilter
        End Function

        Private Function GetCursor(ByVal objSpatialFilter As ISpatialFilter) As ESRI.ArcGIS.Geodatabase.ICursor
            Dim myDisplayTable As IDisplayTable = DirectCast(Layer, IDisplayTable)
            Try
                ' If the filtered search throws, the search is repeated with no filter, so all
                ' rows are returned.
                Return myDisplayTable.SearchDisplayTable(objSpatialFilter, True)
            Catch ex As Exception
                Return myDisplayTable.SearchDisplayTable(Nothing, True)
            End Try
        End Function

    End Class
End Namespace
