' Holds a map template's window size, bounding-box styling and normalisation base, and reads or
' writes them as a "MapTemplate" XML element. The configured size stays unchanged, while
' CorrectWidthAndHeight fills in a separate corrected size that MapWindowSize returns once it is
' set. A zero width or height in the configured size marks the template as proportional.
Option Strict Off
Imports System.Xml.Serialization
Namespace Templates
Public Class TemplateMap
	Private _blnUseArcMapScale As Boolean
	Private _intBoundingThickness As Integer
	Private _objMapWindowSize As Coretools.MVSize
	Private _objOrigMapWindowSize As Coretools.MVSize

    Public Property BoundingBoxThickness As Integer
    Public Property BoundingBoxColor As String
    Public Property NormalisationBase As Integer
    Friend Property UseArcMapScale As Boolean
    Public ReadOnly Property UseProportionalWindowSize As Boolean
        Get
            ' A zero in either dimension means the size must be derived, so the window counts as
            ' proportional.
            If _objOrigMapWindowSize.Height = 0 Or _objOrigMapWindowSize.Width = 0 Then Return True
            Return False
        End Get
    End Property

	Friend ReadOnly Property MapWindowSize() As Coretools.MVSize
		Get
			' Falls back to the configured size until CorrectWidthAndHeight has filled in the
			' corrected one.
			If _objMapWindowSize.IsEmpty Then
				Return _objOrigMapWindowSize
			Else
				Return _objMapWindowSize
			End If
        End Get
	End Property

	Public Sub New()
        ' Width 0 with height 500 makes a new default template proportional.
        SetMapWindowSize(New Coretools.MVSize(0R, 500R))
		_objMapWindowSize = New Coretools.MVSize(0R, 0R)
        BoundingBoxThickness = 0
        NormalisationBase = 10000
        BoundingBoxColor = "Black"
        ResizeMap = True
	End Sub

    Public Property ResizeMap As Boolean

    Public Sub New(ByVal windowSize As Coretools.MVSize)
        SetMapWindowSize(windowSize)
        _objMapWindowSize = New Coretools.MVSize(0R, 0R)
        BoundingBoxThickness = 0
        NormalisationBase = 10000
        BoundingBoxColor = "Black"
        ResizeMap = True
	End Sub

	Friend Sub SetMapWindowSize(ByVal windowSize As Coretools.MVSize)
        _objOrigMapWindowSize = windowSize
    End Sub

    ''' <summary>
    ''' With height 500, thickness 10 and ratio 1.5, the corrected height is 480 and the width 720.
    ''' </summary>
    Friend Sub CorrectWidthAndHeight(ByVal dblSizeRatio As Double)
        ' A zero height leaves the corrected size unchanged.
        If _objOrigMapWindowSize.Height <> 0 Then
			_objMapWindowSize.Height = _objOrigMapWindowSize.Height - (2 * BoundingBoxThickness)
			If _objOrigMapWindowSize.Width = 0 Then
				_objMapWindowSize.Width = Helpers.ConvertHelpers.ConvertToInteger((dblSizeRatio * _objMapWindowSize.Height))
			Else
				_objMapWindowSize.Width = _objOrigMapWindowSize.Width - (2 * BoundingBoxThickness)
			End If
		End If
	End Sub
    Friend Sub DeSerialize(rootEle As XElement)
        Dim nodeMapTemplate = rootEle.Element("MapTemplate")
        If nodeMapTemplate IsNot Nothing Then
            Helpers.IOHelpers.DoDeSerialize(Me, nodeMapTemplate)
        End If
    End Sub

    Friend Sub Serialize(xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("MapTemplate")
        With xmlWriter
            ' The helper writes the members inside the element opened above, before it is closed.
            Helpers.IOHelpers.DoSerialize(Me, xmlWriter)
            .WriteEndElement()
            .Flush()
        End With
    End Sub
End Class
End Namespace
