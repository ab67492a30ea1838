<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditZone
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
        Me.lstZones = New System.Windows.Forms.ListBox
        Me.txtNewZone = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnSaveZone = New System.Windows.Forms.Button
        Me.btnDone = New System.Windows.Forms.Button
        Me.llRemoveZone = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'lstZones
        '
        Me.lstZones.FormattingEnabled = True
        Me.lstZones.Location = New System.Drawing.Point(8, 19)
        Me.lstZones.Name = "lstZones"
        Me.lstZones.Size = New System.Drawing.Size(144, 199)
        Me.lstZones.TabIndex = 0
        '
        'txtNewZone
        '
        Me.txtNewZone.Location = New System.Drawing.Point(168, 47)
        Me.txtNewZone.Name = "txtNewZone"
        Me.txtNewZone.Size = New System.Drawing.Size(162, 20)
        Me.txtNewZone.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(165, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Enter New Zone"
        '
        'btnSaveZone
        '
        Me.btnSaveZone.Location = New System.Drawing.Point(233, 73)
        Me.btnSaveZone.Name = "btnSaveZone"
        Me.btnSaveZone.Size = New System.Drawing.Size(96, 22)
        Me.btnSaveZone.TabIndex = 3
        Me.btnSaveZone.Text = "Save Zone"
        Me.btnSaveZone.UseVisualStyleBackColor = True
        '
        'btnDone
        '
        Me.btnDone.Location = New System.Drawing.Point(233, 193)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(106, 25)
        Me.btnDone.TabIndex = 4
        Me.btnDone.Text = "Done"
        Me.btnDone.UseVisualStyleBackColor = False
        '
        'llRemoveZone
        '
        Me.llRemoveZone.AutoSize = True
        Me.llRemoveZone.Location = New System.Drawing.Point(8, 234)
        Me.llRemoveZone.Name = "llRemoveZone"
        Me.llRemoveZone.Size = New System.Drawing.Size(120, 13)
        Me.llRemoveZone.TabIndex = 5
        Me.llRemoveZone.TabStop = True
        Me.llRemoveZone.Text = "Remove Selected Zone"
        '
        'frmEditZone
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(353, 267)
        Me.Controls.Add(Me.llRemoveZone)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.btnSaveZone)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtNewZone)
        Me.Controls.Add(Me.lstZones)
        Me.Name = "frmEditZone"
        Me.Text = "Edit Zones"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstZones As System.Windows.Forms.ListBox
    Friend WithEvents txtNewZone As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSaveZone As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents llRemoveZone As System.Windows.Forms.LinkLabel

End Class
