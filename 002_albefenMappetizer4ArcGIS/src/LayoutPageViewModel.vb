' Backs the layout page of a wizard by binding the user's choices to the shared project
' (MainTemplate, DojoTemplate, LegendTemplate, SharedLayers and Overview). The constructor fills
' the lookup lists once: colour schemes from the main template, Dojo theme names from the enum,
' layer activity icons, and highlight colours and font families read from two design management
' files. Most setters write straight into the project and then raise change notices for the
' derived preview brushes, images and "Visible"/"Collapsed" strings that depend on them. Commands
' open file dialogs or switch the tab container layout, and they also notify the dependent
' properties.
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Xml
Imports System.Drawing
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Collections.ObjectModel
Namespace albefen.Mappetizer4ArcGIS
    Public Class LayoutPageViewModel
        Inherits WizardViewModelBase


        ''' <summary>
        ''' Font family entries from both design management files. The constructor appends to this
        ''' list, so entries from the second file follow those of the first.
        ''' </summary>
        Private _lstFontGroup As New List(Of DisplayListEntry)
        Private _lstDojoThemes As New List(Of String)
        Private _lstColorSchemes As New List(Of String)
        ''' <summary>
        ''' Highlight colour entries, filled the same way as the font list from the "SelectionColor"
        ''' elements of both design management files.
        ''' </summary>
        Private _lstHighlightColors As New List(Of DisplayListEntry)
        ''' <summary>
        ''' Preset layer activity icons plus a final entry with empty IconText. That last entry
        ''' stands for a custom icon text entered by the user.
        ''' </summary>
        Private _lstLayerActivityIcons As List(Of ActivityIcon)
        Private _cmdTabContainerLayoutCommand As ICommand
        Private _cmdTitleImageHandlingCommand As ICommand
        Private _cmdPathCommand As ICommand
        ''' <summary>
        ''' Held only in this view model and not written to Project. VisibilityBrivovio reads it.
        ''' </summary>
        Private _ShowSliderTool As Boolean


#Region "Konstruktor"
        ''' <summary>
        ''' The order matters: DojoTheme's setter and ColorSchemes both read _lstColorSchemes, so it
        ''' is loaded here before the view binds. Each CreateDisplayList pair reads the False path
        ''' and then the True path, and a file that does not exist adds nothing.
        ''' </summary>
        Sub New(ByVal newProject As albefen.Mappetizer4ArcGIS.Core.MVProject)
            MyBase.New(newProject)

            _lstColorSchemes = newProject.MainTemplate.GetAvailableColorSchemes(False)
            CreateDojoThemeList()
            CreateLayerAcivityIcons()
            CreateDisplayList(IOHelpers.DesignManagementFilePath(False), "SelectionColor", _lstHighlightColors)
            CreateDisplayList(IOHelpers.DesignManagementFilePath(True), "SelectionColor", _lstHighlightColors)
            CreateDisplayList(IOHelpers.DesignManagementFilePath(False), "FontFamily", _lstFontGroup)
            CreateDisplayList(IOHelpers.DesignManagementFilePath(True), "FontFamily", _lstFontGroup)
        End Sub
#End Region

        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return Project.IsValid
            End Get
        End Property

        Public ReadOnly Property ColorSchemesEnabled As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A new array on each read. The chosen text is stored as is in PrinterPageSize.
        ''' </summary>
        Public ReadOnly Property PrintPageSizes() As String()
            Get
                Return New String() {"DIN A4", "DIN A3", "Letter"}
            End Get
        End Property

        ''' <summary>
        ''' A null value, as a ComboBox may send while its items change, is ignored so the stored
        ''' page size is kept.
        ''' </summary>
        Public Property PrintPageSize() As String
            Get
                Return Project.MainTemplate.PrinterPageSize
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Project.MainTemplate.PrinterPageSize = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only the flat Dojo theme offers every colour scheme. Any other theme gets just the first
        ''' two. For example, with schemes {A, B, C, D} and the theme claro, the list shown is {A,
        ''' B}, while flat shows all four.
        ''' </summary>
        Public ReadOnly Property ColorSchemes As List(Of String)
            Get
                If DojoTheme <> [Enum].GetName(GetType(DojoThemeEnum), DojoThemeEnum.flat) Then
                    Dim strArr(1) As String
                    _lstColorSchemes.CopyTo(0, strArr, 0, 2)
                    Return New List(Of String)(strArr)
                Else
                    Return _lstColorSchemes
                End If
            End Get
        End Property

        ''' <summary>
        ''' Changing the scheme changes the colours behind the three preview rectangles, so their
        ''' brushes are re-announced to the view.
        ''' </summary>
        Public Property ColorScheme As String
            Get
                Return Project.MainTemplate.ColorScheme
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Project.MainTemplate.ColorScheme = value
                    OnPropertyChanged("BackgroundRect")
                    OnPropertyChanged("BackgroundElementsRect")
                    OnPropertyChanged("TitlebarRect")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each of these preview brushes looks up a named colour of the current scheme through
        ''' GetBrushFromColorScheme and is recomputed on every read.
        ''' </summary>
        Public ReadOnly Property BackgroundRect As System.Windows.Media.Brush
            Get
                Return GetBrushFromColorScheme("Background")
            End Get
        End Property

        Public ReadOnly Property BackgroundElementsRect As System.Windows.Media.Brush
            Get
                Return GetBrushFromColorScheme("BackgroundElements")
            End Get
        End Property

        Public ReadOnly Property TitlebarRect As System.Windows.Media.Brush
            Get
                Return GetBrushFromColorScheme("Titlebar")
            End Get
        End Property

        Public ReadOnly Property ContainerTheme As Integer
            Get
                ' TabContainer maps to 1 and AccordionContainer to 2. Any other container theme
                ' returns the Integer default of 0.
                Select Case Project.MainTemplate.ContainerTheme
                    Case ContainerThemeEnum.TabContainer
                        Return 1
                    Case ContainerThemeEnum.AccordionContainer
                        Return 2
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The names of every DojoThemeEnum member, in declaration order, built once in
        ''' CreateDojoThemeList.
        ''' </summary>
        Public ReadOnly Property DojoThemes As List(Of String)
            Get
                Return _lstDojoThemes
            End Get
        End Property

        ''' <summary>
        ''' Exposed as the enum name so it can bind to the DojoThemes strings. Enum.Parse in the
        ''' setter accepts exactly those names.
        ''' </summary>
        Public Property DojoTheme As String
            Get
                Return [Enum].GetName(GetType(DojoThemeEnum), Project.DojoTemplate.DojoTheme)
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Dim enDojoTheme As DojoThemeEnum = [Enum].Parse(GetType(DojoThemeEnum), value)
                    Project.DojoTemplate.DojoTheme = enDojoTheme
                    ' ColorSchemes is notified before the scheme is reset, so the view holds the
                    ' possibly shortened list by the time the new ColorScheme arrives.
                    OnPropertyChanged("ShowDojoTheme")
                    OnPropertyChanged("ColorSchemes")
                    ' The first scheme of the full list is also the first entry of the shortened
                    ' list. This keeps the selection valid for any theme, and it also raises the
                    ' brush notices through the ColorScheme setter.
                    ColorScheme = _lstColorSchemes(0)
                    OnPropertyChanged("ColorScheme")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Maps four of the Dojo themes to a preview image next to the application. Any other
        ''' theme, for example flat, gives Nothing, so no preview is shown.
        ''' </summary>
        Public ReadOnly Property ShowDojoTheme As BitmapImage
            Get
                Dim strImgName As String = String.Empty

                Select Case Project.DojoTemplate.DojoTheme
                    Case DojoThemeEnum.claro
                        strImgName = "themeClaro.png"
                    Case DojoThemeEnum.nihilo
                        strImgName = "themeNihilo.png"
                    Case DojoThemeEnum.soria
                        strImgName = "themeSoria.png"
                    Case DojoThemeEnum.tundra
                        strImgName = "themeTundra.png"
                End Select

                If String.IsNullOrEmpty(strImgName) Then
                    Return Nothing
                End If

                Dim u As New Uri(".\images\" & strImgName, UriKind.Relative)
                Return New BitmapImage(u)
            End Get
        End Property

        Public ReadOnly Property HighlightColors As List(Of DisplayListEntry)
            Get
                Return _lstHighlightColors
            End Get
        End Property

        ''' <summary>
        ''' The stored text is the value of a HighlightColors entry. HighlightRect turns it into a
        ''' brush, so the preview is re-announced on each change.
        ''' </summary>
        Public Property HighlightColor As String
            Get
                Return Project.MainTemplate.HighlightColor
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Project.MainTemplate.HighlightColor = value
                    OnPropertyChanged("HighlightRect")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ConvertHelpers.Text2Color parses the stored colour text, and GetBrushFromColor makes it
        ''' an opaque WPF brush.
        ''' </summary>
        Public ReadOnly Property HighlightRect As System.Windows.Media.Brush
            Get
                Dim color As Color = ConvertHelpers.Text2Color(Project.MainTemplate.HighlightColor)
                Return GetBrushFromColor(color)
            End Get
        End Property

        Public ReadOnly Property FontGroups As List(Of DisplayListEntry)
            Get
                Return _lstFontGroup
            End Get
        End Property

        ''' <summary>
        ''' The font group is a comma-separated CSS font list. ShowFontGroup derives its display
        ''' name from it, so that is notified here.
        ''' </summary>
        Public Property FontGroup As String
            Get
                Return Project.MainTemplate.FontGroup
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Project.MainTemplate.FontGroup = value
                    OnPropertyChanged("ShowFontGroup")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Takes the first family of the list and drops single quotes. For example, "'Open Sans',
        ''' Arial" gives "Open Sans". Split always returns at least one element, so an empty font
        ''' group gives an empty string.
        ''' </summary>
        Public ReadOnly Property ShowFontGroup As String
            Get
                Dim arrFontFamily As String() = Project.MainTemplate.FontGroup.Split(",".ToCharArray)
                If arrFontFamily.Length > 0 Then
                    Return arrFontFamily(0).Replace("'", "")
                End If
                Return String.Empty
            End Get
        End Property

        Public Property AdditionalCssPath As String
            Get
                Return Project.MainTemplate.AdditionalCssPath
            End Get
            Set(value As String)
                Project.MainTemplate.AdditionalCssPath = value
            End Set
        End Property


        ''' <summary>
        ''' The string matches a WPF Visibility name, so advanced controls appear only in expert
        ''' mode.
        ''' </summary>
        Public ReadOnly Property VisibilityAdvancedSettings As String
            Get
                If ExpertMode = True Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property

#Region "Commands"
        ''' <summary>
        ''' Created lazily and cached, so the view always binds to the same command instance.
        ''' </summary>
        Public ReadOnly Property PathCommand As ICommand
            Get
                If _cmdPathCommand Is Nothing Then
                    _cmdPathCommand = New RelayCommand(AddressOf ExecutePath, AddressOf CanExecutePath)
                End If
                Return _cmdPathCommand
            End Get
        End Property

        Private Function CanExecutePath(ByVal param As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The command parameter picks the target, compared in lower case: "title" edits the title
        ''' HTML template path and "css" edits the additional style sheet. The dialog starts at the
        ''' current path, and the project is changed only when the user confirms and the file
        ''' exists.
        ''' </summary>
        Private Sub ExecutePath(ByVal param As Object)
            Dim dlgFileSelection As New Microsoft.Win32.OpenFileDialog
            dlgFileSelection.Multiselect = False
            dlgFileSelection.CheckFileExists = True
            Select Case param.ToString.ToLower
                Case "title"
                    dlgFileSelection.Filter = "Logo (*.html, *.htm)|*.html;*.htm"
                    dlgFileSelection.FileName = Project.MainTemplate.TitleTemplatePath
                Case "css"
                    dlgFileSelection.Filter = "Logo (*.css)|*.css"
                    dlgFileSelection.FileName = Project.MainTemplate.AdditionalCssPath
            End Select
            If dlgFileSelection.ShowDialog AndAlso File.Exists(dlgFileSelection.FileName) = True Then
                Select Case param.ToString.ToLower
                    Case "title"
                        Project.MainTemplate.TitleTemplatePath = dlgFileSelection.FileName
                        ' Raised under the property name so bound text boxes show the new path,
                        ' because the project was written directly and not through the property
                        ' setter.
                        OnPropertyChanged("TitleTemplatePath")
                    Case "css"
                        Project.MainTemplate.AdditionalCssPath = dlgFileSelection.FileName
                        OnPropertyChanged("AdditionalCssPath")
                End Select
            End If
        End Sub


        Public ReadOnly Property TitleImageHandlingCommand As ICommand
            Get
                If _cmdTitleImageHandlingCommand Is Nothing Then
                    _cmdTitleImageHandlingCommand = New RelayCommand(AddressOf ExecuteTitleImageHandling, AddressOf CanExecuteTitleImageHandling)
                End If
                Return _cmdTitleImageHandlingCommand
            End Get
        End Property

        ''' <summary>
        ''' The image commands are enabled only while a project exists and reports itself valid.
        ''' </summary>
        Private Function CanExecuteTitleImageHandling(ByVal param As Object) As Boolean
            If Not IsNothing(Project) Then
                Return Project.IsValid
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Matching is case-insensitive because both sides are lowered. "ImageLoad" lets the user
        ''' pick a jpg, gif or png file, and "ImageRemove" clears the path to an empty string.
        ''' </summary>
        Private Sub ExecuteTitleImageHandling(ByVal param As Object)
            Select Case param.ToString.ToLower
                Case "ImageLoad".ToLower
                    Dim dlgFileSelection As New Microsoft.Win32.OpenFileDialog
                    dlgFileSelection.Filter = "Logo (*.jpg, *.gif, *.png)|*.jpg;*.gif;*.png"
                    dlgFileSelection.Multiselect = False
                    dlgFileSelection.FileName = Project.MainTemplate.TitleImagePath
                    dlgFileSelection.CheckFileExists = True
                    If dlgFileSelection.ShowDialog AndAlso File.Exists(dlgFileSelection.FileName) Then
                        Project.MainTemplate.TitleImagePath = dlgFileSelection.FileName
                        OnPropertyChanged("TitleImagePath")
                    End If

                Case "ImageRemove".ToLower
                    Project.MainTemplate.TitleImagePath = String.Empty
                    OnPropertyChanged("TitleImagePath")
            End Select
        End Sub

        Public Property TitleText As String
            Get
                Return Project.MainTemplate.TitleText
            End Get
            Set(ByVal value As String)
                Project.MainTemplate.TitleText = value
            End Set
        End Property

        Public Property TitleSubtext As String
            Get
                Return Project.MainTemplate.TitleSubText
            End Get
            Set(ByVal value As String)
                Project.MainTemplate.TitleSubText = value
            End Set
        End Property

        Public Property TitleImagePath As String
            Get
                Return Project.MainTemplate.TitleImagePath
            End Get
            Set(ByVal value As String)
                Project.MainTemplate.TitleImagePath = value
            End Set
        End Property

        Public Property TitleTemplatePath As String
            Get
                Return Project.MainTemplate.TitleTemplatePath
            End Get
            Set(ByVal value As String)
                Project.MainTemplate.TitleTemplatePath = value
            End Set
        End Property

        ''' <summary>
        ''' True whenever a title template path is stored. Unticking clears the path. Ticking writes
        ''' back the currently stored value.
        ''' </summary>
        Public Property UseTemplatePath As Boolean
            Get
                Return Not String.IsNullOrEmpty(Project.MainTemplate.TitleTemplatePath)
            End Get
            Set(ByVal value As Boolean)
                If value = False Then
                    Project.MainTemplate.TitleTemplatePath = String.Empty
                Else
                    Project.MainTemplate.TitleTemplatePath = Me.TitleTemplatePath
                End If

            End Set
        End Property

        ''' <summary>
        ''' Built from localized resources on each read. TitlePaneVisibility's setter matches
        ''' exactly these strings.
        ''' </summary>
        Public ReadOnly Property TitlePaneVisibilities As List(Of String)
            Get
                Dim lstString As New List(Of String)
                lstString.Add(My.Resources.Strings.LayoutPageView_TitlePaneVisible)
                lstString.Add(My.Resources.Strings.LayoutPageView_TitlePaneVisibleInFullscreen)
                lstString.Add(My.Resources.Strings.LayoutPageView_TitlePaneNotVisible)
                Return lstString
            End Get
        End Property

        ''' <summary>
        ''' Converts between the enum and its localized label. The getter falls back to the
        ''' "visible" label for any unknown value. The setter ignores text that matches none of the
        ''' three labels, leaving the stored value unchanged.
        ''' </summary>
        Public Property TitlePaneVisibility As String
            Get
                Select Case Project.MainTemplate.TitlePaneVisibility
                    Case TitlePaneVisibilityEnum.NotVisible
                        Return My.Resources.Strings.LayoutPageView_TitlePaneNotVisible
                    Case TitlePaneVisibilityEnum.visible
                        Return My.Resources.Strings.LayoutPageView_TitlePaneVisible
                    Case TitlePaneVisibilityEnum.VisibleInFullscreen
                        Return My.Resources.Strings.LayoutPageView_TitlePaneVisibleInFullscreen
                    Case Else
                        Return My.Resources.Strings.LayoutPageView_TitlePaneVisible
                End Select
            End Get
            Set(ByVal value As String)
                Select Case value
                    Case My.Resources.Strings.LayoutPageView_TitlePaneNotVisible
                        Project.MainTemplate.TitlePaneVisibility = TitlePaneVisibilityEnum.NotVisible
                    Case My.Resources.Strings.LayoutPageView_TitlePaneVisible
                        Project.MainTemplate.TitlePaneVisibility = TitlePaneVisibilityEnum.visible
                    Case My.Resources.Strings.LayoutPageView_TitlePaneVisibleInFullscreen
                        Project.MainTemplate.TitlePaneVisibility = TitlePaneVisibilityEnum.VisibleInFullscreen
                End Select
            End Set
        End Property


        ''' <summary>
        ''' Controls the free-text box for a custom icon. It is hidden only when the stored icons
        ''' have more than one element and, joined with commas, equal a preset's IconText. For
        ''' example, {"far fa-eye","far fa-eye-slash"} matches a preset and is hidden, while the
        ''' single element {""} of the custom entry is shown.
        ''' </summary>
        Public ReadOnly Property VisibilityLayerActivatingIconText As String
            Get
                If Project.LegendTemplate.LayerActivatingIcons.Length > 1 Then
                    Dim activityIcon As ActivityIcon = _lstLayerActivityIcons.Find(Function(l As ActivityIcon) l.IconText = String.Join(",", Project.LegendTemplate.LayerActivatingIcons))
                    If activityIcon IsNot Nothing Then
                        Return "Collapsed"
                    End If
                End If
                Return "Visible"
            End Get
        End Property

        ''' <summary>
        ''' The icons are stored as an array and edited as one comma-separated string. For example,
        ''' "fas fa-check," splits into {"fas fa-check", ""}, which joins back to the same text and
        ''' so still matches its preset.
        ''' </summary>
        Public Property LayerActivatingIconText As String
            Get
                Return String.Join(",", Project.LegendTemplate.LayerActivatingIcons)
            End Get
            Set(value As String)
                Dim arr As String() = value.Split(",".ToCharArray)
                Project.LegendTemplate.LayerActivatingIcons = arr
            End Set
        End Property

        ''' <summary>
        ''' A new collection is wrapped around the preset list on each read. Changes to the returned
        ''' collection do not reach _lstLayerActivityIcons.
        ''' </summary>
        Public ReadOnly Property LayerActivatingIcons As ObservableCollection(Of ActivityIcon)
            Get
                Return New ObservableCollection(Of ActivityIcon)(_lstLayerActivityIcons)
            End Get
        End Property

        ''' <summary>
        ''' The selected preset is the one whose IconText equals the stored icons joined by commas.
        ''' If none matches, the custom entry with empty IconText is returned, and the text box and
        ''' its visibility are re-announced so the custom value appears.
        ''' </summary>
        Public Property LayerActivatingIcon As ActivityIcon
            Get
                Dim activityIcon As ActivityIcon = _lstLayerActivityIcons.Find(Function(l As ActivityIcon) l.IconText = String.Join(",", Project.LegendTemplate.LayerActivatingIcons))
                If activityIcon Is Nothing = False Then
                    Return activityIcon
                End If
                OnPropertyChanged("LayerActivatingIconText")
                OnPropertyChanged("VisibilityLayerActivatingIconText")
                Return _lstLayerActivityIcons.Find(Function(l As ActivityIcon) String.IsNullOrEmpty(l.IconText))
            End Get
            Set(value As ActivityIcon)
                ' Choosing the custom entry stores {""} (one element), which makes
                ' VisibilityLayerActivatingIconText return "Visible" so the user can type the icon
                ' classes.
                Dim arr As String() = value.IconText.Split(",".ToCharArray)
                Project.LegendTemplate.LayerActivatingIcons = arr
                OnPropertyChanged("LayerActivatingIconText")
                OnPropertyChanged("VisibilityLayerActivatingIconText")
            End Set
        End Property

        Public Property UsePreloader As Boolean
            Get
                Return Project.MainTemplate.UsePreloader
            End Get
            Set(value As Boolean)
                Project.MainTemplate.UsePreloader = value
            End Set
        End Property

        Public Property PictureResizeOnMouseOver As Boolean
            Get
                Return Project.PictureResizeOnMouseOver
            End Get
            Set(value As Boolean)
                Project.PictureResizeOnMouseOver = value
                OnPropertyChanged("PictureResizeScaleFactor")
            End Set
        End Property

        ''' <summary>
        ''' Only shows the factor: "2" while resize on mouse over is on, empty otherwise. Writes
        ''' from the view are ignored, and the toggle above refreshes it.
        ''' </summary>
        Public Property PictureResizeScaleFactor As String
            Get
                If Me.PictureResizeOnMouseOver Then
                    Return 2.ToString
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                ' ohne eigene Funktion
            End Set
        End Property


        ''' <summary>
        ''' Anzeige des Tab-Containers
        ''' </summary>
        ''' <see cref="ExecuteTabContainerLayout(Object)"/>

        Public ReadOnly Property TabContainerLayoutCommand As ICommand
            Get
                If _cmdTabContainerLayoutCommand Is Nothing Then
                    _cmdTabContainerLayoutCommand = New RelayCommand(AddressOf ExecuteTabContainerLayout, AddressOf CanTabContainerLayout)
                End If
                Return _cmdTabContainerLayoutCommand
            End Get
        End Property

        ''' <summary>
        ''' Encodes the layout for the view: 3 when the tab container is hidden, 1 when it is
        ''' aligned left, 2 for any other alignment. HasTabContainer relies on 3 meaning hidden.
        ''' </summary>
        Public ReadOnly Property TabContainerLayout As Integer
            Get
                If Project.MainTemplate.TabContainerIsVisible = False Then
                    Return 3
                End If

                If Project.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentLeft Then
                    Return 1
                Else
                    Return 2
                End If
            End Get
        End Property

        ''' <summary>
        ''' Shown only when all three hold: the licence owner matches one of two fixed names
        ''' (case-insensitive), the tab container is visible, and more than one data graph is
        ''' returned by DataGraphs(True). With exactly one graph there is nothing to choose, so it
        ''' stays collapsed.
        ''' </summary>
        Public ReadOnly Property VisibilityDatagraphSelectionIsVisible As String
            Get
                If LicenseHelper.GetLicenseOwner.ToLower <> "Example Office".ToLower And LicenseHelper.GetLicenseOwner.ToLower <> "albefen" Then
                    Return "Collapsed"
                End If

                If Project.MainTemplate.TabContainerIsVisible = False Then
                    Return "Collapsed"
                End If

                If Project.DataGraphs(True).Count > 1 Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Needs a visible tab container and at least one data graph. Unlike the selection option,
        ''' it is not tied to the licence owner.
        ''' </summary>
        Public ReadOnly Property VisibilityDatagraphsAlwaysVisible As String
            Get
                If Project.MainTemplate.TabContainerIsVisible = False Then
                    Return "Collapsed"
                End If

                If Project.DataGraphs(True).Count > 0 Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property


        ''' <summary>
        ''' Datengraphen dauerhaft anzeigen
        ''' </summary>
        Public Property DatagraphsAlwaysVisible As Boolean
            Get
                Return Project.MainTemplate.DatagraphsAlwaysVisible
            End Get
            Set(value As Boolean)
                Project.MainTemplate.DatagraphsAlwaysVisible = value
            End Set
        End Property


        ''' <summary>
        ''' Datengraphenauswahl anzeigen
        ''' </summary>
        Public Property DatagraphSelectionIsVisible As Boolean
            Get
                Return Project.MainTemplate.DatagraphSelectionIsVisible
            End Get
            Set(value As Boolean)
                Project.MainTemplate.DatagraphSelectionIsVisible = value
            End Set
        End Property

        ''' <summary>
        ''' Tab-Container anzeigen
        ''' </summary>
        Public ReadOnly Property HasTabContainer() As Boolean
            Get
                If TabContainerLayout = 3 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property


        ''' <summary>
        ''' The view shows a "manual width" switch, so it is stored inverted as
        ''' TabConainerWidthAuto. The width and the minimum-width warning are re-announced because
        ''' their display depends on it.
        ''' </summary>
        Public Property TabContainerWidthManual() As Boolean
            Get
                Return Not Project.MainTemplate.TabConainerWidthAuto
            End Get
            Set(ByVal value As Boolean)
                Project.MainTemplate.TabConainerWidthAuto = Not value
                OnPropertyChanged("TabContainerWidth")
                OnPropertyChanged("TabContainerMinimumValue")
            End Set
        End Property

        Public Property TabContainerWidth() As Integer
            Get
                Return Project.MainTemplate.TabContainerWidth
            End Get
            Set(ByVal value As Integer)
                Project.MainTemplate.TabContainerWidth = value
                OnPropertyChanged("TabContainerMinimumValue")
            End Set
        End Property

        ''' <summary>
        ''' Returns a warning only while the width is below the template's minimum. For example,
        ''' width 200 with minimum 250 gives "(&lt;localized warning&gt;: 250px)". Otherwise it
        ''' returns an empty string.
        ''' </summary>
        Public ReadOnly Property TabContainerMinimumValue As String
            Get
                If Project.MainTemplate.TabContainerWidth < Project.MainTemplate.TabContainerMinimumWidth Then
                    Return "(" & My.Resources.Strings.LayoutPageView_TabMinimumWidthWarning & ": " & Project.MainTemplate.TabContainerMinimumWidth.ToString & "px)"
                Else
                    Return String.Empty
                End If

            End Get
        End Property


        ''' <summary>
        ''' Reads 0 when the project has no overview map, and writes are dropped in that case.
        ''' </summary>
        Public Property OverviewWidth() As Integer
            Get
                If IsNothing(Project.Overview) = False Then
                    Return Project.Overview.Width
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If IsNothing(Project.Overview) = False Then
                    Project.Overview.Width = value
                End If
            End Set
        End Property

        Public Property ShowSliderTool As Boolean
            Get
                Return _ShowSliderTool
            End Get
            Set(value As Boolean)
                _ShowSliderTool = value
            End Set
        End Property

        ''' <summary>
        ''' Needs expert mode, the slider tool switch, and a licence owner that matches one of two
        ''' fixed names (compared in upper case). All three conditions are always evaluated because
        ''' And does not short-circuit.
        ''' </summary>
        Public ReadOnly Property VisibilityBrivovio As String
            Get
                If ExpertMode And ShowSliderTool = True And (LicenseHelper.GetLicenseOwner.ToUpper = "EXAMPLEAGENCY" Or LicenseHelper.GetLicenseOwner.ToUpper = "ALBEFEN") Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property




#Region "SharedLayers"
        Public ReadOnly Property VisibilitySharedGeometry As String
            Get
                If ExpertMode = True Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property

        ''' <summary>
        ''' The slider properties in this region write straight into Project.SharedLayers.
        ''' </summary>
        Public Property SliderInOwnTab As Boolean
            Get
                Return Project.SharedLayers.UseOwnTab
            End Get
            Set(value As Boolean)
                Project.SharedLayers.UseOwnTab = value
            End Set
        End Property

        Public Property SliderUseAnimation As Boolean
            Get
                Return Project.SharedLayers.UseAnimation
            End Get
            Set(value As Boolean)
                Project.SharedLayers.UseAnimation = value
            End Set
        End Property

        ''' <summary>
        ''' With an activate button the legend settings below no longer apply, so their visibility
        ''' is re-announced.
        ''' </summary>
        Public Property SliderUseActivateButton As Boolean
            Get
                Return Project.SharedLayers.UseActivateButton
            End Get
            Set(value As Boolean)
                Project.SharedLayers.UseActivateButton = value
                OnPropertyChanged("VisibilitySharedLegendSettings")
            End Set
        End Property


        ''' <summary>
        ''' Packs two flags into one choice index: 0 means turnable and on, 1 means not turnable
        ''' (always on), 2 means turnable and off. The getter returns 1 whenever the legend is not
        ''' turnable, whatever LegendIsTurnedOn holds. The setter ignores other values.
        ''' </summary>
        Public Property SharedLegendSettings As Integer
            Get
                If Project.SharedLayers.LegendIsTurnable = False Then
                    Return 1
                Else
                    If Project.SharedLayers.LegendIsTurnedOn = True Then
                        Return 0
                    Else
                        Return 2
                    End If
                End If
            End Get
            Set(value As Integer)
                Select Case value
                    Case 0
                        Project.SharedLayers.LegendIsTurnedOn = True
                        Project.SharedLayers.LegendIsTurnable = True
                    Case 1
                        Project.SharedLayers.LegendIsTurnable = False
                        Project.SharedLayers.LegendIsTurnedOn = True
                    Case 2
                        Project.SharedLayers.LegendIsTurnable = True
                        Project.SharedLayers.LegendIsTurnedOn = False
                End Select
            End Set
        End Property

        Public ReadOnly Property VisibilitySharedLegendSettings As String
            Get
                If Project.SharedLayers.UseActivateButton = False Then
                    Return "Visible"
                Else
                    Return "Collapsed"
                End If
            End Get
        End Property


        ''' <summary>
        ''' Index 0 allows expanding the legend entries, and any other value forbids it. The
        ''' expanded option's visibility depends on this, so it is re-announced.
        ''' </summary>
        Public Property SharedShowLegendEntries As Integer
            Get
                If Project.SharedLayers.LegendCanExpanded = True Then
                    Return 0
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If value = 0 Then
                    Project.SharedLayers.LegendCanExpanded = True
                Else
                    Project.SharedLayers.LegendCanExpanded = False
                End If
                OnPropertyChanged("VisibilitySharedLegendIsExpanded")
            End Set
        End Property

        Public Property SharedIsLegendExpanded As Boolean
            Get
                Return Project.SharedLayers.LegendIsExpanded
            End Get
            Set(value As Boolean)
                Project.SharedLayers.LegendIsExpanded = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden while legend handling is automatic. Otherwise it is shown only if legend entries
        ''' may be expanded, so both LegendHandlingType and SharedShowLegendEntries raise it.
        ''' </summary>
        Public ReadOnly Property VisibilitySharedLegendIsExpanded As String
            Get
                If Project.LegendTemplate.Handling = LegendHandlingEnum.LegHandlingAuto Then
                    Return "Collapsed"
                Else
                    If Project.SharedLayers.LegendCanExpanded = True Then
                        Return "Visible"
                    Else
                        Return "Collapsed"
                    End If

                End If
            End Get
        End Property

#End Region


#Region "Legend"
        Public ReadOnly Property LegendHandlingTypes As List(Of String)
            Get
                Return New List(Of String)(New String() {My.Resources.Strings.LayoutPageView_LegendHandlingAsArcMap, My.Resources.Strings.LayoutPageView_LegendHandlingAuto})
            End Get
        End Property

        ''' <summary>
        ''' Localized labels map to LegendHandlingEnum. Unknown enum values read as the first label,
        ''' and unknown text leaves the stored value unchanged but still raises the visibility
        ''' notice.
        ''' </summary>
        Public Property LegendHandlingType As String
            Get
                Select Case Project.LegendTemplate.Handling
                    Case LegendHandlingEnum.LegHandlingAsArcMap
                        Return My.Resources.Strings.LayoutPageView_LegendHandlingAsArcMap
                    Case LegendHandlingEnum.LegHandlingAuto
                        Return My.Resources.Strings.LayoutPageView_LegendHandlingAuto
                    Case Else
                        Return My.Resources.Strings.LayoutPageView_LegendHandlingAsArcMap
                End Select
            End Get
            Set(ByVal value As String)
                If IsNothing(value) = False Then
                    Select Case value
                        Case My.Resources.Strings.LayoutPageView_LegendHandlingAsArcMap
                            Project.LegendTemplate.Handling = LegendHandlingEnum.LegHandlingAsArcMap
                        Case My.Resources.Strings.LayoutPageView_LegendHandlingAuto
                            Project.LegendTemplate.Handling = LegendHandlingEnum.LegHandlingAuto
                    End Select
                    OnPropertyChanged("VisibilitySharedLegendIsExpanded")
                End If
            End Set
        End Property
#End Region

#End Region

#Region "private subs"
        Private Function CanTabContainerLayout(ByVal param As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Parameter text is matched case-sensitively. Layout cases set visibility and alignment.
        ''' "MapOnly" only hides the container and keeps the last alignment. The container theme
        ''' cases change only the theme, while every call re-announces the four layout-dependent
        ''' properties.
        ''' </summary>
        Private Sub ExecuteTabContainerLayout(ByVal param As Object)
            Select Case param.ToString
                Case "LegendLeft"
                    Project.MainTemplate.TabContainerIsVisible = True
                    Project.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentLeft
                Case "LegendRight"
                    Project.MainTemplate.TabContainerIsVisible = True
                    Project.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentRight
                Case "MapOnly"
                    Project.MainTemplate.TabContainerIsVisible = False
                Case "TabContainer"
                    Project.MainTemplate.ContainerTheme = ContainerThemeEnum.TabContainer
                Case "AccContainer"
                    Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer
            End Select
            OnPropertyChanged("HasTabContainer")
            OnPropertyChanged("TabContainerLayout")
            OnPropertyChanged("VisibilityDatagraphsAlwaysVisible")
            OnPropertyChanged("VisibilityDatagraphSelectionIsVisible")
        End Sub

        ''' <summary>
        ''' Builds the preset icons, each pairing a comma-separated pair of icon classes with a
        ''' preview image from the images folder. The last entry gets a preview rendered from the
        ''' word "Neu" or "New", depending on the language setting.
        ''' </summary>
        Private Sub CreateLayerAcivityIcons()
            _lstLayerActivityIcons = New List(Of ActivityIcon)
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "far fa-check-square,far fa-square", .IconSource = New BitmapImage(New Uri(".\images\af1.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-check-square,far fa-square", .IconSource = New BitmapImage(New Uri(".\images\af2.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-square,far fa-square", .IconSource = New BitmapImage(New Uri(".\images\af3.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "far fa-plus-square,far fa-square", .IconSource = New BitmapImage(New Uri(".\images\af4.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-plus-square,far fa-square", .IconSource = New BitmapImage(New Uri(".\images\af5.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "far fa-check-circle,far fa-circle", .IconSource = New BitmapImage(New Uri(".\images\af6.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-check-circle,far fa-circle", .IconSource = New BitmapImage(New Uri(".\images\af7.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-circle,far fa-circle", .IconSource = New BitmapImage(New Uri(".\images\af8.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "far fa-times-circle,far fa-circle", .IconSource = New BitmapImage(New Uri(".\images\af9.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-times-circle,far fa-circle", .IconSource = New BitmapImage(New Uri(".\images\af10.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "far fa-eye,far fa-eye-slash", .IconSource = New BitmapImage(New Uri(".\images\af11.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-toggle-on,fas fa-toggle-off", .IconSource = New BitmapImage(New Uri(".\images\af12.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-check,", .IconSource = New BitmapImage(New Uri(".\images\af13.png", UriKind.Relative))})
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "fas fa-plus,fas fa-minus", .IconSource = New BitmapImage(New Uri(".\images\af14.png", UriKind.Relative))})
            Dim bmp As Bitmap
            If My.Settings.Language = "de" Then
                bmp = ConvertHelpers.StringToBitmap("Neu")
            Else
                bmp = ConvertHelpers.StringToBitmap("New")
            End If
            ' The rendered bitmap is saved as a PNG under a unique name in the temp path and then
            ' disposed. The BitmapImage reads the saved file by absolute URI, so the GDI+ bitmap
            ' is not needed after saving.
            Dim strFileName As String = IOHelpers.CreateUniqueFileName(Constants.TempPath, "tmp", New String() {"png"})
            bmp.Save(strFileName, Imaging.ImageFormat.Png)
            bmp.Dispose()
            _lstLayerActivityIcons.Add(New ActivityIcon With {.IconText = "", .IconSource = New BitmapImage(New Uri(strFileName, UriKind.Absolute))})
        End Sub

        Private Sub CreateDojoThemeList()
            _lstDojoThemes = New List(Of String)
            For Each strTheme As String In [Enum].GetNames(GetType(DojoThemeEnum))
                _lstDojoThemes.Add(strTheme)
            Next
        End Sub

        ''' <summary>
        ''' Scans the XML file as a fragment, so more than one root element is allowed. Each start
        ''' element named tagName that has attributes adds one entry, with its "name" attribute as
        ''' the display text. Elements without attributes are skipped, and a missing file leaves the
        ''' list as it was.
        ''' </summary>
        Private Sub CreateDisplayList(ByVal strFileName As String, tagName As String, ByVal list As List(Of DisplayListEntry))
            If File.Exists(strFileName) = True Then
                Dim readerSettings As New XmlReaderSettings
                readerSettings.ConformanceLevel = ConformanceLevel.Fragment
                readerSettings.IgnoreWhitespace = True
                readerSettings.IgnoreComments = True
                Dim reader As XmlReader
                reader = Xml.XmlReader.Create(strFileName, readerSettings)
                While reader.Read()
                    If reader.IsStartElement Then
                        If reader.HasAttributes And reader.Name = tagName Then
                            reader.MoveToAttribute("name")
                            list.Add(New DisplayListEntry With {.DisplayName = reader.Value, .Value = reader.ReadString()})
                        End If
                    End If
                End While
                reader.Close()
            End If
        End Sub



#End Region

#Region "Helper Functions"
        ''' <summary>
        ''' Asks ConvertHelpers for the colour of the given part ("Background", "BackgroundElements"
        ''' or "Titlebar") of the current scheme.
        ''' </summary>
        Private Function GetBrushFromColorScheme(ByVal name As String) As System.Windows.Media.Brush
            Dim color As Color = ConvertHelpers.GetColorFromColorScheme(Project.MainTemplate.ColorScheme, name)

            Return GetBrushFromColor(color)
        End Function

        ''' <summary>
        ''' Copies the red, green and blue channels into a WPF colour with alpha forced to 255, so
        ''' any transparency of the System.Drawing colour is dropped and the preview is always
        ''' opaque.
        ''' </summary>
        Private Function GetBrushFromColor(ByVal color As Color) As System.Windows.Media.Brush
            Return New System.Windows.Media.SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .B = color.B, .G = color.G, .R = color.R})
        End Function
#End Region


    End Class
End Namespace
