' Modal dialog for choosing one building storey: SelectStorey binds the list, waits in ShowDialog,
' then returns the selection, while Cancel unbinds the list first so nothing is returned.
Imports Xbim.Ifc2x3.ProductExtension

Public Class F_Storeyselector

    Private Sub F_Storeyselector_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    Public Shared Function SelectStorey(ByVal storeys As List(Of IfcBuildingStorey)) As IfcBuildingStorey
        Using dlg As New F_Storeyselector
            dlg.lstStoreys.DataSource = storeys
            dlg.ShowDialog()
            ' Read before the Using block disposes the dialog.
            Return dlg.lstStoreys.SelectedItem
        End Using
    End Function

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        lstStoreys.DataSource = Nothing
        Me.Close()
    End Sub
End Class
