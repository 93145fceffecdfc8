''' <summary>
''' Plays the calling CAD program's part: exports a small building, reads an IFC file back as 2D
''' polygons and lets the user pick one of its storeys.
''' </summary>
Module Program

    ''' <summary>
    ''' Lists the corners counter-clockwise from (x, y), leaving z at 0 and ChildPolygons empty;
    ''' Rectangle(0, -0.2, 5, 0.2), for example, gives (0, -0.2), (5, -0.2), (5, 0), (0, 0), a strip
    ''' lying just below the room's lower edge at y = 0.
    ''' </summary>
    Private Function Rectangle(x As Double, y As Double, width As Double, depth As Double) As GeomKernel.TORTERIOPolygon
        Dim poly As New GeomKernel.TORTERIOPolygon
        poly.Points.Add(New GeomKernel.TORTERIOPoint With {.x = x, .y = y})
        poly.Points.Add(New GeomKernel.TORTERIOPoint With {.x = x + width, .y = y})
        poly.Points.Add(New GeomKernel.TORTERIOPoint With {.x = x + width, .y = y + depth})
        poly.Points.Add(New GeomKernel.TORTERIOPoint With {.x = x, .y = y + depth})
        Return poly
    End Function

    Sub Main(args As String())
        ' The file is written to args(0) before args(1) is read, so passing the same path twice
        ' reads back the building just saved.
        If args.Length < 2 Then
            Console.WriteLine("Usage: TorterioExample <output.ifc> <input.ifc>")
            Return
        End If

        ' 1. Export a small building.
        Dim export As New TORTERIOIfcStore("Example")
        export.addBuilding("Main")
        export.addRoom("Main", Rectangle(0, 0, 5, 4), 2.5, New Dictionary(Of String, String) From {{"RAUM_BEZEICHNUNG", "Office"}, {"RAUM_ID", "R12"}})
        ' The wall strip runs from y = -0.2 to 0 along the room's lower edge; the door (x 1 to
        ' 1.9) and the window (x 3 to 4.2) are placed inside that strip.
        export.addWall("Main", Rectangle(0, -0.2, 5, 0.2), 0, 2.5, New Dictionary(Of String, String) From {{"MATERIAL", "Concrete"}})
        export.addDoor("Main", Rectangle(1, -0.2, 0.9, 0.2), 2.1, New Dictionary(Of String, String) From {{"TYPE", "Single"}})
        export.addWindow("Main", Rectangle(3, -0.2, 1.2, 0.2), 0.9, 2.1, New Dictionary(Of String, String) From {{"TYPE", "Fixed"}})
        export.addSlab("Main", Rectangle(0, 0, 5, 4), -0.2, 0, New Dictionary(Of String, String) From {{"THICKNESS", "0.2"}})
        export.addTableTest("Main", New GeomKernel.TORTERIOPoint With {.x = 2.5, .y = 2}, 0, 0.75, New Dictionary(Of String, String) From {{"TYPE", "Table"}})
        export.Save(args(0), True)
        Console.WriteLine("Saved " & args(0))

        ' 2. Read an IFC file as 2D polygons, per element type.
        For Each group In ReadIFC.ReadIFC2D(args(1))
            Console.WriteLine(group.Key.ToString)
            For Each element In group.Value
                Console.WriteLine("  " & element.Friendlyname)
                For Each polygon In element.Polygons
                    ' Only each segment's start point is printed, with the invariant culture so
                    ' that the decimal point does not depend on the machine's settings, rounded to
                    ' at most three decimals.
                    Console.WriteLine("    " & String.Join(" ", polygon.Segments.Select(Function(s) String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###})", s.StartPoint.X, s.StartPoint.Y))))
                Next
            Next
        Next

        ' 3. Let the user pick a storey and list its elements.
        Using model = IfcStore.Open(args(1))
            Dim storeys = ReadIFC.GetAllElementsStoreyChilds(model)
            ' Only the keys that are storeys are offered, and the selector gives Nothing when the
            ' user picks none.
            Dim picked = F_Storeyselector.SelectStorey(storeys.Keys.OfType(Of IfcBuildingStorey).ToList)
            If picked Is Nothing Then
                Console.WriteLine("No storey picked.")
            Else
                Console.WriteLine("Storey " & picked.Name.ToString & ":")
                ' Children that are not IfcRoot are filtered out, since FriendlyName is read from
                ' IfcRoot.
                For Each element In storeys(picked).OfType(Of Xbim.Ifc2x3.Kernel.IfcRoot)
                    Console.WriteLine("  " & element.FriendlyName)
                Next
            End If
        End Using
    End Sub

End Module
