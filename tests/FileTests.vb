''' <summary> Saving a model, and the IFC files that the stand-in writes and reads. </summary>
Public Class FileTests

    ''' <summary>
    ''' Every file test writes under this one folder in the temp path and creates it first, since a
    ''' previous run may not have left it.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "torterio-files")

    ''' <summary> A building with a room, a wall, a door, a window, a slab and a table, with properties. </summary>
    Private Shared Function Building() As TORTERIOIfcStore
        Dim store As New TORTERIOIfcStore("Haus")
        ' The value holds an apostrophe and a non-ASCII letter, which must survive a save and open
        ' round trip, as SavedModelOpensWithTheSameEntities checks through the room's name.
        Dim props = Kv("RAUM_BEZEICHNUNG", "Büro 'A'", "RAUM_ID", "R1")
        store.addBuilding("Main")
        store.addRoom("Main", Poly(0, 0, 1, 0, 1, 1), 2.5, props)
        store.addWall("Main", Poly(2, 0, 3, 0, 3, 1), 0, 3, props)
        store.addDoor("Main", Poly(4, 0, 5, 0, 5, 1), 2.1, props)
        store.addWindow("Main", Poly(6, 0, 7, 0, 7, 1), 0.9, 2.1, props)
        store.addSlab("Main", Poly(8, 0, 9, 0, 9, 1), -0.2, 0, props)
        store.addTableTest("Main", New GeomKernel.TORTERIOPoint With {.x = 1, .y = 2}, 0, 0.75, props)
        Return store
    End Function

    Private Shared Function DataSection(file As String) As String
        Dim text = System.IO.File.ReadAllText(file)
        ' Everything before "DATA;" is dropped so that two files differing only in header text
        ' compare equal; a file without that marker makes Substring throw, since IndexOf gives -1.
        Return text.Substring(text.IndexOf("DATA;"))
    End Function

    <Fact>
    Public Sub SaveWritesFileAndRefusesToOverwriteUnlessAsked()
        Directory.CreateDirectory(Folder)
        Dim file = Path.Combine(Folder, "save.ifc")
        ' A file left by an earlier run would make the first Save(file, False) throw; File.Delete
        ' does nothing when the file does not exist.
        System.IO.File.Delete(file)
        Dim store = Building()
        store.Save(file, False)
        Assert.StartsWith("ISO-10303-21;", System.IO.File.ReadAllText(file))
        Assert.Contains("FILE_SCHEMA(('IFC2X3'));", System.IO.File.ReadAllText(file))
        ' The file now exists, so saving without the overwrite flag must refuse with this exact
        ' message.
        Assert.Equal("Can't delete/overwrite File", Assert.Throws(Of Exception)(Sub() store.Save(file, False)).Message)
        System.IO.File.WriteAllText(file, "old")
        store.Save(file, True)
        Assert.Contains("IFCWALLSTANDARDCASE", System.IO.File.ReadAllText(file))
        ' The pattern matches any IFCREL entity whose first attribute is $, so it checks that
        ' every relation is written with its GlobalId.
        Assert.DoesNotMatch("IFCREL\w*\(\$", System.IO.File.ReadAllText(file))
        Assert.Equal("Invalid Filename", Assert.Throws(Of Exception)(Sub() store.Save("", True)).Message)
        ' A folder that does not exist is rejected with its own message rather than one from the
        ' file system.
        Assert.Equal("Invalid folder in Filename", Assert.Throws(Of Exception)(Sub() store.Save(Path.Combine(Folder, "missing", "x.ifc"), True)).Message)
    End Sub

    <Fact>
    Public Sub SavedModelOpensWithTheSameEntities()
        Directory.CreateDirectory(Folder)
        Dim first = Path.Combine(Folder, "first.ifc"), second = Path.Combine(Folder, "second.ifc")
        System.IO.File.Delete(first)
        Building().Save(first, False)
        Using opened = IfcStore.Open(first)
            Assert.Equal(first, opened.FileName)
            Assert.Equal("Tür-Stil", opened.Instances.OfType(Of IfcDoorStyle).Single.Name.ToString)
            Dim room = opened.Instances.OfType(Of IfcSpace).Single
            Assert.Equal("Büro 'A' (R1)", room.Name.ToString)
            Assert.Equal("R1", IFCHelper.GetProductProperties(room)("RAUM_ID"))
            ' After reading, the containment relation must point at the very building instance
            ' that the default lookup finds, not at a copy.
            Assert.Same(IFCHelper.GetBuildingDefault(opened), opened.Instances.OfType(Of IfcRelContainedInSpatialStructure).Single.RelatingStructure)
            opened.SaveAs(second, Xbim.IO.StorageType.Ifc, Nothing)
        End Using
        ' Re-saving an opened model must give the same entity lines and labels, so a read followed
        ' by a write loses and renumbers nothing.
        Assert.Equal(DataSection(first), DataSection(second))
    End Sub

    <Fact>
    Public Sub OpensFilesOfOtherToolsAndSkipsWhatItDoesNotModel()
        Using model = IfcStore.Open(Path.Combine("data", "othertool.ifc"))
            Dim project = model.Instances.OfType(Of IfcProject).Single
            Assert.Equal("Project 'A'", project.Name.ToString)
            Assert.Equal(3, project.UnitsInContext.Units.Count)
            Assert.Equal("Gebäude", project.Buildings.Single.Name.ToString)
            Dim wall = model.Instances.OfType(Of IfcWallStandardCase).Single
            ' Entity labels are kept as they stand in the file, so they are not renumbered from 1.
            Assert.Equal(17, wall.EntityLabel)
            Assert.Equal("Wand ä", wall.Name.ToString)
            ' The property values come back as plain text in file order, including the
            ' enumeration-style ".T." and the apostrophe.
            Assert.Equal(New Dictionary(Of String, String) From {{"Width", "2.5"}, {"IsExternal", ".T."}, {"Note", "it's été"}}, IFCHelper.GetProductProperties(wall))
            ' The expected count, 18, checks that entities the reader skips do not appear in
            ' Instances.
            Assert.Equal(25 - 7, model.Instances.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OpenRefusesOtherSchemasAndMissingFiles()
        Directory.CreateDirectory(Folder)
        Dim file = Path.Combine(Folder, "ifc4.ifc")
        ' The copy differs from the readable file only in its schema name, so the
        ' NotSupportedException can come only from the schema check.
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(Path.Combine("data", "othertool.ifc")).Replace("'IFC2X3'", "'IFC4'"))
        Assert.Throws(Of NotSupportedException)(Function() IfcStore.Open(file))
        Assert.Throws(Of FileNotFoundException)(Function() IfcStore.Open(Path.Combine(Folder, "none.ifc")))
    End Sub

End Class
