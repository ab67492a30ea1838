Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslReaderStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDBStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslMessage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ReportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ItemsLeftInZoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ItemsCheckedInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HistoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExceptionLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportDatesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ActionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SignInToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SignOutToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DecommissionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TagInitializationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditRemarksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditZonesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditWorkGroupsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearHistoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmployeesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.WorkGroupsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZonesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TagAssociationsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmployeesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WorkGroupsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZonToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TagAssociationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblTagID = New System.Windows.Forms.Label()
        Me.tmrScanFlasher = New System.Windows.Forms.Timer(Me.components)
        Me.lblCartId = New System.Windows.Forms.Label()
        Me.lblZone = New System.Windows.Forms.Label()
        Me.lblCartIdValue = New System.Windows.Forms.Label()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblZoneValue = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.CheckInOutImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.tcMain = New System.Windows.Forms.TabControl()
        Me.tpTemplate = New System.Windows.Forms.TabPage()
        Me.lvTemplate = New System.Windows.Forms.ListView()
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader11 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader13 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader14 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader16 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader18 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.pnlCheckInOut = New System.Windows.Forms.Panel()
        Me.lblWorkerName = New System.Windows.Forms.Label()
        Me.btnRestartReader = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnAddNewItem = New System.Windows.Forms.Button()
        Me.llChangeWorkGroup = New System.Windows.Forms.LinkLabel()
        Me.btnCancelCheckInOut = New System.Windows.Forms.Button()
        Me.gbDetails = New System.Windows.Forms.GroupBox()
        Me.btnNextItem = New System.Windows.Forms.Button()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.lstRemarks = New System.Windows.Forms.ListBox()
        Me.txtToolID = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnManualCheckOut = New System.Windows.Forms.Button()
        Me.btnCancelDetails = New System.Windows.Forms.Button()
        Me.pnlPic = New System.Windows.Forms.Panel()
        Me.llStartVideo = New System.Windows.Forms.LinkLabel()
        Me.llStopVideo = New System.Windows.Forms.LinkLabel()
        Me.llDeletePicture = New System.Windows.Forms.LinkLabel()
        Me.btnPreviousPhoto = New System.Windows.Forms.Button()
        Me.btnNextPhoto = New System.Windows.Forms.Button()
        Me.btnTakePicture = New System.Windows.Forms.Button()
        Me.picTool = New System.Windows.Forms.PictureBox()
        Me.lblPictureTotal = New System.Windows.Forms.Label()
        Me.btnSaveItem = New System.Windows.Forms.Button()
        Me.chkItemNotTagged = New System.Windows.Forms.CheckBox()
        Me.rbDispo2 = New System.Windows.Forms.RadioButton()
        Me.rbDispo1 = New System.Windows.Forms.RadioButton()
        Me.btnSelectRemark = New System.Windows.Forms.Button()
        Me.chkLanyard = New System.Windows.Forms.CheckBox()
        Me.chkInspected = New System.Windows.Forms.CheckBox()
        Me.txtQuantityCheckedIn = New System.Windows.Forms.TextBox()
        Me.lblQuantityCheckedIn = New System.Windows.Forms.Label()
        Me.lblDescr = New System.Windows.Forms.Label()
        Me.txtRemarks = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnSaveAll = New System.Windows.Forms.Button()
        Me.lblWorkGroupCheckInOut = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lvCheckInOut = New System.Windows.Forms.ListView()
        Me.ColumnHeader15 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tmrClockUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.bwSplashy = New System.ComponentModel.BackgroundWorker()
        Me.tmrLastID = New System.Windows.Forms.Timer(Me.components)
        Me.cmsCheckInOut = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DeleteItemFromCheckInOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.TT = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmrCamera = New System.Windows.Forms.Timer(Me.components)
        Me.btnCheckInTools = New System.Windows.Forms.Button()
        Me.btnCheckOutTools = New System.Windows.Forms.Button()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.BackUpDBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip.SuspendLayout()
        Me.tcMain.SuspendLayout()
        Me.tpTemplate.SuspendLayout()
        Me.pnlCheckInOut.SuspendLayout()
        Me.gbDetails.SuspendLayout()
        Me.pnlPic.SuspendLayout()
        CType(Me.picTool, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsCheckInOut.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip
        '
        Me.StatusStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.tsslReaderStatus, Me.ToolStripStatusLabel2, Me.tsslDBStatus, Me.tsslMessage, Me.ToolStripDropDownButton1})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 684)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(1016, 50)
        Me.StatusStrip.TabIndex = 21
        Me.StatusStrip.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(66, 45)
        Me.ToolStripStatusLabel1.Text = "RFID:"
        Me.ToolStripStatusLabel1.Visible = False
        '
        'tsslReaderStatus
        '
        Me.tsslReaderStatus.AutoSize = False
        Me.tsslReaderStatus.BackColor = System.Drawing.Color.Red
        Me.tsslReaderStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslReaderStatus.BorderStyle = System.Windows.Forms.Border3DStyle.Adjust
        Me.tsslReaderStatus.Name = "tsslReaderStatus"
        Me.tsslReaderStatus.Size = New System.Drawing.Size(150, 45)
        Me.tsslReaderStatus.Text = "<Status>"
        Me.tsslReaderStatus.Visible = False
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(110, 45)
        Me.ToolStripStatusLabel2.Text = "Database:"
        '
        'tsslDBStatus
        '
        Me.tsslDBStatus.AutoSize = False
        Me.tsslDBStatus.BackColor = System.Drawing.Color.Red
        Me.tsslDBStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslDBStatus.BorderStyle = System.Windows.Forms.Border3DStyle.Adjust
        Me.tsslDBStatus.Name = "tsslDBStatus"
        Me.tsslDBStatus.Size = New System.Drawing.Size(150, 45)
        Me.tsslDBStatus.Text = "<Status>"
        '
        'tsslMessage
        '
        Me.tsslMessage.Name = "tsslMessage"
        Me.tsslMessage.Size = New System.Drawing.Size(646, 45)
        Me.tsslMessage.Spring = True
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReportsToolStripMenuItem, Me.ActionsToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.ExportToolStripMenuItem, Me.ImportToolStripMenuItem, Me.BackUpDBToolStripMenuItem, Me.AboutToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.ToolStripDropDownButton1.Image = My.Resources.Resources.Menu_Up_Arrow
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(95, 48)
        Me.ToolStripDropDownButton1.Text = "Menu"
        '
        'ReportsToolStripMenuItem
        '
        Me.ReportsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ItemsLeftInZoneToolStripMenuItem, Me.ItemsCheckedInToolStripMenuItem, Me.HistoryToolStripMenuItem, Me.ExceptionLogToolStripMenuItem, Me.ReportDatesMenuItem})
        Me.ReportsToolStripMenuItem.Name = "ReportsToolStripMenuItem"
        Me.ReportsToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.ReportsToolStripMenuItem.Text = "Reports"
        '
        'ItemsLeftInZoneToolStripMenuItem
        '
        Me.ItemsLeftInZoneToolStripMenuItem.Name = "ItemsLeftInZoneToolStripMenuItem"
        Me.ItemsLeftInZoneToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ItemsLeftInZoneToolStripMenuItem.Text = "Installed Items"
        '
        'ItemsCheckedInToolStripMenuItem
        '
        Me.ItemsCheckedInToolStripMenuItem.Name = "ItemsCheckedInToolStripMenuItem"
        Me.ItemsCheckedInToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ItemsCheckedInToolStripMenuItem.Text = "Items Checked In"
        '
        'HistoryToolStripMenuItem
        '
        Me.HistoryToolStripMenuItem.Name = "HistoryToolStripMenuItem"
        Me.HistoryToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.HistoryToolStripMenuItem.Text = "History"
        '
        'ExceptionLogToolStripMenuItem
        '
        Me.ExceptionLogToolStripMenuItem.Name = "ExceptionLogToolStripMenuItem"
        Me.ExceptionLogToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ExceptionLogToolStripMenuItem.Text = "Exception Log"
        '
        'ReportDatesMenuItem
        '
        Me.ReportDatesMenuItem.Name = "ReportDatesMenuItem"
        Me.ReportDatesMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ReportDatesMenuItem.Text = "Set Report Dates"
        '
        'ActionsToolStripMenuItem
        '
        Me.ActionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SignInToolStripMenuItem1, Me.SignOutToolStripMenuItem1, Me.DecommissionToolStripMenuItem, Me.TagInitializationToolStripMenuItem, Me.EditToolListToolStripMenuItem, Me.EditRemarksToolStripMenuItem, Me.EditZonesMenuItem, Me.EditWorkGroupsToolStripMenuItem, Me.ClearHistoryToolStripMenuItem})
        Me.ActionsToolStripMenuItem.Name = "ActionsToolStripMenuItem"
        Me.ActionsToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.ActionsToolStripMenuItem.Text = "Actions"
        '
        'SignInToolStripMenuItem1
        '
        Me.SignInToolStripMenuItem1.Name = "SignInToolStripMenuItem1"
        Me.SignInToolStripMenuItem1.Size = New System.Drawing.Size(267, 30)
        Me.SignInToolStripMenuItem1.Text = "Sign In"
        '
        'SignOutToolStripMenuItem1
        '
        Me.SignOutToolStripMenuItem1.Name = "SignOutToolStripMenuItem1"
        Me.SignOutToolStripMenuItem1.Size = New System.Drawing.Size(267, 30)
        Me.SignOutToolStripMenuItem1.Text = "Sign Out"
        '
        'DecommissionToolStripMenuItem
        '
        Me.DecommissionToolStripMenuItem.Name = "DecommissionToolStripMenuItem"
        Me.DecommissionToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.DecommissionToolStripMenuItem.Text = "Decommission Tag"
        '
        'TagInitializationToolStripMenuItem
        '
        Me.TagInitializationToolStripMenuItem.Name = "TagInitializationToolStripMenuItem"
        Me.TagInitializationToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.TagInitializationToolStripMenuItem.Text = "Tag Initialization"
        '
        'EditToolListToolStripMenuItem
        '
        Me.EditToolListToolStripMenuItem.Name = "EditToolListToolStripMenuItem"
        Me.EditToolListToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.EditToolListToolStripMenuItem.Text = "Edit Tool List"
        '
        'EditRemarksToolStripMenuItem
        '
        Me.EditRemarksToolStripMenuItem.Name = "EditRemarksToolStripMenuItem"
        Me.EditRemarksToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.EditRemarksToolStripMenuItem.Text = "Edit Remarks"
        '
        'EditZonesMenuItem
        '
        Me.EditZonesMenuItem.Name = "EditZonesMenuItem"
        Me.EditZonesMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.EditZonesMenuItem.Text = "Edit Zones"
        '
        'EditWorkGroupsToolStripMenuItem
        '
        Me.EditWorkGroupsToolStripMenuItem.Name = "EditWorkGroupsToolStripMenuItem"
        Me.EditWorkGroupsToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.EditWorkGroupsToolStripMenuItem.Text = "Edit WorkGroups"
        '
        'ClearHistoryToolStripMenuItem
        '
        Me.ClearHistoryToolStripMenuItem.Name = "ClearHistoryToolStripMenuItem"
        Me.ClearHistoryToolStripMenuItem.Size = New System.Drawing.Size(267, 30)
        Me.ClearHistoryToolStripMenuItem.Text = "Clear History"
        Me.ClearHistoryToolStripMenuItem.Visible = False
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EmployeesToolStripMenuItem1, Me.WorkGroupsToolStripMenuItem, Me.ZonesToolStripMenuItem, Me.ToolsToolStripMenuItem1, Me.TagAssociationsToolStripMenuItem1})
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.ExportToolStripMenuItem.Text = "Export"
        '
        'EmployeesToolStripMenuItem1
        '
        Me.EmployeesToolStripMenuItem1.Name = "EmployeesToolStripMenuItem1"
        Me.EmployeesToolStripMenuItem1.Size = New System.Drawing.Size(249, 30)
        Me.EmployeesToolStripMenuItem1.Text = "Employees"
        '
        'WorkGroupsToolStripMenuItem
        '
        Me.WorkGroupsToolStripMenuItem.Name = "WorkGroupsToolStripMenuItem"
        Me.WorkGroupsToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.WorkGroupsToolStripMenuItem.Text = "WorkGroups"
        '
        'ZonesToolStripMenuItem
        '
        Me.ZonesToolStripMenuItem.Name = "ZonesToolStripMenuItem"
        Me.ZonesToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ZonesToolStripMenuItem.Text = "Zones"
        '
        'ToolsToolStripMenuItem1
        '
        Me.ToolsToolStripMenuItem1.Name = "ToolsToolStripMenuItem1"
        Me.ToolsToolStripMenuItem1.Size = New System.Drawing.Size(249, 30)
        Me.ToolsToolStripMenuItem1.Text = "Tools"
        '
        'TagAssociationsToolStripMenuItem1
        '
        Me.TagAssociationsToolStripMenuItem1.Name = "TagAssociationsToolStripMenuItem1"
        Me.TagAssociationsToolStripMenuItem1.Size = New System.Drawing.Size(249, 30)
        Me.TagAssociationsToolStripMenuItem1.Text = "Tag Associations"
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EmployeesToolStripMenuItem, Me.WorkGroupsToolStripMenuItem1, Me.ZonToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.TagAssociationsToolStripMenuItem})
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.ImportToolStripMenuItem.Text = "Import"
        '
        'EmployeesToolStripMenuItem
        '
        Me.EmployeesToolStripMenuItem.Name = "EmployeesToolStripMenuItem"
        Me.EmployeesToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.EmployeesToolStripMenuItem.Text = "Employees"
        '
        'WorkGroupsToolStripMenuItem1
        '
        Me.WorkGroupsToolStripMenuItem1.Name = "WorkGroupsToolStripMenuItem1"
        Me.WorkGroupsToolStripMenuItem1.Size = New System.Drawing.Size(249, 30)
        Me.WorkGroupsToolStripMenuItem1.Text = "Work Groups"
        '
        'ZonToolStripMenuItem
        '
        Me.ZonToolStripMenuItem.Name = "ZonToolStripMenuItem"
        Me.ZonToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ZonToolStripMenuItem.Text = "Zones"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'TagAssociationsToolStripMenuItem
        '
        Me.TagAssociationsToolStripMenuItem.Name = "TagAssociationsToolStripMenuItem"
        Me.TagAssociationsToolStripMenuItem.Size = New System.Drawing.Size(249, 30)
        Me.TagAssociationsToolStripMenuItem.Text = "Tag Associations"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.ExitToolStripMenuItem.Text = "Exit"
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
        'tmrScanFlasher
        '
        '
        'lblCartId
        '
        Me.lblCartId.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCartId.Location = New System.Drawing.Point(12, 9)
        Me.lblCartId.Name = "lblCartId"
        Me.lblCartId.Size = New System.Drawing.Size(126, 29)
        Me.lblCartId.TabIndex = 23
        Me.lblCartId.Text = "Location Id:"
        Me.lblCartId.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblZone
        '
        Me.lblZone.AutoSize = True
        Me.lblZone.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZone.Location = New System.Drawing.Point(63, 64)
        Me.lblZone.Name = "lblZone"
        Me.lblZone.Size = New System.Drawing.Size(67, 25)
        Me.lblZone.TabIndex = 25
        Me.lblZone.Text = "Zone:"
        Me.lblZone.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCartIdValue
        '
        Me.lblCartIdValue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCartIdValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCartIdValue.Location = New System.Drawing.Point(154, 9)
        Me.lblCartIdValue.Name = "lblCartIdValue"
        Me.lblCartIdValue.Size = New System.Drawing.Size(249, 42)
        Me.lblCartIdValue.TabIndex = 24
        Me.lblCartIdValue.Text = "<Cart Id>"
        Me.lblCartIdValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDate
        '
        Me.lblDate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 26.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(435, 9)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(233, 42)
        Me.lblDate.TabIndex = 27
        Me.lblDate.Text = "Oct 10, 2008"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblZoneValue
        '
        Me.lblZoneValue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblZoneValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZoneValue.Location = New System.Drawing.Point(154, 51)
        Me.lblZoneValue.Name = "lblZoneValue"
        Me.lblZoneValue.Size = New System.Drawing.Size(249, 42)
        Me.lblZoneValue.TabIndex = 26
        Me.lblZoneValue.Text = "<Zone>"
        Me.lblZoneValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTime
        '
        Me.lblTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 26.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime.Location = New System.Drawing.Point(435, 51)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(233, 42)
        Me.lblTime.TabIndex = 28
        Me.lblTime.Text = "12:00:00 PM"
        Me.lblTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CheckInOutImageList
        '
        Me.CheckInOutImageList.ImageStream = CType(resources.GetObject("CheckInOutImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.CheckInOutImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.CheckInOutImageList.Images.SetKeyName(0, "Arrow Left Red - Small.png")
        Me.CheckInOutImageList.Images.SetKeyName(1, "Arrow Right Green - Small.png")
        Me.CheckInOutImageList.Images.SetKeyName(2, "Camera.ico")
        Me.CheckInOutImageList.Images.SetKeyName(3, "CameraOutline.ico")
        '
        'tcMain
        '
        Me.tcMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcMain.Controls.Add(Me.tpTemplate)
        Me.tcMain.Controls.Add(Me.TabPage2)
        Me.tcMain.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tcMain.Location = New System.Drawing.Point(0, 204)
        Me.tcMain.Multiline = True
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(1016, 480)
        Me.tcMain.TabIndex = 32
        '
        'tpTemplate
        '
        Me.tpTemplate.Controls.Add(Me.lvTemplate)
        Me.tpTemplate.Location = New System.Drawing.Point(4, 25)
        Me.tpTemplate.Name = "tpTemplate"
        Me.tpTemplate.Padding = New System.Windows.Forms.Padding(3)
        Me.tpTemplate.Size = New System.Drawing.Size(1008, 451)
        Me.tpTemplate.TabIndex = 0
        Me.tpTemplate.Text = "Template"
        Me.tpTemplate.UseVisualStyleBackColor = True
        '
        'lvTemplate
        '
        Me.lvTemplate.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11, Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader14, Me.ColumnHeader16, Me.ColumnHeader18})
        Me.lvTemplate.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lvTemplate.FullRowSelect = True
        Me.lvTemplate.LargeImageList = Me.CheckInOutImageList
        Me.lvTemplate.Location = New System.Drawing.Point(3, 257)
        Me.lvTemplate.Name = "lvTemplate"
        Me.lvTemplate.Size = New System.Drawing.Size(1002, 191)
        Me.lvTemplate.SmallImageList = Me.CheckInOutImageList
        Me.lvTemplate.TabIndex = 30
        Me.lvTemplate.UseCompatibleStateImageBehavior = False
        Me.lvTemplate.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "Tool ID"
        Me.ColumnHeader9.Width = 89
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "Description of Tools/Equip/Material"
        Me.ColumnHeader10.Width = 241
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Text = "Qty"
        Me.ColumnHeader11.Width = 39
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = "Inspected"
        Me.ColumnHeader12.Width = 64
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Text = "Lanyard"
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Text = "Date Time In"
        Me.ColumnHeader14.Width = 97
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Text = "Checked In By"
        Me.ColumnHeader16.Width = 98
        '
        'ColumnHeader18
        '
        Me.ColumnHeader18.Text = "Remarks"
        Me.ColumnHeader18.Width = 252
        '
        'TabPage2
        '
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(1008, 451)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'pnlCheckInOut
        '
        Me.pnlCheckInOut.BackColor = System.Drawing.Color.Honeydew
        Me.pnlCheckInOut.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlCheckInOut.Controls.Add(Me.lblWorkerName)
        Me.pnlCheckInOut.Controls.Add(Me.btnRestartReader)
        Me.pnlCheckInOut.Controls.Add(Me.Button1)
        Me.pnlCheckInOut.Controls.Add(Me.btnAddNewItem)
        Me.pnlCheckInOut.Controls.Add(Me.llChangeWorkGroup)
        Me.pnlCheckInOut.Controls.Add(Me.btnCancelCheckInOut)
        Me.pnlCheckInOut.Controls.Add(Me.gbDetails)
        Me.pnlCheckInOut.Controls.Add(Me.btnSaveAll)
        Me.pnlCheckInOut.Controls.Add(Me.lblWorkGroupCheckInOut)
        Me.pnlCheckInOut.Controls.Add(Me.Label3)
        Me.pnlCheckInOut.Controls.Add(Me.lvCheckInOut)
        Me.pnlCheckInOut.Location = New System.Drawing.Point(47, 107)
        Me.pnlCheckInOut.Name = "pnlCheckInOut"
        Me.pnlCheckInOut.Size = New System.Drawing.Size(839, 536)
        Me.pnlCheckInOut.TabIndex = 34
        Me.pnlCheckInOut.Visible = False
        '
        'lblWorkerName
        '
        Me.lblWorkerName.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWorkerName.ForeColor = System.Drawing.Color.DarkRed
        Me.lblWorkerName.Location = New System.Drawing.Point(616, 11)
        Me.lblWorkerName.Name = "lblWorkerName"
        Me.lblWorkerName.Size = New System.Drawing.Size(189, 18)
        Me.lblWorkerName.TabIndex = 38
        Me.lblWorkerName.Text = "Checking In:"
        '
        'btnRestartReader
        '
        Me.btnRestartReader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRestartReader.Location = New System.Drawing.Point(683, 364)
        Me.btnRestartReader.Name = "btnRestartReader"
        Me.btnRestartReader.Size = New System.Drawing.Size(145, 40)
        Me.btnRestartReader.TabIndex = 37
        Me.btnRestartReader.Text = "&Restart Reader"
        Me.TT.SetToolTip(Me.btnRestartReader, "Starts the RFID reader if it is stopped")
        Me.btnRestartReader.UseVisualStyleBackColor = True
        Me.btnRestartReader.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(805, 64)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(32, 41)
        Me.Button1.TabIndex = 33
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'btnAddNewItem
        '
        Me.btnAddNewItem.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddNewItem.Location = New System.Drawing.Point(683, 423)
        Me.btnAddNewItem.Name = "btnAddNewItem"
        Me.btnAddNewItem.Size = New System.Drawing.Size(145, 40)
        Me.btnAddNewItem.TabIndex = 36
        Me.btnAddNewItem.Text = "Add &New Item"
        Me.TT.SetToolTip(Me.btnAddNewItem, "Add a new item that either doesn't have an RFID tag, or is not in the tools datab" & _
        "ase yet.")
        Me.btnAddNewItem.UseVisualStyleBackColor = True
        '
        'llChangeWorkGroup
        '
        Me.llChangeWorkGroup.AutoSize = True
        Me.llChangeWorkGroup.Location = New System.Drawing.Point(464, 17)
        Me.llChangeWorkGroup.Name = "llChangeWorkGroup"
        Me.llChangeWorkGroup.Size = New System.Drawing.Size(100, 13)
        Me.llChangeWorkGroup.TabIndex = 35
        Me.llChangeWorkGroup.TabStop = True
        Me.llChangeWorkGroup.Text = "Change Workgroup"
        Me.llChangeWorkGroup.Visible = False
        '
        'btnCancelCheckInOut
        '
        Me.btnCancelCheckInOut.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelCheckInOut.Location = New System.Drawing.Point(683, 251)
        Me.btnCancelCheckInOut.Name = "btnCancelCheckInOut"
        Me.btnCancelCheckInOut.Size = New System.Drawing.Size(145, 40)
        Me.btnCancelCheckInOut.TabIndex = 25
        Me.btnCancelCheckInOut.Text = "&Cancel"
        Me.TT.SetToolTip(Me.btnCancelCheckInOut, "Lose changes and close check-in / check-out")
        Me.btnCancelCheckInOut.UseVisualStyleBackColor = True
        '
        'gbDetails
        '
        Me.gbDetails.Controls.Add(Me.btnNextItem)
        Me.gbDetails.Controls.Add(Me.txtDescription)
        Me.gbDetails.Controls.Add(Me.lstRemarks)
        Me.gbDetails.Controls.Add(Me.txtToolID)
        Me.gbDetails.Controls.Add(Me.Label4)
        Me.gbDetails.Controls.Add(Me.btnManualCheckOut)
        Me.gbDetails.Controls.Add(Me.btnCancelDetails)
        Me.gbDetails.Controls.Add(Me.pnlPic)
        Me.gbDetails.Controls.Add(Me.btnSaveItem)
        Me.gbDetails.Controls.Add(Me.chkItemNotTagged)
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
        Me.gbDetails.Location = New System.Drawing.Point(26, 236)
        Me.gbDetails.Name = "gbDetails"
        Me.gbDetails.Size = New System.Drawing.Size(651, 293)
        Me.gbDetails.TabIndex = 34
        Me.gbDetails.TabStop = False
        Me.gbDetails.Text = "Item Details"
        '
        'btnNextItem
        '
        Me.btnNextItem.Location = New System.Drawing.Point(339, 254)
        Me.btnNextItem.Name = "btnNextItem"
        Me.btnNextItem.Size = New System.Drawing.Size(86, 32)
        Me.btnNextItem.TabIndex = 49
        Me.btnNextItem.Text = "Next Item"
        Me.btnNextItem.UseVisualStyleBackColor = True
        Me.btnNextItem.Visible = False
        '
        'txtDescription
        '
        Me.txtDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtDescription.Location = New System.Drawing.Point(95, 85)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(336, 20)
        Me.txtDescription.TabIndex = 2
        '
        'lstRemarks
        '
        Me.lstRemarks.FormattingEnabled = True
        Me.lstRemarks.Location = New System.Drawing.Point(402, 128)
        Me.lstRemarks.Name = "lstRemarks"
        Me.lstRemarks.Size = New System.Drawing.Size(33, 43)
        Me.lstRemarks.TabIndex = 48
        Me.lstRemarks.Visible = False
        '
        'txtToolID
        '
        Me.txtToolID.Location = New System.Drawing.Point(95, 50)
        Me.txtToolID.Name = "txtToolID"
        Me.txtToolID.Size = New System.Drawing.Size(212, 20)
        Me.txtToolID.TabIndex = 1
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
        'btnManualCheckOut
        '
        Me.btnManualCheckOut.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnManualCheckOut.Location = New System.Drawing.Point(321, 15)
        Me.btnManualCheckOut.Name = "btnManualCheckOut"
        Me.btnManualCheckOut.Size = New System.Drawing.Size(114, 62)
        Me.btnManualCheckOut.TabIndex = 38
        Me.btnManualCheckOut.Text = "Manual Check Out"
        Me.TT.SetToolTip(Me.btnManualCheckOut, "Click here to check out an item that doesn't have an RFID tag, or needs to be che" & _
        "cked out without scanning RFID tag.")
        Me.btnManualCheckOut.UseVisualStyleBackColor = True
        Me.btnManualCheckOut.Visible = False
        '
        'btnCancelDetails
        '
        Me.btnCancelDetails.Location = New System.Drawing.Point(339, 178)
        Me.btnCancelDetails.Name = "btnCancelDetails"
        Me.btnCancelDetails.Size = New System.Drawing.Size(86, 32)
        Me.btnCancelDetails.TabIndex = 10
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
        Me.btnSaveItem.TabIndex = 9
        Me.btnSaveItem.Text = "Save &Item"
        Me.btnSaveItem.UseVisualStyleBackColor = True
        '
        'chkItemNotTagged
        '
        Me.chkItemNotTagged.AutoSize = True
        Me.chkItemNotTagged.Location = New System.Drawing.Point(339, 148)
        Me.chkItemNotTagged.Name = "chkItemNotTagged"
        Me.chkItemNotTagged.Size = New System.Drawing.Size(93, 17)
        Me.chkItemNotTagged.TabIndex = 43
        Me.chkItemNotTagged.Text = "RFID Enabled"
        Me.chkItemNotTagged.UseVisualStyleBackColor = True
        Me.chkItemNotTagged.Visible = False
        '
        'rbDispo2
        '
        Me.rbDispo2.AutoSize = True
        Me.rbDispo2.Location = New System.Drawing.Point(19, 229)
        Me.rbDispo2.Name = "rbDispo2"
        Me.rbDispo2.Size = New System.Drawing.Size(288, 17)
        Me.rbDispo2.TabIndex = 8
        Me.rbDispo2.Text = "This item will be installed and not removed from the area"
        Me.TT.SetToolTip(Me.rbDispo2, "If this option is selected, item will not show as checked in.  Will show as consu" & _
        "med.")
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
        Me.chkLanyard.TabIndex = 6
        Me.chkLanyard.Text = "Lanyard?"
        Me.chkLanyard.UseVisualStyleBackColor = True
        '
        'chkInspected
        '
        Me.chkInspected.AutoSize = True
        Me.chkInspected.Location = New System.Drawing.Point(180, 163)
        Me.chkInspected.Name = "chkInspected"
        Me.chkInspected.Size = New System.Drawing.Size(79, 17)
        Me.chkInspected.TabIndex = 5
        Me.chkInspected.Text = "Inspected?"
        Me.chkInspected.UseVisualStyleBackColor = True
        '
        'txtQuantityCheckedIn
        '
        Me.txtQuantityCheckedIn.Location = New System.Drawing.Point(95, 173)
        Me.txtQuantityCheckedIn.Name = "txtQuantityCheckedIn"
        Me.txtQuantityCheckedIn.Size = New System.Drawing.Size(39, 20)
        Me.txtQuantityCheckedIn.TabIndex = 4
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
        Me.txtRemarks.TabIndex = 3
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
        'btnSaveAll
        '
        Me.btnSaveAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveAll.Location = New System.Drawing.Point(683, 483)
        Me.btnSaveAll.Name = "btnSaveAll"
        Me.btnSaveAll.Size = New System.Drawing.Size(145, 40)
        Me.btnSaveAll.TabIndex = 9
        Me.btnSaveAll.Text = "&Save and Close"
        Me.TT.SetToolTip(Me.btnSaveAll, "Saves all entries in the list and closes check in or out.")
        Me.btnSaveAll.UseVisualStyleBackColor = True
        '
        'lblWorkGroupCheckInOut
        '
        Me.lblWorkGroupCheckInOut.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWorkGroupCheckInOut.Location = New System.Drawing.Point(177, 13)
        Me.lblWorkGroupCheckInOut.Name = "lblWorkGroupCheckInOut"
        Me.lblWorkGroupCheckInOut.Size = New System.Drawing.Size(281, 23)
        Me.lblWorkGroupCheckInOut.TabIndex = 32
        Me.lblWorkGroupCheckInOut.Text = "Current Workgroup"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(19, 13)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(152, 23)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "WORKGROUP:"
        '
        'lvCheckInOut
        '
        Me.lvCheckInOut.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader15, Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader8})
        Me.lvCheckInOut.FullRowSelect = True
        Me.lvCheckInOut.LargeImageList = Me.CheckInOutImageList
        Me.lvCheckInOut.Location = New System.Drawing.Point(26, 39)
        Me.lvCheckInOut.MultiSelect = False
        Me.lvCheckInOut.Name = "lvCheckInOut"
        Me.lvCheckInOut.Size = New System.Drawing.Size(798, 191)
        Me.lvCheckInOut.SmallImageList = Me.CheckInOutImageList
        Me.lvCheckInOut.TabIndex = 29
        Me.TT.SetToolTip(Me.lvCheckInOut, "Right-Click for options")
        Me.lvCheckInOut.UseCompatibleStateImageBehavior = False
        Me.lvCheckInOut.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Text = "Tool ID"
        Me.ColumnHeader15.Width = 78
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Description of Tools/Equip/Material"
        Me.ColumnHeader1.Width = 192
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Qty"
        Me.ColumnHeader2.Width = 39
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Inspected"
        Me.ColumnHeader3.Width = 64
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Lanyard"
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Date Time In"
        Me.ColumnHeader5.Width = 84
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Checked In By"
        Me.ColumnHeader6.Width = 85
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Remarks"
        Me.ColumnHeader8.Width = 190
        '
        'tmrClockUpdate
        '
        Me.tmrClockUpdate.Interval = 1000
        '
        'bwSplashy
        '
        '
        'tmrLastID
        '
        Me.tmrLastID.Enabled = True
        Me.tmrLastID.Interval = 5000
        '
        'cmsCheckInOut
        '
        Me.cmsCheckInOut.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteItemFromCheckInOut})
        Me.cmsCheckInOut.Name = "cmsCheckInOut"
        Me.cmsCheckInOut.Size = New System.Drawing.Size(135, 26)
        '
        'DeleteItemFromCheckInOut
        '
        Me.DeleteItemFromCheckInOut.Name = "DeleteItemFromCheckInOut"
        Me.DeleteItemFromCheckInOut.Size = New System.Drawing.Size(134, 22)
        Me.DeleteItemFromCheckInOut.Text = "Delete Item"
        '
        'tmrCamera
        '
        Me.tmrCamera.Interval = 3000
        '
        'btnCheckInTools
        '
        Me.btnCheckInTools.BackColor = System.Drawing.Color.LightPink
        Me.btnCheckInTools.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCheckInTools.Image = My.Resources.Resources.ArrowLeftRed
        Me.btnCheckInTools.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckInTools.Location = New System.Drawing.Point(17, 119)
        Me.btnCheckInTools.Name = "btnCheckInTools"
        Me.btnCheckInTools.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnCheckInTools.Size = New System.Drawing.Size(296, 79)
        Me.btnCheckInTools.TabIndex = 30
        Me.btnCheckInTools.Text = "Check &In Tools"
        Me.btnCheckInTools.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckInTools.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCheckInTools.UseVisualStyleBackColor = False
        '
        'btnCheckOutTools
        '
        Me.btnCheckOutTools.BackColor = System.Drawing.Color.LightGreen
        Me.btnCheckOutTools.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCheckOutTools.Image = My.Resources.Resources.ArrowRightGreen
        Me.btnCheckOutTools.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckOutTools.Location = New System.Drawing.Point(372, 119)
        Me.btnCheckOutTools.Name = "btnCheckOutTools"
        Me.btnCheckOutTools.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnCheckOutTools.Size = New System.Drawing.Size(296, 79)
        Me.btnCheckOutTools.TabIndex = 31
        Me.btnCheckOutTools.Text = "Check &Out Tools"
        Me.btnCheckOutTools.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckOutTools.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCheckOutTools.UseVisualStyleBackColor = False
        '
        'picLogo
        '
        Me.picLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(764, 9)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(240, 189)
        Me.picLogo.TabIndex = 29
        Me.picLogo.TabStop = False
        Me.picLogo.Visible = False
        '
        'BackUpDBToolStripMenuItem
        '
        Me.BackUpDBToolStripMenuItem.Name = "BackUpDBToolStripMenuItem"
        Me.BackUpDBToolStripMenuItem.Size = New System.Drawing.Size(200, 30)
        Me.BackUpDBToolStripMenuItem.Text = "Back Up DB"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1016, 734)
        Me.Controls.Add(Me.pnlCheckInOut)
        Me.Controls.Add(Me.tcMain)
        Me.Controls.Add(Me.btnCheckInTools)
        Me.Controls.Add(Me.btnCheckOutTools)
        Me.Controls.Add(Me.lblCartId)
        Me.Controls.Add(Me.lblZone)
        Me.Controls.Add(Me.lblCartIdValue)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.lblZoneValue)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.picLogo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(932, 439)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENROZA Zone Monitor"
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.tcMain.ResumeLayout(False)
        Me.tpTemplate.ResumeLayout(False)
        Me.pnlCheckInOut.ResumeLayout(False)
        Me.pnlCheckInOut.PerformLayout()
        Me.gbDetails.ResumeLayout(False)
        Me.gbDetails.PerformLayout()
        Me.pnlPic.ResumeLayout(False)
        Me.pnlPic.PerformLayout()
        CType(Me.picTool, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsCheckInOut.ResumeLayout(False)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
