''' <summary> An IFC file read back storey by storey as 2D polygons. </summary>
Public Class ReadTests

    Private Shared ReadOnly File As String = IO.Path.Combine("data", "read.ifc")

    ''' <summary> The start point of each segment, polygons split by " | ". </summary>
    Private Shared Function Pts(e As TorterioIfcElement) As String
        Return String.Join(" | ", e.Polygons.Select(Function(p) String.Join(" ", p.Segments.Select(Function(s) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z)))))
    End Function

    Private Shared Function Named(read As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement)), type As IFCHelper.ElementType, name As String) As TorterioIfcElement
        Return read(type).Single(Function(e) e.Friendlyname = name)
    End Function

    <Fact>
    Public Sub ReadIFC2DGivesTheElementsPerTypeWithStoreyPropertiesAndWorldPolygons()
        Dim read = ReadIFC.ReadIFC2D(File)
        Assert.Equal({"Wall 2", "Door 1", "Window 1", "Space 1", "ElementProxy 3"}, {IFCHelper.ElementType.Wall, IFCHelper.ElementType.Door, IFCHelper.ElementType.Window, IFCHelper.ElementType.Space, IFCHelper.ElementType.ElementProxy}.Select(Function(k) k.ToString & " " & read(k).Count))
        Assert.Equal(5, read.Count)
        Dim wall = Named(read, IFCHelper.ElementType.Wall, "W1")
        Assert.Equal("IfcWallStandardCase", wall.IFCTypename)
        Assert.Equal(0.0, wall.StoreyYOffset)
        Assert.Equal(New Dictionary(Of String, String) From {{"Fire", "F90"}, {"TORTERIO_BUILDING_STOREY", "EG"}, {"Globalid", "W"}}, wall.Properties)
        Assert.Equal("10,5,3 14,5,3 14,5.2,3 10,5.2,3", Pts(wall))
        Assert.Equal("Room", Named(read, IFCHelper.ElementType.Space, "R1").Properties("LongName"))

        Dim doors = ReadIFC.ReadIFC2D(File, New List(Of Type) From {GetType(IfcDoor)})
        Assert.Equal("D1", doors.Single.Value.Single.Properties("Name"))
        Assert.Equal("F90", doors(IFCHelper.ElementType.Door).Single.Properties("Fire"))
    End Sub

    <Fact>
    Public Sub GetAllElementsStoreyChildsListsEachElementOfAStoreyOnce()
        Using store = IfcStore.Open(File)
            Dim storeys = ReadIFC.GetAllElementsStoreyChilds(store)
            Assert.Equal({"EG", "OG"}, storeys.Keys.Select(Function(s) s.GlobalId.ToString))
            ' The space is aggregated under the storey; the column lies in both, the mapped proxy in the space only.
            Assert.Equal({23, 35, 46, 64, 75, 80, 91, 96}, storeys.Values.First.Select(Function(e) e.EntityLabel).OrderBy(Function(l) l))
            Assert.Empty(storeys.Values.Last)
        End Using
    End Sub

    <Fact>
    Public Sub ReadIFC2DPlacesEveryKindOfShapeThroughItsPlacements()
        Dim read = ReadIFC.ReadIFC2D(File)
        ' The door's placement turns its rectangle a quarter counter-clockwise.
        Assert.Equal("2,0,3 2,1,3 1.8,1,3 1.8,0,3", Pts(Named(read, IFCHelper.ElementType.Door, "D1")))
        ' A polyline, then an arc centred on the circle, its trims in degrees, turned by RefDirection (-1, 0).
        Dim space = Named(read, IFCHelper.ElementType.Space, "R1")
        Assert.Equal("2,10,3 -2,10,3 0,10,3", Pts(space))
        Dim arc = space.Polygons.Single.Segments(2)
        Assert.True(arc.IsArc)
        Assert.Equal(Math.PI, arc.StartAngle, 9)
        Assert.Equal(2 * Math.PI, arc.EndAngle, 9)
        Assert.Equal(2.0, arc.Radius)
        Dim circle = Named(read, IFCHelper.ElementType.ElementProxy, "Column").Polygons.Single.Segments.Single
        Assert.Equal(New XbimPoint3D(21, 0, 3), circle.Center)
        Assert.Equal(0.3, circle.Radius)
        Dim beam = Named(read, IFCHelper.ElementType.ElementProxy, "Beam").Polygons.Single.Segments
        Assert.Equal(12, beam.Count)
        Assert.Equal(0.2, beam.Max(Function(s) s.StartPoint.X) - beam.Min(Function(s) s.StartPoint.X), 9)
        Assert.Equal(0.3, beam.Max(Function(s) s.StartPoint.Y) - beam.Min(Function(s) s.StartPoint.Y), 9)
        Assert.Equal("9.9,4.85,3", Pts(Named(read, IFCHelper.ElementType.ElementProxy, "Beam")).Split(" "c)(0))
        ' A brep keeps the face's Z; surface models, the face-based one through a mapped item, drop it.
        Assert.Equal("0,0,4 1,0,4 0,1,4", Pts(Named(read, IFCHelper.ElementType.Wall, "Brep")))
        Assert.Equal("0,0,3 1,0,3 0,1,3", Pts(read(IFCHelper.ElementType.Window).Single))
        Assert.Equal("21,2,3 22,2,3 21,3,3", Pts(Named(read, IFCHelper.ElementType.ElementProxy, "Map")))
        ' A mapped item on a placement one level deep without RefDirection; an arc on a circle without RefDirection.
        Dim shallow = ReadIFC.ReadIFC2D(IO.Path.Combine("data", "shallow.ifc"))
        Assert.Equal("1,2,3 2,2,3 1,3,3", Pts(Named(shallow, IFCHelper.ElementType.ElementProxy, "Map")))
        Dim quarter = Named(shallow, IFCHelper.ElementType.ElementProxy, "Arc").Polygons.Single.Segments.Single
        Assert.Equal(New XbimPoint3D(1, 0, 3), quarter.Center)
        Assert.Equal(Math.PI / 2, quarter.EndAngle, 9)
    End Sub

End Class
