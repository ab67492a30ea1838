''' <summary>
''' Lets the user choose exactly one zone from Globals.AllZones and stores it in
''' Globals.CurrentZone. Double-clicking runs the same check as OK, and Cancel closes without
''' changing the current zone.
''' </summary>
Public Class frmZoneSelect

    Private Sub frmZoneSelect_Load(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles MyBase.Load
        ' AllZones must already be filled, because iterating a Nothing list throws here.
        For Each samp As String In Globals.AllZones
            Me.lstZones.Items.Add(samp)
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles btnOK.Click
        ' The selection count decides the outcome: zero shows a warning, one stores the zone and
        ' closes, and more than one shows a warning and clears the selection so the user can
        ' retry.
        Dim count As Integer = Me.lstZones.SelectedItems.Count
        If count = 0 Then
            MsgBox("Nothing selected")
        ElseIf count = 1 Then
            Globals.CurrentZone = Me.lstZones.SelectedItems(0).ToString
            Me.Close()
        ElseIf count > 1 Then
            MsgBox("Please select only one zone")
            Me.lstZones.SelectedItems.Clear()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    Private Sub lstZones_DoubleClick(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) Handles lstZones.DoubleClick
        Me.btnOK_Click(Nothing, Nothing)
    End Sub

    Private Sub lstZones_SelectedIndexChanged(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs) Handles lstZones.SelectedIndexChanged

    End Sub
End Class
