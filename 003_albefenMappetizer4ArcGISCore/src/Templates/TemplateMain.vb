' Holds the layout, color, font, title and printing settings of the main page template. The
' constructor loads the color scheme names from the design management XML files before it assigns
' any defaults, because the ColorScheme setter accepts only names from that list;
' UpdateSchemeColors later copies the chosen scheme's colors into the color properties. The tab
' container width depends on a minimum width that callers raise through TabContainerMinimumWidth
' and lower through ResetTabContainerMinimumWidth, and auto width keeps the width at or above that
' minimum. Serialize and DeSerialize write and read a MainTemplate element, adding TitleText and
' TabContainerWidth, which carry XmlIgnore, as separate elements.
Imports System.IO
Imports System.Web
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Linq
Imports System.Xml.Linq
Imports System.Drawing
Imports System.Drawing.Imaging
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.IOHelpers
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.DocumentElements
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.ConvertHelpers

Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Templates


    Public Class TemplateMain

#Region "Font Parameters"
        Private Const FontSizeNormal As Integer = 8
        Private Const FontSizeHeading As Integer = 10
#End Region

        Private _blnTabContainerIsVisible As Boolean
        Private _blnTabContainerWidthAuto As Boolean
        Private _blnShowMeasurementOnMap As Boolean = False
        Private _blnShowCoordinatesOnMap As Boolean = False
        Private _intContainerMinWidth As Integer
        ''' <summary>
        ''' Records every nonzero minimum width ever requested, with key and value equal, so that
        ''' Last gives the largest remaining one after a removal.
        ''' </summary>
        Private _lstSaveTabContainerMinWidth As SortedList(Of Integer, Integer)

        Private _lstAvailableColorSchemes As List(Of String)
        ''' <summary>
        ''' Pixel size of the title image, refreshed by the TitleImagePath setter and used by
        ''' TitleHeight.
        ''' </summary>
        Private _objTitleImageSize As New MVSize
        ''' <summary>
        ''' Explicit title height; empty means TitleHeight derives the value from the title image.
        ''' </summary>
        Private _strTitleHeight As String = String.Empty

        Private _strTitleImagePath As String = String.Empty

#Region "Styles"
        Private _strColorScheme As String = "anthracite"
#End Region

        Public Sub New()

            ' This must come before the ColorScheme assignment below: with no list, or a name
            ' missing from it, the setter ignores the value and the field keeps "anthracite".
            _lstAvailableColorSchemes = Me.GetAvailableColorSchemes(False)

            'Initialize the configuration fields
            FontGroup = "Roboto,sans-serif"
            HighlightColor = "red"

            ColorScheme = "anthracite"
            BackgroundColor = "#444"
            BackgroundColorElements = "silver"
            TitlebarColor = "lightgrey"
            ToolbarColor = "#ECE9D8"
            BorderColor = "gray"
            LinkColor = "gray"
            LinkHoverColor = "#000000"
            TabColor = "lightgrey"
            LightFontColor = "#7A7A7A"
            MapBackgroundColor = "#444"

            PrinterPageSize = "DIN A4"
            PrintingMetaInformation = True

            TitleText = String.Empty
            TitleSubText = String.Empty

            TitleImagePath = String.Empty
            TitleHeight = String.Empty

            TitleTemplatePath = String.Empty

            TitlePaneVisibility = TitlePaneVisibilityEnum.Visible
            UsePreloader = True
            ExcelExport = True
            IdentifyDockState = ContainerEntryShowEnum.EntryShowMainPage
            ContainerTheme = ContainerThemeEnum.TabContainer
            ' Setting this overwrites the IdentifyDockState assigned above, so the order of these
            ' two lines decides the final dock state.
            TabContainerIsVisible = True
            TabContainerAlignment = AlignmentEnum.AlignmentLeft
            ' Runs before _lstSaveTabContainerMinWidth exists; it works only because a value of 0
            ' short-circuits the AndAlso in the setter before the list is touched.
            TabContainerMinimumWidth = 0
            TabContainerWidth = Constants.TabContainerDefaultWidth
            DatagraphsAlwaysVisible = False
            DatagraphSelectionIsVisible = True
            ' With the minimum still 0, turning auto on keeps the width at the default.
            TabConainerWidthAuto = True
            _lstSaveTabContainerMinWidth = New SortedList(Of Integer, Integer)
        End Sub

#Region "Public Properties"

#Region "Config tool"
        Public Property ColorScheme() As String
            Get
                Return _strColorScheme
            End Get
            Set(ByVal value As String)
                'If color scheme is available then set it
                If Not _lstAvailableColorSchemes Is Nothing AndAlso _lstAvailableColorSchemes.Contains(value) Then
                    _strColorScheme = value
                End If
            End Set
        End Property

        Friend Property BackgroundColor As String
        Friend Property BackgroundColorElements As String
        Friend Property BorderColor As String
        Friend Property LinkColor As String
        Friend Property LinkHoverColor As String
        Friend Property MapBackgroundColor As String
        Friend Property TitlebarColor As String
        Friend Property ToolbarColor As String
        Friend Property TabColor As String
        Friend Property LightFontColor As String

        Public Property DatagraphsAlwaysVisible As Boolean
        Public Property DatagraphSelectionIsVisible As Boolean

        Public Property TabContainerIsVisible() As Boolean
            Get
                Return Me._blnTabContainerIsVisible
            End Get
            Set(ByVal value As Boolean)
                Me._blnTabContainerIsVisible = value
                ' if Container is not visible then set the correspondent parameters to the tooltips are always visible and info selection is visible to false
                If Not Me._blnTabContainerIsVisible Then
                    IdentifyDockState = ContainerEntryShowEnum.EntryShowNewPage
                    DatagraphsAlwaysVisible = False
                Else
                    IdentifyDockState = ContainerEntryShowEnum.EntryShowMainPage
                End If
            End Set
        End Property


        Public Property TabContainerAlignment As AlignmentEnum


        <XmlIgnore()> _
        Public Property TabContainerWidth As Integer

        Friend ReadOnly Property TabContainerWidthAsPercent As Integer
            Get
                ' Scales the width so that the default width maps to 20; for example, twice the
                ' default gives 40. CInt rounds the quotient to the nearest integer.
                Return CInt((Me.TabContainerWidth * 20 / Constants.TabContainerDefaultWidth))
            End Get
        End Property

        Friend ReadOnly Property TabContainerInnerWidth As Integer
            Get
                ' The inner width is the outer width minus a fixed 20 pixels.
                Return Me.TabContainerWidth - 20
            End Get
        End Property

        <XmlIgnore()> _
        Public Property TabConainerWidthAuto As Boolean
            Get
                Return Me._blnTabContainerWidthAuto
            End Get
            Set(value As Boolean)
                Me._blnTabContainerWidthAuto = value
                ' Switching auto on only enlarges the width up to the current minimum; switching
                ' it off leaves the width as it is.
                If Me._blnTabContainerWidthAuto Then
                    Me.TabContainerWidth = Math.Max(Me.TabContainerWidth, Me._intContainerMinWidth)
                End If
            End Set
        End Property

        <XmlIgnore()> _
        Public Property TabContainerMinimumWidth As Integer
            Get
                Return Me._intContainerMinWidth
            End Get
            Set(ByVal value As Integer)
                ' Every nonzero request is recorded, even one smaller than the current minimum, so
                ' that ResetTabContainerMinimumWidth can fall back to it later. Example: with a
                ' minimum of 300, setting 250 records {250, 300} and the minimum stays 300.
                If value <> 0 AndAlso Not _lstSaveTabContainerMinWidth.ContainsKey(value) Then
                    _lstSaveTabContainerMinWidth.Add(value, value)
                End If

                ' The minimum can only grow through this setter; lowering it is done by
                ' ResetTabContainerMinimumWidth.
                If value > Me._intContainerMinWidth Then
                    Me._intContainerMinWidth = value
                    If Me.TabConainerWidthAuto Then
                        Me.TabContainerWidth = Math.Max(Me.TabContainerWidth, Me._intContainerMinWidth)
                    End If
                End If
            End Set
        End Property

        Public Property TitlePaneVisibility As TitlePaneVisibilityEnum

        <XmlIgnore()> Public Property TitleText As String
        Public Property TitleSubText As String

        Public Property TitleTemplatePath As String
        Public Property TitleImagePath As String
            Get
                Return Me._strTitleImagePath
            End Get
            Set(ByVal value As String)
                ' An empty path resets the stored size; any other path is opened as a Bitmap just
                ' to read its pixel dimensions, and the file is released by the Using block.
                If String.IsNullOrEmpty(value) Then
                    Me._objTitleImageSize = New MVSize
                Else

                    Using objTitleImage As Bitmap = New Bitmap(value)

                        If Not objTitleImage Is Nothing Then
                            Me._objTitleImageSize = New MVSize(objTitleImage.Size.Width, objTitleImage.Size.Height)
                        End If
                    End Using
                End If
                Me._strTitleImagePath = value
            End Set
        End Property
        Friend ReadOnly Property TitleImageSize As MVSize
            Get
                Return Me._objTitleImageSize
            End Get
        End Property

        Public Property TitleHeight As String
            Get
                Dim result As String
                ' An explicit height wins; otherwise the height is 70px without an image, or the
                ' image height with a floor of 70. For example, a 120-pixel image gives "120px"
                ' and a 40-pixel image gives "70px".
                If Not String.IsNullOrEmpty(Me._strTitleHeight) Then
                    result = Me._strTitleHeight
                ElseIf String.IsNullOrEmpty(Me.TitleImagePath) Then
                    result = "70px"
                Else
                    result = Math.Max(70.0, Me.TitleImageSize.Height) & "px"
                End If
                Return result
            End Get
            Set(value As String)
                Me._strTitleHeight = value
            End Set
        End Property

        Public Property PrintingMetaInformation As Boolean

        Public Property PrinterPageSize As String

        Public Property ExcelExport As Boolean

        Public Property AdditionalCssPath As String

        Public Property UsePreloader As Boolean

        Public Property UseHtaccess As Boolean

        Public Property IdentifyDockState As ContainerEntryShowEnum

        Public Property ContainerTheme As ContainerThemeEnum

        Friend ReadOnly Property FontHeading As Font
            Get
                ' Uses only the first family in FontGroup, so "Roboto,sans-serif" yields "Roboto";
                ' each read creates a new Font object.
                Dim strFont As String = Me.FontGroup.Split(",".ToCharArray)(0)
                Return New Font(strFont, FontSizeHeading, Drawing.FontStyle.Regular)
            End Get
        End Property

        Friend ReadOnly Property FontNormal As Font
            Get
                Dim strFont As String = Me.FontGroup.Split(",".ToCharArray)(0)
                Return New Font(strFont, FontSizeNormal, Drawing.FontStyle.Regular)
            End Get
        End Property

        Friend ReadOnly Property FontColor As String
            Get
                ' The text is white only for the "anthracite" scheme and black for every other
                ' scheme.
                If ColorScheme = "anthracite" Then
                    Return "#fff"
                Else
                    Return "#000"
                End If
            End Get
        End Property

        Public Property FontGroup As String

        Public Property HighlightColor As String

        Public Property ShowCoordinatesOnMap As Boolean

        Public Property ShowMeasurementOnMap As Boolean

#End Region

#End Region

#Region "Methods"
        Public Function GetPrintPageWidthMM() As Double
            ' Sizes are in millimetres with the long side as width: DIN A3 gives 420 x 297, Letter
            ' gives 279.4 x 215.9, and any other value, including "DIN A4", falls back to 297 x
            ' 210. The match ignores case.
            Select Case Me.PrinterPageSize.ToLower
                Case "din a3" : Return 420
                Case "letter" : Return 279.4
                Case Else : Return 297
            End Select
        End Function

        Public Function GetPrintPageHeightMM() As Double
            Select Case Me.PrinterPageSize.ToLower
                Case "din a3" : Return 297
                Case "letter" : Return 215.9
                Case Else : Return 210
            End Select
        End Function

        ''' <summary>
        ''' Collects the name attribute of each ColorScheme element, first from
        ''' DesignManagementFilePath(False) and then, unless only black and white are wanted, from
        ''' DesignManagementFilePath(True) appended after it. If the first file is missing, the
        ''' result is empty; duplicates across the two files are kept.
        ''' </summary>
        Public Function GetAvailableColorSchemes(blnOnlyBlackWhite As Boolean) As List(Of String)
            Dim lstAvailableColorSchemes As New List(Of String)

            Dim strDesignManagementFilePath As String = IOHelpers.DesignManagementFilePath(False)

            If Not System.IO.File.Exists(strDesignManagementFilePath) Then
                Return lstAvailableColorSchemes
            End If

            Dim settings = New XmlReaderSettings()
            ' Fragment conformance lets the reader accept a file without a single root element.
            settings.ConformanceLevel = ConformanceLevel.Fragment
            settings.IgnoreWhitespace = True
            settings.IgnoreComments = True
            Dim xmlReader = Xml.XmlReader.Create(strDesignManagementFilePath, settings)

            If blnOnlyBlackWhite Then
                Dim intColors As Integer = 0
                ' The non-short-circuit And still calls Read once more after the second match, and
                ' the loop then stops. The name is compared without regard to case, but it is
                ' stored with the file's casing.
                While xmlReader.Read() And intColors < 2
                    If xmlReader.IsStartElement() AndAlso xmlReader.HasAttributes Then
                        If xmlReader.Name = "ColorScheme" Then
                            xmlReader.MoveToAttribute("name")
                            If xmlReader.Value.ToLower = "white" Or xmlReader.Value.ToLower = "anthracite" Then
                                lstAvailableColorSchemes.Add(xmlReader.Value)
                                intColors += 1
                            End If
                        End If
                    End If
                End While
            Else
                While xmlReader.Read()
                    If xmlReader.IsStartElement() AndAlso xmlReader.HasAttributes Then
                        If xmlReader.Name = "ColorScheme" Then
                            xmlReader.MoveToAttribute("name")
                            lstAvailableColorSchemes.Add(xmlReader.Value)
                        End If
                    End If
                End While
            End If

            xmlReader.Close()

            ' The second file is read only for the full list, and a missing second file still
            ' returns the schemes from the first one.
            If blnOnlyBlackWhite = False Then
                strDesignManagementFilePath = IOHelpers.DesignManagementFilePath(True)
                If Not System.IO.File.Exists(strDesignManagementFilePath) Then
                    Return lstAvailableColorSchemes
                End If
                settings = New XmlReaderSettings()
                settings.ConformanceLevel = ConformanceLevel.Fragment
                settings.IgnoreWhitespace = True
                settings.IgnoreComments = True
                xmlReader = XmlReader.Create(strDesignManagementFilePath, settings)

                While xmlReader.Read()
                    If xmlReader.IsStartElement() AndAlso xmlReader.HasAttributes Then
                        If xmlReader.Name = "ColorScheme" Then
                            xmlReader.MoveToAttribute("name")
                            lstAvailableColorSchemes.Add(xmlReader.Value)
                        End If
                    End If
                End While
                xmlReader.Close()
            End If

            Return lstAvailableColorSchemes
        End Function

        Friend Function GetTitleImagePathAsUrl(relative As Boolean) As String
            ' The exported image is always named "title" plus the lowercased extension of
            ' TitleImagePath, so "Logo.PNG" becomes title.png inside the export images folder.
            Dim strAbsoluteImagePath As String = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages), "title" & IO.Path.GetExtension(Me.TitleImagePath).ToLower)

            If relative Then
                ' The relative form joins only the last folder name of the images path with the
                ' file name, giving "./<folder>/title.png".
                Return "./" & IO.Path.GetFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathImages)) & "/" & IO.Path.GetFileName(strAbsoluteImagePath)
            Else
                Return strAbsoluteImagePath
            End If
        End Function

        ''' <summary>
        ''' Removes a previously recorded minimum width and recomputes the minimum as the largest
        ''' width still recorded, or 0 if none is left. Example: with {250, 300} recorded, removing
        ''' 300 leaves a minimum of 250. Under auto width, if the current width equals the removed
        ''' value, the width goes back to the default. An unknown width changes nothing.
        ''' </summary>
        Public Sub ResetTabContainerMinimumWidth(intRemoveWidth As Integer)
            If Me._lstSaveTabContainerMinWidth.ContainsKey(intRemoveWidth) Then
                _lstSaveTabContainerMinWidth.Remove(intRemoveWidth)
                If _lstSaveTabContainerMinWidth.Count > 0 Then
                    Me._intContainerMinWidth = _lstSaveTabContainerMinWidth.Last.Value
                Else
                    Me._intContainerMinWidth = 0
                End If

                If Me.TabConainerWidthAuto And Me.TabContainerWidth = intRemoveWidth Then
                    Me.TabContainerWidth = Constants.TabContainerDefaultWidth
                End If
            End If
        End Sub

#Region "Colorschemes"
        Friend Sub UpdateSchemeColors()

            ' Overwrites the color properties with the matching child elements of the current
            ' scheme's node; a color whose element is absent keeps its previous value, and nothing
            ' changes when the scheme has no node.
            Dim objXmlNode As Xml.XmlNode = GetColorSchemeNode(Me.ColorScheme)

            If objXmlNode IsNot Nothing Then
                GetColorfromNode(objXmlNode, "Background", Me.BackgroundColor)
                GetColorfromNode(objXmlNode, "BackgroundElements", Me.BackgroundColorElements)
                GetColorfromNode(objXmlNode, "Border", Me.BorderColor)
                GetColorfromNode(objXmlNode, "Link", Me.LinkColor)
                GetColorfromNode(objXmlNode, "LinkHover", Me.LinkHoverColor)
                GetColorfromNode(objXmlNode, "MapBackground", Me.MapBackgroundColor)
                GetColorfromNode(objXmlNode, "Titlebar", Me.TitlebarColor)
                GetColorfromNode(objXmlNode, "Toolbar", Me.ToolbarColor)
                GetColorfromNode(objXmlNode, "LightFont", Me.LightFontColor)
                GetColorfromNode(objXmlNode, "Tab", Me.TabColor)
            End If
        End Sub
#End Region

#End Region

        Friend Sub DeSerialize(ByVal rootEle As XElement)

            ' Both capitalizations of the element name are accepted.
            Dim mainEle As XElement = rootEle.Element("MainTemplate")
            If mainEle Is Nothing Then mainEle = rootEle.Element("mainTemplate")

            If mainEle IsNot Nothing Then
                DoDeSerialize(Me, mainEle)

                Dim titleTextEle As XElement = mainEle.Element("TitleText")
                If titleTextEle IsNot Nothing Then
                    Me.TitleText = titleTextEle.Value
                End If

                ' A stored width means it was fixed when saved, so auto width is switched off to
                ' keep it.
                Dim tabContainerWidthEle As XElement = mainEle.Element("TabContainerWidth")
                If tabContainerWidthEle IsNot Nothing Then
                    ' CInt throws if the element text is not numeric.
                    Me.TabContainerWidth = CInt(tabContainerWidthEle.Value)
                    Me.TabConainerWidthAuto = False
                End If

                ' Paths to files that no longer exist are cleared rather than kept.
                If Not System.IO.File.Exists(Me.AdditionalCssPath) Then
                    Me.AdditionalCssPath = String.Empty
                End If

                If Not System.IO.File.Exists(Me.TitleTemplatePath) Then
                    Me.TitleTemplatePath = String.Empty
                End If

                ' Setting an empty path also resets TitleImageSize through the setter.
                If Not System.IO.File.Exists(Me.TitleImagePath) Then
                    Me.TitleImagePath = String.Empty
                End If
            End If
        End Sub

        Friend Sub Serialize(ByVal xmlWriter As XmlWriter, exportProject As MVProject)
            With xmlWriter
                .WriteStartElement("MainTemplate")

                DoSerialize(Me, xmlWriter)

                ' The title is omitted when it equals the project name, so only a customized title
                ' is stored.
                If Not Me.TitleText = exportProject.Name Then
                    .WriteElementString("TitleText", Me.TitleText)
                End If

                ' The width is written only when auto width is off, matching DeSerialize, which
                ' turns auto off whenever it finds this element.
                If Not Me.TabConainerWidthAuto Then
                    .WriteElementString("TabContainerWidth", Me.TabContainerWidth.ToString)
                End If

                .WriteEndElement()

                xmlWriter.Flush()
            End With
        End Sub

        ''' <summary>
        ''' Because strColor is ByRef and the callers pass properties, VB copies each property in
        ''' and writes it back after the call, so a missing child element leaves the color
        ''' unchanged.
        ''' </summary>
        Private Sub GetColorfromNode(objXmlNode As Xml.XmlNode, strName As String, ByRef strColor As String)
            Dim objXmlNodeChild As Xml.XmlNode = objXmlNode.SelectSingleNode(strName)
            If objXmlNodeChild IsNot Nothing Then
                strColor = objXmlNodeChild.InnerText
            End If
        End Sub


    End Class
End Namespace
