Imports GeomKernel = TORTERIO.GeomKernel

''' <summary> Jobs 1-9: the model that TORTERIOIfcStore builds. </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class StoreTests

    Private Shared Function Poly(ParamArray xy As Double()) As GeomKernel.TORTERIOPolygon
        Dim result As New GeomKernel.TORTERIOPolygon
        For i = 0 To xy.Length - 1 Step 2
            result.Points.Add(New GeomKernel.TORTERIOPoint With {.x = xy(i), .y = xy(i + 1), .z = 0.5})
        Next
        Return result
    End Function

    <Fact>
    Public Sub NewStoreHoldsNamedProjectInMetres()
        Dim store = IFCHelper.Create.IfcStore("Projekt", IfcSIUnitName.METRE, Nothing)
        Dim project = IFCHelper.GetProjectDefault(store)
        Assert.Equal("Projekt", project.Name.ToString)
        Dim length = project.UnitsInContext.Units.Single(Function(u) u.UnitType = IfcUnitEnum.LENGTHUNIT)
        Assert.Equal(IfcSIUnitName.METRE, length.Name)
        Assert.False(length.Prefix.HasValue)
        Assert.Equal("Model", IFCHelper.GetIfcGeometricRepresentationContext(store).ContextType.ToString)
    End Sub

End Class
