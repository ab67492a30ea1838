<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditToolList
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
        Me.components = New System.ComponentModel.Container()
        Me.lstAllTools = New System.Windows.Forms.ListBox()
        Me.lstEditedTools = New System.Windows.Forms.ListBox()
        Me.txtEditBox = New System.Windows.Forms.TextBox()
        Me.btnAddSElected = New System.Windows.Forms.Button()
        Me.btnAddAll = New System.Windows.Forms.Button()
        Me.btnRemoveSelected = New System.Windows.Forms.Button()
        Me.btnExitAndSave = New System.Windows.Forms.Button()
        Me.btnExitWithoutSaving = New System.Windows.Forms.Button()
        Me.btnAddThis = New System.Windows.Forms.Button()
        Me.btnRemoveAll = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lstAllTools
        '
        Me.lstAllTools.FormattingEnabled = True
        Me.lstAllTools.Location = New System.Drawing.Point(12, 31)
        Me.lstAllTools.Name = "lstAllTools"
        Me.lstAllTools.Size = New System.Drawing.Size(554, 238)
        Me.lstAllTools.Sorted = True
        Me.lstAllTools.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.lstAllTools, "This is a listing of all of the tools that the system knows about.")
        '
        'lstEditedTools
        '
        Me.lstEditedTools.FormattingEnabled = True
        Me.lstEditedTools.Location = New System.Drawing.Point(5, 341)
        Me.lstEditedTools.Name = "lstEditedTools"
        Me.lstEditedTools.Size = New System.Drawing.Size(561, 186)
        Me.lstEditedTools.Sorted = True
        Me.lstEditedTools.TabIndex = 1
        '
        'txtEditBox
        '
        Me.txtEditBox.Location = New System.Drawing.Point(177, 298)
        Me.txtEditBox.Name = "txtEditBox"
        Me.txtEditBox.Size = New System.Drawing.Size(389, 20)
        Me.txtEditBox.TabIndex = 2
        '
        'btnAddSElected
        '
        Me.btnAddSElected.Location = New System.Drawing.Point(585, 60)
        Me.btnAddSElected.Name = "btnAddSElected"
        Me.btnAddSElected.Size = New System.Drawing.Size(139, 23)
        Me.btnAddSElected.TabIndex = 3
        Me.btnAddSElected.Text = "Add Selected Item"
        Me.ToolTip1.SetToolTip(Me.btnAddSElected, "Add only the item selected in the list.  The item can be edited in the box")
        Me.btnAddSElected.UseVisualStyleBackColor = True
        '
        'btnAddAll
        '
        Me.btnAddAll.Location = New System.Drawing.Point(585, 31)
        Me.btnAddAll.Name = "btnAddAll"
        Me.btnAddAll.Size = New System.Drawing.Size(139, 23)
        Me.btnAddAll.TabIndex = 4
        Me.btnAddAll.Text = "Add All"
        Me.ToolTip1.SetToolTip(Me.btnAddAll, "Add all of the tools from the top list to the bottom list")
        Me.btnAddAll.UseVisualStyleBackColor = True
        '
        'btnRemoveSelected
        '
        Me.btnRemoveSelected.Location = New System.Drawing.Point(7, 533)
        Me.btnRemoveSelected.Name = "btnRemoveSelected"
        Me.btnRemoveSelected.Size = New System.Drawing.Size(104, 23)
        Me.btnRemoveSelected.TabIndex = 5
        Me.btnRemoveSelected.Text = "Remove Selected"
        Me.btnRemoveSelected.UseVisualStyleBackColor = True
        '
        'btnExitAndSave
        '
        Me.btnExitAndSave.Location = New System.Drawing.Point(585, 499)
        Me.btnExitAndSave.Name = "btnExitAndSave"
        Me.btnExitAndSave.Size = New System.Drawing.Size(139, 23)
        Me.btnExitAndSave.TabIndex = 6
        Me.btnExitAndSave.Text = "Exit and Save"
        Me.ToolTip1.SetToolTip(Me.btnExitAndSave, "Saved the edited list of tools and exits.")
        Me.btnExitAndSave.UseVisualStyleBackColor = True
        '
        'btnExitWithoutSaving
        '
        Me.btnExitWithoutSaving.Location = New System.Drawing.Point(585, 465)
        Me.btnExitWithoutSaving.Name = "btnExitWithoutSaving"
        Me.btnExitWithoutSaving.Size = New System.Drawing.Size(139, 23)
        Me.btnExitWithoutSaving.TabIndex = 7
        Me.btnExitWithoutSaving.Text = "Exit without saving"
        Me.ToolTip1.SetToolTip(Me.btnExitWithoutSaving, "Exits and discards any changes made")
        Me.btnExitWithoutSaving.UseVisualStyleBackColor = True
        '
        'btnAddThis
        '
        Me.btnAddThis.Location = New System.Drawing.Point(7, 295)
        Me.btnAddThis.Name = "btnAddThis"
        Me.btnAddThis.Size = New System.Drawing.Size(139, 23)
        Me.btnAddThis.TabIndex = 8
        Me.btnAddThis.Text = "Add This"
        Me.btnAddThis.UseVisualStyleBackColor = True
        '
        'btnRemoveAll
        '
        Me.btnRemoveAll.Location = New System.Drawing.Point(289, 532)
        Me.btnRemoveAll.Name = "btnRemoveAll"
        Me.btnRemoveAll.Size = New System.Drawing.Size(143, 23)
        Me.btnRemoveAll.TabIndex = 9
        Me.btnRemoveAll.Text = "Remove All"
        Me.btnRemoveAll.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(590, 97)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(133, 354)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Label1"
        '
        'frmEditToolList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(753, 576)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnRemoveAll)
        Me.Controls.Add(Me.btnAddThis)
        Me.Controls.Add(Me.btnExitWithoutSaving)
        Me.Controls.Add(Me.btnExitAndSave)
        Me.Controls.Add(Me.btnRemoveSelected)
        Me.Controls.Add(Me.btnAddAll)
        Me.Controls.Add(Me.btnAddSElected)
        Me.Controls.Add(Me.txtEditBox)
        Me.Controls.Add(Me.lstEditedTools)
        Me.Controls.Add(Me.lstAllTools)
        Me.Name = "frmEditToolList"
        Me.Text = "frmEditToolList"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstAllTools As System.Windows.Forms.ListBox
    Friend WithEvents lstEditedTools As System.Windows.Forms.ListBox
    Friend WithEvents txtEditBox As System.Windows.Forms.TextBox
    Friend WithEvents btnAddSElected As System.Windows.Forms.Button
    Friend WithEvents btnAddAll As System.Windows.Forms.Button
    Friend WithEvents btnRemoveSelected As System.Windows.Forms.Button
    Friend WithEvents btnExitAndSave As System.Windows.Forms.Button
    Friend WithEvents btnExitWithoutSaving As System.Windows.Forms.Button
    Friend WithEvents btnAddThis As System.Windows.Forms.Button
    Friend WithEvents btnRemoveAll As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
