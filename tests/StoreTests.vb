''' <summary> The model that TORTERIOIfcStore builds. </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' An assembly attribute runs all tests serially, so these never overlap with ImportTests clearing
''' the shared import caches.
''' </summary>
Public Class StoreTests

    Private Shared Function NewStore() As TORTERIOIfcStore
        ' The building is named in capitals, but tests address it as "Main" or "main", relying on
        ' case-insensitive lookup.
        NewStore = New TORTERIOIfcStore("P")
        NewStore.addBuilding("MAIN")
    End Function

    ''' <summary> The one T in the store, after checking that it sits in the building and is extruded by depth. </summary>
    Private Shared Function Added(Of T As IfcProduct)(s As TORTERIOIfcStore, depth As Double) As T
        Dim m = Model(s)
        ' Single fails unless exactly one T exists. Depth is compared to nine decimals.
        Added = m.Instances.OfType(Of T).Single
        Assert.Contains(Added, Under(m, s.getBuilding("main")))
        Assert.Equal(depth, Solid(Added.Representation).Depth, 9)
    End Function

    Private Shared Function Zs(p As IfcProduct) As Double()
        ' The distinct Z of the profile points is the base elevation. For example, a wall from 1
        ' to 4 gives {1.0}.
        Return Pts(Solid(p.Representation)).Select(Function(q) q.Z).Distinct.ToArray
    End Function

    <Fact>
    Public Sub NewStoreHoldsNamedProjectInMetres()
        Dim store = Model(New TORTERIOIfcStore("Projekt"))
        Dim project = IFCHelper.GetProjectDefault(store)
        Assert.Equal("Projekt", project.Name.ToString)
        ' Single asserts that exactly one length unit is defined.
        Dim length = project.UnitsInContext.Units.Single(Function(u) u.UnitType = IfcUnitEnum.LENGTHUNIT)
        Assert.Equal(IfcSIUnitName.METRE, length.Name)
        ' No prefix means plain metres, not millimetres.
        Assert.False(length.Prefix.HasValue)
        Assert.Equal("Model", IFCHelper.GetIfcGeometricRepresentationContext(store).ContextType.ToString)
    End Sub

    <Fact>
    Public Sub BuildingIsFoundByNameIgnoringCase()
        Dim s = NewStore()
        s.addBuilding("Annex")
        Dim main = s.getBuilding("main")
        Assert.Equal("MAIN", main.Name.ToString)
        Assert.Contains(main, GetProjectDefault(Model(s)).Buildings)
        Assert.Equal("Annex", s.getBuilding("ANNEX").Name.ToString)
        ' Only whole names match, so the prefix "mai" finds nothing. Empty and Nothing names
        ' return Nothing instead of throwing.
        Assert.Null(s.getBuilding("mai"))
        Assert.Null(s.getBuilding(""))
        Assert.Null(s.getBuilding(Nothing))
    End Sub

    <Fact>
    Public Sub SpatialStructureHangsUnderProjectSiteAndBuilding()
        Dim m = Create.IfcStore("P")
        Dim site = Create.IfcSite(m, "S")
        Dim onSite = Create.IfcBuilding(m, "A", Nothing, site)
        Dim direct = Create.IfcBuilding(m, "B")
        Dim prj = GetProjectDefault(m)
        ' A building placed on a site is not among the project's Buildings; only the direct one
        ' is.
        Assert.Equal({direct}, prj.Buildings)
        Assert.Contains(site, Under(m, prj))
        Assert.Equal({onSite}, Under(m, site))
        Dim n = m.Instances.Count
        ' A storey without a building yields Nothing. The unchanged count proves nothing was
        ' half-built.
        Assert.Null(Create.IfcBuildingStory(m, Nothing, "EG"))
        Assert.Equal(n, m.Instances.Count)
        Dim storey = Create.IfcBuildingStory(m, direct, "EG")
        Assert.Equal({storey}, Under(m, direct))
    End Sub

    <Fact>
    Public Sub RoomIsNamedExtrudedAndCarriesItsProperties()
        Dim s = NewStore()
        Dim props = Kv("RAUM_BEZEICHNUNG", "Office", "RAUM_ID", " R12 ")
        s.addRoom("Main", Poly(0, 0, 4, 0, 4, 3), 2.5, props)
        Dim room = Added(Of IfcSpace)(s, 2.5)
        ' The name is RAUM_BEZEICHNUNG followed by the trimmed RAUM_ID in brackets, so " R12 "
        ' becomes "(R12)".
        Assert.Equal("Office (R12)", room.Name.ToString)
        ' The three-point polygon comes back closed with four points. The room keeps the polygon's
        ' z of 0.5, unlike walls, whose base comes from the lower height.
        Assert.Equal("0/0/0.5 4/0/0.5 4/3/0.5 0/0/0.5", Txt(Pts(Solid(room.Representation))))
        Assert.Equal("TORTERIO", room.PropertySets.Single.Name.ToString)
        ' All properties land in one set named "TORTERIO" unchanged, so " R12 " keeps its spaces
        ' there.
        Assert.Equal(props, GetProductProperties(room))
    End Sub

    <Fact>
    Public Sub RoomNameFallsBackWithoutNameOrId()
        Dim s = NewStore()
        Dim sq = Poly(0, 0, 1, 0, 1, 1)
        s.addRoom("main", sq, 2, Nothing)
        s.addRoom("main", sq, 2, Kv("RAUM_BEZEICHNUNG", "Office", "RAUM_ID", "  "))
        s.addRoom("main", sq, 2, Kv("RAUM_ID", "R1"))
        Dim names = Model(s).Instances.OfType(Of IfcSpace).Select(Function(r) r.Name.ToString)
        ' With no properties the name is "A Standard Room". A blank ID leaves the bare name, and
        ' an ID alone gets the prefix "TORTERIO_FM_RAUM". Spaces are compared in the order they
        ' were added.
        Assert.Equal({"A Standard Room", "Office", "TORTERIO_FM_RAUM (R1)"}, names)
    End Sub

    <Fact>
    Public Sub AddMethodsRejectBadInputBeforeEditing()
        Dim s = NewStore()
        Dim n = Model(s).Instances.Count
        Dim sq = Poly(0, 0, 1, 0, 1, 1)
        ' Each call must throw exactly System.Exception with this message.
        Dim fails = Sub(msg As String, a As Action) Assert.Equal(msg, Assert.Throws(Of Exception)(a).Message)
        fails("Polygon invalid", Sub() s.addRoom("Main", Poly(0, 0, 1, 0), 2.5, Nothing))
        ' Lower and upper elevation 3 and 3 give height 0.
        fails("Height invalid (<= 0.0)", Sub() s.addWall("Main", sq, 3, 3, Nothing))
        fails("Height invalid (<= 0.0)", Sub() s.addDoor("Main", sq, 0, Nothing))
        ' A sill of 2.1 above a head of 0.9 is rejected, as are equal slab heights.
        fails("Invalid height values", Sub() s.addWindow("Main", sq, 2.1, 0.9, Nothing))
        fails("Invalid height values", Sub() s.addSlab("Main", sq, 0.3, 0.3, Nothing))
        fails("Building-Name invalid", Sub() s.addTableTest("Nope", New GeomKernel.TORTERIOPoint, 0, 1, Nothing))
        ' The unchanged count proves that every check runs before any entity is created.
        Assert.Equal(n, Model(s).Instances.Count)
    End Sub

    <Fact>
    Public Sub WallStandsOnLowerElevationWithDefaultType()
        Dim s = NewStore()
        ' The wall spans elevations 1 to 4, so the depth is 3 and the base is at Z 1.
        s.addWall("Main", Poly(0, 0, 5, 0, 5, 0.2), 1, 4, Kv("X", "1"))
        Dim wall = Added(Of IfcWallStandardCase)(s, 3)
        Assert.Equal({1.0}, Zs(wall))
        Assert.Equal("TORTERIO_FM_WAND", wall.Name.ToString)
        Assert.Equal("1", GetProductProperties(wall)("X"))
        ' The default wall style types exactly this wall.
        Assert.Equal({wall}, TypeOfObjects(Model(s), GetDefaultWallStyle(Model(s))))
    End Sub

    <Fact>
    Public Sub DoorsShareOneDoorStyle()
        Dim s = NewStore()
        s.addDoor("Main", Poly(0, 0, 1, 0, 1, 0.2), 2.1, Kv("T", "1"))
        Dim door = Added(Of IfcDoor)(s, 2.1)
        Assert.Equal("1", GetProductProperties(door)("T"))
        s.addDoor("Main", Poly(3, 0, 4, 0, 4, 0.2), 2.1, Nothing)
        ' Single proves that the second door reused the style made for the first.
        Dim style = Model(s).Instances.OfType(Of IfcDoorStyle).Single
        Assert.Equal(Model(s).Instances.OfType(Of IfcDoor), TypeOfObjects(Model(s), style))
    End Sub

    <Fact>
    Public Sub WindowIsExtrudedFromSillToHead()
        Dim s = NewStore()
        s.addWindow("Main", Poly(0, 0, 1, 0, 1, 0.2), 0.9, 2.1, Kv("T", "1"))
        ' The window spans 0.9 to 2.1, giving depth 1.2 from a base at 0.9.
        Dim window = Added(Of IfcWindow)(s, 1.2)
        Assert.Equal({0.9}, Zs(window))
        Assert.Equal("1", GetProductProperties(window)("T"))
        Assert.Equal({window}, TypeOfObjects(Model(s), Model(s).Instances.OfType(Of IfcWindowStyle).Single))
    End Sub

    <Fact>
    Public Sub SlabIsExtrudedBetweenItsHeights()
        Dim s = NewStore()
        s.addSlab("Main", Poly(0, 0, 4, 0, 4, 3), -0.3, 0, Kv("T", "1"))
        ' The slab spans -0.3 to 0, giving depth 0.3. Its base replaces the polygon's z of 0.5.
        Dim slab = Added(Of IfcSlab)(s, 0.3)
        Assert.Equal({-0.3}, Zs(slab))
        Assert.Equal("1", GetProductProperties(slab)("T"))
    End Sub

    <Fact>
    Public Sub TableIsARectangleProxyAtItsPoint()
        Dim s = NewStore()
        s.addTableTest("Main", New GeomKernel.TORTERIOPoint With {.x = 2, .y = 3, .z = 0.1}, 0, 0.75, Kv("T", "1"))
        Dim table = Added(Of IfcBuildingElementProxy)(s, 0.75)
        Dim sol = Solid(table.Representation)
        ' The implicit cast fails the test if the swept area is not a rectangle. For the same
        ' reason, Pts cannot be used on the table.
        Dim rect As IfcRectangleProfileDef = sol.SweptArea
        Assert.Equal({0.8, 1.2}, {rect.XDim.Value, rect.YDim.Value})
        ' The solid sits at the given point, z included.
        Assert.Equal("2/3/0.1", Txt({sol.Position.Location}))
        Assert.Equal("1", GetProductProperties(table)("T"))
    End Sub

End Class

''' <summary> Small helpers shared by the tests. </summary>
Friend Module Kit

    ''' <summary> The xBIM model behind a TORTERIOIfcStore. </summary>
    Function Model(s As TORTERIOIfcStore) As IfcStore
        ' The model is read by reflection from a private field. If that field is renamed, GetField
        ' returns Nothing and every caller fails with a NullReferenceException.
        Return GetType(TORTERIOIfcStore).GetField("m_IfcStore", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s)
    End Function

    ''' <summary> A CAD polygon from x, y pairs, at z 0.5. </summary>
    Function Poly(ParamArray xy As Double()) As GeomKernel.TORTERIOPolygon
        Dim result As New GeomKernel.TORTERIOPolygon
        ' Values are taken in x, y pairs, so an odd count throws at xy(i + 1). The polygon is left
        ' open; the store closes it.
        For i = 0 To xy.Length - 1 Step 2
            result.Points.Add(New GeomKernel.TORTERIOPoint With {.x = xy(i), .y = xy(i + 1), .z = 0.5})
        Next
        Return result
    End Function

    Function Kv(ParamArray pairs As String()) As Dictionary(Of String, String)
        Kv = New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            ' Add throws on a duplicate key, and an odd count throws like Poly.
            Kv.Add(pairs(i), pairs(i + 1))
        Next
    End Function

    ''' <summary> The objects aggregated or contained under parent. </summary>
    Function Under(m As IfcStore, parent As Object) As List(Of Object)
        ' Parents are matched by reference. Aggregated parts come first, then contained elements.
        Dim parts = m.Instances.OfType(Of IfcRelAggregates).Where(Function(r) r.RelatingObject Is parent).SelectMany(Function(r) r.RelatedObjects)
        Dim inside = m.Instances.OfType(Of IfcRelContainedInSpatialStructure).Where(Function(r) r.RelatingStructure Is parent).SelectMany(Function(r) r.RelatedElements)
        ' The cast to Object lets the two differently typed sequences be joined.
        Return parts.Cast(Of Object).Concat(inside).ToList
    End Function

    Function TypeOfObjects(m As IfcStore, type As IfcTypeObject) As List(Of IfcObject)
        Return m.Instances.OfType(Of IfcRelDefinesByType).Where(Function(r) r.RelatingType Is type).SelectMany(Function(r) r.RelatedObjects).ToList
    End Function

    ''' <summary> The one extruded solid of a shape. </summary>
    Function Solid(shape As IfcProductRepresentation) As IfcExtrudedAreaSolid
        ' Fails unless the shape has exactly one representation holding exactly one item, and that
        ' item is an extruded solid.
        Return shape.Representations.Single.Items.Single
    End Function

    Function Pts(solid As IfcExtrudedAreaSolid) As List(Of IfcCartesianPoint)
        ' Only an arbitrary closed profile bounded by a polyline passes these casts.
        Return CType(CType(solid.SweptArea, IfcArbitraryClosedProfileDef).OuterCurve, IfcPolyline).Points
    End Function

    ''' <summary> Points or directions as "x/y/z x/y/z", rounded. </summary>
    Function Txt(items As IEnumerable) As String
        Dim parts As New List(Of String)
        For Each p As Object In items
            ' X, Y and Z are read by late binding, so points and directions both work. Rounding to
            ' six places with invariant culture turns 0.30000000000000004 into "0.3", never "0,3".
            parts.Add(String.Join("/", {p.X, p.Y, p.Z}.Select(Function(v) Math.Round(CDbl(v), 6).ToString(Globalization.CultureInfo.InvariantCulture))))
        Next
        Return String.Join(" ", parts)
    End Function

    Function P3(x As Double, y As Double, Optional z As Double = 0) As XbimPoint3D
        Return New XbimPoint3D(x, y, z)
    End Function

End Module
