<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditWorkGroups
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
        Me.btnRemoveWorkGroup = New System.Windows.Forms.Button
        Me.btnDone = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblWG = New System.Windows.Forms.Label
        Me.txtNewWorkGroup = New System.Windows.Forms.TextBox
        Me.btnAddWorkGroup = New System.Windows.Forms.Button
        Me.lstWorkGroups = New System.Windows.Forms.ListBox
        Me.lblZone = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnRemoveWorkGroup
        '
        Me.btnRemoveWorkGroup.Location = New System.Drawing.Point(214, 156)
        Me.btnRemoveWorkGroup.Name = "btnRemoveWorkGroup"
        Me.btnRemoveWorkGroup.Size = New System.Drawing.Size(156, 23)
        Me.btnRemoveWorkGroup.TabIndex = 2
        Me.btnRemoveWorkGroup.Text = "Remove WorkGroup"
        Me.btnRemoveWorkGroup.UseVisualStyleBackColor = True
        '
        'btnDone
        '
        Me.btnDone.Location = New System.Drawing.Point(215, 185)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(156, 23)
        Me.btnDone.TabIndex = 3
        Me.btnDone.Text = "Done"
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblWG)
        Me.Panel1.Controls.Add(Me.txtNewWorkGroup)
        Me.Panel1.Controls.Add(Me.btnAddWorkGroup)
        Me.Panel1.Location = New System.Drawing.Point(204, 55)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(179, 95)
        Me.Panel1.TabIndex = 0
        '
        'lblWG
        '
        Me.lblWG.AutoSize = True
        Me.lblWG.Location = New System.Drawing.Point(11, 16)
        Me.lblWG.Name = "lblWG"
        Me.lblWG.Size = New System.Drawing.Size(144, 13)
        Me.lblWG.TabIndex = 8
        Me.lblWG.Text = "Enter New Workgroup Name"
        '
        'txtNewWorkGroup
        '
        Me.txtNewWorkGroup.Location = New System.Drawing.Point(10, 32)
        Me.txtNewWorkGroup.Name = "txtNewWorkGroup"
        Me.txtNewWorkGroup.Size = New System.Drawing.Size(156, 20)
        Me.txtNewWorkGroup.TabIndex = 1
        '
        'btnAddWorkGroup
        '
        Me.btnAddWorkGroup.Location = New System.Drawing.Point(10, 58)
        Me.btnAddWorkGroup.Name = "btnAddWorkGroup"
        Me.btnAddWorkGroup.Size = New System.Drawing.Size(156, 23)
        Me.btnAddWorkGroup.TabIndex = 2
        Me.btnAddWorkGroup.Text = "Add WorkGroup"
        Me.btnAddWorkGroup.UseVisualStyleBackColor = True
        '
        'lstWorkGroups
        '
        Me.lstWorkGroups.FormattingEnabled = True
        Me.lstWorkGroups.Location = New System.Drawing.Point(12, 12)
        Me.lstWorkGroups.Name = "lstWorkGroups"
        Me.lstWorkGroups.Size = New System.Drawing.Size(180, 199)
        Me.lstWorkGroups.TabIndex = 4
        '
        'lblZone
        '
        Me.lblZone.AutoSize = True
        Me.lblZone.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZone.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblZone.Location = New System.Drawing.Point(209, 19)
        Me.lblZone.Name = "lblZone"
        Me.lblZone.Size = New System.Drawing.Size(45, 13)
        Me.lblZone.TabIndex = 1
        Me.lblZone.Text = "Label1"
        '
        'frmEditWorkGroups
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(395, 224)
        Me.Controls.Add(Me.lblZone)
        Me.Controls.Add(Me.lstWorkGroups)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.btnRemoveWorkGroup)
        Me.Name = "frmEditWorkGroups"
        Me.Text = "Edit WorkGroups"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnRemoveWorkGroup As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblWG As System.Windows.Forms.Label
    Friend WithEvents txtNewWorkGroup As System.Windows.Forms.TextBox
    Friend WithEvents btnAddWorkGroup As System.Windows.Forms.Button
    Friend WithEvents lstWorkGroups As System.Windows.Forms.ListBox
    Friend WithEvents lblZone As System.Windows.Forms.Label
End Class
