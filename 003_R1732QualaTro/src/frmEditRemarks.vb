''' <summary>
''' Lets the user view, add and remove remarks in lstRemarks, backed by the shared
''' Globals.AllRemarks cache and Globals.DBMgr. LoadRemarks fetches the cache through GetAllRemarks
''' only when it is Nothing and then refills the list from it. After a successful InsertRemark or
''' RemoveRemark the cache is reloaded before LoadRemarks runs, so the list matches the database
''' rather than the stale cache. Remove acts on the first selected item and does nothing for an
''' empty string. Add rejects an empty text box and clears it only after a successful insert. Every
''' handler shows exceptions in a message box, and Done closes the form.
''' </summary>
Public Class frmEditRemarks

    Private Sub frmEditRemarks_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            LoadRemarks()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub LoadRemarks()
        Try
            Dim sItem As String
            lstRemarks.Items.Clear()

            If Globals.AllRemarks Is Nothing Then
                Globals.AllRemarks = Globals.DBMgr.GetAllRemarks()
            End If

            For Each sItem In Globals.AllRemarks
                lstRemarks.Items.Add(sItem)
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnRemoveRemark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveRemark.Click
        Try
            ' Item(0) throws when nothing is selected, so that case returns early as a
            ' silent no-op.
            If lstRemarks.SelectedItems.Count = 0 Then Exit Sub
            Dim sItem As String = lstRemarks.SelectedItems.Item(0)

            If sItem <> "" Then
                If Globals.DBMgr.RemoveRemark(sItem) = True Then
                    Globals.AllRemarks = Globals.DBMgr.GetAllRemarks()
                    LoadRemarks()
                End If
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    Private Sub btnAddRemark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRemark.Click
        Try
            If txtNewRemark.Text = "" Then
                MsgBox("Remark can't be blank")
                txtNewRemark.Focus()
                Exit Sub
            End If
            If Globals.DBMgr.InsertRemark(txtNewRemark.Text) = True Then
                Globals.AllRemarks = Globals.DBMgr.GetAllRemarks()
                LoadRemarks()
                txtNewRemark.Text = ""
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
