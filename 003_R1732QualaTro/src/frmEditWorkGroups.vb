''' <summary>
''' Lets the user view, add and remove work groups for the current zone, with changes written
''' straight to the database through DBMgr. Loading fills the list box from DBMgr.GetWorkGroups by
''' way of AllWorkGroups. Adding and removing change the database and then call LoadWorkGroups
''' again, so after a successful change the list shows what the database holds. The duplicate check
''' only looks at the list box, not the database. Errors appear in a message box instead of being
''' raised.
''' </summary>
Public Class frmEditWorkGroups

    Private Sub frmEditWorkGroups_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadWorkGroups()
        lblZone.Text = "Current Zone = " & CurrentZone
    End Sub

    Private Sub LoadWorkGroups()
        Try
            ' With no zone set, pending window messages are handled first, but the query still
            ' runs with the empty zone.
            If CurrentZone = "" Then
                System.Windows.Forms.Application.DoEvents()
            End If

            Me.lstWorkGroups.Items.Clear()

            ' The list was cleared just above, so if GetWorkGroups returns False the list stays
            ' empty.
            If DBMgr.GetWorkGroups(CurrentZone, AllWorkGroups) Then
                For Each wg As String In AllWorkGroups
                    Me.lstWorkGroups.Items.Add(wg)
                Next
            End If
        Catch exc As Exception
            MsgBox(exc.Message)
        End Try
    End Sub

    Private Sub btnRemoveWorkGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveWorkGroup.Click
        Try
            If lstWorkGroups.SelectedItems.Count > 0 Then
                ' Only the first selected item is removed, even if more are selected.
                Dim wg As String = lstWorkGroups.SelectedItems(0).ToString

                If MsgBox("This will remove the group '" & wg & "'.  Are you sure you want to continue?", MsgBoxStyle.YesNo, "Remove Group") = MsgBoxResult.Yes Then
                    'update the database
                    If DBMgr.DeleteWorkGroup(wg) Then
                        LoadWorkGroups()
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    Private Sub btnAddWorkGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddWorkGroup.Click
        Try
            If txtNewWorkGroup.Text <> "" Then
                'make sure it isn't already in the list
                If AlreadyInList(txtNewWorkGroup.Text) Then
                    MsgBox("The group '" & txtNewWorkGroup.Text & "' is already in the list.  Please change the name", MsgBoxStyle.OkOnly, "Already Exists")
                    txtNewWorkGroup.Focus()
                Else
                    ' The text box is cleared only on success, so the user can edit the name and
                    ' try again.
                    If DBMgr.InsertWorkGroup(txtNewWorkGroup.Text, CurrentZone) Then
                        LoadWorkGroups()
                        txtNewWorkGroup.Text = ""
                    Else
                        MsgBox("There was an error inserting the new workgroup")
                    End If
                End If
            Else
                MsgBox("You must enter a name for the new workgroup")
                txtNewWorkGroup.Focus()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function AlreadyInList(ByVal groupname As String) As Boolean
        Try
            Dim inlist As Boolean = False
            For Each item As String In lstWorkGroups.Items
                ' The comparison ignores case, so "Shift A" matches an existing "SHIFT A".
                If item.ToUpper = groupname.ToUpper Then
                    inlist = True
                End If
            Next
            Return inlist
        Catch ex As Exception
            ' After the message, the function ends without Return, so it gives False.
            MsgBox(ex.Message)
        End Try
    End Function

End Class
