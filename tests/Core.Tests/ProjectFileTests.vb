Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management

' ProjectFactory keeps the project it builds in a Shared field: tests that call CreateProject must not run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProjectFileTests

    <Fact>
    Public Sub SavedProjectOpensWithTheSettingsTheWizardChanged()
        Using standIn As New StandInMap()
            Dim messages As String = String.Empty
            ' Each setting changed below lives in a different part of the project: templates,
            ' scaling tool, site info and one layer. The file must therefore carry all of them.
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            project.ExportPath = Path.Combine(standIn.Folder, "web")
            project.MainTemplate.ExcelExport = False
            project.ToolbarTemplate.ShowPrint = True
            project.DojoTemplate.DojoTheme = DojoThemeEnum.Nihilo
            project.ScalingTool.MapscaleChangeable = False
            project.SiteInfo.Author = "Tester"
            Dim towns = CType(project.GetLayerByName("towns"), MVFeatureLayer)
            towns.IsLayerPartOfLegend = False
            towns.IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsTable
            ' The second file is written from the reopened project and then compared with the
            ' first.
            Dim saved = Path.Combine(standIn.Folder, "city.ampx"), savedAgain = Path.Combine(standIn.Folder, "again.ampx")
            Assert.True(project.Serialize(saved))

            ' A second project from the factory reads the file back. DeSerialize writes its
            ' problems into messages, which must stay empty here.
            Dim opened = New ProjectFactory().CreateProject(standIn.Application(), messages)
            Assert.True(opened.DeSerialize(saved, messages))
            Assert.Equal(String.Empty, messages)
            Assert.Equal(project.ExportPath, opened.ExportPath)
            Assert.Equal(IdentifyTypeEnum.IdentifyAsTable, CType(opened.GetLayerByName("towns"), MVFeatureLayer).IdentifySettings.IdentifyType)
            ' All that was saved came back: saved again, the file is the same.
            Assert.True(opened.Serialize(savedAgain))
            Assert.Equal(File.ReadAllText(saved), File.ReadAllText(savedAgain))
        End Using
    End Sub

    <Fact>
    Public Sub FileThatIsNoProjectOrHasNoExportFolderIsReported()
        Using standIn As New StandInMap()
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            Dim exportPath = project.ExportPath
            Dim other = Path.Combine(standIn.Folder, "other.ampx")
            ' The root element is License instead of Project, so the file is refused even though
            ' it carries an ExportPath.
            File.WriteAllText(other, "<License><ExportPath>/elsewhere/web</ExportPath></License>")
            Assert.False(project.DeSerialize(other, messages))
            ' Text that is not XML at all is also refused with False rather than an exception.
            File.WriteAllText(other, "no xml")
            Assert.False(project.DeSerialize(other, messages))
            ' Neither refused file may change the project.
            Assert.Equal(exportPath, project.ExportPath)

            ' A proper Project file whose export folder does not exist still loads and returns
            ' True. Its path is not taken: the message explains why, and the old ExportPath stays.
            File.WriteAllText(other, "<Project><ExportPath>/gone/folder/web</ExportPath></Project>")
            Assert.True(project.DeSerialize(other, messages))
            Assert.Equal("The folder of the export path was not found.", messages)
            Assert.Equal(exportPath, project.ExportPath)
        End Using
    End Sub
End Class
