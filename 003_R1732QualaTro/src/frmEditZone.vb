Public Class frmEditZone

    Private Sub btnSaveZone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveZone.Click
        ' The list is refreshed only when both the insert and the reread succeed.
        If DBMgr.InsertZone(txtNewZone.Text) Then
            'get the updated list of zones
            If DBMgr.GetZones(AllZones) Then
                'add it to the list box
                LoadZones()
            End If
        End If
    End Sub

    Private Sub frmEditZone_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadZones()
    End Sub

    ''' <summary>
    ''' This only copies AllZones into the list box, so AllZones must be refreshed from the database
    ''' first.
    ''' </summary>
    Private Sub LoadZones()
        Try
            Me.lstZones.Items.Clear()
            For Each z As String In AllZones
                Me.lstZones.Items.Add(z)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The zones are reread whether or not the delete succeeds.
    ''' </summary>
    Private Sub llRemoveZone_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llRemoveZone.LinkClicked
        Dim sZone As String
        sZone = lstZones.SelectedItem
        'first delete it
        DBMgr.DeleteZone(sZone)
        'get the updated list of zones
        If DBMgr.GetZones(AllZones) Then
            'add it to the list box
            LoadZones()
        End If
    End Sub
End Class
