<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OnScreenKeyboard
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
        Me.lblClose = New System.Windows.Forms.Label
        Me.Keyboard1 = New RenleTro.Keyboard
        Me.SuspendLayout()
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.Gray
        Me.lblClose.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClose.Location = New System.Drawing.Point(939, 229)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(53, 53)
        Me.lblClose.TabIndex = 2
        Me.lblClose.Text = "X"
        '
        'Keyboard1
        '
        Me.Keyboard1.KeyboardType = RenleTro.BoW.Standard
        Me.Keyboard1.Location = New System.Drawing.Point(0, 0)
        Me.Keyboard1.Name = "Keyboard1"
        Me.Keyboard1.Size = New System.Drawing.Size(993, 282)
        Me.Keyboard1.TabIndex = 0
        '
        'OnScreenKeyboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(993, 283)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblClose)
        Me.Controls.Add(Me.Keyboard1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(0, 400)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(999, 315)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(999, 315)
        Me.Name = "OnScreenKeyboard"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OnScreenKeyboard"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Keyboard1 As RenleTro.Keyboard
    Private WithEvents lblClose As System.Windows.Forms.Label
End Class
