Imports T = TORTERIO.IFCHelper.ElementType

''' <summary> Jobs 10 and 11: an IFC file read back storey by storey as 2D polygons. </summary>
Public Class ReadTests

    Private Shared ReadOnly File As String = IO.Path.Combine("data", "read.ifc")

    ''' <summary> The start point of each segment, polygons split by " | ". </summary>
    Private Shared Function Pts(e As TorterioIfcElement) As String
        Return String.Join(" | ", e.Polygons.Select(Function(p) String.Join(" ", p.Segments.Select(Function(s) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z)))))
    End Function

    Private Shared Function Named(read As Dictionary(Of T, List(Of TorterioIfcElement)), type As T, name As String) As TorterioIfcElement
        Return read(type).Single(Function(e) e.Friendlyname = name)
    End Function

    <Fact>
    Public Sub ReadIFC2DGivesTheElementsPerTypeWithStoreyPropertiesAndWorldPolygons()
        Dim read = ReadIFC.ReadIFC2D(File)
        Assert.Equal({"Wall 2", "Door 1", "Window 1", "Space 1", "ElementProxy 3"}, {T.Wall, T.Door, T.Window, T.Space, T.ElementProxy}.Select(Function(k) k.ToString & " " & read(k).Count))
        Assert.Equal(5, read.Count)
        Dim wall = Named(read, T.Wall, "W1")
        Assert.Equal("IfcWallStandardCase", wall.IFCTypename)
        Assert.Equal(0.0, wall.StoreyYOffset)
        Assert.Equal(New Dictionary(Of String, String) From {{"Fire", "F90"}, {"TORTERIO_BUILDING_STOREY", "EG"}, {"Globalid", "W"}}, wall.Properties)
        Assert.Equal("10,5,3 14,5,3 14,5.2,3 10,5.2,3", Pts(wall))
        Assert.Equal("Room", Named(read, T.Space, "R1").Properties("LongName"))

        Dim doors = ReadIFC.ReadIFC2D(File, New List(Of Type) From {GetType(IfcDoor)})
        Assert.Equal("D1", doors.Single.Value.Single.Properties("Name"))
        Assert.Equal("F90", doors(T.Door).Single.Properties("Fire"))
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

End Class
