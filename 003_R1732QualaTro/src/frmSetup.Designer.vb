<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSQLConnectionString = New System.Windows.Forms.Label()
        Me.txtSQLConnectionString = New System.Windows.Forms.TextBox()
        Me.lblCartID = New System.Windows.Forms.Label()
        Me.txtCartID = New System.Windows.Forms.TextBox()
        Me.lblPhotoStorageLocation = New System.Windows.Forms.Label()
        Me.txtPhotoStorageLocation = New System.Windows.Forms.TextBox()
        Me.lblMessageTimeOutSeconds = New System.Windows.Forms.Label()
        Me.nudMessageTimeOutSeconds = New System.Windows.Forms.NumericUpDown()
        Me.lblPhotoTimeOutSeconds = New System.Windows.Forms.Label()
        Me.nudPhotoTimeOutSeconds = New System.Windows.Forms.NumericUpDown()
        Me.lblUseCamera = New System.Windows.Forms.Label()
        Me.chkUseCamera = New System.Windows.Forms.CheckBox()
        Me.lblReaderType = New System.Windows.Forms.Label()
        Me.cboReaderType = New System.Windows.Forms.ComboBox()
        Me.lblL400IPAddress = New System.Windows.Forms.Label()
        Me.txtL400IPAddress = New System.Windows.Forms.TextBox()
        Me.lblS002ComPort = New System.Windows.Forms.Label()
        Me.txtS002ComPort = New System.Windows.Forms.TextBox()
        Me.lblEmployeeIDType = New System.Windows.Forms.Label()
        Me.txtEmployeeIDType = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblSQLConnectionString
        '
        Me.lblSQLConnectionString.Location = New System.Drawing.Point(15, 18)
        Me.lblSQLConnectionString.Name = "lblSQLConnectionString"
        Me.lblSQLConnectionString.Size = New System.Drawing.Size(150, 20)
        Me.lblSQLConnectionString.TabIndex = 0
        Me.lblSQLConnectionString.Text = "Database connection"
        '
        'txtSQLConnectionString
        '
        Me.txtSQLConnectionString.Location = New System.Drawing.Point(170, 15)
        Me.txtSQLConnectionString.Name = "txtSQLConnectionString"
        Me.txtSQLConnectionString.Size = New System.Drawing.Size(380, 20)
        Me.txtSQLConnectionString.TabIndex = 1
        '
        'lblCartID
        '
        Me.lblCartID.Location = New System.Drawing.Point(15, 48)
        Me.lblCartID.Name = "lblCartID"
        Me.lblCartID.Size = New System.Drawing.Size(150, 20)
        Me.lblCartID.TabIndex = 2
        Me.lblCartID.Text = "Cart ID"
        '
        'txtCartID
        '
        Me.txtCartID.Location = New System.Drawing.Point(170, 45)
        Me.txtCartID.Name = "txtCartID"
        Me.txtCartID.Size = New System.Drawing.Size(380, 20)
        Me.txtCartID.TabIndex = 3
        '
        'lblPhotoStorageLocation
        '
        Me.lblPhotoStorageLocation.Location = New System.Drawing.Point(15, 78)
        Me.lblPhotoStorageLocation.Name = "lblPhotoStorageLocation"
        Me.lblPhotoStorageLocation.Size = New System.Drawing.Size(150, 20)
        Me.lblPhotoStorageLocation.TabIndex = 4
        Me.lblPhotoStorageLocation.Text = "Photo folder"
        '
        'txtPhotoStorageLocation
        '
        Me.txtPhotoStorageLocation.Location = New System.Drawing.Point(170, 75)
        Me.txtPhotoStorageLocation.Name = "txtPhotoStorageLocation"
        Me.txtPhotoStorageLocation.Size = New System.Drawing.Size(380, 20)
        Me.txtPhotoStorageLocation.TabIndex = 5
        '
        'lblMessageTimeOutSeconds
        '
        Me.lblMessageTimeOutSeconds.Location = New System.Drawing.Point(15, 108)
        Me.lblMessageTimeOutSeconds.Name = "lblMessageTimeOutSeconds"
        Me.lblMessageTimeOutSeconds.Size = New System.Drawing.Size(150, 20)
        Me.lblMessageTimeOutSeconds.TabIndex = 6
        Me.lblMessageTimeOutSeconds.Text = "Message time-out (s)"
        '
        'nudMessageTimeOutSeconds
        '
        Me.nudMessageTimeOutSeconds.Location = New System.Drawing.Point(170, 105)
        Me.nudMessageTimeOutSeconds.Name = "nudMessageTimeOutSeconds"
        Me.nudMessageTimeOutSeconds.Size = New System.Drawing.Size(80, 20)
        Me.nudMessageTimeOutSeconds.TabIndex = 7
        Me.nudMessageTimeOutSeconds.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMessageTimeOutSeconds.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
        '
        'lblPhotoTimeOutSeconds
        '
        Me.lblPhotoTimeOutSeconds.Location = New System.Drawing.Point(15, 138)
        Me.lblPhotoTimeOutSeconds.Name = "lblPhotoTimeOutSeconds"
        Me.lblPhotoTimeOutSeconds.Size = New System.Drawing.Size(150, 20)
        Me.lblPhotoTimeOutSeconds.TabIndex = 8
        Me.lblPhotoTimeOutSeconds.Text = "Photo time-out (s)"
        '
        'nudPhotoTimeOutSeconds
        '
        Me.nudPhotoTimeOutSeconds.Location = New System.Drawing.Point(170, 135)
        Me.nudPhotoTimeOutSeconds.Name = "nudPhotoTimeOutSeconds"
        Me.nudPhotoTimeOutSeconds.Size = New System.Drawing.Size(80, 20)
        Me.nudPhotoTimeOutSeconds.TabIndex = 9
        Me.nudPhotoTimeOutSeconds.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPhotoTimeOutSeconds.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
        '
        'lblUseCamera
        '
        Me.lblUseCamera.Location = New System.Drawing.Point(15, 168)
        Me.lblUseCamera.Name = "lblUseCamera"
        Me.lblUseCamera.Size = New System.Drawing.Size(150, 20)
        Me.lblUseCamera.TabIndex = 10
        Me.lblUseCamera.Text = "Use camera"
        '
        'chkUseCamera
        '
        Me.chkUseCamera.Location = New System.Drawing.Point(170, 165)
        Me.chkUseCamera.Name = "chkUseCamera"
        Me.chkUseCamera.Size = New System.Drawing.Size(20, 20)
        Me.chkUseCamera.TabIndex = 11
        '
        'lblReaderType
        '
        Me.lblReaderType.Location = New System.Drawing.Point(15, 198)
        Me.lblReaderType.Name = "lblReaderType"
        Me.lblReaderType.Size = New System.Drawing.Size(150, 20)
        Me.lblReaderType.TabIndex = 12
        Me.lblReaderType.Text = "Reader type"
        '
        'cboReaderType
        '
        Me.cboReaderType.Location = New System.Drawing.Point(170, 195)
        Me.cboReaderType.Name = "cboReaderType"
        Me.cboReaderType.Size = New System.Drawing.Size(120, 21)
        Me.cboReaderType.TabIndex = 13
        Me.cboReaderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboReaderType.Items.AddRange(New Object() {"L400", "S002"})
        '
        'lblL400IPAddress
        '
        Me.lblL400IPAddress.Location = New System.Drawing.Point(15, 228)
        Me.lblL400IPAddress.Name = "lblL400IPAddress"
        Me.lblL400IPAddress.Size = New System.Drawing.Size(150, 20)
        Me.lblL400IPAddress.TabIndex = 14
        Me.lblL400IPAddress.Text = "L400 IP address"
        '
        'txtL400IPAddress
        '
        Me.txtL400IPAddress.Location = New System.Drawing.Point(170, 225)
        Me.txtL400IPAddress.Name = "txtL400IPAddress"
        Me.txtL400IPAddress.Size = New System.Drawing.Size(380, 20)
        Me.txtL400IPAddress.TabIndex = 15
        '
        'lblS002ComPort
        '
        Me.lblS002ComPort.Location = New System.Drawing.Point(15, 258)
        Me.lblS002ComPort.Name = "lblS002ComPort"
        Me.lblS002ComPort.Size = New System.Drawing.Size(150, 20)
        Me.lblS002ComPort.TabIndex = 16
        Me.lblS002ComPort.Text = "S002 serial port"
        '
        'txtS002ComPort
        '
        Me.txtS002ComPort.Location = New System.Drawing.Point(170, 255)
        Me.txtS002ComPort.Name = "txtS002ComPort"
        Me.txtS002ComPort.Size = New System.Drawing.Size(380, 20)
        Me.txtS002ComPort.TabIndex = 17
        '
        'lblEmployeeIDType
        '
        Me.lblEmployeeIDType.Location = New System.Drawing.Point(15, 288)
        Me.lblEmployeeIDType.Name = "lblEmployeeIDType"
        Me.lblEmployeeIDType.Size = New System.Drawing.Size(150, 20)
        Me.lblEmployeeIDType.TabIndex = 18
        Me.lblEmployeeIDType.Text = "Employee ID type"
        '
        'txtEmployeeIDType
        '
        Me.txtEmployeeIDType.Location = New System.Drawing.Point(170, 285)
        Me.txtEmployeeIDType.Name = "txtEmployeeIDType"
        Me.txtEmployeeIDType.Size = New System.Drawing.Size(380, 20)
        Me.txtEmployeeIDType.TabIndex = 19
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(330, 325)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(95, 28)
        Me.btnCancel.TabIndex = 20
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(455, 325)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(95, 28)
        Me.btnSave.TabIndex = 21
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'frmSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(570, 370)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtEmployeeIDType)
        Me.Controls.Add(Me.lblEmployeeIDType)
        Me.Controls.Add(Me.txtS002ComPort)
        Me.Controls.Add(Me.lblS002ComPort)
        Me.Controls.Add(Me.txtL400IPAddress)
        Me.Controls.Add(Me.lblL400IPAddress)
        Me.Controls.Add(Me.cboReaderType)
        Me.Controls.Add(Me.lblReaderType)
        Me.Controls.Add(Me.chkUseCamera)
        Me.Controls.Add(Me.lblUseCamera)
        Me.Controls.Add(Me.nudPhotoTimeOutSeconds)
        Me.Controls.Add(Me.lblPhotoTimeOutSeconds)
        Me.Controls.Add(Me.nudMessageTimeOutSeconds)
        Me.Controls.Add(Me.lblMessageTimeOutSeconds)
        Me.Controls.Add(Me.txtPhotoStorageLocation)
        Me.Controls.Add(Me.lblPhotoStorageLocation)
        Me.Controls.Add(Me.txtCartID)
        Me.Controls.Add(Me.lblCartID)
        Me.Controls.Add(Me.txtSQLConnectionString)
        Me.Controls.Add(Me.lblSQLConnectionString)
        Me.Name = "frmSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSQLConnectionString As System.Windows.Forms.Label
    Friend WithEvents txtSQLConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents lblCartID As System.Windows.Forms.Label
    Friend WithEvents txtCartID As System.Windows.Forms.TextBox
    Friend WithEvents lblPhotoStorageLocation As System.Windows.Forms.Label
    Friend WithEvents txtPhotoStorageLocation As System.Windows.Forms.TextBox
    Friend WithEvents lblMessageTimeOutSeconds As System.Windows.Forms.Label
    Friend WithEvents nudMessageTimeOutSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPhotoTimeOutSeconds As System.Windows.Forms.Label
    Friend WithEvents nudPhotoTimeOutSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblUseCamera As System.Windows.Forms.Label
    Friend WithEvents chkUseCamera As System.Windows.Forms.CheckBox
    Friend WithEvents lblReaderType As System.Windows.Forms.Label
    Friend WithEvents cboReaderType As System.Windows.Forms.ComboBox
    Friend WithEvents lblL400IPAddress As System.Windows.Forms.Label
    Friend WithEvents txtL400IPAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblS002ComPort As System.Windows.Forms.Label
    Friend WithEvents txtS002ComPort As System.Windows.Forms.TextBox
    Friend WithEvents lblEmployeeIDType As System.Windows.Forms.Label
    Friend WithEvents txtEmployeeIDType As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class
