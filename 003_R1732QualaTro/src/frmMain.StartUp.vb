' Runs the main form's startup: on load it upgrades saved settings once and asks for a badge scan
' to choose between a signed-in mode and read-only mode. It then restores zone and work group from
' settings, loads zones, remarks and tool descriptions, and builds one tab per work group with
' "All Work Groups" as the last tab. Selecting a tab sets CurrentWorkGroup and moves the single
' lvTemplate list view into that tab, filled with that group's activity records. Check-out reuses
' the same record queries to fill lvCheckInOut, then hands off to the tool-reading dialog. Shared
' fields such as CurrentZone, CurrentWorkGroup, IsReadOnly and DBMgr are set here and read by
' later handlers.
Option Explicit On
Imports System.ComponentModel
Imports GardeNix
Imports RenleTro
Imports RenleTro.Logger

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Property EmployeeBarCode() As String
        Get
            Return mEmployeeBarCode
        End Get
        Set(ByVal value As String)
            mEmployeeBarCode = value
        End Set
    End Property

    Public Property ItemBarCode() As String
        Get
            Return mItemBarCode
        End Get
        Set(ByVal value As String)
            mItemBarCode = value
        End Set
    End Property

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Upgrade copies user settings from an earlier application version. The
            ' SettingsUpgraded flag makes this happen only once per settings store. A failure is
            ' swallowed so the form still loads.
            Try
                If My.Settings.SettingsUpgraded = False Then
                    My.Settings.Upgrade()
                    My.Settings.SettingsUpgraded = True
                    My.Settings.Save()
                End If
            Catch ex As Exception
                Application.DoEvents()
            End Try

            SysMgr = New SystemManager()
            ' An existing ReadBadge dialog is reused. Otherwise the form's default instance is
            ' used.
            If ReadBadge Is Nothing Then
                ReadBadge = frmReadBadge
            End If

            ReadBadge.SetLabelText("Enter or scan a TLD Number to continue.  " & vbCrLf & _
                                   "If you don't enter a TLD Number, the program will Open in a Read-Only mode")

            ' Modal call, so nothing below runs until the badge dialog closes.
            ReadBadge.ShowDialog()
            Dim TcEmp As EmployeeRecord = ReadBadge.EmpRec
            ' Read-only is chosen when no record comes back or when both names are empty.
            ' Otherwise the user is added to CurrentUsers and a login row tagged "I" is recorded.
            If TcEmp IsNot Nothing Then
                If TcEmp.FirstName = "" And TcEmp.LastName = "" Then
                    IsReadOnly = True
                Else
                    If CurrentUsers Is Nothing Then
                        CurrentUsers = New List(Of EmployeeRecord)
                    End If
                    CurrentUsers.Add(TcEmp)
                    DBMgr.InsertUserLogin(TcEmp, "I")
                    IsReadOnly = False
                End If
            Else
                IsReadOnly = True
            End If
            ' The splash runs on the background worker while StartUpSystem continues on the UI
            ' thread.
            bwSplashy.RunWorkerAsync()
            StartUpSystem()
            ' Subscribing only after StartUpSystem means tag reads reach the handler once zone and
            ' work group state are already set.
            AddHandler SysMgr.TagRead, AddressOf SysMgr_HandleTagRead
            If My.Settings.UseCamera = True Then
                VideoCam = New WebCam()
                VideoCam.InitializeWebCam(picTool)
                VideoCam.Start()
            End If

        Catch ex As Exception
            ' Any startup failure is only reported, and the form stays open.
            MsgBox(Utilities.getFullErrorMessage(ex))
        Finally

        End Try

    End Sub

    Private Sub StartUpSystem()
        Try
            ' Clearing first leaves exactly one file logger at Message level, even if startup runs
            ' again.
            AppLogger.Clear()
            AppLogger.Add(New FileLogger(LogLevel.Message))

            'MAIN SCREEN
            CartID = My.Settings.CartID
            ' Restores the last zone and work group. The zone is validated against the database
            ' further down.
            CurrentZone = My.Settings.LastZone
            CurrentWorkGroup = My.Settings.LastWorkGroup
            tsslMessage.Text = "Version:  " & My.Application.Info.Version.ToString
            lblCartIdValue.Text = CartID
            lblZoneValue.Text = CurrentZone

            'Set buttons according to Read-only mode
            If (IsReadOnly) Then
                ' In read-only mode both action buttons are disabled and relabelled. They are
                ' never re-enabled here.
                btnCheckInTools.Enabled = False
                btnCheckOutTools.Enabled = False
                btnCheckInTools.Text = "Read-Only"
                btnCheckOutTools.Text = "Read-Only"
            End If

            UpdateDateAndTime()

            ' Ticking every half second keeps the seconds display from visibly skipping a second.
            tmrClockUpdate.Interval = 500
            tmrClockUpdate.Enabled = True

            ' Must follow the CurrentZone assignment, because work groups are fetched for that
            ' zone.
            SetWorkGroups()

            ' A false result is only reported, and startup continues with whatever AllZones holds.
            Dim bRet As Boolean = DBMgr.GetZones(AllZones)
            If bRet = False Then
                MsgBox("Unable to get zones")
            End If

            'Check if the CurrentZone is an actual zones, (Maybe the zone got renamed)  
            Dim bZoneStillExists As Boolean = False
            ' A saved zone that no longer matches any zone name is cleared, so check-out will ask
            ' for a zone before continuing.
            For Each zoneName In AllZones
                If CurrentZone = zoneName Then
                    bZoneStillExists = True
                End If
            Next

            If Not bZoneStillExists Then
                CurrentZone = ""
                lblZoneValue.Text = ""
            End If

            AllRemarks = DBMgr.GetAllRemarks()

            ' The last tab is always "All Work Groups" (added last by SetWorkGroups), so startup
            ' shows every group's records.
            tcMain.SelectedTab = tcMain.TabPages(tcMain.TabCount - 1)

            MessageTimeOut = My.Settings.MessageTimeOutSeconds
            PhotoTimeOut = My.Settings.PhotoTimeOutSeconds

            ' Settings are in seconds and timers use milliseconds. For example, 5 becomes 5000.
            tmrCamera.Interval = PhotoTimeOut * 1000
            tmrLastID.Interval = MessageTimeOut * 1000

            ' Both description lists are loaded, but only the second feeds the description box's
            ' autocomplete.
            ToolTypes = DBMgr.GetAllToolDescriptions(False)
            ToolTypesEdited = DBMgr.GetAllToolDescriptions(True)
            txtDescription.AutoCompleteCustomSource = ToolTypesEdited

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tab strip for CurrentZone: one tab per work group name, then "All Work Groups"
    ''' added unconditionally. Tabs are added even after a failed lookup, as long as AllWorkGroups
    ''' is not Nothing. Clearing and adding tabs can change the selection and so trigger
    ''' tcMain_SelectedIndexChanged.
    ''' </summary>
    Private Sub SetWorkGroups()
        Try
            Dim bRet As Boolean = DBMgr.GetWorkGroups(CurrentZone, AllWorkGroups)
            If bRet = False Then
                MsgBox("Unable to retrieve Workgroups")
            End If
            tcMain.TabPages.Clear()

            If AllWorkGroups IsNot Nothing Then
                For Each tabName As String In AllWorkGroups
                    tcMain.TabPages.Add(tabName)
                Next
            End If


            tcMain.TabPages.Add("All Work Groups")
        Catch ex As Exception
            MsgBox("Error setting up workgroups:  " & Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Builds an activity record for a tag. If the constructor resolved a tool, old photos for that
    ''' tool are cleaned up. The record is then stamped with cart, work group, zone, current time
    ''' and tag, and given the tool's photos. Without a tool it focuses the description box and
    ''' returns Nothing. Exceptions also yield Nothing, after a message.
    ''' </summary>
    Private Function CreateActivityRecord(ByVal TID As String) As FENROZAActivityRecord
        Dim FMAR As New FENROZAActivityRecord(TID)
        Try
            If FMAR.ToolRec IsNot Nothing Then
                DBMgr.PhotosCleanUp(FMAR.ToolRec.ToolId)
            End If

            If FMAR.ToolRec IsNot Nothing Then
                FMAR.CartId = My.Settings.CartID
                FMAR.WorkGroup = CurrentWorkGroup
                FMAR.Zone = CurrentZone
                FMAR.Timestamp = Now()
                FMAR.ToolId = FMAR.ToolRec.ToolId
                FMAR.TagID = TID
                FMAR.Photos = DBMgr.GetPhotosForTool(FMAR.ToolId)
                Return FMAR

            Else
                txtDescription.Focus()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Private Sub bwSplashy_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwSplashy.DoWork
        Try
            ' The splash form is shown and then closed and disposed at once. Errors are ignored so
            ' they cannot affect loading.
            Dim Splashy As New frmSplashTrans
            Splashy.Show()
            Splashy.Close()
            Splashy.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub tmrClockUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrClockUpdate.Tick
        UpdateDateAndTime()

    End Sub

    Private Sub UpdateDateAndTime()
        Try
            ' Reads the clock once so date and time come from the same instant. The date shows
            ' month abbreviation, two-digit day and four-digit year; the time is 12-hour with
            ' seconds and AM/PM.
            Dim dtmMOI As DateTime = DateTime.Now

            lblDate.Text = dtmMOI.ToString("MMM dd, yyyy")
            lblTime.Text = dtmMOI.ToString("h:mm:ss tt")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub tcMain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tcMain.SelectedIndexChanged
        Try
            ' SelectedTab is Nothing while the tab collection is empty, for example during
            ' SetWorkGroups.
            If tcMain.SelectedTab IsNot Nothing Then
                ' The tab's text becomes the work group, so "All Work Groups" is stored as
                ' CurrentWorkGroup too. Check-out tests for that exact string.
                CurrentWorkGroup = tcMain.SelectedTab.Text
                LoadWorkGroupRecords(tcMain.SelectedTab.Text)
            End If


        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    Private Sub LV_Double_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Application.DoEvents()

    End Sub

    Private Sub LoadWorkGroupRecords(ByVal WorkGroup As String)
        Try
            If DBMgr Is Nothing Then
                ' Disabling and re-enabling restarts the timer's countdown, so the status message
                ' stays up for the full MessageTimeOut.
                tmrLastID.Enabled = False
                tmrLastID.Enabled = True
                tsslMessage.Text = "Can't load work groups.  DB Error"
                Exit Sub
            End If

            'This is mainly for screen testing on non-cart assets
            CurrentZone = lblZoneValue.Text

            Dim tpWorkGroup As TabPage = tcMain.SelectedTab
            ' The one lvTemplate control moves between tabs. Adding it to this tab's Controls
            ' takes it from its previous parent.
            tpWorkGroup.Controls.Clear()

            Dim lv As ListView = lvTemplate
            lv.Items.Clear()

            '   Loop For All Work Groups

            Dim lst As List(Of FENROZAActivityRecord)
            ' Activity is fetched from the BeginDate setting onward. Each work group gets a
            ' ListViewGroup, and each item joins the group whose header equals its WorkGroup.
            ' Groups are added without clearing, so the inner loop leaves the item in the last
            ' matching group. Items with no match stay ungrouped.
            If WorkGroup = "All Work Groups" Then
                lst = DBMgr.GetFENROZAActivityAllWorkGroups(CurrentZone, My.Settings.BeginDate.ToShortDateString)
                For Each workGroupName As String In AllWorkGroups
                    lv.Groups.Add(New ListViewGroup(workGroupName))
                Next
                For Each fmar As FENROZAActivityRecord In lst
                    'This is supposed to be a BAND-AID FIX.  
                    '   It is not the right solution, but it is a quick fix if you need one...  which i did.
                    If fmar.Quantity < 1 Then
                        ' This changes the record itself, so the Tag and the edit dialog see the
                        ' raised value. For example, 0 or -2 becomes 1.
                        fmar.Quantity = 1
                    End If
                    Dim lvItem As ListViewItem = CreateListViewItem(fmar)
                    lvItem.Tag = fmar
                    For Each grup As ListViewGroup In lv.Groups

                        If grup.Header = fmar.WorkGroup Then
                            lvItem.Group = grup
                        End If
                    Next


                    lv.Items.Add(lvItem)
                Next
            Else
                lst = DBMgr.GetFENROZAActivityInZone(WorkGroup, CurrentZone, My.Settings.BeginDate.ToShortDateString)
                ' A single work group view shows no grouping, so any groups left from the
                ' all-groups view are dropped.
                lv.Groups.Clear()
                If lst IsNot Nothing Then


                    For Each fmar As FENROZAActivityRecord In lst
                        'This is supposed to be a BAND-AID FIX.  
                        '   It is not the right solution, but it is a quick fix if you need one...  which i did.
                        If fmar.Quantity < 1 Then
                            fmar.Quantity = 1
                        End If
                        Dim lvItem As ListViewItem = CreateListViewItem(fmar)
                        lvItem.Tag = fmar
                        lv.Items.Add(lvItem)
                    Next
                End If
            End If

            lv.Dock = DockStyle.Fill
            ' For example, the all-groups view gets the name "LVAll Work Groups".
            lv.Name = "LV" & WorkGroup
            tpWorkGroup.Controls.Add(lv)

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        Finally

        End Try

    End Sub

    Private Sub EditItemFromMainScreen(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs)
        ' The sender must be a ListView whose items carry records in Tag. Only the first selected
        ' item is edited. After the modal edit, the current group is reloaded to show the changes.
        Dim lv As ListView = sender
        Dim fmar As FENROZAActivityRecord = Nothing
        If lv.SelectedItems IsNot Nothing AndAlso lv.SelectedItems.Count > 0 Then
            fmar = lv.SelectedItems(0).Tag
            Dim frm As New frmEditToolRecord(fmar)
            frm.ShowDialog()
            LoadWorkGroupRecords(CurrentWorkGroup)
        End If

    End Sub

    ''' <summary>
    ''' Produces the eight columns in this order: tool ID, description, quantity, inspected,
    ''' lanyard, date in, full name, remarks. A record without a tool gets placeholder text in the
    ''' first two. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function CreateListViewItem(ByVal FMAR As FENROZAActivityRecord) As ListViewItem
        Dim lvi As ListViewItem
        Dim sInspected As String = "False"
        Dim sInLanyard As String = "False"

        Try
            If FMAR.Inspected = True Then
                sInspected = "Yes"
            Else
                sInspected = "No"
            End If
            If FMAR.Lanyard = True Then
                sInLanyard = "Yes"
            Else
                sInLanyard = "No"
            End If

            If FMAR.ToolRec IsNot Nothing Then
                lvi = New ListViewItem({FMAR.ToolRec.ToolId, _
                                                FMAR.ToolRec.Description, _
                                                FMAR.Quantity.ToString, _
                                                sInspected, _
                                                sInLanyard, _
                                                FMAR.DateIN, _
                                                FMAR.FirstName & " " & FMAR.LastName, _
                                                FMAR.Remarks})
            Else
                lvi = New ListViewItem({"No Tool ID", _
                                       "No description", _
                                       FMAR.Quantity.ToString, _
                                       sInspected, _
                                       sInLanyard, _
                                       FMAR.DateIN, _
                                       FMAR.FirstName & " " & FMAR.LastName, _
                                       FMAR.Remarks})
            End If

            If FMAR.Photos IsNot Nothing AndAlso FMAR.Photos.Count > 0 Then
                ' Index 3 of the list view's image list marks records that have photos.
                lvi.ImageIndex = 3
            End If

            lvi.Tag = FMAR

            Return lvi
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Message, "Error creating listviewitem:  " & ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds a record to lvCheckInOut with the given back colour. Quantity is raised to at least 1.
    ''' The names are replaced by CurrentlyCheckingIn's when set. During check-in, a record without
    ''' a tool is shown in Tomato. A Nothing record leaves lvi unset, so the colour assignment
    ''' throws and the Catch reports it.
    ''' </summary>
    Private Sub AddRecordToCheckInOutListView(ByVal FMAR As FENROZAActivityRecord,
                                              ByVal Clr As Color,
                                              Optional ByVal ItemSelected As Boolean = False)

        Dim lvi As ListViewItem = Nothing
        Dim bToolRecExists As Boolean = True
        Try

            If FMAR IsNot Nothing Then
                If FMAR.Quantity < 1 Then
                    FMAR.Quantity = 1
                End If

                If FMAR.ToolRec Is Nothing Then
                    bToolRecExists = False
                End If

                If CurrentlyCheckingIn IsNot Nothing Then
                    FMAR.FirstName = CurrentlyCheckingIn.FirstName
                    FMAR.LastName = CurrentlyCheckingIn.LastName
                End If

                lvi = CreateListViewItem(FMAR)
            End If

            lvi.BackColor = Clr

            If CurrentState = AppState.CheckIn Then
                If Not bToolRecExists Then
                    lvi.BackColor = Color.Tomato
                End If
            End If

            lvi.Tag = FMAR
            lvCheckInOut.Items.Add(lvi)
            If ItemSelected = True Then
                lvi.Selected = True
            End If
        Catch ex As Exception
            MsgBox("Error adding item to list:  " & ex.Message)
        End Try


    End Sub

    Private Sub btnCheckOutTools_Click(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs) Handles btnCheckOutTools.Click
        Try
            ' Check-out needs a zone. The status message is shown for one MessageTimeOut period
            ' after restarting tmrLastID.
            If CurrentZone = "" Then
                tmrLastID.Enabled = False
                tmrLastID.Enabled = True
                tsslMessage.Text = "Please Select a Zone to Continue"
                Exit Sub
            End If

            '   CheckOut Tools Here
            '   Get User ID
            If ReadBadge Is Nothing Then
                ReadBadge = New frmReadBadge
            End If

            ReadBadge.SetLabelText("Enter or Scan a TLD Number to begin the check-in process")
            ReadBadge.ShowDialog()
            If ReadBadge.EmpRec IsNot Nothing Then
                ' The scanned employee becomes CurrentlyCheckingOut and is named on screen. A
                ' failed scan stops check-out.
                CurrentlyCheckingOut = ReadBadge.EmpRec
                lblWorkerName.Text = CurrentlyCheckingOut.FirstName & " " & CurrentlyCheckingOut.LastName
            Else
                tmrLastID.Enabled = False
                tmrLastID.Enabled = True
                tsslMessage.Text = "Can't find Employee credentials"
                Exit Sub
            End If


            CurrentState = AppState.CheckOut
            ' Clearing LastTagID means the first tag read in this session is not treated as a
            ' repeat of an earlier one.
            LastTagID = ""

            '·Query  (Row_id Tag_id Description Planned_Checkin_time MulticheckoutID ItemStatus CheckedToolStorage)  

            '   Get collection of records for all tools planned to be checked back in sometime "Soon"
            Dim smc As List(Of FENROZAActivityRecord)
            ' Same queries as LoadWorkGroupRecords, so the list matches what the selected tab
            ' shows.
            If CurrentWorkGroup = "All Work Groups" Then
                smc = DBMgr.GetFENROZAActivityAllWorkGroups(CurrentZone, My.Settings.BeginDate.ToShortDateString)
            Else
                smc = DBMgr.GetFENROZAActivityInZone(CurrentWorkGroup, CurrentZone, My.Settings.BeginDate.ToShortDateString)
            End If


            ' The panel is set up before rows are added, so the rows land in the prepared list.
            SetCheckInOutPanel()
            If smc IsNot Nothing Then
                For Each sm As FENROZAActivityRecord In smc
                    ' Tag IDs starting with "MAN" are shown in LightSteelBlue; all others are
                    ' white.
                    If sm.TagID.StartsWith("MAN") Then
                        AddRecordToCheckInOutListView(sm, Color.LightSteelBlue)
                    Else
                        AddRecordToCheckInOutListView(sm, Color.White)
                    End If
                Next
            End If


            Try
                If ReadTools Is Nothing Then
                    ReadTools = New frmReadTool
                End If
                ' After the tool dialog closes modally, its tag ID is processed by HandleTagRead.
                ' Errors in this step are swallowed.
                ReadTools.ShowDialog()
                HandleTagRead(TagInitTagID)

            Catch ex As Exception
                Application.DoEvents()
            Finally

            End Try

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

End Class
