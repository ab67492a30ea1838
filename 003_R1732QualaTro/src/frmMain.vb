' Main window of the program, a WinForms form whose controls are created by InitializeComponent
' and held in the WithEvents fields below. The fields after the controls hold the form's own
' state: the SysMgr object, a two-color scan flash, the last scanned codes and tag IDs, and a
' closing flag. Construction builds the controls. Dispose releases the designer's component
' container, then stops SysMgr, then hands off to the base form.
Imports GardeNix
Imports GardeNix.Interfaces

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each control is assigned once by InitializeComponent. Because these fields are WithEvents,
    ''' any Handles clause on them is attached automatically, and assigning a new object to a field
    ''' moves those handlers from the old object to the new one.
    ''' </summary>
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslReaderStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTagID As System.Windows.Forms.Label
    Friend WithEvents tmrScanFlasher As System.Windows.Forms.Timer
    Friend WithEvents lblCartId As System.Windows.Forms.Label
    Friend WithEvents lblZone As System.Windows.Forms.Label
    Friend WithEvents lblCartIdValue As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblZoneValue As System.Windows.Forms.Label
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents CheckInOutImageList As System.Windows.Forms.ImageList
    Friend WithEvents btnCheckInTools As System.Windows.Forms.Button
    Friend WithEvents btnCheckOutTools As System.Windows.Forms.Button
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tpTemplate As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents tmrClockUpdate As System.Windows.Forms.Timer
    Friend WithEvents bwSplashy As System.ComponentModel.BackgroundWorker
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents pnlCheckInOut As System.Windows.Forms.Panel
    Friend WithEvents btnSaveAll As System.Windows.Forms.Button
    Friend WithEvents btnCancelCheckInOut As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblPictureTotal As System.Windows.Forms.Label
    Friend WithEvents btnTakePicture As System.Windows.Forms.Button
    Friend WithEvents txtRemarks As System.Windows.Forms.TextBox
    Friend WithEvents lvCheckInOut As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblWorkGroupCheckInOut As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents gbDetails As System.Windows.Forms.GroupBox
    Friend WithEvents picTool As System.Windows.Forms.PictureBox
    Friend WithEvents txtQuantityCheckedIn As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantityCheckedIn As System.Windows.Forms.Label
    Friend WithEvents lblDescr As System.Windows.Forms.Label
    Friend WithEvents chkLanyard As System.Windows.Forms.CheckBox
    Friend WithEvents chkInspected As System.Windows.Forms.CheckBox
    Friend WithEvents rbDispo2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbDispo1 As System.Windows.Forms.RadioButton
    Friend WithEvents btnSelectRemark As System.Windows.Forms.Button
    Friend WithEvents llChangeWorkGroup As System.Windows.Forms.LinkLabel
    Friend WithEvents btnAddNewItem As System.Windows.Forms.Button
    Friend WithEvents chkItemNotTagged As System.Windows.Forms.CheckBox
    Friend WithEvents pnlPic As System.Windows.Forms.Panel
    Friend WithEvents btnSaveItem As System.Windows.Forms.Button
    Friend WithEvents btnCancelDetails As System.Windows.Forms.Button
    Friend WithEvents btnPreviousPhoto As System.Windows.Forms.Button
    Friend WithEvents btnNextPhoto As System.Windows.Forms.Button
    Friend WithEvents btnRestartReader As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvTemplate As System.Windows.Forms.ListView
    Friend WithEvents EmployeesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkGroupsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZonToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TagAssociationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EmployeesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZonesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TagAssociationsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackUpDBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Class-level Dim is Private. Nothing in this class assigns it, so Dispose checks it for
    ''' Nothing before calling Stop, and a form disposed before it is set still closes cleanly.
    ''' </summary>
    Dim SysMgr As SystemManager
    ''' <summary>
    ''' Used together with mScanFlashColors, which holds exactly two colors. Only 0 and 1 are
    ''' therefore valid indexes into that array.
    ''' </summary>
    Private mScanFlashState As Integer = 0
    Private mScanFlashColors() As Color = {Color.LimeGreen, Color.LightGreen}
    Private mEmployeeBarCode As String
    Private mItemBarCode As String
    ''' <summary>
    ''' Starts False. It stays False until something sets it, so a new form never begins in the
    ''' closing state.
    ''' </summary>
    Private booIsClosing As Boolean = False
    ''' <summary>
    ''' Holds a second form, frmShowPhotoLarge. Nothing in this class creates it or disposes it.
    ''' </summary>
    Private frmBigShot As frmShowPhotoLarge
    Private LastTagID As String
    ''' <summary>
    ''' Public, unlike the other state fields, so code outside the form can read or set it directly.
    ''' </summary>
    Public TagInitTagID As String

    ''' <summary>
    ''' InitializeComponent must run before anything touches the control fields; until it does they
    ''' are Nothing and their event handlers are not attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes MyBase.Dispose run even if disposing the components or stopping
        ' SysMgr throws, so the form's own handle and resources are still released.
        Try
            ' When disposing is False the call comes from finalization, and other managed objects
            ' may already be finalized. They are left alone in that case, and only the base class
            ' runs.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            ' The reader's thread would keep the program running.
            If disposing AndAlso SysMgr IsNot Nothing Then SysMgr.Stop()
        Finally
            ' Runs last, after this class has released its own objects, so the base form tears
            ' down only once nothing here still depends on it.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
