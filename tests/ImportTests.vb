''' <summary> Relating openings and copying named elements from other IFC files. </summary>
Public Class ImportTests

    ''' <summary> A proxy 'Stuhl 1' (faceted brep, property sets Pset_A and Pset_B) typed by the proxy type 'Stuhl'. </summary>
    Private Shared ReadOnly Source As String = Path.Combine("data", "stuhl.ifc")
    ''' <summary>
    ''' The tests expect no file at this path. ImportIfcElements throws for it, while
    ''' ExistsIfcElement returns False.
    ''' </summary>
    Private Shared ReadOnly Missing As String = Path.Combine("data", "fehlt.ifc")

    ''' <summary> The model to import into, opened from a file that holds one storey; the import caches cleared. </summary>
    Private Shared Function Target() As IfcStore
        ' A second import reuses the first one's copy, so the import keeps state between calls.
        ' Clearing it here keeps copies cached for an earlier test's store out of this fresh one.
        IFCHelper.Import.ClearXbimInstanceHandleMaps()
        ' Each call opens its own store from the file, so no test sees another test's changes.
        Return IfcStore.Open(Path.Combine("data", "ziel.ifc"))
    End Function

    Private Shared Function At(store As IfcStore, ParamArray xs As Double()) As List(Of IfcCartesianPoint)
        ' One point per x, at y 2 and z 0. For example, At(store, 1, 5) gives (1,2,0) and (5,2,0).
        ' The points are created in the store, so callers are inside a transaction.
        Return xs.Select(Function(x) IFCHelper.Create.IfcCartesianPoint(store, x, 2, 0)).ToList()
    End Function

    Private Shared Function X(product As IfcProduct) As Double
        ' Late binding through CObj reads the location without naming the placement's concrete
        ' type.
        Return CObj(product.ObjectPlacement).RelativePlacement.Location.X
    End Function

    <Fact>
    Public Sub AddOpeningVoidsTheWall()
        Dim store = IFCHelper.Create.IfcStore("Projekt")
        Using txn = store.BeginTransaction("Opening")
            Dim wall = IFCHelper.Create.Wall(store, Nothing)
            Dim opening = IFCHelper.Create.OpeningElement(store, Nothing)
            Assert.True(IFCHelper.AddOpening(wall, opening))
            ' Single also proves that exactly one voids relation was created.
            Dim rel = store.Instances.OfType(Of IfcRelVoidsElement)().Single()
            Assert.Same(wall, rel.RelatingBuildingElement)
            Assert.Same(opening, rel.RelatedOpeningElement)
        End Using
    End Sub

    <Fact>
    Public Sub ExistsIfcElementFindsProductOrUsedProxyTypeByName()
        ' Matching ignores case. "STUHL 1" matches the product's name and "stuhl" matches the
        ' proxy type's name.
        Assert.True(IFCHelper.Import.ExistsIfcElement("STUHL 1", Source))
        Assert.True(IFCHelper.Import.ExistsIfcElement("stuhl", Source))
    End Sub

    <Fact>
    Public Sub ExistsIfcElementIsFalseForUnknownOrEmptyNameOrMissingFile()
        Assert.False(IFCHelper.Import.ExistsIfcElement("Tisch", Source))
        Assert.False(IFCHelper.Import.ExistsIfcElement("", Source))
        ' A missing file gives False here, not the exception that ImportIfcElements throws.
        Assert.False(IFCHelper.Import.ExistsIfcElement("Stuhl", Missing))
    End Sub

    <Fact>
    Public Sub ImportPlacesOneProxyPerPositionSharingOneCopy()
        Dim store = Target()
        Dim storey = store.Instances.OfType(Of IfcBuildingStorey).Single
        Using txn = store.BeginTransaction("Import")
            Dim proxies = IFCHelper.Import.ImportIfcElements(store, storey, At(store, 1, 5), "Stuhl", Source)
            ' The proxies come back in the order of the points given.
            Assert.Equal({1.0, 5.0}, proxies.Select(AddressOf X))
            ' Single proves that all proxies were added to one containment relation of the storey.
            Dim contained = store.Instances.OfType(Of IfcRelContainedInSpatialStructure).Single.RelatedElements
            For Each proxy In proxies
                Assert.IsType(Of IfcBuildingElementProxy)(proxy)
                Assert.Contains(proxy, contained)
                ' The proxies share one representation object rather than each getting a copy.
                Assert.Same(proxies(0).Representation, proxy.Representation)
                Assert.Contains("Pset_A", proxy.PropertySets.Select(Function(s) s.Name.ToString))
            Next
            Assert.DoesNotContain(store.Instances.OfType(Of IfcBuildingElementProxy), Function(p) p.GlobalId.Value = "1xS3BCk291UvhgP2dvNMKI")
            ' A second call for the same element reuses the cached representation, so three
            ' proxies still hold only one faceted brep.
            Dim again = IFCHelper.Import.ImportIfcElements(store, storey, At(store, 9), "Stuhl", Source)
            Assert.Same(proxies(0).Representation, again.Single.Representation)
            Assert.Single(store.Instances.OfType(Of IfcFacetedBrep))
            ' Assert.Throws matches only the exact type System.Exception. The message puts the
            ' quoted path after a newline.
            Assert.Equal("Die zu importierende IFC wurde nicht gefunden!" & vbNewLine & """" & Missing & """",
                         Assert.Throws(Of Exception)(Function() IFCHelper.Import.ImportIfcElements(store, storey, At(store, 0), "Stuhl", Missing)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub CopyIfcElementLinksAllNamedOrNoPropertySets()
        Dim store = Target()
        Dim storey = store.Instances.OfType(Of IfcBuildingStorey).Single
        Using txn = store.BeginTransaction("Copy")
            Dim proxy = IFCHelper.Import.ImportIfcElements(store, storey, At(store, 1), "Stuhl", Source).Single
            ' Each call places a new copy at (3,2,0) and returns its property set names sorted, so
            ' the comparison ignores link order.
            Dim linked = Function(names As List(Of String)) IFCHelper.Import.CopyIfcElement(store, storey, proxy, At(store, 3).Single, 0, names).PropertySets.Select(Function(s) s.Name.ToString).OrderBy(Function(n) n)
            ' Nothing links every property set of the source, while an empty list links none.
            Assert.Equal({"Pset_A", "Pset_B"}, linked(Nothing))
            Assert.Equal({"Pset_B"}, linked(New List(Of String) From {"Pset_B"}))
            Assert.Empty(linked(New List(Of String)))
        End Using
    End Sub

    <Fact>
    Public Sub TestImportIfcPlacesOneProxyOrFindsNone()
        Dim store = Target()
        Dim storey = store.Instances.OfType(Of IfcBuildingStorey).Single
        Using txn = store.BeginTransaction("Test")
            Assert.False(IFCHelper.Import.TestImportIfc(store, storey, At(store, 3).Single, "Tisch", Source))
            ' The product name matches ignoring case here too.
            Assert.True(IFCHelper.Import.TestImportIfc(store, storey, At(store, 3).Single, "stuhl 1", Source))
            ' Single proves that the failed call placed nothing and the successful one placed
            ' exactly one proxy.
            Dim placed = store.Instances.OfType(Of IfcRelContainedInSpatialStructure).Single.RelatedElements.Single
            Assert.IsType(Of IfcBuildingElementProxy)(placed)
            Assert.Equal(3.0, X(placed))
        End Using
    End Sub

End Class
