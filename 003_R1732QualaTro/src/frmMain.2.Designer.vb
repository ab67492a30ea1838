Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader18 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnManualCheckOut As System.Windows.Forms.Button
    Friend WithEvents tmrLastID As System.Windows.Forms.Timer
    Friend WithEvents tsslMessage As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ActionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SignInToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SignOutToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TagInitializationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslDBStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtToolID As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents llDeletePicture As System.Windows.Forms.LinkLabel
    Friend WithEvents EditRemarksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ItemsLeftInZoneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ItemsCheckedInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HistoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearHistoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TT As System.Windows.Forms.ToolTip
    Friend WithEvents cmsCheckInOut As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents DeleteItemFromCheckInOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblWorkerName As System.Windows.Forms.Label
    Friend WithEvents llStartVideo As System.Windows.Forms.LinkLabel
    Friend WithEvents llStopVideo As System.Windows.Forms.LinkLabel
    Friend WithEvents tmrCamera As System.Windows.Forms.Timer
    Friend WithEvents EditWorkGroupsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lstRemarks As System.Windows.Forms.ListBox
    Friend WithEvents DecommissionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents EditZonesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExceptionLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportDatesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolListToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnNextItem As System.Windows.Forms.Button
    Friend WithEvents ExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkGroupsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
