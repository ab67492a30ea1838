''' <summary>
''' Signs an employee in by ID number. Load makes sure the shared DBMgr exists, then OK looks the ID
''' up and, if it is found, appends the record to Globals.CurrentUsers before closing.
''' </summary>
Public Class frmStartUp

    Private Sub frmStartUp_Load(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any error while creating the manager is ignored, so DBMgr can stay Nothing and the later
        ' lookup fails inside btnOK's handler.
        Try
            Me.txtIDNumber.Focus()
            If Globals.DBMgr Is Nothing Then
                Globals.DBMgr = New DBManager(My.Settings.SQLConnectionString)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles btnOK.Click
        Dim NewUser As EmployeeRecord = Nothing
        Try
            If Globals.CurrentUsers Is Nothing Then
                Globals.CurrentUsers = New List(Of EmployeeRecord)
            End If
            ' With an empty ID the lookup is skipped, and the form still closes without adding
            ' anyone.
            If Me.txtIDNumber.Text <> "" Then
                If Globals.DBMgr.LookupEmployeeById(Me.txtIDNumber.Text, NewUser, False) Then
                    Globals.CurrentUsers.Add(NewUser)
                End If
            End If
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs)
        ' Fills in a fixed ID and reuses the OK handler, so the same lookup, add and close steps
        ' apply.
        Me.txtIDNumber.Text = "123456789"
        Me.btnOK_Click(Nothing, Nothing)
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles Label1.Click

    End Sub
End Class
