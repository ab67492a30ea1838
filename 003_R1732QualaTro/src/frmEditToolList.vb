''' <summary>
''' Lets the user build a custom list of tool descriptions from the full set of known descriptions.
''' On load, the upper list is filled from ToolTypes, which is fetched from DBMgr only when it is
''' Nothing, and the lower list is read fresh from DBMgr. Buttons, double-clicks and the edit box
''' copy entries down or remove them. Only the typed-entry path checks for duplicates. Saving hands
''' the lower list's items, in order, to DBMgr.SaveToolDescriptions and then closes the form.
''' </summary>
Public Class frmEditToolList


    Private Sub frmEditToolList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Label1.Text = "This screen allows you to edit the list of tools that appear in the drop-down auto-select fields.  The top list contains all of the tool descriptions known to the system.  The bottom list can be edited to create a custom list of tool descriptions that will " & _
                          "be used for the drop-down boxes.  Keep in mind that when the list is saved, everything that is already in the list will be deleted and the selected items added."


            ' A ToolTypes collection that is already loaded is reused instead of being read from
            ' the database again.
            If ToolTypes Is Nothing Then
                ToolTypes = DBMgr.GetAllToolDescriptions(False)
            End If
            For Each strToolType As String In ToolTypes
                lstAllTools.Items.Add(strToolType)
            Next

            ' The edited list is reloaded on every opening, unlike ToolTypes, so it reflects the
            ' last save.
            ToolTypesEdited = DBMgr.GetAllToolDescriptions(True)

            For Each strToolType As String In ToolTypesEdited
                lstEditedTools.Items.Add(strToolType)
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub btnAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click

        Try
            ' There is no duplicate check here, so entries already in the lower list are added a
            ' second time.
            If MsgBox("Are you sure you want to add ALL of the items?  This is usually just done the first time to get the list started", MsgBoxStyle.YesNo, "All All?") = MsgBoxResult.Yes Then
                For Each strToolType As String In lstAllTools.Items
                    lstEditedTools.Items.Add(strToolType)
                Next
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub btnAddSElected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddSElected.Click

        Try

            ' Every selected item is copied unchecked, so repeated clicks produce duplicates.
            For Each strTool As String In lstAllTools.SelectedItems
                lstEditedTools.Items.Add(strTool)
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub lstAllTools_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAllTools.DoubleClick

        Try
            ' The item passes through the edit box and is added without the duplicate check that
            ' btnAddThis performs. The box is then cleared.
            txtEditBox.Text = lstAllTools.SelectedItem
            lstEditedTools.Items.Add(txtEditBox.Text)
            txtEditBox.Text = ""
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub lstAllTools_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstAllTools.SelectedIndexChanged
        Try
            ' Selecting in either list mirrors the item into the edit box, where it can be altered
            ' and then added with btnAddThis.
            txtEditBox.Text = lstAllTools.SelectedItem
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub lstEditedTools_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstEditedTools.SelectedIndexChanged
        Try
            txtEditBox.Text = lstEditedTools.SelectedItem
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnAddThis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddThis.Click
        Try

            'check to see if the item is already in the list
            If lstEditedTools.Items IsNot Nothing Then
                ' The comparison ignores case, so "Drill" matches "DRILL". The first match cancels
                ' the add and leaves the text in the box.
                For Each tool As String In lstEditedTools.Items
                    If tool.ToUpper = txtEditBox.Text.ToUpper Then
                        'we found a match exit the function with a warning
                        MsgBox(tool & " already exists in the list")
                        Exit Sub
                    End If
                Next
            End If

            ' Empty text is never added, and the box is cleared whether or not anything was added.
            If Not txtEditBox.Text = "" Then lstEditedTools.Items.Add(txtEditBox.Text)
            txtEditBox.Text = ""
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnRemoveSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveSelected.Click
        Try
            If lstEditedTools.SelectedItems IsNot Nothing AndAlso lstEditedTools.SelectedItems.Count > 0 Then
                ' Only the first selected item is removed on each click.
                lstEditedTools.Items.Remove(lstEditedTools.SelectedItems(0))

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnExitWithoutSaving_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExitWithoutSaving.Click
        Me.Close()
    End Sub

    Private Sub btnExitAndSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExitAndSave.Click

        Dim lst As New List(Of String)

        Try

            ' Items are saved in the order they appear in the lower list.
            For Each tool As String In lstEditedTools.Items
                lst.Add(tool)
            Next


            DBMgr.SaveToolDescriptions(lst)
            ' The form closes only if the save succeeds. If an exception occurs, the message is
            ' shown and the edits stay on screen.
            Me.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
        If MsgBox("This will remove all items from the edited tool list.  Are you sure you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' Clearing affects only the form. Nothing is stored until the list is saved.
            lstEditedTools.Items.Clear()
        End If

    End Sub


End Class
