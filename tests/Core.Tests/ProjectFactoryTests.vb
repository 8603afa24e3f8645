Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Geometry

Public Class ProjectFactoryTests

    <Fact>
    Public Sub CreateProjectTakesTheLayersAndFlagsAnEmptyOne()
        ' StandInMap already holds a "towns" layer. The layer added here gets no shapes after its
        ' colour argument, so it has no features.
        Using standIn As New StandInMap()
            standIn.AddLayer("Empty", esriGeometryType.esriGeometryPoint, 0)
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)

            Assert.NotNull(project)
            ' With no path set, the export folder defaults to "mappetizer" under standIn.Folder.
            Assert.Equal(Path.Combine(standIn.Folder, "mappetizer"), project.ExportPath)
            Dim towns = project.GetLayerByName("towns")
            Assert.True(towns.Valid)
            Assert.Empty(towns.ValidationMessages)
            ' The lookup uses the lower-case name, although the layer was added as "Empty".
            Dim empty = project.GetLayerByName("empty")
            Assert.False(empty.Valid)
            ' Exactly one validation message is expected.
            Assert.Equal("The layer has no features.", Assert.Single(empty.ValidationMessages).Message)
        End Using
    End Sub
End Class
