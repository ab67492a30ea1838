''' <summary>
''' Edits and saves the settings that the program reads. frmReadBadge hands it the employee of a
''' badge read while it is open (NewEmployeeRec).
''' </summary>
Public Class frmSetup

    Public NewEmployeeRec As EmployeeRecord

    Private Sub frmSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtSQLConnectionString.Text = My.Settings.SQLConnectionString
        txtCartID.Text = My.Settings.CartID
        txtPhotoStorageLocation.Text = My.Settings.PhotoStorageLocation
        ' A stored timeout of 0 or less is raised to 1 before it reaches the control.
        nudMessageTimeOutSeconds.Value = Math.Max(1, My.Settings.MessageTimeOutSeconds)
        ' This timeout is stored as text. Val reads its leading number and gives 0 for text with
        ' none, and Math.Max then turns that into 1.
        nudPhotoTimeOutSeconds.Value = Math.Max(1, Val(My.Settings.PhotoTimeOutSeconds))
        chkUseCamera.Checked = My.Settings.UseCamera
        cboReaderType.SelectedItem = My.Settings.ReaderType
        txtL400IPAddress.Text = My.Settings.L400IPAddress
        txtS002ComPort.Text = My.Settings.S002ComPort
        txtEmployeeIDType.Text = My.Settings.EmployeeIDType
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        My.Settings.SQLConnectionString = txtSQLConnectionString.Text
        My.Settings.CartID = txtCartID.Text
        My.Settings.PhotoStorageLocation = txtPhotoStorageLocation.Text
        My.Settings.MessageTimeOutSeconds = CInt(nudMessageTimeOutSeconds.Value)
        ' The value is written back as text, which matches the Val read on load.
        My.Settings.PhotoTimeOutSeconds = CStr(nudPhotoTimeOutSeconds.Value)
        My.Settings.UseCamera = chkUseCamera.Checked
        ' If nothing is selected, the stored reader type is kept rather than cleared.
        If cboReaderType.SelectedItem IsNot Nothing Then My.Settings.ReaderType = cboReaderType.SelectedItem
        My.Settings.L400IPAddress = txtL400IPAddress.Text
        My.Settings.S002ComPort = txtS002ComPort.Text
        My.Settings.EmployeeIDType = txtEmployeeIDType.Text
        ' Every value above is assigned before this one Save, so the whole form is stored
        ' together. Cancel assigns nothing.
        My.Settings.Save()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
