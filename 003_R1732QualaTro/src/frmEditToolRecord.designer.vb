<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditToolRecord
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
        Me.gbDetails = New System.Windows.Forms.GroupBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.txtToolID = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnCancelDetails = New System.Windows.Forms.Button
        Me.pnlPic = New System.Windows.Forms.Panel
        Me.llStartVideo = New System.Windows.Forms.LinkLabel
        Me.llStopVideo = New System.Windows.Forms.LinkLabel
        Me.llDeletePicture = New System.Windows.Forms.LinkLabel
        Me.btnPreviousPhoto = New System.Windows.Forms.Button
        Me.btnNextPhoto = New System.Windows.Forms.Button
        Me.btnTakePicture = New System.Windows.Forms.Button
        Me.picTool = New System.Windows.Forms.PictureBox
        Me.lblPictureTotal = New System.Windows.Forms.Label
        Me.btnSaveItem = New System.Windows.Forms.Button
        Me.rbDispo2 = New System.Windows.Forms.RadioButton
        Me.rbDispo1 = New System.Windows.Forms.RadioButton
        Me.btnSelectRemark = New System.Windows.Forms.Button
        Me.chkLanyard = New System.Windows.Forms.CheckBox
        Me.chkInspected = New System.Windows.Forms.CheckBox
        Me.txtQuantityCheckedIn = New System.Windows.Forms.TextBox
        Me.lblQuantityCheckedIn = New System.Windows.Forms.Label
        Me.lblDescr = New System.Windows.Forms.Label
        Me.txtRemarks = New System.Windows.Forms.TextBox
        Me.lblTagID = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.gbDetails.SuspendLayout()
        Me.pnlPic.SuspendLayout()
        CType(Me.picTool, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gbDetails
        '
        Me.gbDetails.Controls.Add(Me.txtDescription)
        Me.gbDetails.Controls.Add(Me.txtToolID)
        Me.gbDetails.Controls.Add(Me.Label4)
        Me.gbDetails.Controls.Add(Me.btnCancelDetails)
        Me.gbDetails.Controls.Add(Me.pnlPic)
        Me.gbDetails.Controls.Add(Me.btnSaveItem)
        Me.gbDetails.Controls.Add(Me.rbDispo2)
        Me.gbDetails.Controls.Add(Me.rbDispo1)
        Me.gbDetails.Controls.Add(Me.btnSelectRemark)
        Me.gbDetails.Controls.Add(Me.chkLanyard)
        Me.gbDetails.Controls.Add(Me.chkInspected)
        Me.gbDetails.Controls.Add(Me.txtQuantityCheckedIn)
        Me.gbDetails.Controls.Add(Me.lblQuantityCheckedIn)
        Me.gbDetails.Controls.Add(Me.lblDescr)
        Me.gbDetails.Controls.Add(Me.txtRemarks)
        Me.gbDetails.Controls.Add(Me.lblTagID)
        Me.gbDetails.Controls.Add(Me.Label1)
        Me.gbDetails.Controls.Add(Me.Label2)
        Me.gbDetails.Location = New System.Drawing.Point(12, 12)
        Me.gbDetails.Name = "gbDetails"
        Me.gbDetails.Size = New System.Drawing.Size(651, 293)
        Me.gbDetails.TabIndex = 35
        Me.gbDetails.TabStop = False
        Me.gbDetails.Text = "Item Details"
        '
        'txtDescription
        '
        Me.txtDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtDescription.Location = New System.Drawing.Point(95, 85)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(336, 20)
        Me.txtDescription.TabIndex = 49
        '
        'txtToolID
        '
        Me.txtToolID.Location = New System.Drawing.Point(95, 50)
        Me.txtToolID.Name = "txtToolID"
        Me.txtToolID.Size = New System.Drawing.Size(212, 20)
        Me.txtToolID.TabIndex = 47
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(42, 13)
        Me.Label4.TabIndex = 46
        Me.Label4.Text = "Tool ID"
        '
        'btnCancelDetails
        '
        Me.btnCancelDetails.Location = New System.Drawing.Point(339, 178)
        Me.btnCancelDetails.Name = "btnCancelDetails"
        Me.btnCancelDetails.Size = New System.Drawing.Size(86, 32)
        Me.btnCancelDetails.TabIndex = 6
        Me.btnCancelDetails.Text = "Cancel"
        Me.btnCancelDetails.UseVisualStyleBackColor = True
        '
        'pnlPic
        '
        Me.pnlPic.BackColor = System.Drawing.Color.Transparent
        Me.pnlPic.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPic.Controls.Add(Me.llStartVideo)
        Me.pnlPic.Controls.Add(Me.llStopVideo)
        Me.pnlPic.Controls.Add(Me.llDeletePicture)
        Me.pnlPic.Controls.Add(Me.btnPreviousPhoto)
        Me.pnlPic.Controls.Add(Me.btnNextPhoto)
        Me.pnlPic.Controls.Add(Me.btnTakePicture)
        Me.pnlPic.Controls.Add(Me.picTool)
        Me.pnlPic.Controls.Add(Me.lblPictureTotal)
        Me.pnlPic.Location = New System.Drawing.Point(441, 15)
        Me.pnlPic.Name = "pnlPic"
        Me.pnlPic.Size = New System.Drawing.Size(185, 272)
        Me.pnlPic.TabIndex = 45
        '
        'llStartVideo
        '
        Me.llStartVideo.AutoSize = True
        Me.llStartVideo.Location = New System.Drawing.Point(3, 219)
        Me.llStartVideo.Name = "llStartVideo"
        Me.llStartVideo.Size = New System.Drawing.Size(59, 13)
        Me.llStartVideo.TabIndex = 36
        Me.llStartVideo.TabStop = True
        Me.llStartVideo.Text = "Start Video"
        '
        'llStopVideo
        '
        Me.llStopVideo.AutoSize = True
        Me.llStopVideo.Location = New System.Drawing.Point(121, 219)
        Me.llStopVideo.Name = "llStopVideo"
        Me.llStopVideo.Size = New System.Drawing.Size(59, 13)
        Me.llStopVideo.TabIndex = 35
        Me.llStopVideo.TabStop = True
        Me.llStopVideo.Text = "Stop Video"
        '
        'llDeletePicture
        '
        Me.llDeletePicture.AutoSize = True
        Me.llDeletePicture.Location = New System.Drawing.Point(55, 246)
        Me.llDeletePicture.Name = "llDeletePicture"
        Me.llDeletePicture.Size = New System.Drawing.Size(74, 13)
        Me.llDeletePicture.TabIndex = 34
        Me.llDeletePicture.TabStop = True
        Me.llDeletePicture.Text = "Delete Picture"
        '
        'btnPreviousPhoto
        '
        Me.btnPreviousPhoto.Location = New System.Drawing.Point(16, 153)
        Me.btnPreviousPhoto.Name = "btnPreviousPhoto"
        Me.btnPreviousPhoto.Size = New System.Drawing.Size(33, 19)
        Me.btnPreviousPhoto.TabIndex = 33
        Me.btnPreviousPhoto.Text = "<"
        Me.btnPreviousPhoto.UseVisualStyleBackColor = True
        '
        'btnNextPhoto
        '
        Me.btnNextPhoto.Location = New System.Drawing.Point(133, 153)
        Me.btnNextPhoto.Name = "btnNextPhoto"
        Me.btnNextPhoto.Size = New System.Drawing.Size(33, 19)
        Me.btnNextPhoto.TabIndex = 32
        Me.btnNextPhoto.Text = ">"
        Me.btnNextPhoto.UseVisualStyleBackColor = True
        '
        'btnTakePicture
        '
        Me.btnTakePicture.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTakePicture.Location = New System.Drawing.Point(16, 178)
        Me.btnTakePicture.Name = "btnTakePicture"
        Me.btnTakePicture.Size = New System.Drawing.Size(150, 27)
        Me.btnTakePicture.TabIndex = 24
        Me.btnTakePicture.Text = "Take &Picture"
        Me.btnTakePicture.UseVisualStyleBackColor = True
        '
        'picTool
        '
        Me.picTool.Location = New System.Drawing.Point(3, 3)
        Me.picTool.Name = "picTool"
        Me.picTool.Size = New System.Drawing.Size(179, 146)
        Me.picTool.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picTool.TabIndex = 31
        Me.picTool.TabStop = False
        '
        'lblPictureTotal
        '
        Me.lblPictureTotal.Location = New System.Drawing.Point(55, 149)
        Me.lblPictureTotal.Name = "lblPictureTotal"
        Me.lblPictureTotal.Size = New System.Drawing.Size(72, 16)
        Me.lblPictureTotal.TabIndex = 25
        Me.lblPictureTotal.Text = "0 Pictures"
        Me.lblPictureTotal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnSaveItem
        '
        Me.btnSaveItem.Location = New System.Drawing.Point(339, 216)
        Me.btnSaveItem.Name = "btnSaveItem"
        Me.btnSaveItem.Size = New System.Drawing.Size(86, 32)
        Me.btnSaveItem.TabIndex = 5
        Me.btnSaveItem.Text = "Save &Item"
        Me.btnSaveItem.UseVisualStyleBackColor = True
        '
        'rbDispo2
        '
        Me.rbDispo2.AutoSize = True
        Me.rbDispo2.Location = New System.Drawing.Point(19, 229)
        Me.rbDispo2.Name = "rbDispo2"
        Me.rbDispo2.Size = New System.Drawing.Size(288, 17)
        Me.rbDispo2.TabIndex = 8
        Me.rbDispo2.Text = "This item will be installed and not removed from the area"
        Me.rbDispo2.UseVisualStyleBackColor = True
        '
        'rbDispo1
        '
        Me.rbDispo1.AutoSize = True
        Me.rbDispo1.Checked = True
        Me.rbDispo1.Location = New System.Drawing.Point(19, 207)
        Me.rbDispo1.Name = "rbDispo1"
        Me.rbDispo1.Size = New System.Drawing.Size(258, 17)
        Me.rbDispo1.TabIndex = 7
        Me.rbDispo1.TabStop = True
        Me.rbDispo1.Text = "This item will be removed from area when finished"
        Me.rbDispo1.UseVisualStyleBackColor = True
        '
        'btnSelectRemark
        '
        Me.btnSelectRemark.Location = New System.Drawing.Point(313, 123)
        Me.btnSelectRemark.Name = "btnSelectRemark"
        Me.btnSelectRemark.Size = New System.Drawing.Size(43, 31)
        Me.btnSelectRemark.TabIndex = 40
        Me.btnSelectRemark.Text = "..."
        Me.btnSelectRemark.UseVisualStyleBackColor = True
        '
        'chkLanyard
        '
        Me.chkLanyard.AutoSize = True
        Me.chkLanyard.Location = New System.Drawing.Point(180, 183)
        Me.chkLanyard.Name = "chkLanyard"
        Me.chkLanyard.Size = New System.Drawing.Size(70, 17)
        Me.chkLanyard.TabIndex = 4
        Me.chkLanyard.Text = "Lanyard?"
        Me.chkLanyard.UseVisualStyleBackColor = True
        '
        'chkInspected
        '
        Me.chkInspected.AutoSize = True
        Me.chkInspected.Location = New System.Drawing.Point(180, 163)
        Me.chkInspected.Name = "chkInspected"
        Me.chkInspected.Size = New System.Drawing.Size(79, 17)
        Me.chkInspected.TabIndex = 3
        Me.chkInspected.Text = "Inspected?"
        Me.chkInspected.UseVisualStyleBackColor = True
        '
        'txtQuantityCheckedIn
        '
        Me.txtQuantityCheckedIn.Location = New System.Drawing.Point(95, 173)
        Me.txtQuantityCheckedIn.Name = "txtQuantityCheckedIn"
        Me.txtQuantityCheckedIn.Size = New System.Drawing.Size(39, 20)
        Me.txtQuantityCheckedIn.TabIndex = 2
        Me.txtQuantityCheckedIn.Text = "1"
        '
        'lblQuantityCheckedIn
        '
        Me.lblQuantityCheckedIn.AutoSize = True
        Me.lblQuantityCheckedIn.Location = New System.Drawing.Point(15, 173)
        Me.lblQuantityCheckedIn.Name = "lblQuantityCheckedIn"
        Me.lblQuantityCheckedIn.Size = New System.Drawing.Size(46, 13)
        Me.lblQuantityCheckedIn.TabIndex = 34
        Me.lblQuantityCheckedIn.Text = "Quantity"
        '
        'lblDescr
        '
        Me.lblDescr.AutoSize = True
        Me.lblDescr.Location = New System.Drawing.Point(15, 83)
        Me.lblDescr.Name = "lblDescr"
        Me.lblDescr.Size = New System.Drawing.Size(60, 13)
        Me.lblDescr.TabIndex = 33
        Me.lblDescr.Text = "Description"
        '
        'txtRemarks
        '
        Me.txtRemarks.Location = New System.Drawing.Point(95, 123)
        Me.txtRemarks.Multiline = True
        Me.txtRemarks.Name = "txtRemarks"
        Me.txtRemarks.Size = New System.Drawing.Size(212, 34)
        Me.txtRemarks.TabIndex = 1
        '
        'lblTagID
        '
        Me.lblTagID.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTagID.Location = New System.Drawing.Point(92, 19)
        Me.lblTagID.Name = "lblTagID"
        Me.lblTagID.Size = New System.Drawing.Size(186, 25)
        Me.lblTagID.TabIndex = 22
        Me.lblTagID.Text = "E000000000000000"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Tag ID"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 126)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 13)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Remarks"
        '
        'frmEditToolRecord
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(681, 330)
        Me.Controls.Add(Me.gbDetails)
        Me.Name = "frmEditToolRecord"
        Me.Text = "Edit Tool Record"
        Me.gbDetails.ResumeLayout(False)
        Me.gbDetails.PerformLayout()
        Me.pnlPic.ResumeLayout(False)
        Me.pnlPic.PerformLayout()
        CType(Me.picTool, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbDetails As System.Windows.Forms.GroupBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents txtToolID As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnCancelDetails As System.Windows.Forms.Button
    Friend WithEvents pnlPic As System.Windows.Forms.Panel
    Friend WithEvents llStartVideo As System.Windows.Forms.LinkLabel
    Friend WithEvents llStopVideo As System.Windows.Forms.LinkLabel
    Friend WithEvents llDeletePicture As System.Windows.Forms.LinkLabel
    Friend WithEvents btnPreviousPhoto As System.Windows.Forms.Button
    Friend WithEvents btnNextPhoto As System.Windows.Forms.Button
    Friend WithEvents btnTakePicture As System.Windows.Forms.Button
    Friend WithEvents picTool As System.Windows.Forms.PictureBox
    Friend WithEvents lblPictureTotal As System.Windows.Forms.Label
    Friend WithEvents btnSaveItem As System.Windows.Forms.Button
    Friend WithEvents rbDispo2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbDispo1 As System.Windows.Forms.RadioButton
    Friend WithEvents btnSelectRemark As System.Windows.Forms.Button
    Friend WithEvents chkLanyard As System.Windows.Forms.CheckBox
    Friend WithEvents chkInspected As System.Windows.Forms.CheckBox
    Friend WithEvents txtQuantityCheckedIn As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantityCheckedIn As System.Windows.Forms.Label
    Friend WithEvents lblDescr As System.Windows.Forms.Label
    Friend WithEvents txtRemarks As System.Windows.Forms.TextBox
    Friend WithEvents lblTagID As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
