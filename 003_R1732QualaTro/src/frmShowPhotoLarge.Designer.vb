<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShowPhotoLarge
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
        Me.picPhotoLarge = New System.Windows.Forms.PictureBox
        CType(Me.picPhotoLarge, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picPhotoLarge
        '
        Me.picPhotoLarge.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picPhotoLarge.Location = New System.Drawing.Point(0, 0)
        Me.picPhotoLarge.Name = "picPhotoLarge"
        Me.picPhotoLarge.Size = New System.Drawing.Size(461, 385)
        Me.picPhotoLarge.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPhotoLarge.TabIndex = 0
        Me.picPhotoLarge.TabStop = False
        '
        'frmShowPhotoLarge
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(461, 385)
        Me.Controls.Add(Me.picPhotoLarge)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmShowPhotoLarge"
        Me.Text = "frmShowPhotoLarge"
        CType(Me.picPhotoLarge, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picPhotoLarge As System.Windows.Forms.PictureBox
End Class
