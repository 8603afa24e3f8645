' Exports a map project as a folder of web files. ExportArcMapFrame sets the normalisation factor
' and builds the folder layout. It then copies static support files and writes the overview,
' legends, layer files, HTML, CSS and JavaScript, and finally waits for the background copy
' threads. The shared folder dictionary is filled by InitializeFolders and read by ExportMap,
' WriteVariableJS, WriteBingMapJS, the copy threads and, from outside, GetProjectPath, so all of
' them rely on folder setup having run first. GetBaseStyles separately turns the project's
' template settings into CSS class rules for each kind of generated graphic.
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.IO

Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Html
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.Constants
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.IOHelpers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.Utils
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.AOHelpers

Namespace Management
Public Class ExportFactory

    ''' <summary>
    ''' Shared by all instances and replaced with a new dictionary on every InitializeFolders call;
    ''' it stays Nothing until the first export, which GetProjectPath handles by returning an empty
    ''' string.
    ''' </summary>
    Private Shared _lstMainFolders As Dictionary(Of ExportPathEnum, String) ' List with main folders
    ''' <summary>
    ''' Set from the project's export path in InitializeFolders; it must not exist yet, and the HTML
    ''' export and .htaccess copy target it directly.
    ''' </summary>
    Private _objExportMainFolder As DirectoryInfo = Nothing ' Main folder (export folder)
    ''' <summary>
    ''' Held for the whole export; every private helper reads it, including the greybox and Dojo
    ''' copy threads running on other threads.
    ''' </summary>
    Private _objProject As MVProject ' Layer object which describes the current MXD file
    ''' <summary>
    ''' Backing field of the shared RasterFormat property, so a value set through any instance
    ''' applies to all of them.
    ''' </summary>
    Private Shared _RasterFormat As RasterFormatEnum

    Public Sub New()
        ' Every construction resets the shared raster format to Png, overwriting a value assigned
        ' before the instance was created.
        RasterFormat = RasterFormatEnum.Png
    End Sub

    ''' <remarks>needed only during export because standard pathes comes from properties of project</remarks>
    Public Shared Function GetProjectPath(exportPath As ExportPathEnum) As String
        ' Answers from the dictionary built by the latest InitializeFolders; before any export, or
        ' for a key not registered there, the result is String.Empty, so callers have to cope with
        ' an empty path.
        If _lstMainFolders IsNot Nothing AndAlso _lstMainFolders.ContainsKey(exportPath) Then
            Return _lstMainFolders(exportPath)
        ElseIf _lstMainFolders IsNot Nothing AndAlso _lstMainFolders.ContainsKey(exportPath) Then
            Return _lstMainFolders(exportPath)
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Property RasterFormat As RasterFormatEnum
        Get
            Return _RasterFormat
        End Get
        Set(value As RasterFormatEnum)
            _RasterFormat = value
        End Set
    End Property

    Public Shared Function GetBaseStyles(ByVal intStyleTypes As StyleTypeEnum) As List(Of String)
        ' Uses the project held by ProjectFactory; the two-argument overload does all the work.
        Return GetBaseStyles(intStyleTypes, ProjectFactory.GetProject())
    End Function

    ''' <summary>
    ''' Each style type appends its own fixed set of CSS rule strings; a StyleTypeEnum value not
    ''' listed in the Select Case returns an empty list. Sizes come from the template fonts'
    ''' SizeInPoints and are concatenated as numbers followed by "pt".
    ''' </summary>
    Public Shared Function GetBaseStyles(intStyleTypes As StyleTypeEnum, exportProject As MVProject) As List(Of String)
        Dim strFontGroup As String = exportProject.MainTemplate.FontGroup
        Dim strBackgroundColorElements As String = exportProject.MainTemplate.BackgroundColorElements
        Dim strBackgroundColor As String = exportProject.MainTemplate.BackgroundColor

        ' Shared by the legend, site info, chart, graph and about cases; pointer-events:none keeps
        ' the text from catching mouse events meant for the graphics under it.
        Dim strFontNormal As String = ".normal { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;pointer-events:none }"
        Dim strFontNormalLink As String = "a.linkcompany { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt; fill:#FFA814 }"

        Dim aryStyledefn As New List(Of String)
        With aryStyledefn
            Select Case intStyleTypes
                Case StyleTypeEnum.StyleForScalebar
                    ' Define class for scaling tool (massArea)
                    Dim strMassElementStyle As String
                    ' Subtraction binds tighter than & in Visual Basic, so the size is reduced
                    ' before it is concatenated: a 10 pt normal font yields font-size:9pt for the
                    ' scale bar text.
                    strMassElementStyle = ".massTxt { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints - 1 & "pt;pointer-events:none }"
                    ' These two rules are left without a closing brace on purpose; the If below
                    ' appends either the opacity declaration with the brace or just the brace.
                    Dim strMassElementOn As String = ".massOn { fill:" & strBackgroundColorElements & ";stroke:" & exportProject.ScalingTool.LineColor & ";shape-rendering:optimizeSpeed;pointer-events:none"
                    Dim strMassElementOff As String = ".massOff { fill:" & strBackgroundColor & ";stroke:" & exportProject.ScalingTool.LineColor & ";shape-rendering:optimizeSpeed;pointer-events:none"

                    ' Transparency of bar object 60%
                    If exportProject.ScalingTool.IsActivated Then
                        ' With the scaling tool activated, both bar segments get 60 % fill
                        ' opacity; otherwise they are drawn fully opaque.
                        strMassElementOn += ";fill-opacity:0.6 }"
                        strMassElementOff += ";fill-opacity:0.6 }"
                    Else
                        strMassElementOn += " }"
                        strMassElementOff += " }"
                    End If

                    .Add(strMassElementStyle)
                    .Add(strMassElementOn)
                    .Add(strMassElementOff)

                Case StyleTypeEnum.StyleForSiteinfo
                    ' Unlike the company link, which has a fixed orange fill, this link takes the
                    ' template's border color.
                    Dim strFontNormalLink2 As String = "a.linknormal { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;fill:" & exportProject.MainTemplate.BorderColor & " }"
                    .Add(strFontNormal)
                    .Add(strFontNormalLink2)
                    .Add(strFontNormalLink)

                Case StyleTypeEnum.StyleForLegend
                    .Add(strFontNormal)

                Case StyleTypeEnum.StyleForChart, StyleTypeEnum.StyleForGraph ' Charts
                    .Add(strFontNormal)
                    ' Charts and graphs share the normal font and axis and gridline rules; charts
                    ' add vertical and horizontal bar labels and bars filled with TabColor, while
                    ' graphs get left and right y-axis labels and bars with a stroke only.
                    If (intStyleTypes = StyleTypeEnum.StyleForChart) Then
                        .Add(".barLabelV { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;text-anchor:end }")
                        .Add(".barLabelH { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;text-anchor:middle }")
                        .Add(".axisLabel { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;text-anchor:end }") ' vertical achsis
                        ' Axis headers use the heading font one point smaller, e.g. a 12 pt
                        ' heading gives 11pt.
                        .Add(".axisText { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontHeading.SizeInPoints - 1 & "pt;text-anchor:middle }") ' Header of the vertical axsis
                        .Add(".gridline { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }") ' vertical 
                        .Add(".axis { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }") ' horizontal
                        ' Bar charts
                        .Add(".bar { fill:" & exportProject.MainTemplate.TabColor & ";stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }")
                    Else ' Graph 
                        .Add(".xAxisLabelH { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;text-anchor:middle }")
                        .Add(".yAxisLabelL { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt;text-anchor:end }") ' vertical achsis
                        .Add(".yAxisLabelR { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints & "pt }") ' vertical achsis
                        .Add(".axisText { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontHeading.SizeInPoints - 1 & "pt;text-anchor:middle }") ' Header of the vertical axsis
                        .Add(".gridline { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }") ' vertical 
                        .Add(".axis { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }") ' horizontal
                        .Add(".bar { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }")
                    End If

                Case StyleTypeEnum.StyleForAbout
                    .Add(strFontNormal)
                    .Add(strFontNormalLink)

                Case StyleTypeEnum.StyleForMap
                    Dim strColor As String = String.Empty
                    ' Only the "anthracite" color scheme sets white tooltip text; for any other
                    ' scheme the fill is left out and the default text color applies.
                    If exportProject.MainTemplate.ColorScheme = "anthracite" Then
                        strColor = ";fill:#FFF"
                    End If
                    ' The addition is done before concatenation, so a 10 pt normal font gives
                    ' tooltips at 11pt.
                    Dim strFontTooltips As String = ".mapTipText { font-family:" & strFontGroup & ";font-size:" & exportProject.MainTemplate.FontNormal.SizeInPoints + 1 & "pt" & strColor & ";}"
                    .Add(strFontTooltips)
                    .Add(".LTxt { font-family:" & strFontGroup & ";baseline-shift:20%;pointer-events:none }") ' centering for text aligning in letterrow
                    .Add(".LTxtM { font-family:" & strFontGroup & ";pointer-events:none }")

                Case StyleTypeEnum.StyleForOptimizedRaster
                    ' Several image-rendering declarations are listed because browsers drop values
                    ' they do not understand, so each engine keeps the last one it accepts and
                    ' scales thumbnails without smoothing.
                    .Add(".thImg {image-rendering:optimizeSpeed;image-rendering:-moz-crisp-edges;image-rendering:optimize-contrast;image-rendering:-webkit-optimize-contrast;-ms-interpolation-mode: nearest-neighbor;}")

                Case StyleTypeEnum.StyleForShareGeometryStat
                    .Add(".gridline { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;pointer-events:none }") ' vertical 
                    .Add(".axis { stroke:" & exportProject.MainTemplate.BorderColor & ";stroke-width:1;pointer-events:none }") ' horizontal
                    Dim strRectBorderColor As String = "black"
                    ' Borders thicker than 2 switch the statistic rectangle's outline from black
                    ' to the elements' background color.
                    If exportProject.MapTemplate.BoundingBoxThickness > 2 Then strRectBorderColor = strBackgroundColorElements
                    .Add(".statRect { fill:" & exportProject.MainTemplate.ToolbarColor &
                            ";stroke:" & strRectBorderColor & ";stroke-width:1;shape-rendering:optimizeSpeed }") ' statistic rectangle

            End Select
        End With
        Return aryStyledefn
    End Function

    ''' <summary>
    ''' Main method for exporting ArcMap file to html5 code
    ''' Will invoke methods for creating all export folders and initialize them
    ''' </summary>
    Public Function ExportArcMapFrame(exportProject As MVProject) As Boolean

        ' The project must be stored first because GetNormalisationFactor and every later step
        ' read it from this field, not from the parameter.
        _objProject = exportProject
        ' Computed before anything is written, so the layer, overview and legend steps all see the
        ' same NormalizeFactor.
        GetNormalisationFactor()

        ' Update UI and properties
        _objProject.Update()

        ' Initialize export folders
        If Not InitializeFolders(_objProject.ExportPath) Then
            ' Folder setup already showed a message box; returning here means no map, HTML or
            ' JavaScript files are written.
            Return False
        End If

        My.Settings.Count = 0 ' Reset meter for overview map

        ' Export overview map
        _objProject.Overview.Reset()
        ' The overview is reset before layers are added so content from a previous export is not
        ' carried over.
        _objProject.Overview.AddOverviewLayers(_objProject.Layers)
        _objProject.Overview.AddBackgroundLayer(_objProject.BackgroundLayers)
        _objProject.Overview.Save(_objProject)

        ' Runs after the overview and before the layer export; both use the folders and factor set
        ' above.
        Legend.LegendContainer.SaveSeparateLegendsForLayers(_objProject)

        ' Export map
        ExportMap()

        ' Export html files
        WriteHtmlFile()

        ' The Bing key file is only needed when a Bing Maps layer is present.
        If _objProject.HasBingMaps Then
            ' js for virtual earth map
            WriteBingMapJS()
        End If

        ' Export JS files for variables (layer, setup)
        WriteVariableJS()

        ' remove temporary file geodatabase
        _objProject.DoMessaging("Remove temporary files", False)
        ' Directory.Delete with the recursive flag removes the folder and its contents. Any failure is
        ' swallowed, so the export still reports success.
        Try
            If Directory.Exists(TempFgdbName) Then ' remove temporary file geodatabase
                Directory.Delete(TempFgdbName, True)
            End If
        Catch ex As Exception

        End Try


        _objProject.DoMessaging("Wait for outstanding threads", False)
        ' The greybox, Dojo and Font Awesome copies were started as background threads during
        ' folder setup and registered with ThreadFactory; this is where the export waits on them
        ' before it reports success.
        ThreadFactory.Instance().WaitForThreads()
        ' Runs last, after all files have been written, so the layer state it resets is no longer
        ' needed by the export.
        _objProject.ResetLayersWithAutoCombo()
        Return True
    End Function


    ''' <summary>
    ''' Example: a full extent of 2000 by 500 with NormalisationBase 1000 gives 1000 / 2000 = 0.5; a
    ''' base of 0 means no scaling and sets the factor to 1. A zero-size extent with a non-zero base
    ''' divides a Double by zero, which yields Infinity rather than an exception.
    ''' </summary>
    Private Sub GetNormalisationFactor()
        Dim dblBiggerSide As Double
        dblBiggerSide = Math.Max(_objProject.FullExtent.Width, _objProject.FullExtent.Height)
        If _objProject.MapTemplate.NormalisationBase = 0 Then
            _objProject.NormalizeFactor = 1
        Else
            _objProject.NormalizeFactor = _objProject.MapTemplate.NormalisationBase / dblBiggerSide
        End If
    End Sub


    ''' <summary>
    ''' Export the svg files for the layers and the raster data
    ''' </summary>
    Private Sub ExportMap()

        ' LayerContainer builds the layer objects from the project and writes their files into the
        ' embfiles folder, so InitializeFolders must have filled the dictionary first.
        Dim objLayerContainer As LayerContainer = New LayerContainer(_objProject)

        ' Create layers and export them to files
        objLayerContainer.Save(_lstMainFolders(ExportPathEnum.ExportPathEmbfiles))

    End Sub


    ''' <summary>
    ''' Export the index.html file
    ''' </summary>
    Private Sub WriteHtmlFile()

        ' index.html goes to the main export folder; Save(False) writes the normal page and
        ' Save(True), further down, the print page, which is only written when the toolbar shows
        ' printing.
        Dim objHtmlExport = New HtmlExport() With {.ExportFolder = _objExportMainFolder.FullName, .Project = _objProject}
        objHtmlExport.Save(False)

        Dim strFolder As String = GetProjectPath(ExportPathEnum.ExportPathEmbfiles)
        CssExport.WriteStyleCss(_objProject, strFolder)
        ' The identify print stylesheet is only useful when identify results can be printed, so
        ' both flags must be set.
        If _objProject.HasIdentifies AndAlso _objProject.ToolbarTemplate.ShowPrint Then
            CssExport.WriteIdentifyprintCss(_objProject, strFolder)
        End If
        If _objProject.ToolbarTemplate.ShowPrint Then objHtmlExport.Save(True)

    End Sub

    ''' <summary>
    ''' Export the embfiles/variables.js file
    ''' containing all variables for the layer configuration and all variables 
    ''' which will change by the user modifications
    ''' </summary>
    Private Sub WriteVariableJS()
        ' The JavaScript variables go to embfiles; as with the HTML, a second print variant is
        ' written only when printing is shown.
        Dim objJavascriptExport = New JavascriptExport With {.ExportFolder = _lstMainFolders(ExportPathEnum.ExportPathEmbfiles),
                                                                 .Project = _objProject}
        objJavascriptExport.Save(False)
        If _objProject.ToolbarTemplate.ShowPrint Then objJavascriptExport.Save(True)
    End Sub

    ''' <summary>
    ''' as the name of this function says ...
    ''' only needed when you include bing maps in  your project otherwise skipp this
    ''' </summary>
    Private Sub WriteBingMapJS()
        ' Writes a small script with one function that returns the key, overwriting any existing
        ' file and using the encoding GetEncoding returns for EncodingAnsi.
        Dim strFilename As String = System.IO.Path.Combine(_lstMainFolders(ExportPathEnum.ExportPathEmbfiles), "bingmapkey.js")
        Using sw = New System.IO.StreamWriter(strFilename, False, GetEncoding(EncodingEnum.EncodingAnsi))
            sw.WriteLine("function mv_getBingMapKey() {")
            ' Without a configured key a placeholder string is returned so the generated script
            ' stays valid JavaScript.
            If String.IsNullOrEmpty(_objProject.BingMapKey) Then
                sw.WriteLine("return ""YourBingMapsKey"";")
            Else
                sw.WriteLine("return """ & _objProject.BingMapKey & """;")
            End If
            sw.WriteLine("}")
            sw.Flush()
            sw.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Export folders are initialized.
    ''' </summary>
    Private Function InitializeFolders(strExportPath As String) As Boolean

        ' Holds a label for the current step so the message box can tell which part of the folder
        ' setup failed.
        Dim strFolder As String = "undefined"
        _objExportMainFolder = New DirectoryInfo(strExportPath)

        ' Initialize Project Path List
        _lstMainFolders = New Dictionary(Of ExportPathEnum, String)
        ' All eleven target paths are registered up front, even though only the main and images
        ' folders are created here; embfiles is created later and the others appear when
        ' directories are copied into them.
        _lstMainFolders.Add(ExportPathEnum.ExportPathImages, IO.Path.Combine(_objExportMainFolder.FullName, "images"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathLinks, IO.Path.Combine(_objExportMainFolder.FullName, "links"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathDatabase, IO.Path.Combine(_objExportMainFolder.FullName, "dbfiles"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathDojo, IO.Path.Combine(_objExportMainFolder.FullName, "dojoroot"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathFontAwesome, IO.Path.Combine(_objExportMainFolder.FullName, "font-awesome"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathClusterSym, IO.Path.Combine(_objExportMainFolder.FullName, "clustersym"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathGreybox, IO.Path.Combine(_objExportMainFolder.FullName, "greybox"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathPictures, IO.Path.Combine(_objExportMainFolder.FullName, "pictures"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathSymbols, IO.Path.Combine(_objExportMainFolder.FullName, "symbols"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathEmbfiles, IO.Path.Combine(_objExportMainFolder.FullName, "embfiles"))
        _lstMainFolders.Add(ExportPathEnum.ExportPathSvgTiles, IO.Path.Combine(_objExportMainFolder.FullName, "svg"))

        Try
            ' check that folders do not exist
            If _objExportMainFolder.Exists Then
                strFolder = "main folder exists"
                Throw New ApplicationException("folder exists")
            End If

            ' create export folders
            strFolder = "create main folder"
            _objExportMainFolder.Create()
            ' Verifies that the folder really exists after Create and throws otherwise, which the
            ' Catch turns into the message box.
            CheckFolder(_objExportMainFolder)

            strFolder = "create image folder"
            Directory.CreateDirectory(_lstMainFolders(ExportPathEnum.ExportPathImages))
            CheckFolder(_lstMainFolders(ExportPathEnum.ExportPathImages))

            ' The result of the detailed setup becomes the overall result, so a failed copy also
            ' makes ExportArcMapFrame return False.
            Return InitializeExportFolderForSVG()

        Catch ex As Exception
            MessageBox.Show("Problems in creating export folders (" & strFolder & ")",
                            "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    Private Function InitializeExportFolderForSVG() As Boolean
        Dim strFolder As String = String.Empty
        ' Updated before each risky step so the error message names the step that threw.
        Dim strFolderType As String = "undefined"
        Try

            ' The .htaccess file is copied only when the template asks for it and the utilities
            ' folder actually provides one.
            If _objProject.MainTemplate.UseHtaccess And File.Exists(GetUtilitiesPath(".htaccess")) Then
                ' Copy .htaccess file that you can recognize the compressed javascript file on your webserver
                strFolderType = "copy .htaccess file"
                File.Copy(GetUtilitiesPath(".htaccess"), IO.Path.Combine(_objExportMainFolder.FullName, ".htaccess"))
            End If

            'Create subfolders in embfiles folder
            strFolderType = "create folder embfiles"
            strFolder = _lstMainFolders(ExportPathEnum.ExportPathEmbfiles)
            ' embfiles has to exist before the script, CSS, XML and HTML copies below write into
            ' it.
            Directory.CreateDirectory(strFolder)
            CheckFolder(strFolder)


            'copy JS and JSON from tools folder to folder embfiles
            strFolderType = "copy javascript and json files"
            ' A file missing after copying throws here and is reported under the "copy javascript
            ' and json files" step.
            CopyJavascriptJsonFiles(strFolder)
            If File.Exists(_objProject.MainTemplate.AdditionalCssPath) Then
                ' copy css from inside project folder
                strFolderType = "copy own css file"
                ' A user-supplied stylesheet, when the file exists, is always stored as
                ' add_style.css regardless of its own name.
                File.Copy(_objProject.MainTemplate.AdditionalCssPath, IO.Path.Combine(strFolder,  "add_style.css"))
            End If

            If _objProject.Gazetteer.IsActivated Then
                strFolderType = "copy addressmatch.xml"
                File.Copy(GetUtilitiesPath("addressmatch.xml"), IO.Path.Combine(strFolder, "addressmatch.xml"))
            End If
            If _objProject.HasDatagraphs Or _objProject.HasIdentifiesAsChart Then
                File.Copy(GetUtilitiesPath("chart.html"), IO.Path.Combine(strFolder, "chart.html"))
            End If


            ' Copy pictures
            strFolderType = "copy pictures folder"
            ' Copied with overwrite enabled, so the pictures folder is created if missing and any
            ' existing files are replaced.
            My.Computer.FileSystem.CopyDirectory(GetUtilitiesPath("pictures"), _lstMainFolders(ExportPathEnum.ExportPathPictures), True)


            ' copy clustersym folder
            If _objProject.HasClusterSymbolic Then
                strFolderType = "copy clustersym folder"
                My.Computer.FileSystem.CopyDirectory(GetUtilitiesPath("clustersym"), _lstMainFolders(ExportPathEnum.ExportPathClusterSym), True)
            End If
            ' Prepare database connection
            If _objProject.DatabaseSettings.IsActivated Then
                strFolderType = "copy dbfiles folder"
                My.Computer.FileSystem.CopyDirectory(GetUtilitiesPath("dbfiles"), _lstMainFolders(ExportPathEnum.ExportPathDatabase), True)
                ' The SQLite file is copied only for an "sqlite:" data source with a configured
                ' path, and silently skipped when that file does not exist.
                If _objProject.DatabaseSettings.DataSourceNamePrefix = "sqlite:" And Not String.IsNullOrEmpty(_objProject.DatabaseSettings.SQLiteSource) Then
                    ' Copy sqlite source if exists
                    If File.Exists(_objProject.DatabaseSettings.SQLiteSource) Then
                        Dim strTargetSqliteFile As String = Path.Combine(_lstMainFolders(ExportPathEnum.ExportPathDatabase), Path.GetFileName(_objProject.DatabaseSettings.SQLiteSource))
                        File.Copy(_objProject.DatabaseSettings.SQLiteSource, strTargetSqliteFile)
                    End If
                End If
            End If


            ' Copy greybox
            If _objProject.HasDatagraphs Or _objProject.HasIdentifies Or _objProject.HasArcMapAttributeHyperlinks Then
                strFolderType = "copy greybox entries"
                ' The greybox copy runs on a background thread, so it cannot keep the process
                ' alive on its own, and it is registered so ExportArcMapFrame can wait for it;
                ' errors raised inside that thread are not caught by this Try block.
                If Directory.Exists(System.IO.Path.Combine(GetUtilitiesPath("tools"), "greybox")) Then
                    ' With GreyBox Version we need  both folders greybox and dojoroot
                    Dim myTask2 = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Me.CopyGreyBoxAsync))
                    myTask2.Name = "CopyGreybox"
                    myTask2.IsBackground = True
                    myTask2.Start()
                    ThreadFactory.Instance.AddThread(myTask2)
                End If
            End If

            ' Copy Dojo framework
            If _objProject.DojoTemplate.DojoUsage = DojoTypeEnum.CopyDojo Then
                ' When the configured Dojo source folder is missing, the project setting is
                ' changed to use the CDN instead of failing the export.
                If Directory.Exists(_objProject.DojoTemplate.DojoSourcePath) Then
                    ' With GreyBox Version we need  both folders greybox and dojoroot
                    strFolderType = "copy Dojo files"
                    Dim myTask = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf CopyDojoAndFontAwesomeAsync))
                    myTask.Name = "CopyDojo"
                    myTask.IsBackground = True
                    myTask.Start()
                    ThreadFactory.Instance.AddThread(myTask)
                Else
                    ' We do not have dojo files, so use the CDN server
                    _objProject.DojoTemplate.DojoUsage = DojoTypeEnum.CDNServer
                End If
            End If

            strFolderType = "copy symbols folder"
            ' CopyDirectory without the overwrite flag throws if a target file already exists; the
            ' folder is freshly created here, so that only arises on a repeated copy.
            My.Computer.FileSystem.CopyDirectory(GetUtilitiesPath("symbols"), _lstMainFolders(ExportPathEnum.ExportPathSymbols))

            ' Adding to exportfolder
            If File.Exists(_objProject.MainTemplate.TitleImagePath) Then
                ' copy image of toolbar but first remove existing image
                Dim pathOfTitleImagePath As String = _objProject.MainTemplate.GetTitleImagePathAsUrl(False)
                ' The title image URL path may point into a subfolder that does not exist yet, so
                ' it is created before copying.
                If Not Directory.Exists(Path.GetDirectoryName(pathOfTitleImagePath)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(pathOfTitleImagePath))
                End If
                strFolderType = "copy title image " & pathOfTitleImagePath
                File.Copy(_objProject.MainTemplate.TitleImagePath, pathOfTitleImagePath)
                ' If the copy did not produce the file, the title image path is cleared; when the
                ' source is missing from the start, the path is left as it was.
                If Not File.Exists(pathOfTitleImagePath) Then
                    ' If there is problem to copy file then reset this path to empty string
                    _objProject.MainTemplate.TitleImagePath = String.Empty
                End If
            End If

            If File.Exists(_objProject.SiteInfo.LogoPath) Then
                ' copy logo of company
                Dim pathOfLogo As String = _objProject.SiteInfo.GetLogoPathAsUrl(false)
                If Not Directory.Exists(Path.GetDirectoryName(pathOfLogo)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(pathOfLogo))
                End If
                strFolderType = "copy logo " & pathOfLogo
                File.Copy(_objProject.SiteInfo.LogoPath, pathOfLogo)
                If Not File.Exists(pathOfLogo) Then
                    ' If there is problem to copy file then reset this path to empty string
                    _objProject.SiteInfo.LogoPath = String.Empty
                End If
            Else
                ' Unlike the title image, a missing logo source clears the logo path.
                _objProject.SiteInfo.LogoPath = String.Empty
            End If
            'Adding metatext.txt

            If File.Exists(_objProject.SiteInfo.LegendTextPath) Then
                strFolderType = "copy meta textfile " & _objProject.SiteInfo.LegendTextPath
                Dim pathMeta As String = _objProject.SiteInfo.GetLegendTextURL(False)
                If Not Directory.Exists(Path.GetDirectoryName(pathMeta)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(pathMeta))
                End If
                ' The legend text file is copied to the location given by its URL path, with any
                ' missing folder created first.
                File.Copy(_objProject.SiteInfo.LegendTextPath, pathMeta)
                If Not File.Exists(pathMeta) Then
                    ' If there is problem to copy file then reset this path to empty string
                    _objProject.SiteInfo.LegendTextPath = String.Empty
                End If
            Else
                ' A missing legend text source clears the path, in the same way as the logo.
                _objProject.SiteInfo.LegendTextPath = String.Empty
            End If

        Catch ex As Exception
            ' Any exception in the synchronous steps ends up here; background copy threads report
            ' nothing through this path.
            MessageBox.Show("Problems in creating export folders (" & strFolderType & ")",
             "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs on its own thread and reads the shared folder dictionary, which must not be replaced
    ''' until the thread is done.
    ''' </summary>
    Private Sub CopyGreyBoxAsync()
        ' Copy greybox folder as now we have own code in the client code with it
        My.Computer.FileSystem.CopyDirectory(Path.Combine(GetUtilitiesPath("tools"), "greybox"), _lstMainFolders(ExportPathEnum.ExportPathGreybox))
    End Sub

    ''' <summary>
    ''' Runs on its own thread; Dojo is copied first, then Font Awesome, into the folders registered
    ''' in InitializeFolders.
    ''' </summary>
    Private Sub CopyDojoAndFontAwesomeAsync()
        ' Copy the dojo library without themes and resources (to save space)
        My.Computer.FileSystem.CopyDirectory(_objProject.DojoTemplate.DojoSourcePath, _lstMainFolders(ExportPathEnum.ExportPathDojo))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(GetUtilitiesPath("tools"), "font-awesome"), _lstMainFolders(ExportPathEnum.ExportPathFontAwesome))
    End Sub


    ''' <summary>
    ''' Builds the list of client scripts from the project's features and copies them from the
    ''' utilities embfiles folder. syslib.js, viewboxtile.js and terms_json.js are always included.
    ''' Example: a project whose only feature is a gazetteer that shows attributes (not Web
    ''' Mercator) gets syslib, viewboxtile, gazetteer, identify, selrecords and terms_json.
    ''' </summary>
    Private Sub CopyJavascriptJsonFiles(strToFolder As String)
        Dim FromFolder As String = GetUtilitiesPath("embfiles")

        Dim strFiles As New List(Of String)
        strFiles.Add("syslib.js")
        If _objProject.HasIdentifiesAsChart Or _objProject.HasDatagraphs Or _objProject.HasClusterSymbolic Or _objProject.SharedLayers.IsActivated Then
            strFiles.Add("tools.js")
        End If
        If _objProject.HasTables Or _objProject.Query.IsActivated Then
            strFiles.Add("table.js")
        End If
        strFiles.Add("viewboxtile.js")
        If _objProject.HasWmsLayers Or _objProject.HasWmtsLayers Or _objProject.HasGpxLayers Or _objProject.HasMapTileServers(False) Or _objProject.HasWebService Or IsWebMercator(_objProject) Then
            ' Use webtools.js if you have a mapserver layer or wmts layers
            strFiles.Add("webtools.js")
        End If
        If _objProject.HasGpxLayers Then
            ' Use this only if you have a gpxlayer
            strFiles.Add("gpx.js")
        End If
        ' Use db.js if you want to use db based scripts and have a local database or if you want to use html5-file system api
        If _objProject.DatabaseSettings.IsActivated Then
            strFiles.Add("db.js")
        End If
        If _objProject.Gazetteer.IsActivated Then
            strFiles.Add("gazetteer.js")
        End If
        ' And binds tighter than Or in Visual Basic, so identify.js is added for identifies, for
        ' an activated gazetteer showing attributes, or for an activated parcel search showing
        ' attributes.
        If _objProject.HasIdentifies Or (_objProject.Gazetteer.IsActivated And _objProject.Gazetteer.ShowAttributes Or _objProject.ParcelSearch.IsActivated And _objProject.ParcelSearch.ShowAttributes) Then
            strFiles.Add("identify.js")
        End If

        If _objProject.Query.IsActivated Then
            strFiles.Add("query.js")
        End If

        If _objProject.Query.IsActivated Or _objProject.ZoomTo.IsActivated Or _objProject.HasIdentifies Or _objProject.Gazetteer.IsActivated Or _objProject.ParcelSearch.IsActivated Then
            strFiles.Add("selrecords.js")
        End If

        If _objProject.SharedLayers.HasSliders Then
            strFiles.Add("slider.js")
        End If

        If _objProject.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
            strFiles.Add("osmterms_json.js")
        End If
        strFiles.Add("terms_json.js")

        For Each strFile As String In strFiles
            ' File.Copy throws if the target already exists or the source is missing; either way
            ' the exception reaches the caller's Catch, as does the check below.
            File.Copy(Path.Combine(FromFolder, strFile), Path.Combine(strToFolder, strFile))
            If Not File.Exists(Path.Combine(strToFolder, strFile)) Then
                ' If there is problem in copying file
                Throw New MappetizerException(My.Resources.Strings.Err_SourceCanNotCopy & ": " & strFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Check if specific folder exists
    ''' </summary>
    ''' <param name="strFolder"></param>
    ''' <remarks></remarks>
    Private Sub CheckFolder(strFolder As String)
        ' The string overload checks the directory on disk directly, so no refresh is needed.
        If Not Directory.Exists(strFolder) Then
            Throw New MappetizerException(My.Resources.Strings.Err_SourceCanNotCreate & ": " & strFolder)
        End If
    End Sub

    ''' <summary>
    ''' Check if specific folder exists
    ''' </summary>
    ''' <param name="objFolder"></param>
    ''' <remarks></remarks>
    Private Sub CheckFolder(objFolder As DirectoryInfo)
        ' DirectoryInfo caches whether the folder exists from when it was constructed, before
        ' Create was called; without Refresh a newly created folder would still be reported as
        ' missing.
        objFolder.Refresh()
        If Not objFolder.Exists Then
            Throw New MappetizerException(My.Resources.Strings.Err_SourceCanNotCreate & ": " & objFolder.Name)
        End If
    End Sub
End Class
End Namespace
