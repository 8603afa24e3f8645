Option Strict On
Option Explicit On

Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Represents a geo simplification choice as member of enumeration GeoSimplificationEnum
''' </summary>
''' <remarks></remarks>
Public Class GeoSimplification

    Private _strName As String
    Private _intID As GeoSimplificationEnum

    ''' <summary>
    ''' Initializes a new choice of geo simplification
    ''' </summary>
    ''' <param name="ID">Choice for geo simplification</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ID As GeoSimplificationEnum)
        _intID = ID
        ' Only these three values get a name. Any other value leaves Name as Nothing.
        Select Case ID
            Case GeoSimplificationEnum.GeoSimplificationNone
                ' The display text comes from the resource strings, so it is localized and not
                ' taken from the enum member name.
                _strName = My.Resources.Strings.LayerPageView_GeoSimplificationNone
            Case GeoSimplificationEnum.GeoSimplificationGeneralize
                _strName = My.Resources.Strings.LayerPageView_GeoSimplificationGeneralize
            Case GeoSimplificationEnum.GeoSimplificationSmooth
                _strName = My.Resources.Strings.LayerPageView_GeoSimplificationSmooth
        End Select
    End Sub

    ''' <summary>
    ''' Name of the geo simplification choice
    ''' </summary>
    ''' <value></value>
    ''' <returns>Entry name</returns>
    ''' <remarks></remarks>
    ReadOnly Property Name() As String
        Get
            Return _strName
        End Get
    End Property

    ''' <summary>
    ''' Choices for geo simplification
    ''' </summary>
    ''' <value></value>
    ''' <returns>Choice for geo simplification</returns>
    ''' <remarks></remarks>
    ReadOnly Property ID() As GeoSimplificationEnum
        Get
            Return _intID
        End Get
    End Property

End Class
End Namespace
