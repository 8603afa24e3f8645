Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Coretools
''' <summary>
''' SVG parser engine
''' </summary>
''' <remarks></remarks>
Friend Class MVParser
    Private _blnIsCurrentlyOpen As Boolean = False
    ''' <summary>
    ''' One shared parser serves the whole process, so only one SVG document is open at a time;
    ''' asking for another path replaces it.
    ''' </summary>
    Private Shared _objInstance As MVParser
    Private _objSvgDocument As XDocument
    Private _strSvgPath As String = String.Empty

    Protected Sub New(ByVal svgPath As String)
        _strSvgPath = svgPath
        Me.Indent = True
    End Sub

    ''' <summary>
    ''' Path of SVG document
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property SvgPath() As String
        Get
            Return _strSvgPath
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets whether XML SVG content should be indented.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Indent() As Boolean

    ''' <summary>
    ''' Instance of SVG parser (singleton)
    ''' </summary>
    ''' <param name="svgPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function Instance(ByVal svgPath As String) As MVParser
        ' An empty or missing path gives Nothing instead of a parser, so callers must check the
        ' result.
        If String.IsNullOrEmpty(svgPath) Then Return Nothing
        If _objInstance Is Nothing Then
            _objInstance = New MVParser(svgPath)
        Else
            ' The same path returns the existing instance with its open document intact. A
            ' different path first saves the current document to its old path.
            If Not _objInstance.SvgPath = svgPath Then
                _objInstance.StopDocumentWriting()
                _objInstance = New MVParser(svgPath)
            End If
        End If
        Return _objInstance
    End Function

    ''' <summary>
    ''' Gets SVG element with name and value 
    ''' </summary>
    ''' <param name="elementName"></param>
    ''' <param name="elementValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSVGElement(ByVal elementName As String, ByVal elementValue As Object) As XElement
        ' A single value is wrapped in a list so both overloads build the element the same way.
        Dim lstValues As New List(Of Object)
        lstValues.Add(elementValue)
        Return GetSVGElement(elementName, lstValues)
    End Function

    ''' <summary>
    ''' Gets SVG element with name and values
    ''' </summary>
    ''' <param name="elementName"></param>
    ''' <param name="elementValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSVGElement(ByVal elementName As String, ByVal elementValues As List(Of Object)) As XElement
        'svg version before the root phone of the xml file
        Dim svgElement As XElement = <<%= "{http://www.w3.org/2000/svg}" & elementName %>></>

        Return <<%= svgElement %>><%= From elementValue In elementValues Select elementValue %></>
    End Function

    ''' <summary>
    ''' Moves point (x) with left orientation to average base
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ShiftXPoint(ByVal dblLeft As Double) As Double
        ' Uses the current project's horizontal map offset and precision, with no earlier left
        ' value.
        Dim objProj As MVProject = ProjectFactory.GetProject()
        Return MVParser.ShiftXPoint(objProj.MapOffset.Width, objProj.Precision, dblLeft, 0)
    End Function

    ''' <summary>
    ''' Moves point (x) with width orientation to average base
    ''' </summary>
    ''' <param name="dblOffset"></param>
    ''' <param name="intPrecision"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ShiftXPoint(ByVal dblOffset As Double, ByVal intPrecision As Integer, ByVal dblLeft As Double) As Double
        Return MVParser.ShiftXPoint(dblOffset, intPrecision, dblLeft, 0)
    End Function

    ''' <summary>
    ''' Moves point (x) with width orientation to average base
    ''' </summary>
    ''' <param name="dblOffset"></param>
    ''' <param name="intPrecision"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ShiftXPoint(ByVal dblOffset As Double, ByVal intPrecision As Integer, ByVal dblLeft As Double, ByVal dblLeftBefore As Double) As Double
        Dim objProj As MVProject = ProjectFactory.GetProject()
        ' Scaled value minus offset minus the earlier left, rounded half away from zero. Example:
        ' left 10, factor 2, offset 5, earlier 0, precision 1 gives 15.0; 2.25 rounds to 2.3.
        Return Math.Round(dblLeft * objProj.NormalizeFactor - dblOffset - dblLeftBefore, intPrecision, System.MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Moves point (y) with higth orientation to average base
    ''' </summary>
    ''' <param name="dblTop"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ShiftyPoint(ByVal dblTop As Double) As Double
        Dim objProj As MVProject = ProjectFactory.GetProject()
        ' Uses the current project's vertical map offset and precision, with no earlier top value.
        Return MVParser.ShiftyPoint(objProj.MapOffset.Height, objProj.Precision, dblTop, 0)
    End Function

    ''' <summary>
    ''' Moves point (y) with higth orientation to average base
    ''' </summary>
    ''' <param name="dblOffset"></param>
    ''' <param name="intPrecision"></param>
    ''' <param name="dblTop"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared Function ShiftyPoint(ByVal dblOffset As Double, ByVal intPrecision As Integer, ByVal dblTop As Double) As Double
        Return MVParser.ShiftyPoint(dblOffset, intPrecision, dblTop, 0)
    End Function

    ''' <summary>
    ''' Moves point (y) with higth orientation to average base
    ''' </summary>
    ''' <param name="dblOffset"></param>
    ''' <param name="intPrecision"></param>
    ''' <param name="dblTop"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared Function ShiftyPoint(ByVal dblOffset As Double, ByVal intPrecision As Integer, ByVal dblTop As Double, ByVal dblTopBefore As Double) As Double
        Dim objProj As MVProject = ProjectFactory.GetProject()
        ' The scaled top is negated, so a larger map y gives a smaller SVG y. Example: offset 100,
        ' top 30, factor 2, earlier 0 gives 40.
        Return Math.Round(dblOffset + (dblTop * objProj.NormalizeFactor * -1) - dblTopBefore, intPrecision, System.MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Starts recording of SVG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartDocumentWriting()
        Me.StartDocumentWriting(False, Nothing, New List(Of XAttribute))
    End Sub

    ''' <summary>
    ''' Starts recording of SVG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartDocumentWriting(ByVal asFragment As Boolean)
        Me.StartDocumentWriting(asFragment, Nothing, New List(Of XAttribute))
    End Sub

    ''' <summary>
    ''' Starts recording of SVG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartDocumentWriting(ByVal asFragment As Boolean, ByVal rootAttributes As List(Of XAttribute))
        Me.StartDocumentWriting(asFragment, Nothing, rootAttributes)
    End Sub

    ''' <summary>
    ''' Starts recording of SVG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartDocumentWriting(ByVal asFragment As Boolean, ByVal documentType As XDocumentType)
        Me.StartDocumentWriting(asFragment, documentType, New List(Of XAttribute))
    End Sub

    ''' <summary>
    ''' Starts recording of SVG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartDocumentWriting(ByVal asFragment As Boolean, ByVal documentType As XDocumentType, ByVal rootAttributes As List(Of XAttribute))
        ' Without a path nothing is opened and the open flag stays False.
        If String.IsNullOrEmpty(_strSvgPath) Then Exit Sub
        _blnIsCurrentlyOpen = True

        'Document header for svg xml file
        If Not asFragment Then
            If documentType Is Nothing Then
                _objSvgDocument = New XDocument(GetSVGRootElement(rootAttributes))
            Else
                _objSvgDocument = New XDocument(documentType, GetSVGRootElement(rootAttributes))
            End If

            'Comment with author and software information
            Dim softwareInformation As String = My.Application.Info.ProductName + " " + Helpers.StringHelpers.CurrentSoftwareVersionShort + " by albefen (http://www.albefen.de)"
            Dim objComment As New XComment(String.Format("Author: {0}/Creator: {1};{2}", _
                                         My.Settings.LicenseAuthor, softwareInformation, My.Computer.Clock.LocalTime.ToString))

            ' AddFirst makes the comment the first node of the document, ahead of the document
            ' type when one is given.
            _objSvgDocument.AddFirst(objComment)
        Else
            ' A fragment has no root, no header and no comment; the first element added becomes
            ' its root.
            _objSvgDocument = New XDocument
        End If
    End Sub

    ''' <summary>
    ''' Stops recording of SVG and saves SVG to disk
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StopDocumentWriting()
        ' Repeated calls do nothing, and only a started document is written.
        If Not _blnIsCurrentlyOpen Then Exit Sub
        _blnIsCurrentlyOpen = False

        'Write file to disk
        If _objSvgDocument.Root Is Nothing Then
            ' Without a root an empty file is created, replacing any existing file; Dispose
            ' releases the handle at once.
            System.IO.File.Create(_strSvgPath).Dispose()
        Else
            Dim settings As New Xml.XmlWriterSettings
            settings.NewLineChars = vbCrLf 'default vbCrLf
            ' With None, line breaks inside text content are written unchanged.
            settings.NewLineHandling = Xml.NewLineHandling.None
            settings.Indent = Indent
            Using writer = Xml.XmlWriter.Create(_strSvgPath, settings)
                _objSvgDocument.Save(writer)
            End Using
        End If
        ' The document is released, so StartDocumentWriting must run again before more elements
        ' are added.
        _objSvgDocument = Nothing
    End Sub

    ''' <summary>
    ''' Add SVG element to existing svg object
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddElement(ByVal SVGElement As Object)
        If SVGElement Is Nothing Then Exit Sub

        ' An XDocument holds one root element: the first element added to a fragment becomes the
        ' root, and later ones nest inside it.
        If _objSvgDocument.Root Is Nothing Then
            _objSvgDocument.Add(SVGElement)
        Else
            _objSvgDocument.Root.Add(SVGElement)
        End If
    End Sub

    ''' <summary>
    ''' Add SVG elements to existing svg object
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddElements(ByVal SVGElements As List(Of XElement))
        If Not SVGElements Is Nothing Then
            For Each item As XElement In SVGElements
                Me.AddElement(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gets root element of SVG
    ''' </summary>
    ''' <param name="lstAttributes">additional svg attributes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSVGRootElement(ByVal lstAttributes As List(Of XAttribute)) As XElement
        'svg version before the root phone of the xml file
        Dim svgElement As XElement = <svg xmlns="http://www.w3.org/2000/svg" xmlns:mvns="http://www.mappetizer.de" xmlns:xlink="http://www.w3.org/1999/xlink"></svg>

        ' Nothing means no extra attributes beyond the namespace declarations.
        If Not lstAttributes Is Nothing Then
            For Each objAttribute As XAttribute In lstAttributes
                ' An attribute whose name already exists on the root makes Add throw.
                svgElement.Add(objAttribute)
            Next
        End If
        Return svgElement
    End Function

End Class
End Namespace
