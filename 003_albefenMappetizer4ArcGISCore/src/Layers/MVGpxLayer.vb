' Represents the GPX root entry as an MVLayer with fixed behaviour: it wraps no map layer, always
' reports the same name, always counts as active and part of the legend, and is never tiled.
Imports System.Web
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports albefen.Mappetizer4ArcGIS.Core.Modules
Imports albefen.Mappetizer4ArcGIS.Core.Geoprocessing
Imports System.IO.IsolatedStorage

Namespace Layers
    Public Class MVGpxLayer
        Inherits MVLayer

        Private _blnDoClickTable As Boolean
        Private _blnToolTipTextFlag As Boolean

        ''' <summary>
        ''' Passes Nothing as the wrapped layer, so validity is set here rather than derived; the
        ''' click-table and tooltip flags start True and nothing in this class changes them.
        ''' </summary>
        Public Sub New(ByVal ID As String)
            MyBase.New(Nothing, LayerTypeEnum.LayerTypeGPX, ID)
            MyBase.Valid = True
            _blnDoClickTable = True
            _blnToolTipTextFlag = True
            MyBase.CanTile = False
        End Sub

        Public ReadOnly Property DoClickTable() As Boolean
            Get
                Return _blnDoClickTable
            End Get
        End Property


        Public Overrides ReadOnly Property Name() As String
            Get
                Return "GPXRootLayer"
            End Get
        End Property


        ''' <summary>
        ''' Assignments have no effect, so the getter returns True regardless.
        ''' </summary>
        Public Overloads Overrides Property IsLayerPartOfLegend() As Boolean
            Get
                Return True
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

        Public ReadOnly Property ToolTipTextFlag() As Boolean
            Get
                Return _blnToolTipTextFlag
            End Get
        End Property

        Public Overrides ReadOnly Property IsActive() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Yields the constant "GPXRootLayer" through Name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class
End Namespace
