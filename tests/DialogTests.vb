''' <summary> The storey dialog and the property lookup by name. </summary>
Public Class DialogTests

    ''' <summary>
    ''' The storeys come back in the order they were made, so index 1, the one the dialog tests
    ''' pick, is "OG".
    ''' </summary>
    Private Shared Function Storeys() As List(Of IfcBuildingStorey)
        Dim store = IFCHelper.Create.IfcStore("Dialog")
        Dim building = IFCHelper.Create.IfcBuilding(store, "Main")
        Return {"EG", "OG"}.Select(Function(n) IFCHelper.Create.IfcBuildingStory(store, building, n)).ToList()
    End Function

    ''' <summary> Picks the second storey and clicks the button; a dialog still open one tick later is closed and reported. </summary>
    Private Shared Function PickSecondAndClick(button As String, ByRef listed As String, ByRef stayedOpen As Boolean) As IfcBuildingStorey
        Dim ticks = 0, shown As String = Nothing, open As Boolean = False
        ' A WinForms timer ticks on this thread, so it can reach the dialog only while
        ' SelectStorey runs its own message loop, which it must do because it blocks until the
        ' dialog ends.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.OfType(Of F_Storeyselector).FirstOrDefault
                                   ' Ticks before the dialog appears are not counted, so the first
                                   ' counted tick always finds the list filled.
                                   If dialog Is Nothing Then Return
                                   ticks += 1
                                   Dim list = CType(dialog.Controls("lstStoreys"), ListBox)
                                   If ticks = 1 Then
                                       ' The item text is read before selecting it, which tests
                                       ' what the list shows rather than what the dialog returns.
                                       shown = list.GetItemText(list.Items(1))
                                       list.SelectedIndex = 1
                                       CType(dialog.Controls(button), Button).PerformClick()
                                   Else
                                       ' A second counted tick means the button left the dialog
                                       ' open; closing it lets SelectStorey return, so the test
                                       ' fails on the flag instead of hanging.
                                       open = True
                                       dialog.Close()
                                   End If
                               End Sub
        timer.Start()
        Dim result = F_Storeyselector.SelectStorey(Storeys())
        ' The timer is stopped so that it cannot act on a dialog opened by a later call.
        timer.Stop()
        listed = shown
        stayedOpen = open
        Return result
    End Function

    <Fact>
    Public Sub OkReturnsThePickedStoreyAndAbbruchReturnsNothing()
        Dim listed As String = Nothing, stayedOpen As Boolean
        Dim picked = PickSecondAndClick("cmdOK", listed, stayedOpen)
        Assert.Equal("OG", listed)
        Assert.Equal("OG", picked.Name.ToString)
        ' The second call overwrites listed and stayedOpen, so the assertion below checks only the
        ' cancel run.
        Assert.Null(PickSecondAndClick("cmdCancel", listed, stayedOpen))
        Assert.False(stayedOpen)
    End Sub

    <Fact>
    Public Sub PropertyValueIsFoundByPropertyNameInAnyCase()
        Dim store = IFCHelper.Create.IfcStore("Properties")
        ' The Using block has no Submit, so disposing it is meant to drop the space and its
        ' properties when the test ends.
        Using txn = IFCHelper.Transaction.Create(store)
            Dim space = IFCHelper.Create.Space(store, Nothing)
            IFCHelper.Create.AddProductProperties(store, space, "TORTERIO", New Dictionary(Of String, String) From {{"RAUM_BEZEICHNUNG", "Office"}, {"RAUM_ID", "R12"}})
            Assert.Equal("R12", IFCHelper.GetProductPropertyValue(space, "RAUM_ID"))
            Assert.Equal("Office", IFCHelper.GetProductPropertyValue(space, "raum_bezeichnung"))
            ' The property set's own name is not looked up as a property, and an unknown name
            ' gives "" rather than Nothing.
            Assert.Equal("", IFCHelper.GetProductPropertyValue(space, "TORTERIO"))
        End Using
    End Sub

End Class
