<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OnScreenKeyboardButton
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.btnOnScreenKeyboard = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnOnScreenKeyboard
        '
        Me.btnOnScreenKeyboard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnOnScreenKeyboard.Image = My.Resources.Resources.keyboard_key
        Me.btnOnScreenKeyboard.Location = New System.Drawing.Point(0, 0)
        Me.btnOnScreenKeyboard.Name = "btnOnScreenKeyboard"
        Me.btnOnScreenKeyboard.Size = New System.Drawing.Size(54, 48)
        Me.btnOnScreenKeyboard.TabIndex = 1
        Me.btnOnScreenKeyboard.UseVisualStyleBackColor = True
        '
        'OnScreenKeyboardButton
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnOnScreenKeyboard)
        Me.Name = "OnScreenKeyboardButton"
        Me.Size = New System.Drawing.Size(54, 48)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnOnScreenKeyboard As System.Windows.Forms.Button

End Class
