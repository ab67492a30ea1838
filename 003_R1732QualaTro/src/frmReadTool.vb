''' <summary>
''' Tool tag entry dialog, the twin of frmReadBadge for a tool's tag (typed, or from a keyboard-wedge
''' scanner). After it closes, txtBadgeNumber keeps the tag id and frmMain.TagInitTagID holds it;
''' both are empty after Cancel.
''' </summary>
Public Class frmReadTool

    Private Sub frmReadTool_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The instance is reused: each showing starts from an empty box.
        txtBadgeNumber.Text = ""
        txtBadgeNumber.Focus()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        txtBadgeNumber.Text = ""
        frmMain.TagInitTagID = ""
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        txtBadgeNumber.Text = txtBadgeNumber.Text.Trim
        frmMain.TagInitTagID = txtBadgeNumber.Text
        Me.Close()
    End Sub

    Private Sub txtBadgeNumber_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtBadgeNumber.KeyUp
        If e.KeyCode = Keys.Enter Then
            btnOK_Click(Nothing, Nothing)
        End If
    End Sub

End Class
