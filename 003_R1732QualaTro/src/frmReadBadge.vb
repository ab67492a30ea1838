' Collects a badge number and turns it into an EmployeeRecord through the shared DBMgr. The load
' handler creates DBMgr if it does not exist yet, after first checking that the configured SQL
' connection string opens. A badge is submitted by the OK button, by Enter in the text box, or
' automatically once nine characters are typed, and all three run btnOK_Click. The AppLogIn flag
' decides whether the lookup may create an employee and whether an empty badge switches the
' application to read-only. A found record is also handed to any open frmSetup.
Imports System.Data.SqlClient

''' <summary>
''' Badge entry dialog. After it closes, EmpRec holds the employee found, or Nothing after Cancel, an
''' empty badge or a failed lookup.
''' </summary>
Public Class frmReadBadge

    Public EmpRec As EmployeeRecord

    Private mAppLogIn As Boolean = False
    ''' <summary>
    ''' mCreateEmployee is recomputed on every OK as the negation of mAppLogIn, just before the
    ''' lookup.
    ''' </summary>
    Private mCreateEmployee As Boolean = False

    Public Property AppLogIn() As Boolean
        Get
            Return mAppLogIn
        End Get
        Set(ByVal value As Boolean)
            mAppLogIn = value
        End Set
    End Property

    ''' <summary>
    ''' Clearing the box on every close leaves a reused instance empty the next time it is shown.
    ''' </summary>
    Private Sub frmReadBadge_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If txtBadgeNumber.Text <> "" Then
            txtBadgeNumber.Text = ""
        End If
    End Sub

    Private Sub frmReadBadge_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim bReadComplete As Boolean = False
        Try

            ' DBMgr is shared, so it is built only once, and only after a test open of the
            ' connection string succeeds.
            If DBMgr Is Nothing Then
                If TestSQLConnectionString(My.Settings.SQLConnectionString) Then
                    DBMgr = New DBManager(My.Settings.SQLConnectionString)
                Else
                    Dim lcResult As MsgBoxResult
                    lcResult = MsgBox("There was an error reaching the database, would you like to go into setup to correct the problem?", _
                                      MsgBoxStyle.YesNo, "Database Error")
                    If lcResult = MsgBoxResult.Yes Then
                        Dim lcFrmSetup As New frmSetup
                        lcFrmSetup.ShowDialog()
                        ' After setup closes, the load handler runs again and retests the possibly
                        ' changed connection string; this repeats until the connection opens or
                        ' the user answers No.
                        Call Me.frmReadBadge_Load(sender, e)
                    End If

                End If
            End If


        Catch ex As Exception
            ' An exception from the test or from the DBManager constructor gets the same offer of
            ' setup, but without a retry.
            Dim lcResult As MsgBoxResult
            lcResult = MsgBox("There was an error reaching the database, would you like to go into setup to correct the problem?", _
                              MsgBoxStyle.YesNo, "Database Error")
            If lcResult = MsgBoxResult.Yes Then
                Dim lcFrmSetup As New frmSetup
                lcFrmSetup.ShowDialog()
            End If

        Finally
            ' Focus goes to the badge box on every path, so a badge can be typed at once.
            txtBadgeNumber.Focus()
        End Try


    End Sub

    Public Function SetLabelText(ByVal strText) As Boolean
        lblMessage.Text = strText

    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        EmpRec = Nothing
        txtBadgeNumber.Text = ""

        Me.Close()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Try
            If txtBadgeNumber.Text = "" Then
                ' An empty badge during application login sets the global IsReadOnly before the
                ' dialog closes with no employee.
                If AppLogIn Then IsReadOnly = True
                EmpRec = Nothing
                Me.Close()
                Exit Sub
            End If
            ' Lookups from the login dialog never create an employee, while other callers allow
            ' creation.
            mCreateEmployee = Not mAppLogIn
            EmpRec = New EmployeeRecord
            If Not DBMgr Is Nothing Then
                If DBMgr.LookupEmployeeById(txtBadgeNumber.Text, EmpRec, mCreateEmployee) Then
                    ' Close does not leave this method, so the checks and the setup hand-off below
                    ' still run after a successful lookup.
                    Me.Close()
                End If
                ' EmpRec was set to a new record just above, so this branch runs only if the
                ' lookup replaced it with Nothing; the box keeps its text for another try.
                If EmpRec Is Nothing Then
                    MsgBox("Can't find employee information.  Please try again", MsgBoxStyle.OkOnly, "Unknown Employee Number")
                    Exit Sub
                End If
                'hand the employee record to an open setup form
                For Each lcForm As Form In My.Application.OpenForms
                    If lcForm.Name = "frmSetup" Then
                        Dim lcSetup As frmSetup = lcForm
                        lcSetup.NewEmployeeRec = EmpRec
                        Exit For
                    End If

                Next

            End If

            txtBadgeNumber.Text = ""

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        Finally

        End Try

    End Sub

    Private Sub txtBadgeNumber_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtBadgeNumber.KeyUp

        If e.KeyCode = Keys.Enter Then
            btnOK_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtBadgeNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBadgeNumber.TextChanged
        ' Exactly nine characters triggers submission; clearing the box at the end of btnOK_Click
        ' fires TextChanged again with length 0, which does nothing.
        If txtBadgeNumber.Text.Length = 9 Then
            btnOK_Click(Nothing, Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Returns True only if a connection with this string opens and closes; a SqlException returns
    ''' False, and any other exception is swallowed, so the function returns the Boolean default,
    ''' False.
    ''' </summary>
    Private Function TestSQLConnectionString(ByVal ConnString As String) As Boolean
        Try
            Try
                'Create connection with ADO
                Using lcConnection As New SqlConnection
                    lcConnection.ConnectionString = ConnString
                    lcConnection.Open()
                    lcConnection.Close()
                End Using
                Return True
            Catch ex As SqlException
                Return False
            End Try

        Catch ex As Exception

        End Try
    End Function

End Class
