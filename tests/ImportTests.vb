''' <summary> Jobs 18, 20 and 21: relating openings and copying named elements from other IFC files. </summary>
Public Class ImportTests

    <Fact>
    Public Sub AddOpeningVoidsTheWall()
        Dim store = IFCHelper.Create.IfcStore("Projekt")
        Using txn = store.BeginTransaction("Opening")
            Dim wall = IFCHelper.Create.Wall(store, Nothing)
            Dim opening = IFCHelper.Create.OpeningElement(store, Nothing)
            Assert.True(IFCHelper.AddOpening(wall, opening))
            Dim rel = store.Instances.OfType(Of IfcRelVoidsElement)().Single()
            Assert.Same(wall, rel.RelatingBuildingElement)
            Assert.Same(opening, rel.RelatedOpeningElement)
        End Using
    End Sub

End Class
