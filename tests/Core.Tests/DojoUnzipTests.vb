Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management

''' <summary>
''' Unpacks a Dojo zip with IOHelpers.UnzipDojoFile, exports a project whose Dojo template points at
''' the unpacked folder, then checks that a file which is no zip is refused.
''' </summary>
Public Class DojoUnzipTests

    <Fact>
    Public Sub DojoZipIsUnpackedWithoutUncompressedFilesOverOlderOnes()
        ' A folder named by a new GUID under the temp path keeps runs apart; the Finally removes
        ' it with everything it holds.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim zipFile = Path.Combine(folder, "dojo.zip"), target = Path.Combine(folder, "addin")
        Directory.CreateDirectory(Path.Combine(target, "dojo"))
        ' An existing dojo.js holding "old" shows that unpacking overwrites it with the zip's
        ' "new".
        File.WriteAllText(Path.Combine(target, "dojo", "dojo.js"), "old")
        Using zip As New Ionic.Zip.ZipFile
            zip.AddEntry("dojo/dojo.js", "new")
            zip.AddEntry("dojo/dojo.js.uncompressed.js", "skipped")
            zip.AddEntry("dijit/themes/claro.css", "css")
            ' A release-named folder inside the zip; its dojo.js holds "dojo", the text the export
            ' is expected to copy.
            zip.AddEntry("dojo-release-1.13.0/dojo/dojo.js", "dojo")
            zip.Save(zipFile)
        End Using
        Dim message = String.Empty
        Try
            Assert.True(IOHelpers.UnzipDojoFile(zipFile, target, message))
            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "dojo", "dojo.js")))
            Assert.True(File.Exists(Path.Combine(target, "dijit", "themes", "claro.css")))
            Assert.False(File.Exists(Path.Combine(target, "dojo", "dojo.js.uncompressed.js")))

            ' The unpacked release, copied by the export beside index.html with the Font Awesome it links.
            Using standIn As New StandInMap()
                Dim project = New ProjectFactory().CreateProject(standIn.Application(), message)
                project.ExportPath = Path.Combine(standIn.Folder, "web")
                project.DojoTemplate.SetDojoSourcePathDirectory(target)
                Assert.True(New ExportFactory().ExportArcMapFrame(project))
                ' The copied dojo.js holds "dojo", not the "new" of target/dojo, so the export
                ' takes Dojo from the release folder inside the unpacked directory.
                Assert.Equal("dojo", File.ReadAllText(Path.Combine(project.ExportPath, "dojoroot", "dojo", "dojo.js")))
                Dim index = File.ReadAllText(Path.Combine(project.ExportPath, "index.html"))
                For Each css In {"all.css", "v4-shims.css"}
                    Assert.Contains("href=""font-awesome/css/" & css & """", index)
                    Assert.True(File.Exists(Path.Combine(project.ExportPath, "font-awesome", "css", css)))
                Next
            End Using

            ' A download that is no zip: refused with the library's message.
            File.WriteAllText(zipFile, "<html>not found</html>")
            ' On a file that is no zip the call returns False and leaves a non-empty text in the
            ' variable passed in.
            Assert.False(IOHelpers.UnzipDojoFile(zipFile, target, message))
            Assert.NotEmpty(message)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
