''' <summary> IFCHelper's model edits and look-ups, and the geometry helpers. </summary>
Public Class HelperTests

    <Fact>
    Public Sub ProductPropertiesAreReadAllAndAsText()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim wall = Create.Wall(m, Nothing)
            Create.AddProductProperties(m, wall, "TORTERIO", Kv("A", "1", "B", "x y"))
            Create.AddProductProperties(m, wall, "Other", Kv("A", "2", "C", ""))
            ' A is in both sets; the value from the first set, "1", wins, and C comes from the
            ' second set, giving A, B, C in that order.
            Assert.Equal(Kv("A", "1", "B", "x y", "C", ""), GetProductProperties(wall))
            ' Each property becomes one "Property: name, Value: value" line, the last one ending
            ' with a newline too, and an empty value leaves nothing after "Value: ".
            Assert.Equal("Property: A, Value: 1" & vbNewLine & "Property: B, Value: x y" & vbNewLine & "Property: C, Value: " & vbNewLine, GetProductPropertiesString(wall))
            Assert.Empty(GetProductProperties(Nothing))
            Assert.Equal("", GetProductPropertiesString(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub AddProductPropertiesOverwritesSameNamedProperty()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim slab = Create.Slab(m, Nothing)
            Assert.True(Create.AddProductProperties(m, slab, "TORTERIO", Kv("A", "1")))
            ' The set name matches "TORTERIO" despite its case, so the existing set is reused, as
            ' the Single below proves, and "a" overwrites "A".
            Assert.True(Create.AddProductProperties(m, slab, "torterio", Kv("a", "2", "B", "3")))
            Dim pset = slab.PropertySets.Single
            ' An overwritten property keeps its first name, "A", and the new property B is
            ' appended after it.
            Assert.Equal({"A", "B"}, pset.HasProperties.Select(Function(p) p.Name.ToString))
            Assert.Equal(Kv("A", "2", "B", "3"), GetProductProperties(slab))
        End Using
    End Sub

    <Fact>
    Public Sub PropertySetsAreLinkedAndPropertiesStoredAsLabels()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim a = Create.Slab(m, Nothing), b = Create.Slab(m, Nothing)
            Dim pset = Create.CreateAndAddPropertySet(m, a, "Set")
            ' Asking the same product for a set named "SET" returns the existing "Set", since the
            ' name is matched without regard to case.
            Assert.Same(pset, Create.CreateAndAddPropertySet(m, a, "SET"))
            ' b gets the same set object, not a copy, so properties added to pset below show on b
            ' as well.
            Assert.True(Create.AddPropertySetToProduct(m, b, pset))
            Assert.True(AddPropertyToSet(m, pset, "N"))
            ' A property with an empty name is refused and returns False, leaving the set
            ' unchanged.
            Assert.False(AddPropertyToSet(m, pset, ""))
            Assert.True(AddPropertyToSet(m, pset, Create.CreateProperty(m, "V", "12")))
            Assert.Equal(Kv("N", "", "V", "12"), GetProductProperties(b))
            ' Even a numeric value such as "12" is stored as an IfcLabel, so properties are always
            ' read back as text.
            Assert.IsType(Of IfcLabel)(pset.HasProperties.OfType(Of IfcPropertySingleValue).Last.NominalValue)
            ' A Nothing dictionary adds nothing and returns False.
            Assert.False(Create.AddProductProperties(m, a, pset, Nothing))
            Dim loose = Create.Propert(m, Kv("K", "7")).Single
            Assert.Equal("K 7", loose.Name.ToString & " " & loose.NominalValue.ToString)
            ' Propert only makes the properties; they belong to no set until added to one.
            Assert.DoesNotContain(loose, pset.HasProperties)
        End Using
    End Sub

    <Fact>
    Public Sub CadHeightOverrideIsScaled()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim pos = Create.IfcCartesianPoint(m, 1, 2, 3)
            Dim height = 3.0
            ' The last argument scales the override: the number in "H = 250 cm" is taken, and 250
            ' / 100 = 2.5 replaces the height 3.0, while the position is left alone.
            Dim result = GetRealIfcPosAndHeight(pos, height, Kv("DIM_HOEHE", "H = 250 cm"), 100)
            Assert.Equal(2.5, height, 9)
            Assert.Equal("1/2/3", Txt({result}))
        End Using
    End Sub

    <Fact>
    Public Sub CadOverridesMoveSetAndSkip()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim pos = Create.IfcCartesianPoint(m, 1, 2, 3)
            Dim start = pos, height = 3.0
            ' The keys mix cases and include values that are empty or not numbers, to show which
            ' overrides apply and which are skipped.
            Dim props = Kv("dim_hoehe", "2.5", "RAUM_HOEHE", "0.2", "MOVE_POS_X", "1", "REAL_POS_Y", "7",
                           "EINBAUHOEHE", "0.5", "MOVE_POS_Z", "x", "REAL_POS_X", "", "BLK_ROT", "9")
            ' The same point object is returned, so the overrides move the given point in place
            ' instead of making a new one.
            Assert.Same(start, GetRealIfcPosAndHeight(pos, height, props))
            ' 2.7 is dim_hoehe 2.5 plus RAUM_HOEHE 0.2, so a lowercase key still counts.
            Assert.Equal(2.7, height, 9)
            ' x = 1 + MOVE_POS_X 1 = 2, y is set to REAL_POS_Y 7, z = 3 + EINBAUHOEHE 0.5 = 3.5;
            ' MOVE_POS_Z "x" and REAL_POS_X "" change nothing.
            Assert.Equal("2/7/3.5", Txt({start}))
            ' With no overrides the height stays at 2.7 from the previous call.
            GetRealIfcPosAndHeight(pos, height, New Dictionary(Of String, String))
            Assert.Equal(2.7, height, 9)
        End Using
        ' The comma becomes a decimal point and the unit text is dropped.
        Assert.Equal("12.5", CleanDoubeString("12,5 mm"))
        Assert.Equal("abc", CleanPropertyValueString(" abc "))
        NumericStringReplace = Nothing
        ' With NumericStringReplace set to Nothing, "12m2" still gives "12", so the digit after
        ' the unit goes with it.
        Assert.Equal("12", CleanPropertyValueString("12m2", NumericStringReplace))
    End Sub

    <Fact>
    Public Sub ShapeIsExtrudedFromPointsAsGiven()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim points = {Create.IfcCartesianPoint(m, 0, 0, 0), Create.IfcCartesianPoint(m, 2, 0, 0), Create.IfcCartesianPoint(m, 2, 1, 0)}.ToList
            Dim shape = Create.IfcProductDefinitionShape(m, 3, points, Create.IfcCartesianPoint(m, 5, 6, 0))
            Dim sol = Solid(shape)
            ' The profile keeps the given points in the same order and does not repeat the first
            ' point to close it.
            Assert.Equal(points, Pts(sol))
            Assert.Equal(3, sol.Depth)
            Assert.Equal("0/0/1 5/6/0", Txt({sol.ExtrudedDirection, sol.Position.Location}))
            Dim rep As IfcShapeRepresentation = shape.Representations.Single
            Assert.Equal("Body", rep.RepresentationIdentifier.ToString)
            ' The representation uses the model's geometric context rather than a new one.
            Assert.Same(GetIfcGeometricRepresentationContext(m), rep.ContextOfItems)
            ' An empty point list yields Nothing instead of a shape.
            Assert.Null(Create.IfcProductDefinitionShape(m, 3, New List(Of IfcCartesianPoint)))
        End Using
    End Sub

    <Fact>
    Public Sub CurvesKeepArcsAndMakeTwoFaceBrep()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim curves = {New CurveHelper(P3(0, 0), P3(2, 0)), New CurveHelper(P3(2, 0), P3(0, 0), P3(1, 0), 0, 180, 1)}.ToList
            ' The first curve is a straight segment; the second is an arc from (2,0) back to (0,0)
            ' around (1,0) with radius 1, from 0 to 180 degrees.
            Dim profile As IfcArbitraryClosedProfileDef = Solid(Create.IfcProductDefinitionShape(m, 2, curves)).SweptArea
            Dim segments = CType(profile.OuterCurve, IfcCompositeCurve).Segments
            Assert.Equal("0/0/0 2/0/0", Txt(CType(segments(0).ParentCurve, IfcPolyline).Points))
            Dim arc As IfcTrimmedCurve = segments(1).ParentCurve
            Dim circle As IfcCircle = arc.BasisCurve
            Assert.Equal(1, circle.Radius.Value)
            Assert.Equal("1/0/0", Txt({CType(circle.Position, IfcPlacement).Location}))
            Assert.Equal(IfcTrimmingPreference.PARAMETER, arc.MasterRepresentation)
            Dim trims = arc.Trim1.Concat(arc.Trim2).Select(Function(t) CType(t, IfcParameterValue).Value).OrderBy(Function(v) v)
            ' The arc's 0 and 180 degrees become parameter trims 0 and π, so degrees are turned
            ' into radians; sorting removes any dependence on which trim holds which.
            Assert.Equal({0, Math.PI}, trims)
            Dim brep = Create.IfcProductDefinitionShapeBrep(m, 2, curves)
            Dim loops = brep.Outer.CfsFaces.Select(Function(f) Txt(CType(f.Bounds.Single.Bound, IfcPolyLoop).Polygon))
            ' The brep has a bottom face at z = 0 and a top face at z = 2, the depth; each curve
            ' adds only its start and end point, so the arc is reduced to its end points.
            Assert.Equal({"0/0/0 2/0/0 2/0/0 0/0/0", "0/0/2 2/0/2 2/0/2 0/0/2"}, loops)
            Assert.Null(Create.IfcProductDefinitionShapeBrep(m, 2, New List(Of CurveHelper)))
        End Using
    End Sub

    <Fact>
    Public Sub RectangleShapeTurnsItsLengthByRotation()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim sol = Solid(Create.IfcProductDefinitionShape(m, 1.2, 0.8, 0.7, Create.IfcCartesianPoint(m, 1, 1, 0), Math.PI / 6))
            Dim rect As IfcRectangleProfileDef = sol.SweptArea
            ' XDim takes the width 0.8 and YDim the length 1.2, so the length lies along the
            ' profile's Y axis.
            Assert.Equal({0.8, 1.2}, {rect.XDim.Value, rect.YDim.Value})
            ' X axis (sin r, -cos r), so the Y axis, along the length, points at r.
            Assert.Equal("0.5/-0.866025/0", Txt({rect.Position.RefDirection}))
        End Using
    End Sub

    <Fact>
    Public Sub TypedElementsShareOneDefaultTypeEach()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim walls = {Create.Wall(m, Nothing), Create.Wall(m, Nothing)}
            Dim doors = {Create.Door(m, Nothing), Create.Door(m, Nothing)}
            Dim windows = {Create.Window(m, Nothing), Create.Window(m, Nothing)}
            Dim wallType = m.Instances.OfType(Of IfcWallType).Single
            Dim doorStyle = m.Instances.OfType(Of IfcDoorStyle).Single
            Dim windowStyle = m.Instances.OfType(Of IfcWindowStyle).Single
            Assert.Same(wallType, GetDefaultWallStyle(m))
            Assert.Same(doorStyle, GetDefaultDoorStyle(m))
            Assert.Same(windowStyle, GetDefaultWindowStyle(m))
            ' TypeOfObjects returns the elements in the order they were made.
            Assert.Equal(walls, TypeOfObjects(m, wallType))
            Assert.Equal(doors, TypeOfObjects(m, doorStyle))
            Assert.Equal(windows, TypeOfObjects(m, windowStyle))
        End Using
    End Sub

    <Fact>
    Public Sub ElementsGetPlacementNamesAndLongNames()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim proxy = Create.ElementProxy(m, Nothing, Create.IfcCartesianPoint(m, 1, 2, 3), "T", Math.PI / 2)
            Dim place As IfcAxis2Placement3D = CType(proxy.ObjectPlacement, IfcLocalPlacement).RelativePlacement
            ' A rotation of π/2 gives RefDirection (cos, sin) = (0, 1, 0), with Z staying the
            ' axis.
            Assert.Equal("1/2/3 0/1/0 0/0/1", Txt({place.Location, place.RefDirection, place.Axis}))
            ' An empty name falls back to "A IFCElement".
            Assert.Equal("A IFCElement", Create.OpeningElement(m, Nothing, Nothing, "").Name.ToString)
            ' Without a long name one is made that starts with the name and an underscore; a given
            ' long name is used as it is.
            Assert.StartsWith("R_", Create.Space(m, Nothing, Nothing, "R").LongName.ToString)
            Assert.Equal("Long", Create.Space(m, Nothing, Nothing, "R", "Long").LongName.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub AddElementFallsBackFromStoreyToBuilding()
        Dim m = Create.IfcStore("P")
        ' Each call opens its own transaction and submits it only when AddElement succeeds;
        ' otherwise disposing it discards the slab.
        Dim add = Function() As IfcProduct
                      Using t = Transaction.Create(m)
                          Dim e = Create.Slab(m, Nothing)
                          If Not AddElement(m, e) Then Return Nothing
                          Transaction.Submit(t)
                          Return e
                      End Using
                  End Function
        ' With no building in the model AddElement fails, so no slab is kept.
        Assert.Null(add())
        Dim building = Create.IfcBuilding(m, "B")
        Assert.Contains(add(), Under(m, building))
        Dim storey = Create.IfcBuildingStory(m, building, "EG")
        Dim slab = add()
        ' Once a storey exists, new elements go into the storey and no longer into the building
        ' directly.
        Assert.Contains(slab, Under(m, storey))
        Assert.DoesNotContain(slab, Under(m, building))
    End Sub

    <Fact>
    Public Sub RelationsVoidFillAndType()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim wall = Create.Wall(m, Nothing), opening = Create.OpeningElement(m, Nothing), door = Create.Door(m, Nothing)
            Dim voids = Create.IfcRelVoidsElement(m, wall, opening)
            Assert.Equal({wall, opening}, {voids.RelatingBuildingElement, voids.RelatedOpeningElement})
            ' A missing opening gives Nothing instead of a relation.
            Assert.Null(Create.IfcRelVoidsElement(m, wall, Nothing))
            Dim fills = Create.IfcRelFillsElement(m, opening, door)
            Assert.Equal({opening, door}, {fills.RelatingOpeningElement, fills.RelatedBuildingElement})
            Dim style = GetDefaultWallStyle(m)
            Dim typed = Create.IfcRelDefinesByType(m, New List(Of IfcProduct) From {door, opening}, style)
            Assert.Equal({door, opening}, typed.RelatedObjects)
            Assert.Same(style, typed.RelatingType)
            ' An empty list or Nothing gives Nothing, so no relation without related objects is
            ' made.
            Assert.Null(Create.IfcRelDefinesByType(m, New List(Of IfcProduct), style))
            Assert.Null(Create.IfcRelDefinesByType(m, Nothing, style))
        End Using
    End Sub

    <Fact>
    Public Sub ColourItemStylesTheItemInZeroToOne()
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            Dim item = Create.IfcExtrudedAreaSolid(m, 1)
            Create.IfcColorItem(m, System.Drawing.Color.FromArgb(255, 51, 0), item)
            Dim styled = m.Instances.OfType(Of IfcStyledItem).Single
            Assert.Same(item, styled.Item)
            Dim surface As IfcSurfaceStyle = styled.Styles.Single.Styles.Single
            Dim colour = CType(surface.Styles.Single, IfcSurfaceStyleRendering).SurfaceColour
            ' Each channel is divided by 255: 255 gives 1, 51 gives 0.2 and 0 gives 0.
            Assert.Equal({1, 0.2, 0}, {colour.Red, colour.Green, colour.Blue})
        End Using
    End Sub

    <Fact>
    Public Sub LookupsFindFirstOfEachKind()
        Dim m = Create.IfcStore("P")
        Assert.Null(GetBuildingDefault(m))
        Assert.Null(GetBuildingStoryDefault(m))
        Dim b1 = Create.IfcBuilding(m, "B1"), b2 = Create.IfcBuilding(m, "B2")
        Dim storey = Create.IfcBuildingStory(m, b2, "EG")
        ' The first building made is the default even though the storey hangs under b2.
        Assert.Same(b1, GetBuildingDefault(m))
        Assert.Same(storey, GetBuildingStoryDefault(m))
        Assert.Equal({b1, b2}, GetInstances(Of IfcBuilding)(m))
        ' Two buildings plus one storey make 3 spatial structure elements.
        Assert.Equal(3, GetInstances(Of IfcSpatialStructureElement)(m).Count)
        Assert.Empty(GetInstances(Of IfcBuilding)(Nothing))
        Assert.Null(GetProjectDefault(Nothing))
        Dim ids = {GetIfcUid().Value, GetIfcUid().Value}
        ' Each call makes a new 22-character GlobalId, so two calls differ.
        Assert.Equal(22, ids(0).Length)
        Assert.NotEqual(ids(0), ids(1))
    End Sub

    <Fact>
    Public Sub RolledBackTransactionLeavesNoNewEntity()
        Dim m = Create.IfcStore("P")
        Dim n = m.Instances.Count
        Dim t = Transaction.Create(m)
        Create.IfcCartesianPoint(m, 1, 1, 1)
        ' Rolling back removes the point, so the count returns to n.
        Assert.True(Transaction.RollBack(t))
        Assert.Equal(n, m.Instances.Count)
        t = Transaction.Create(m)
        Create.IfcCartesianPoint(m, 1, 1, 1)
        Assert.True(Transaction.Submit(t))
        Assert.Equal(n + 1, m.Instances.Count)
        ' A Nothing model gives Nothing, and submitting or rolling back Nothing gives False.
        Assert.Null(Transaction.Create(Nothing))
        Assert.False(Transaction.Submit(Nothing))
        Assert.False(Transaction.RollBack(Nothing))
    End Sub

    <Fact>
    Public Sub PlaneHelpersRotateMeasureAndConvert()
        ' The offset (1, 0) from the centre turned by 90 degrees becomes (0, 1), so the point
        ' lands at (1, 2); z = 7 is kept.
        Dim p = RotatePoint(P3(2, 1, 7), P3(1, 1, 0), 90)
        Assert.Equal("1/2/7", Txt({p}))
        ' Only x and y count: √(3² + 4²) = 5, whatever the z values.
        Assert.Equal(5, GetDist2d(P3(0, 0, 1), P3(3, 4, 9)))
        Assert.Equal(Math.PI, DegreeToRad(180), 9)
        Assert.Equal(90, RadToDegree(Math.PI / 2), 9)
    End Sub

    <Fact>
    Public Sub AngleFromXAxisCoversAllQuadrants()
        Dim angles = {P3(1, 1), P3(-1, 1), P3(-1, -1), P3(1, -1), P3(0, 1), P3(-1, 0), P3(0, -1), P3(1, 0), P3(0, 0)}.
            Select(Function(q) Math.Round(RadToDegree(AngleFromXAxis(P3(0, 0), q)), 6))
        ' Angles run counterclockwise from 0 to 360, so (1, -1) gives 315 rather than -45, and
        ' identical points give 0.
        Assert.Equal({45.0, 135, 225, 315, 90, 180, 270, 0, 0}, angles)
    End Sub

    <Fact>
    Public Sub PointOnLineHandlesVerticalsAndEnds()
        Assert.True(PointOnLine(P3(0, 0), P3(2, 1), P3(1, 0.5)))
        Assert.False(PointOnLine(P3(0, 0), P3(2, 1), P3(1, 0.8)))
        ' (4, 2) lies on the extended line but beyond the end, so it is not on the segment.
        Assert.False(PointOnLine(P3(0, 0), P3(2, 1), P3(4, 2)))
        Assert.True(PointOnLine(P3(0, 2), P3(0, 0), P3(0, 1)))
        ' Points up to 0.005 off the line still count, for vertical and horizontal lines alike.
        Assert.True(PointOnLine(P3(0, 0), P3(0, 2), P3(0.005, 1)))
        Assert.True(PointOnLine(P3(0, 0), P3(3, 0), P3(1, 0.005)))
        Assert.True(PointOnLine(P3(0, 0), P3(2, 1), P3(0, 0)))
    End Sub

    <Fact>
    Public Sub ComparisonsUseTheirTolerances()
        ' A difference of 0.001 on each axis lies within the default tolerance, while 0.002 on one
        ' axis does not.
        Assert.True(CmpPoint(P3(0, 0, 0), P3(0.001, -0.001, 0.001)))
        Assert.False(CmpPoint(P3(0, 0, 0), P3(0, 0, 0.002)))
        Dim m = Create.IfcStore("P")
        Using Transaction.Create(m)
            ' An explicit tolerance of 0.05 accepts the 0.04 difference in x.
            Assert.True(CmpPoint(Create.IfcCartesianPoint(m, 1, 1, 1), Create.IfcCartesianPoint(m, 1.04, 1, 1), 0.05))
        End Using
        Assert.True(CmpVal(1, 1.009))
        Assert.False(CmpVal(1, 1.02))
        ' The bounds may come in either order, and a value just outside them, within 0.005, still
        ' counts as between.
        Assert.True(CmpBE(5, 2, 1.995))
        Assert.True(CmpBE(2, 5, 5.005))
        ' 5.02 lies 0.02 beyond the upper bound, outside the tolerance.
        Assert.False(CmpBE(5, 2, 5.02))
    End Sub

    <Fact>
    Public Sub PolygonIsClosedFromPoints()
        Dim poly As New TorterioPolygon
        poly.AddPoints({P3(0, 0), P3(1, 0), P3(1, 1), P3(0, 1)}.ToList)
        Assert.Equal(4, poly.SegmentsCount)
        ' The polygon is closed: segment 0 ends at the second point and the last segment leads
        ' back to the first point, (0, 0).
        Assert.Equal("1/0/0 0/0/0", Txt({poly.Segments(0).EndPoint, poly.Segments(3).EndPoint}))
        Dim element As New TorterioIfcElement(ElementType.Wall, Kv("A", "1"))
        element.Polygons.Add(poly)
        Assert.Equal(4, element.Polygons.Single.SegmentsCount)
    End Sub

    <Fact>
    Public Sub PolygonAndSegmentRules()
        Dim poly As New TorterioPolygon
        TorterioPolygon.AddPointsToPoylgon(poly, New List(Of XbimPoint3D))
        TorterioPolygon.AddPointsToPoylgon(poly, Nothing)
        ' An empty list or Nothing adds no segments, and neither call throws.
        Assert.Equal(0, poly.SegmentsCount)
        poly.Segments = Nothing
        Assert.Equal(0, poly.SegmentsCount)
        poly.AddSegment(New CurveHelper(P3(0, 0), P3(1, 0)))
        Assert.Equal(1, poly.SegmentsCount)
        ' Copy(True) swaps start and end, so the line now runs from (1, 0) to (0, 0).
        Dim line = poly.Segments(0).Copy(True)
        Assert.False(line.IsArc)
        Assert.Equal("1/0/0 0/0/0", Txt({line.StartPoint, line.EndPoint}))
        Dim arc As New CurveHelper(P3(2, 0), P3(0, 0), P3(1, 0), 0, 3, 1) With {.Bulge = 1}
        arc = arc.Copy(True)
        Assert.True(arc.IsArc)
        ' The reversed arc swaps its ends but keeps its centre, its angles 0 and 3, its radius and
        ' its bulge unchanged, as the next assertion shows.
        Assert.Equal("0/0/0 2/0/0 1/0/0", Txt({arc.StartPoint, arc.EndPoint, arc.Center}))
        Assert.Equal({0, 3, 1, 1}, {arc.StartAngle, arc.EndAngle, arc.Radius, arc.Bulge})
    End Sub

End Class
