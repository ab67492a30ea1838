' Drives the tool check-in, check-out, tag initialization and tag decommission workflow on the
' main form, with CurrentState selecting the mode. The button handlers collect the worker through
' the badge dialog and a tag through the tool dialog. Every tag, whether typed there or delivered
' by the reader callback, is routed to HandleTagRead, which branches on CurrentState. Pending
' records live in lvCheckInOut, each row's Tag holding its FENROZAActivityRecord. The detail pane
' mirrors one record through PopulateItemFields and ClearDetailFields, btnSaveItem writes the pane
' back to a row, and btnSaveAll commits the rows to DBMgr. LastTagID is shared state that stops
' the same tag from being handled twice in a row.
Imports GardeNix
Imports RenleTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Read Tags Check In and Check Out"
    ''' <summary>
    ''' Check-in needs a zone, a specific work group and a recognised badge, checked in that order.
    ''' CurrentState is set to CheckIn before the tool dialog opens, so HandleTagRead treats
    ''' whatever tag follows as a check-in.
    ''' </summary>
    Private Sub btnCheckInTools_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckInTools.Click
        Try

            ' Switching tmrLastID off and on restarts its interval, so the status message gets a
            ' fresh countdown. The same pair is used before each status message below.
            If CurrentZone = "" Then
                tmrLastID.Enabled = False
                tmrLastID.Enabled = True
                tsslMessage.Text = "Please Select a Zone to Continue"
                Exit Sub
            End If

            ' The catch-all tab is refused because HandleTagRead and btnSaveItem stamp
            ' CurrentWorkGroup onto every record.
            If CurrentWorkGroup = "All Work Groups" Then
                MsgBox("Please Select a work group tab. " & vbCrLf & "Tools checked in will be assigned to the workgroup")
                Exit Sub
            End If

            ' The badge dialog is created once and reused. A Nothing EmpRec after it closes ends
            ' the flow before CurrentState changes.
            If ReadBadge Is Nothing Then ReadBadge = New frmReadBadge
            ReadBadge.SetLabelText("Enter or Scan a TLD Number to begin the check-in process")
            ReadBadge.ShowDialog()
            If ReadBadge.EmpRec IsNot Nothing Then
                CurrentlyCheckingIn = ReadBadge.EmpRec
                lblWorkerName.Text = CurrentlyCheckingIn.FirstName & " " & CurrentlyCheckingIn.LastName
            Else
                tmrLastID.Enabled = False
                tmrLastID.Enabled = True
                tsslMessage.Text = "Can't find Employee credentials"
                Exit Sub
            End If

            CurrentState = AppState.CheckIn
            If ReadTools Is Nothing Then ReadTools = New frmReadTool
            ReadTools.ShowDialog()

            LastTagID = ""  'Clear last Known Tag ID incase they check in a tool already checked in
            SetCheckInOutPanel()
            ' The dialog's text box is read only after it closes. If it is empty, HandleTagRead
            ' returns at once, because LastTagID was just set to "" and the two values match.
            HandleTagRead(ReadTools.txtBadgeNumber.Text)

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex), MsgBoxStyle.OkOnly, "Error Checking In")
        End Try
    End Sub

    ''' <summary>
    ''' Reader callback. When raised off the UI thread, BeginInvoke queues this same method on the
    ''' form's thread and returns without waiting. The second pass converts the ULong to its decimal
    ''' text, for example 4660 becomes "4660", and hands it to HandleTagRead.
    ''' </summary>
    Private Sub sysmgr_HandleTagRead(ByVal TagID As ULong)

        Try
            If Me.InvokeRequired = True Then
                Me.BeginInvoke(New SystemManager.TagReadDelegate(AddressOf sysmgr_HandleTagRead), TagID)
            Else
                HandleTagRead(CStr(TagID))
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Central dispatcher for a tag ID. Only the CheckIn and CheckOut branches build an activity
    ''' record. InitializeTags and DecommissionTags work directly against DBMgr tag lookups.
    ''' Exceptions are logged rather than shown.
    ''' </summary>
    Private Sub HandleTagRead(ByVal TagID As String)
        Dim clientTagID As String = TagID
        Dim FENROZAActivityRec As FENROZAActivityRecord = Nothing
        Dim DupLicateFound As Boolean = False

        Try
            'Re-enable the tmrLasID
            tmrLastID.Enabled = True
            ' Only the single previous ID is remembered. Reading A, A, B, A handles A, B, A,
            ' skipping just the immediate repeat. Callers that must re-handle the same tag clear
            ' LastTagID first.
            If LastTagID = TagID Then Exit Sub   'we already handled this tagid
            LastTagID = TagID
            My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
            lblTagID.Text = clientTagID
            tsslMessage.Text = "Tag Read"

            Select Case CurrentState
                Case AppState.EmployeeBadge
                    'Do Nothing for now
                Case AppState.CheckIn
                    'this is called only when they want to check in a piece of equipment
                    'It will look for the tool Record to see if there is a matching check-in record
                    'If it cant find the tool record it will clear the details fields
                    FENROZAActivityRec = CreateActivityRecord(clientTagID)
                    ' A Nothing record takes the Else branch, which treats the tag as unknown and
                    ' opens the detail pane for manual entry.
                    If FENROZAActivityRec IsNot Nothing Then
                        'Top most check to see if this was an accidental multiple read
                        'While Checking in.  If so, skip it all together
                        For Each TagItem As ListViewItem In lvCheckInOut.Items
                            ' Rows are matched on their Text against ToolId, so a second read of a
                            ' tool already in this session's list is dropped without a database
                            ' check.
                            If TagItem.Text = FENROZAActivityRec.ToolId Then
                                DupLicateFound = True
                                Exit For
                            End If
                        Next
                        FENROZAActivityRec.DateIN = Now
                        If DupLicateFound = True Then Exit Sub
                        ' "I" is the normal check-in code. The violation branch below replaces it
                        ' with "E".
                        FENROZAActivityRec.ActionCode = "I"c
                        'Check Tool Status to make sure its not checked in already
                        If DBMgr.IsToolCheckedInToFENROZA(FENROZAActivityRec.ToolId) Then
                            'If tool is already checked in make a new record for it and save it as so!
                            Dim RemarksStr As String
                            RemarksStr = InputBox("THIS TOOL IS SUPPOSED TO BE CHECKED IN ALREADY!" & vbCrLf &
                                                  "Please enter remarks below to explain why this happened.",
                                                  "Policy Violation")


                            ' The violation record is inserted at once and also added to the list.
                            ' Save All later rewrites that same object's ActionCode to "I",
                            ' changes any disposition other than Damaged to NormalOperation, and
                            ' inserts it again.
                            FENROZAActivityRec.Disposition = FENROZAActivity.Dispositions.PolicyViolations
                            FENROZAActivityRec.FirstName = CurrentlyCheckingIn.FirstName
                            FENROZAActivityRec.LastName = CurrentlyCheckingIn.LastName
                            FENROZAActivityRec.Remarks = "Policy Violation - Item checking in to zone while already in zone.  " &
                                                     "Reason:  " & RemarksStr
                            FENROZAActivityRec.ActionCode = "E"c
                            FENROZAActivityRec.WorkGroup = CurrentWorkGroup
                            DBMgr.InsertFENROZAActivityRecord(FENROZAActivityRec)
                            AddRecordToCheckInOutListView(FENROZAActivityRec, Color.White, False)
                            PopulateItemFields(FENROZAActivityRec)
                        Else
                            'The tool can potentially be checked in.
                            AddRecordToCheckInOutListView(FENROZAActivityRec, Color.White, False)
                            PopulateItemFields(FENROZAActivityRec)
                            ' Known tools are shown read-only. Only unknown tags reach
                            ' EnableDetails in this branch.
                            DisableDetails()
                        End If


                    Else
                        ' ClearDetailFields blanks lblTagID, so it is restored next. btnSaveItem
                        ' then uses it as the tag of the new record and tool.
                        ClearDetailFields()

                        lblTagID.Text = clientTagID
                        EnableDetails()
                        'No ToolRecord Matches  the datamatrix or Rfid number Clear the detail pane
                        txtDescription.Focus()
                    End If
                Case AppState.CheckOut 'This is called only when they want to check out a tool
                    ' Clearing the selection keeps a previously selected row from staying
                    ' highlighted over the row this scan marks.
                    lvCheckInOut.SelectedItems.Clear()
                    FENROZAActivityRec = CreateActivityRecord(clientTagID)
                    If FENROZAActivityRec IsNot Nothing Then
                        'Check Tool Status to make sure it is supposed to check out
                        If DBMgr.IsToolCheckedInToFENROZA(FENROZAActivityRec.ToolId) Then
                            ' The existing entry's ID is copied onto the new record so that Save
                            ' All's disposition update targets the stored row.
                            FENROZAActivityRec.EntryID = DBMgr.GetFMAR_EntryID(FENROZAActivityRec.ToolId)

                            FENROZAActivityRec.Disposition = FENROZAActivity.Dispositions.NormalOperation
                            For Each TagItem As ListViewItem In lvCheckInOut.Items
                                If TagItem.Text = FENROZAActivityRec.ToolId Then
                                    Dim TlRec As FENROZAActivityRecord = DirectCast(TagItem.Tag, FENROZAActivityRecord)
                                    ' Quantity ends up holding what stays checked in. For example,
                                    ' with 5 checked in and 2 entered, it becomes 3. A single item
                                    ' goes to 0. A non-numeric answer fails the implicit Integer
                                    ' conversion and lands in the Catch below.
                                    If TlRec.Quantity > 1 Then
                                        'Ask for how many are being checked out
                                        Dim QuantityCheckedOut As Integer = InputBox("There were " & TlRec.Quantity.ToString & " items checked in for this record.  Enter how many are being checked out", "Quantity Checked Out")
                                        FENROZAActivityRec.Quantity = TlRec.Quantity - QuantityCheckedOut
                                    Else
                                        'leave quantity equal to amount from the '1 only'
                                        FENROZAActivityRec.Quantity = 0
                                    End If
                                    FENROZAActivityRec.FirstName = CurrentlyCheckingOut.FirstName
                                    FENROZAActivityRec.LastName = CurrentlyCheckingOut.LastName

                                    ' The row keeps its place but now carries the new record.
                                    ' Sub-item 2 is the quantity column, and LightGreen is the
                                    ' colour Save All's check-out pass looks for.
                                    TagItem.Tag = FENROZAActivityRec
                                    TagItem.SubItems(2).Text = FENROZAActivityRec.Quantity.ToString
                                    TagItem.BackColor = Color.LightGreen
                                    PopulateItemFields(FENROZAActivityRec)
                                    DisableDetails()
                                    ' Leaving here stops the fallback below from adding a second
                                    ' row for the same tool.
                                    Exit Sub
                                End If
                            Next
                            ' A tool that is checked in but not yet listed gets a new LightGreen
                            ' row, so Save All will check it out.
                            PopulateItemFields(FENROZAActivityRec)
                            AddRecordToCheckInOutListView(FENROZAActivityRec, Color.LightGreen, False)
                            DisableDetails()

                        Else
                            ' The out-of-order check-out is recorded immediately with code "E" and
                            ' no row is added, so Save All never touches it.
                            tmrLastID.Enabled = False
                            tmrLastID.Enabled = True
                            Dim RemarksStr As String
                            RemarksStr = InputBox("THIS TOOL IS SUPPOSED TO BE CHECKED OUT ALREADY!" & vbCrLf &
                                                  "Please enter remarks below to explain why this happened.",
                                                  "Policy Violation")


                            FENROZAActivityRec.Disposition = FENROZAActivity.Dispositions.PolicyViolations
                            FENROZAActivityRec.FirstName = CurrentlyCheckingOut.FirstName
                            FENROZAActivityRec.LastName = CurrentlyCheckingOut.LastName
                            FENROZAActivityRec.Remarks = "Policy Violation - Item checking out of zone while already out of zone.  " &
                                                     "Reason:  " & RemarksStr
                            FENROZAActivityRec.ActionCode = "E"c
                            DBMgr.InsertFENROZAActivityRecord(FENROZAActivityRec)
                            tsslMessage.Text = "This item is marked as being checked out"
                        End If
                    Else
                        tmrLastID.Enabled = False
                        tmrLastID.Enabled = True
                        tsslMessage.Text = "Unknown Item - Tag Not Associated"
                    End If
                Case AppState.InitializeTags   'This is called when they want to Initialize a tag.
                    ' Initialization refuses tags that already resolve to a tool. Otherwise the
                    ' pane is cleared and opened with focus on the tool ID for a new entry.
                    Dim RtnTool As ToolRecord = DBMgr.LookUpToolByTagID(clientTagID)
                    If RtnTool IsNot Nothing Then
                        tmrLastID.Enabled = False
                        tmrLastID.Enabled = True
                        tsslMessage.Text = "This " & RtnTool.Description & " already exists"
                        Exit Sub
                    End If
                    ClearDetailFields()
                    ' Restored after ClearDetailFields so btnSaveItem has the tag to associate.
                    lblTagID.Text = clientTagID
                    EnableDetails()
                    txtToolID.Focus()

                ' Decommissioning removes the tag-to-tool link, not the tool. The history row is
                ' written only after the delete reports success.
                Case AppState.DecommissionTags
                    Dim TlRec As ToolRecord = DBMgr.LookUpToolByTagID(clientTagID)
                    tsslMessage.Text = "Decommission Tag " & clientTagID
                    If TlRec IsNot Nothing Then
                        ' Only Yes proceeds. No and Cancel leave the association in place.
                        If MsgBox("Are you sure you want to remove the tag assocation for this " & TlRec.Description & "?", MsgBoxStyle.YesNoCancel, "Delete Tag") = MsgBoxResult.Yes Then
                            If DBMgr.DeleteTagAssocByTagId(clientTagID) = True Then
                                DBMgr.InsertTagAssocHistory(New TagAssocRecord(clientTagID, ASSET_TYPE_TOOL, TlRec.ToolId), TAG_ASSOC_ACTION_CODE_DISASSOCIATE, Now)
                                MsgBox("Tag assocation has been deleted.  You may re-use this tag for something else")
                            Else
                                MsgBox("There was a problem removing the tag assocation for this item")
                            End If
                        End If
                        ' Any recognised tag returns the form to IDLE, whatever the answer. An
                        ' unknown tag leaves the mode on DecommissionTags, so another tag can be
                        ' scanned.
                        CurrentState = AppState.IDLE
                    End If
            End Select

        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.Crit, "Error in HandleTagRead:  {0}", Utilities.getFullErrorMessage(ex))
        Finally
            If FENROZAActivityRec IsNot Nothing Then FENROZAActivityRec = Nothing
        End Try

    End Sub

    Private Sub tmrScanFlasher_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrScanFlasher.Tick
        ' Xor with 1 flips the index between 0 and 1 on each tick (0, 1, 0, …), alternating the
        ' two colours in mScanFlashColors.
        mScanFlashState = mScanFlashState Xor &H1
        tsslReaderStatus.BackColor = mScanFlashColors(mScanFlashState)
    End Sub

    ''' <summary>
    ''' True starts a 500 ms flash from index 0. False stops the timer and forces colour 0, so the
    ''' indicator never stays on the alternate colour.
    ''' </summary>
    Private Sub FlashRFIDScanning(ByVal State As Boolean)

        If State = True Then
            'Turn on flashing
            mScanFlashState = 0
            tmrScanFlasher.Interval = 500
            tmrScanFlasher.Enabled = True
        Else
            tmrScanFlasher.Enabled = False
            tsslReaderStatus.BackColor = mScanFlashColors(0)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' The flag lets the logout loop run at most once per form instance, however many times closing
    ''' is raised, including by the Me.Close below.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If Not booIsClosing Then
                booIsClosing = True
                For Each EmpRec As EmployeeRecord In CurrentUsers
                    ' Each signed-in user gets an "O" login record. A failure is only logged, and
                    ' the remaining users are still processed.
                    If Not DBMgr.InsertUserLogin(EmpRec, "O") Then
                        Logger.AppLogger.LogMsgUncond(Logger.LogLevel.Crit, "Error logging app user Out")
                    End If
                Next

                Me.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

#Region "Record Details Item Fields"
    ''' <summary>
    ''' Resets the pane to its empty state, with the first disposition radio as the default. It also
    ''' drops the photo list kept in picTool.Tag.
    ''' </summary>
    Private Sub ClearDetailFields()
        Try
            lblTagID.Text = ""
            txtRemarks.Text = ""
            txtDescription.Text = ""
            txtToolID.Text = ""
            chkInspected.Checked = False
            chkLanyard.Checked = False
            rbDispo1.Checked = True
            picTool.ImageLocation = ""
            lblPictureTotal.Text = "0 Photos"
            picTool.Tag = Nothing
            txtQuantityCheckedIn.Text = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies a record into the detail pane. The description box is set only when the record
    ''' carries a ToolRec. Otherwise it keeps its previous text and only the tool ID is shown.
    ''' </summary>
    Private Sub PopulateItemFields(ByVal FMR_AR As FENROZAActivityRecord)
        Try

            If FMR_AR IsNot Nothing Then
                'Initialize the details pane
                lblTagID.Text = FMR_AR.TagID
                txtRemarks.Text = FMR_AR.Remarks
                txtQuantityCheckedIn.Text = FMR_AR.Quantity.ToString
                chkInspected.Checked = FMR_AR.Inspected

                chkLanyard.Checked = FMR_AR.Lanyard
                ' Unknown leaves the radio buttons as they were.
                Select Case FMR_AR.Disposition
                    Case FENROZAActivity.Dispositions.Unknown
                    Case FENROZAActivity.Dispositions.NormalOperation
                        rbDispo1.Checked = True
                    ' Quarantined and Damaged share rbDispo2, and btnSaveItem maps rbDispo2 back
                    ' to Damaged. A quarantined record saved through the pane is therefore stored
                    ' as Damaged.
                    Case FENROZAActivity.Dispositions.Quarantined
                        rbDispo2.Checked = True
                    Case FENROZAActivity.Dispositions.Damaged
                        rbDispo2.Checked = True
                End Select

                If FMR_AR.Lanyard Then
                    chkLanyard.Checked = True
                Else
                    chkLanyard.Checked = False
                End If


                If FMR_AR.Inspected Then
                    chkInspected.Checked = True
                Else
                    chkInspected.Checked = False
                End If


                If FMR_AR.ToolRec IsNot Nothing Then
                    txtDescription.Text = FMR_AR.ToolRec.Description
                    txtToolID.Text = FMR_AR.ToolRec.ToolId
                Else
                    txtToolID.Text = FMR_AR.ToolId
                End If

                ' The previous image is dropped first, so a record without photos never shows
                ' another record's picture.
                picTool.ImageLocation = ""
                picTool.Image = Nothing

                If FMR_AR.Photos IsNot Nothing Then
                    ' Leaving here on an empty list skips the picTool.Tag assignment below, so Tag
                    ' keeps whatever value it had before.
                    If FMR_AR.Photos.Count = 0 Then
                        lblPictureTotal.Text = "0 Photos"
                        Exit Sub
                    End If

                    ' The live camera, if any (UseCamera), is stopped so the stored photo is shown instead.
                    VideoCam?.Stop()

                    ' The first photo is displayed and the count label reflects the whole list,
                    ' which is then kept in picTool.Tag.
                    lblPictureTotal.Text = FMR_AR.Photos.Count.ToString & " Photos"
                    picTool.ImageLocation = FMR_AR.Photos(0)
                    tmrCamera.Enabled = True
                End If
                picTool.Tag = FMR_AR.Photos
            End If


        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Commits the pending list according to CurrentState. Initialization rows are already written
    ''' by btnSaveItem, so that case only hides the panel.
    ''' </summary>
    Private Sub btnSaveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAll.Click
        Dim KeepCheckInWorker As Boolean = False
        Try
            Dim FMEAR As FENROZAActivityRecord
            btnNextItem.Visible = False

            'Push all the check-in/out changes to the database
            Select Case CurrentState
                Case AppState.InitializeTags
                    pnlCheckInOut.Visible = False
                    Exit Sub
                Case AppState.CheckIn
                    'For each record in the listview make sure the disposition is still green

                    For Each item As ListViewItem In lvCheckInOut.Items
                        ' A single Tomato row blocks the whole save before anything is written.
                        If item.BackColor = Color.Tomato Then
                            MsgBox("Please make sure all the items in the list are green before trying to save")
                            KeepCheckInWorker = True
                            Exit Sub
                        End If

                    Next

                    For Each item As ListViewItem In lvCheckInOut.Items
                        FMEAR = DirectCast(item.Tag, FENROZAActivityRecord)
                        ' Every row is stamped with the current worker and time before being
                        ' stored.
                        If FMEAR.Disposition = FENROZAActivity.Dispositions.Unknown Then FMEAR.Disposition = FENROZAActivity.Dispositions.NormalOperation
                        FMEAR.FirstName = CurrentlyCheckingIn.FirstName
                        FMEAR.LastName = CurrentlyCheckingIn.LastName
                        FMEAR.DateIN = Now
                        ' The result of this call is not acted on. The insert below runs either
                        ' way.
                        If Not DBMgr.SetDispositionToCheckedOut(FMEAR) Then
                        End If
                        ' Any disposition other than Damaged is stored as NormalOperation. For
                        ' example, Quarantined or PolicyViolations becomes NormalOperation here.
                        If FMEAR.Disposition <> FENROZAActivity.Dispositions.Damaged Then FMEAR.Disposition = FENROZAActivity.Dispositions.NormalOperation
                        FMEAR.ActionCode = "I"c
                        If Not DBMgr.InsertFENROZAActivityRecord(FMEAR) Then
                            ' The error text reads ToolRec.Description, so it relies on the record
                            ' carrying a ToolRec.
                            MsgBox("There was an error saving item:  " & FMEAR.ToolRec.Description)
                        End If
                    Next
                    pnlCheckInOut.Visible = False
                    LoadWorkGroupRecords(CurrentWorkGroup)
                Case AppState.CheckOut
                    For Each item As ListViewItem In lvCheckInOut.Items
                        ' Only rows that HandleTagRead marked LightGreen are checked out. White
                        ' rows in check-out mode are ignored.
                        If item.BackColor = Color.LightGreen Then
                            FMEAR = DirectCast(item.Tag, FENROZAActivityRecord)
                            FMEAR.ActionCode = "O"c

                            'Mark it as checked out!!!
                            If Not DBMgr.UpdateFENROZARecordDisposition(FMEAR, FENROZAActivity.Dispositions.Unknown, True) Then
                                MsgBox("Update failed for tool ID " & FMEAR.ToolId)
                            End If
                        End If
                    Next
                    pnlCheckInOut.Visible = False
                    LoadWorkGroupRecords(CurrentWorkGroup)
            End Select

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        Finally
            ' Finally also runs after the early Exit Sub for a Tomato row, so the buttons come
            ' back even when nothing was saved; CurrentlyCheckingIn is kept then so the save can
            ' be tried again.
            btnCheckInTools.Enabled = True
            btnCheckOutTools.Enabled = True
            If Not KeepCheckInWorker Then CurrentlyCheckingIn = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Returns the insert's result. On an exception the message is shown and the function falls
    ''' through to Boolean's default, False.
    ''' </summary>
    Private Function SaveFENROZAActivity(ByVal FMEAR As FENROZAActivityRecord) As Boolean

        Try
            If Not DBMgr.InsertFENROZAActivityRecord(FMEAR) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try

    End Function

    Private Sub btnAddNewItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddNewItem.Click

        ClearDetailFields() 'Clear all The details Data  for the next tool
        EnableDetails()  'Allow Entry Form to be used

        If ReadTools Is Nothing Then ReadTools = New frmReadTool
        ' Cleared before the dialog so that only a tag supplied during this dialog is handled
        ' afterwards.
        TagInitTagID = ""

        ReadTools.ShowDialog()

        ' Initialization and decommission modes rebuild the panel. Check-in and check-out modes
        ' just clear the pane for the next item.
        If CurrentState = AppState.InitializeTags Or CurrentState = AppState.DecommissionTags Then
            'We returned from Initializing tags
            SetCheckInOutPanel()
        ElseIf CurrentState = AppState.CheckIn Or CurrentState = AppState.CheckOut Then
            ClearDetailFields()  'Clear all The details Data
        End If

        ' Trim makes a whitespace-only value count as no tag.
        If TagInitTagID.Trim <> "" Then
            lblTagID.Text = TagInitTagID
            HandleTagRead(TagInitTagID)
        End If

    End Sub

    ''' <summary>
    ''' Hides the panel and drops the check-in worker. The rows in lvCheckInOut are not saved or
    ''' removed here.
    ''' </summary>
    Private Sub btnCancelCheckInOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelCheckInOut.Click
        Try
            btnCheckInTools.Enabled = True
            btnCheckOutTools.Enabled = True
            btnNextItem.Visible = False
        Catch ex As Exception

        Finally
            pnlCheckInOut.Visible = False
            CurrentlyCheckingIn = Nothing
        End Try
    End Sub

#Region "Create FENROZAActivity Record"
    ''' <summary>
    ''' Validates the pane, then either updates the list row whose record has the same TagID or
    ''' creates a new record. New records may also create the tool, its tag association and a
    ''' history row. The tool dialog then reopens for the next item.
    ''' </summary>
    Private Sub btnSaveItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveItem.Click

        Dim FMEAR As FENROZAActivityRecord = Nothing
        Dim FoundListItem As Boolean = False
        Dim FoundItem As ListViewItem = Nothing
        Dim TagAssoc As TagAssocRecord = Nothing

        Try
            'Check to make sure we have a tagid we are using to associate an item
            If lblTagID.Text = "" AndAlso CurrentState = AppState.InitializeTags Then
                MsgBox("Error - When Initializing Tags a Tag ID is required.", MsgBoxStyle.Critical, "Tag Initialization Error")
                tsslMessage.Text = "Tag ID is required."
                Exit Sub
            End If

            ' IsNumeric also accepts decimals, and CInt rounds half to even. For example, "2.5" is
            ' stored as 2 and "3.5" as 4.
            If txtQuantityCheckedIn.Text <> "" Then
                If Not IsNumeric(txtQuantityCheckedIn.Text) Then
                    MsgBox("You must enter a valid quantity", MsgBoxStyle.OkOnly, "Enter Quantity")
                    txtQuantityCheckedIn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("You must enter a valid quantity", MsgBoxStyle.OkOnly, "Enter Quantity")
                txtQuantityCheckedIn.Focus()
                Exit Sub
            End If

            If txtDescription.Text = "" Then
                MsgBox("You must enter a description for this item", MsgBoxStyle.OkOnly, "Enter Description")
                txtDescription.Focus()
                Exit Sub
            End If

            ' Rows are matched here by TagID, unlike HandleTagRead, which matches on ToolId.
            For Each FoundItem In lvCheckInOut.Items
                FMEAR = DirectCast(FoundItem.Tag, FENROZAActivityRecord)
                If FMEAR.TagID = lblTagID.Text Then
                    FoundListItem = True
                    Exit For
                End If
            Next

            If FoundListItem Then
                If FMEAR Is Nothing Then
                    tmrLastID.Enabled = False
                    tmrLastID.Enabled = True
                    tsslMessage.Text = "something weird is going on"
                    Exit Sub
                End If
                'If it is in the current list then update the record
                FMEAR.ToolId = txtToolID.Text
                FMEAR.CartId = CartID
                FMEAR.Zone = CurrentZone
                FMEAR.WorkGroup = CurrentWorkGroup
                FMEAR.Remarks = txtRemarks.Text
                ' The action code follows the mode: "A" for initialize, "I" for check-in, "O" for
                ' check-out.
                Select Case CurrentState
                    Case AppState.InitializeTags
                        FMEAR.ActionCode = "A"c
                    Case AppState.CheckIn
                        FMEAR.ActionCode = "I"c
                    Case AppState.CheckOut
                        FMEAR.ActionCode = "O"c
                End Select

                FMEAR.Quantity = CInt(txtQuantityCheckedIn.Text)
                FMEAR.DateIN = Now
                FMEAR.Inspected = chkInspected.Checked
                FMEAR.Lanyard = chkLanyard.Checked
                ' If neither radio is checked, the record keeps its existing disposition.
                If rbDispo1.Checked Then FMEAR.Disposition = FENROZAActivity.Dispositions.NormalOperation
                If rbDispo2.Checked Then FMEAR.Disposition = FENROZAActivity.Dispositions.Damaged

                If FoundItem IsNot Nothing Then
                    FoundItem.Tag = FMEAR
                    ' The row's columns are 1 description, 2 quantity, 3 inspected, 4 lanyard and
                    ' 7 remarks. The description comes from ToolRec, not from txtDescription.
                    FoundItem.SubItems(1).Text = FMEAR.ToolRec.Description
                    FoundItem.SubItems(2).Text = FMEAR.Quantity.ToString

                    If FMEAR.Inspected Then
                        FoundItem.SubItems(3).Text = "Yes"
                    Else
                        FoundItem.SubItems(3).Text = "No"
                    End If
                    If FMEAR.Lanyard Then
                        FoundItem.SubItems(4).Text = "Yes"
                    Else
                        FoundItem.SubItems(4).Text = "No"
                    End If

                    FoundItem.SubItems(7).Text = FMEAR.Remarks
                End If
            Else
                ' Outside initialization, an untagged item can still be entered. Yes generates one
                ' ID that serves as both its tag and its tool ID.
                If lblTagID.Text = "" Then
                    If CurrentState <> AppState.InitializeTags Then
                        If MsgBox("This item does not have an RFID tag, enter anyway?", MsgBoxStyle.YesNoCancel,
                                  "Not RFID Enabled") = MsgBoxResult.Yes Then
                            lblTagID.Text = CreateFENROZATagID()
                            txtToolID.Text = lblTagID.Text
                        Else
                            Exit Sub
                        End If

                    End If
                End If

                ' A blank tool ID gets a separately generated value of the same form.
                If txtToolID.Text = "" Then txtToolID.Text = CreateFENROZATagID()
                'Create a New FENROZAActivityRecord and Add it to the current checkin/out list
                FMEAR = New FENROZAActivityRecord(lblTagID.Text)
                ' If the constructor left ToolRec empty, a tool is built from the typed ID and
                ' description.
                If FMEAR.ToolRec Is Nothing Then FMEAR.ToolRec = New ToolRecord(txtToolID.Text, txtDescription.Text)
                FMEAR.ToolId = txtToolID.Text
                FMEAR.CartId = CartID
                FMEAR.Zone = CurrentZone
                FMEAR.WorkGroup = CurrentWorkGroup
                FMEAR.Remarks = txtRemarks.Text
                Select Case CurrentState
                    Case AppState.InitializeTags
                        FMEAR.ActionCode = "A"c
                    Case AppState.CheckIn
                        FMEAR.ActionCode = "I"c
                    Case AppState.CheckOut
                        FMEAR.ActionCode = "O"c
                End Select
                FMEAR.Quantity = CInt(txtQuantityCheckedIn.Text)
                FMEAR.DateIN = Now
                FMEAR.Inspected = chkInspected.Checked
                FMEAR.Lanyard = chkLanyard.Checked
                If rbDispo1.Checked Then FMEAR.Disposition = FENROZAActivity.Dispositions.NormalOperation
                If rbDispo2.Checked Then FMEAR.Disposition = FENROZAActivity.Dispositions.Damaged


                ' A new tool is inserted, then its "T" tag association, then an "A" history row,
                ' each only if the step before it succeeded. Only a failed tool insert stops the
                ' save. Association or history failures are just reported, and the row is still
                ' added.
                If Not DBMgr.DoesToolExist(FMEAR.ToolRec.ToolId) Then
                    If FMEAR.ToolId Is Nothing Then FMEAR.ToolId = FMEAR.TagID
                    TagAssoc = New TagAssocRecord(FMEAR.TagID, "T"c, FMEAR.ToolId)
                    If DBMgr.InsertTool(FMEAR.ToolRec) Then
                        If DBMgr.InsertTagAssoc(TagAssoc) Then
                            If Not DBMgr.InsertTagAssocHistory(TagAssoc, "A"c, Now) Then
                                tmrLastID.Enabled = False
                                tmrLastID.Enabled = True
                                tsslMessage.Text = "Error creating tag association history record"
                            End If
                        Else
                            tmrLastID.Enabled = False
                            tmrLastID.Enabled = True
                            tsslMessage.Text = "Error inserting tag association record"
                        End If
                    Else
                        MsgBox("Tool NOT Added", MsgBoxStyle.OkOnly, "Error in Save Item")
                        tsslMessage.Text = "Error inserting tool record"
                        Exit Sub
                    End If
                Else
                    ' An existing tool is acceptable when checking in or out. Initialization
                    ' refuses it, because the tool ID is already taken.
                    If CurrentState = AppState.InitializeTags Then
                        'Show error that the TLD Number is used
                        MsgBox("Tool NOT Added", MsgBoxStyle.OkOnly, "Error in Save Item")
                        tsslMessage.Text = "Error a Tool exists with the Tool ID: " & FMEAR.ToolRec.ToolId
                        Exit Sub
                    End If
                End If

                AddRecordToCheckInOutListView(FMEAR, Color.White, True)
            End If

            ' After a successful save the pane is cleared and the tool dialog reopens, so scanning
            ' continues item after item until the dialog returns no tag.
            ClearDetailFields() 'Clear all The details Data  for the next tool

            If ReadTools Is Nothing Then ReadTools = New frmReadTool

            TagInitTagID = ""

            ReadTools.ShowDialog()

            If TagInitTagID.Trim <> "" Then
                lblTagID.Text = TagInitTagID
                HandleTagRead(TagInitTagID)
            End If

        Catch ex As Exception
            MsgBox("Error saving item:  " & Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Builds "MAN", then 11 digits of month, day, hour, minute and milliseconds (no seconds), then
    ''' a random number. Next(10000, 99999) excludes the upper bound, so the suffix is always 5
    ''' digits and the ID is always 19 characters long.
    ''' </summary>
    Private Function CreateFENROZATagID() As String
        Dim FENROZATagID As String = ""
        Dim rndm As New Random
        Dim intRndm As Integer = rndm.Next(10000, 99999)
        FENROZATagID = "MAN" & Format(Now, "MMddHHmmfff") & intRndm.ToString
        Return FENROZATagID
    End Function


    ''' <summary>
    ''' Discards the pane's edits only. Rows already in the list are unchanged.
    ''' </summary>
    Private Sub btnCancelDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelDetails.Click

        Try
            ClearDetailFields()
            DisableDetails()

        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub lvCheckInOut_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCheckInOut.DoubleClick
    End Sub
End Class
