' Drives the main form's check-in/check-out screen: selecting a row in lvCheckInOut fills the
' detail group, the camera saves photos under numbered file names per tool, and the photo arrows
' page through the path list kept in picTool.Tag. Menu commands open modal dialogs and then reload
' the shared state they may have changed, such as zones, work groups, remarks and signed-in users.
' CurrentState decides how SetCheckInOutPanel lays out the panel, so it must be set before that
' call. VideoCam is stopped while a photo is saved or browsed, and the one-shot tmrCamera starts
' it again. Restarting tmrLastID gives each status message a full interval before its tick clears
' the message and LastTagID.
Imports System.ComponentModel
Imports System.IO
Imports GardeNix


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    
#Region "Form Events"

    ''' <summary>
    ''' A right click opens the row context menu at the click point, given relative to the list.
    ''' </summary>
    Private Sub lvCheckInOut_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lvCheckInOut.MouseUp
        If e.Button = MouseButtons.Right Then
            cmsCheckInOut.Show(lvCheckInOut, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Fills the detail fields from the ActivityRecord stored in the selected row's Tag, but only
    ''' when exactly one row is selected.
    ''' </summary>
    Private Sub lvCheckInOut_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvCheckInOut.SelectedIndexChanged
        Dim li As ListViewItem = Nothing

        Try
            If lvCheckInOut.SelectedItems.Count = 1 Then
                li = lvCheckInOut.SelectedItems(0)
            Else
                ' With any other count, li stays Nothing, so the cast below raises and the empty
                ' Catch ends the handler without touching the detail fields.
                lvCheckInOut.SelectedItems.Clear()
            End If

            Dim far As FENROZAActivityRecord = CType(li.Tag, FENROZAActivityRecord)
            PopulateItemFields(far)
            EnableDetails()

            ' Manual check-out is offered only in CheckOut mode. DisableDetails hides the button
            ' again.
            If CurrentState = AppState.CheckOut Then
                btnManualCheckOut.Visible = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a different zone, saves it as the startup zone and reloads the work
    ''' groups that depend on it.
    ''' </summary>
    Private Sub lblZoneValue_Click(sender As Object, e As EventArgs) Handles lblZoneValue.Click

        Try

            'First get a list of zones
            If Not DBMgr.GetZones(AllZones) Then
                MsgBox("Unable to get zones")
                Exit Sub
            End If

            'Show the form that allows the user to select a zone
            Dim fZones As New frmZoneSelect
            fZones.ShowDialog()

            'Reset control and settings based on user selection
            lblZoneValue.Text = CurrentZone
            My.Settings.LastZone = CurrentZone
            My.Settings.Save()

            ' Work groups are rebuilt first, so LoadWorkGroupRecords runs with the
            ' CurrentWorkGroup chosen for the new zone.
            SetWorkGroups()
            LoadWorkGroupRecords(CurrentWorkGroup)

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Saves the frame shown in picTool as a photo for the selected row and records it through
    ''' DBMgr.
    ''' </summary>
    Private Sub btnTakePicture_Click(sender As Object, e As EventArgs) Handles btnTakePicture.Click

        Dim firstavailableid As Boolean = True
        Dim q As Integer
        Dim tn As String = ""

        Dim PictureName As String = ""

        Dim far As FENROZAActivityRecord = Nothing

        Try

            ' A photo needs a row to attach to. An empty list and a list with no selection each
            ' get their own message.
            If lvCheckInOut.Items.Count = 0 Then
                MsgBox("There are no items in the list to save this picture to.  " & _
                        "If you are creating a new item, click on the 'Save Item' button to save it first, " & _
                        "then try taking the picture again.", MsgBoxStyle.OkOnly, "Nothing in the list")
                Exit Sub

            ElseIf lvCheckInOut.SelectedItems.Count = 0 Then
                MsgBox("Please select an item from the list to assign the picture to, then try again." & vbCrLf & _
                       "If you are creating a new item, click on the 'Save Item' button first, " & _
                       "then try taking the picture again.", MsgBoxStyle.OkOnly, "Select Item")

                Exit Sub

            End If

            far = CType(lvCheckInOut.SelectedItems(0).Tag, FENROZAActivityRecord)

            ' An untagged item can receive a generated id. Only lblTagID is updated here, and it
            ' becomes the file-name base when the record has no ToolRec.
            If far.TagID = "" Then
                Dim res As MsgBoxResult = MsgBox("There is no tag id present for this item." & vbCrLf & _
                                        "If this item is not going to be tagged, an ID can be created for it." & vbCrLf & _
                                        "Would you like to create an Identification for this item?", MsgBoxStyle.YesNoCancel, "Create Item Identifier?")

                If res = MsgBoxResult.Yes Then
                    lblTagID.Text = CreateFENROZATagID()
                End If

            End If

            Dim sPath As String

            ' The folder setting may be stored with or without a trailing backslash, so one is
            ' added when missing before the file name is appended.
            If My.Settings.PhotoStorageLocation.EndsWith("\") Then
                sPath = My.Settings.PhotoStorageLocation
            Else
                sPath = My.Settings.PhotoStorageLocation & "\"
            End If


            ''Looks like we have a tag to which  this picture can be assigned.
            'Assign it a name as toolid_number.jpg            
            q = 1
            ' Files are named <ToolId>_<n>.jpg in the photo folder. With no tool record the photo is
            ' filed under the tag id.
            If far.ToolRec IsNot Nothing Then tn = far.ToolRec.ToolId Else tn = lblTagID.Text
            PictureName = sPath & tn & "_" & q.ToString & ".jpg"

            ' Probes _1, _2 and so on until a free name is found. For example, if Tool_1.jpg and
            ' Tool_2.jpg already exist, q ends at 3 and the photo becomes Tool_3.jpg, so older
            ' photos are not overwritten.
            While firstavailableid

                If File.Exists(PictureName) Then

                    q += 1
                    PictureName = sPath & tn & "_" & q.ToString & ".jpg"

                Else
                    firstavailableid = False
                End If

            End While

            If Not far Is Nothing Then

                ' The camera is stopped before the image is saved. tmrCamera, enabled at the end
                ' of this handler, starts it again on its next tick.
                VideoCam.Stop()

                If Not far.ToolRec Is Nothing Then
                    VideoHelper.SaveImageCapture(picTool.Image, PictureName)
                    DBMgr.InsertPhotoForTool(far.ToolRec.ToolId, PictureName)
                Else
                    ' With no ToolRec, the numbered name is not used. The image goes to a fixed
                    ' Photo.jpg in the storage folder, joined without the separator normalisation
                    ' above, and the database row gets the tag id and an empty path.
                    VideoHelper.SaveImageCapture(picTool.Image, My.Settings.PhotoStorageLocation & "Photo.jpg")
                    DBMgr.InsertPhotoForTool(lblTagID.Text, "")
                End If

                ' Reloads the photo list from the database by tn, so the count below includes the
                ' photo just inserted.
                far.Photos = DBMgr.GetPhotosForTool(tn)

                If Not far.Photos Is Nothing Then
                    ' The singular label is used only for a count of exactly one. For example, 1
                    ' gives "1 Photo" and 2 gives "2 Photos".
                    If far.Photos.Count = 1 Then
                        lblPictureTotal.Text = far.Photos.Count.ToString & " Photo"
                    Else
                        lblPictureTotal.Text = far.Photos.Count.ToString & " Photos"
                    End If
                End If

                lblPictureTotal.Refresh()
                ' Lets the label repaint before the list row is updated.
                My.Application.DoEvents()

                ' Image index 3 marks the row as having a photo. The updated record is written
                ' back into Tag so later reads of this row see the new photo list.
                lvCheckInOut.SelectedItems(0).ImageIndex = 3
                lvCheckInOut.SelectedItems(0).Tag = far

            Else
                MsgBox("No record selected")
            End If

            tmrCamera.Enabled = True

        Catch ex As Exception
            MsgBox("Error taking picture:  " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' While the pointer rests on the picture, the current image file opens in a larger window.
    ''' MouseLeave closes it.
    ''' </summary>
    Private Sub picTool_MouseHover(sender As Object, e As EventArgs) Handles picTool.MouseHover
        Try
            ' An empty ImageLocation means a live camera frame or no image, so there is no file to
            ' enlarge.
            If picTool.ImageLocation <> "" Then
                frmBigShot = New frmShowPhotoLarge(picTool.ImageLocation)
                frmBigShot.Show()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub picTool_MouseLeave(sender As Object, e As EventArgs) Handles picTool.MouseLeave
        Try
            ' frmBigShot is set to Nothing after closing so a later leave does not try to close it
            ' again.
            If frmBigShot IsNot Nothing Then
                frmBigShot.Close()
                frmBigShot = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears and locks the detail fields without touching the list contents.
    ''' </summary>
    Private Sub btnRestartReader_Click(sender As Object, e As EventArgs) Handles btnRestartReader.Click

        Try
            ClearDetailFields()
            DisableDetails()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub txtDescription_GotFocus(sender As Object, e As EventArgs) Handles txtDescription.GotFocus
        ' Highlights the box that has focus. LostFocus restores white.
        txtDescription.BackColor = Drawing.Color.AliceBlue
    End Sub

    Private Sub txtDescription_LostFocus(sender As Object, e As EventArgs) Handles txtDescription.LostFocus
        txtDescription.BackColor = Drawing.Color.White
    End Sub

    Private Sub txtRemarks_GotFocus(sender As Object, e As EventArgs) Handles txtRemarks.GotFocus
        txtRemarks.BackColor = Drawing.Color.AliceBlue
    End Sub

    Private Sub txtRemarks_LostFocus(sender As Object, e As EventArgs) Handles txtRemarks.LostFocus
        txtRemarks.BackColor = Drawing.Color.White
    End Sub

    ''' <summary>
    ''' Records a manual check-out against the selected row by reducing its quantity in the list
    ''' only. No database call happens here.
    ''' </summary>
    Private Sub btnManualCheckOut_Click(sender As Object, e As EventArgs) Handles btnManualCheckOut.Click
        Try
            If lvCheckInOut.SelectedItems.Count = 0 Then
                tsslMessage.Text = "A record must be selected to proceeed"
                Exit Sub
            End If

            Dim far As FENROZAActivityRecord = CType(lvCheckInOut.SelectedItems(0).Tag, FENROZAActivityRecord)

            ' For multi-quantity rows the user enters how many leave. For example, quantity 5 and
            ' an input of 2 leave 3. A non-numeric or cancelled entry makes CInt raise, and the
            ' empty Catch leaves the row unchanged.
            If far.Quantity > 1 Then
                Dim iNumber As Integer
                iNumber = CInt(InputBox("There were " & far.Quantity.ToString() & " items checked in for this " & _
                                    "record.  Enter how many are being checked out", "Quantity Checked Out"))
                far.Quantity = far.Quantity - iNumber
                ' Writing far back into Tag keeps the row current whether the record type is a
                ' class or a structure.
                lvCheckInOut.SelectedItems(0).Tag = far
                ' Sub-item 2 is the column showing the quantity, so it is refreshed to match the
                ' record.
                lvCheckInOut.SelectedItems(0).SubItems(2).Text = far.Quantity.ToString
            ElseIf far.Quantity = 1 Then

                ' A single item goes straight to 0 with no prompt. A quantity of 0 or less falls
                ' through both branches and only gets the colour below.
                far.Quantity = 0
                lvCheckInOut.SelectedItems(0).Tag = far
                lvCheckInOut.SelectedItems(0).SubItems(2).Text = far.Quantity.ToString

            End If

            ' Green marks the row as handled for check-out, whatever the remaining quantity.
            lvCheckInOut.SelectedItems(0).BackColor = Color.LightGreen

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Form Methods"

    Private Sub EnableDetails()
        gbDetails.Enabled = True

    End Sub

    ''' <summary>
    ''' pnlPic stays enabled so the camera and photo controls still work while the details are
    ''' locked.
    ''' </summary>
    Private Sub DisableDetails()
        gbDetails.Enabled = False
        pnlPic.Enabled = True
        btnManualCheckOut.Visible = False

    End Sub

    ''' <summary>
    ''' Fires after each restart of tmrLastID. It forgets the last tag read and clears the status
    ''' text so the message does not linger.
    ''' </summary>
    Private Sub tmrLastID_Tick(sender As Object, e As EventArgs) Handles tmrLastID.Tick

        LastTagID = ""
        tsslMessage.Text = ""

    End Sub

    ''' <summary>
    ''' Moves picTool to the next path in the list stored in its Tag.
    ''' </summary>
    Private Sub btnNextPhoto_Click(sender As Object, e As EventArgs) Handles btnNextPhoto.Click

        Dim cur_image As Integer = 0
        Dim images As New List(Of String)

        Try
            images = CType(picTool.Tag, List(Of String))

            If images.Count < 2 Then
                Exit Sub
            End If

            ' The loop leaves cur_image one past the index of the matching path. For example, with
            ' three paths and the second one showing (index 1), cur_image becomes 2.
            For Each pth As String In images

                If picTool.ImageLocation = pth Then
                    cur_image += 1
                    Exit For
                Else
                    cur_image += 1
                End If

            Next

            ' If the last image is showing, or no path matches, cur_image equals Count and nothing
            ' changes, so paging does not wrap around.
            If cur_image > images.Count - 1 Then
                Exit Sub
            End If

            ' The live camera is stopped so it does not replace the stored photo. tmrCamera starts
            ' it again on its next tick.
            VideoCam?.Stop()
            tmrCamera.Enabled = True

            picTool.ImageLocation = images(cur_image)

        Catch ex As Exception
            ' Disabling and re-enabling restarts tmrLastID's interval, so the error text stays up
            ' for a full period before the tick clears it.
            tmrLastID.Enabled = False
            tmrLastID.Enabled = True
            tsslMessage.Text = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Moves picTool to the previous path in the list stored in its Tag.
    ''' </summary>
    Private Sub btnPreviousPhoto_Click(sender As Object, e As EventArgs) Handles btnPreviousPhoto.Click

        Dim cur_image As Integer = 0
        Dim images As New List(Of String)

        Try
            images = CType(picTool.Tag, List(Of String))

            If images.Count < 2 Then
                Exit Sub
            End If

            ' A match at index k leaves cur_image at k minus 1. For example, with the third path
            ' showing it becomes 1. On the first path it becomes -1, indexing raises and the empty
            ' Catch leaves the picture as it is. With no match it equals Count, which also raises.
            For Each pth As String In images

                If picTool.ImageLocation = pth Then
                    cur_image -= 1
                    Exit For
                Else
                    cur_image += 1
                End If

            Next

            VideoCam?.Stop()
            tmrCamera.Enabled = True

            picTool.ImageLocation = images(cur_image)

        Catch ex As Exception

        End Try
    End Sub

    
#End Region

#Region "Menu Tool Methods"

    Private Sub SettingsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
        Dim fs As frmSetup = New frmSetup

        Try
            fs.ShowDialog()
        Catch ex As Exception
            tmrLastID.Enabled = False
            tmrLastID.Enabled = True
            tsslMessage.Text = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' End stops the process at once, so form closing events do not run.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        End
    End Sub

    ''' <summary>
    ''' Runs the tag-initialization flow: read a tool, then show the panel in initialization mode
    ''' with that tag loaded.
    ''' </summary>
    Private Sub TagInitializationToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles TagInitializationToolStripMenuItem.Click
        ' The state is set before SetCheckInOutPanel so the InitializeTags layout is chosen.
        CurrentState = AppState.InitializeTags
        ' One frmReadTool instance is created and then reused across menu uses.
        If ReadTools Is Nothing Then ReadTools = New frmReadTool
        ReadTools.ShowDialog()
        pnlCheckInOut.Show()
        SetCheckInOutPanel()
        ' Set after SetCheckInOutPanel because that method blanks lblTagID.
        lblTagID.Text = TagInitTagID
        HandleTagRead(TagInitTagID)


    End Sub

    ''' <summary>
    ''' Resets the check-in/out panel to an empty list with locked details, then shows the controls,
    ''' colour and worker name for CurrentState.
    ''' </summary>
    Private Sub SetCheckInOutPanel()
        Try

            pnlCheckInOut.Visible = True
            pnlCheckInOut.Location = New System.Drawing.Point(46, 96)
            lblWorkGroupCheckInOut.Text = CurrentWorkGroup
            lblTagID.Text = ""
            btnCheckInTools.Enabled = False
            btnCheckOutTools.Enabled = False
            lvCheckInOut.Items.Clear()
            ClearDetailFields()
            DisableDetails()

            ' The camera starts only when enabled in settings. Other handlers reach VideoCam as
            ' well, some with a null check and some without.
            If My.Settings.UseCamera Then
                VideoCam.Start()
            End If

            Select Case CurrentState

                Case AppState.CheckIn
                    btnCheckInTools.Enabled = False
                    btnCheckOutTools.Enabled = False
                    pnlCheckInOut.BackColor = Color.LavenderBlush
                    btnManualCheckOut.Visible = False

                    chkInspected.Visible = True
                    chkLanyard.Visible = True
                    lblQuantityCheckedIn.Visible = True
                    txtQuantityCheckedIn.Visible = True
                    rbDispo1.Visible = True
                    rbDispo2.Visible = True
                    ' Check-in shows the worker in CurrentlyCheckingIn, so that record must be set
                    ' before this runs in CheckIn state.
                    lblWorkerName.Text = CurrentlyCheckingIn.FirstName & " " & CurrentlyCheckingIn.LastName

                Case AppState.CheckOut

                    pnlCheckInOut.BackColor = Color.Honeydew
                    chkInspected.Visible = True
                    chkLanyard.Visible = True
                    lblQuantityCheckedIn.Visible = True
                    txtQuantityCheckedIn.Visible = True
                    rbDispo1.Visible = True
                    rbDispo2.Visible = True

                    lblWorkerName.Text = ""

                ' Tag initialization hides inspection, lanyard and disposition inputs but keeps
                ' the quantity box, and replaces the work-group label with the mode name.
                Case AppState.InitializeTags

                    chkInspected.Visible = False
                    chkLanyard.Visible = False
                    lblQuantityCheckedIn.Visible = True
                    txtQuantityCheckedIn.Visible = True
                    rbDispo1.Visible = False
                    rbDispo2.Visible = False
                    pnlCheckInOut.BackColor = Color.BlanchedAlmond
                    lblWorkGroupCheckInOut.Text = "Tag Initialization"
                    lblWorkerName.Text = ""

            End Select

        Catch ex As Exception
            tmrLastID.Enabled = False
            tmrLastID.Enabled = True
            tsslMessage.Text = Utilities.getFullErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' After remarks are edited, AllRemarks is reloaded so the remark picker shows the changes.
    ''' </summary>
    Private Sub EditRemarksToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EditRemarksToolStripMenuItem.Click
        Try
            Dim fEditRemarks As New frmEditRemarks
            fEditRemarks.ShowDialog()
            AllRemarks = DBMgr.GetAllRemarks

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Wipes all tool history through DBMgr. A status message appears only when the call returns
    ''' True. On False nothing is shown.
    ''' </summary>
    Private Sub ClearHistoryToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ClearHistoryToolStripMenuItem.Click
        If DBMgr.DeleteEverythingForTools Then

            tmrLastID.Enabled = False
            tmrLastID.Enabled = True
            tsslMessage.Text = "Everything has been deleted"

        End If
    End Sub

    Private Sub DeleteHistory()

    End Sub

#End Region


    ''' <summary>
    ''' Removes the selected row from the list only. The database is not touched in this handler.
    ''' </summary>
    Private Sub DeleteItemFromCheckInOut_Click(sender As System.Object, e As System.EventArgs) Handles DeleteItemFromCheckInOut.Click
        Dim SelectedRecord As FENROZAActivityRecord
        Dim msgbxText As String = ""

        Try

            ' With no selection, or a record whose ToolRec is Nothing, this line raises and the
            ' error is shown in a message box.
            SelectedRecord = CType(lvCheckInOut.SelectedItems(0).Tag, FENROZAActivityRecord)
            msgbxText = "This will remove:  '" & SelectedRecord.ToolRec.Description & "' from the list of items.  Continue?"

            If MsgBox(msgbxText, MsgBoxStyle.YesNo, "Remove Item") = MsgBoxResult.Yes Then
                lvCheckInOut.SelectedItems(0).Remove()
            End If

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try

    End Sub


    Private Sub llStartVideo_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llStartVideo.LinkClicked
        VideoCam.Start()
    End Sub


    Private Sub llStopVideo_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llStopVideo.LinkClicked
        VideoCam.Stop()
    End Sub


    ''' <summary>
    ''' One-shot timer: restarts the camera, then disables itself until a photo handler enables it
    ''' again.
    ''' </summary>
    Private Sub tmrCamera_Tick(sender As System.Object, e As System.EventArgs) Handles tmrCamera.Tick
        VideoCam?.Start()
        tmrCamera.Enabled = False
    End Sub


    ''' <summary>
    ''' Reloads work groups and the current group's records after editing, so deleted or renamed
    ''' groups are reflected.
    ''' </summary>
    Private Sub EditWorkGroupsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EditWorkGroupsToolStripMenuItem.Click
        Try

            Dim fWorkGroups As New frmEditWorkGroups
            fWorkGroups.ShowDialog()
            SetWorkGroups()
            LoadWorkGroupRecords(CurrentWorkGroup)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the remark picker as an overlay at the button's position, refilled from AllRemarks on
    ''' each open so it matches the last reload.
    ''' </summary>
    Private Sub btnSelectRemark_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectRemark.Click
        lstRemarks.Location = btnSelectRemark.Location
        lstRemarks.Size = New Size(300, 120)
        lstRemarks.Visible = True
        lstRemarks.BringToFront()
        lstRemarks.Items.Clear()
        For Each rm As String In AllRemarks
            lstRemarks.Items.Add(rm)
        Next
    End Sub

    ''' <summary>
    ''' The picker closes as soon as it loses focus, so clicking elsewhere cancels the choice.
    ''' </summary>
    Private Sub lstRemarks_LostFocus(sender As System.Object, e As System.EventArgs) Handles lstRemarks.LostFocus
        lstRemarks.Visible = False
    End Sub

    Private Sub lstRemarks_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstRemarks.SelectedIndexChanged
        ' Copies the picked remark into txtRemarks, replacing any existing text. Refilling the list
        ' clears the selection, which picks nothing.
        If lstRemarks.SelectedItems.Count = 0 Then Exit Sub
        txtRemarks.Text = CStr(lstRemarks.SelectedItems(0))
        lstRemarks.Visible = False
    End Sub

    ''' <summary>
    ''' Signs a badge holder in: the badge dialog returns an EmployeeRecord, which joins
    ''' CurrentUsers and is logged with code "I".
    ''' </summary>
    Private Sub SignInToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles SignInToolStripMenuItem1.Click
        If ReadBadge Is Nothing Then
            ' Reuses the default frmReadBadge instance, so EmpRec is read from the same form each
            ' time.
            ReadBadge = My.Forms.frmReadBadge
        End If

        ReadBadge.SetLabelText("Enter or scan a TLD Number to continue.")

        ReadBadge.ShowDialog()

        Dim empRec As EmployeeRecord = ReadBadge.EmpRec

        ' A Nothing EmpRec means no badge was accepted, so nothing changes.
        If Not empRec Is Nothing Then

            If CurrentUsers Is Nothing Then
                CurrentUsers = New List(Of EmployeeRecord)
            End If

            CurrentUsers.Add(empRec)

            DBMgr.InsertUserLogin(empRec, "I")

            IsReadOnly = False

        End If
    End Sub

    ''' <summary>
    ''' Signs a badge holder out and logs it with code "O". Both sign-in and sign-out set IsReadOnly
    ''' to False.
    ''' </summary>
    Private Sub SignOutToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles SignOutToolStripMenuItem1.Click
        If ReadBadge Is Nothing Then
            ReadBadge = My.Forms.frmReadBadge
        End If

        ReadBadge.SetLabelText("Enter or scan a TLD Number to continue.")

        ReadBadge.ShowDialog()

        Dim empRec As EmployeeRecord = ReadBadge.EmpRec


        If Not empRec Is Nothing Then

            If CurrentUsers Is Nothing Then
                CurrentUsers = New List(Of EmployeeRecord)
            End If

            ' RemoveAll drops every entry with this EmployeeId, so someone signed in twice is
            ' removed completely. An unknown id removes nothing but is still logged.
            CurrentUsers.RemoveAll(Function(u) u.EmployeeId = empRec.EmployeeId)

            DBMgr.InsertUserLogin(empRec, "O")

            IsReadOnly = False

        End If
    End Sub

    ''' <summary>
    ''' Switches to decommission mode and passes the scanned value straight to HandleTagRead.
    ''' </summary>
    Private Sub DecommissionToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles DecommissionToolStripMenuItem.Click
        CurrentState = AppState.DecommissionTags
        tmrLastID.Enabled = False
        tmrLastID.Enabled = True
        tsslMessage.Text = "Scan Tool Barcode to decommission"
        If ReadTools Is Nothing Then ReadTools = New frmReadTool
        ReadTools.ShowDialog()

        ' LastTagID is cleared, as tmrLastID_Tick does, before the read is handled.
        LastTagID = ""
        HandleTagRead(ReadTools.txtBadgeNumber.Text)

    End Sub

    Private Sub EditZonesMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EditZonesMenuItem.Click
        Dim fEdit As New frmEditZone
        fEdit.ShowDialog()
        fEdit.Close()
    End Sub

    ''' <summary>
    ''' Runs the about/splash work on the bwSplashy background worker instead of the UI thread.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        bwSplashy.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Deletes the photo shown in picTool: first the database row found by file name, then the file
    ''' on disk, then the selected row's photo count.
    ''' </summary>
    Private Sub llDeletePicture_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llDeletePicture.LinkClicked

        Dim sFullPicName As String
        Dim sPicName As String
        Dim li As ListViewItem
        Dim far As FENROZAActivityRecord

        Try

            sFullPicName = picTool.ImageLocation
            sPicName = Path.GetFileName(sFullPicName)

            If sFullPicName <> "" Then
                ' The file is deleted only after the database delete succeeds, so a failure leaves
                ' both in place and reports an error.
                If DBMgr.DeletePhoto(sPicName) Then

                    Dim fi As FileInfo = New FileInfo(sFullPicName)

                    If fi.Exists Then
                        fi.Delete()
                    End If
                    fi = Nothing

                    tsslMessage.Text = "Photo Deleted"
                    If lvCheckInOut.SelectedItems.Count = 1 Then
                        li = lvCheckInOut.SelectedItems(0)
                        far = CType(li.Tag, FENROZAActivityRecord)
                        ' The photo list is reloaded by ToolRec.ToolId. Here the label gets the
                        ' bare count, without the "Photo" wording used after a capture.
                        far.Photos = DBMgr.GetPhotosForTool(far.ToolRec.ToolId)
                        lblPictureTotal.Text = far.Photos.Count.ToString
                        lblPictureTotal.Refresh()

                        My.Application.DoEvents()
                        li = Nothing
                        far = Nothing
                    End If
                Else
                    tsslMessage.Text = "Error deleting photo"
                End If
            Else
                tsslMessage.Text = "Nothing to delete"
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds an HTML report of items recorded for CurrentZone and shows it in a modal browser
    ''' window.
    ''' </summary>
    Private Sub ItemsLeftInZoneToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ItemsLeftInZoneToolStripMenuItem.Click

        Dim sTitle1 As String = ""
        Dim sHTML As String = ""
        Dim RecordsForZone As List(Of FENROZAActivityRecord)
        Dim wbForm As frmWebBrowser = Nothing

        Try

            'Display Items Left In Zone
            sHTML &=
            "<!DOCTYPE html PUBLIC -//W3C//DTD XHTML 1.1//EN http://www.w3.org/TR/xhtml11/DTD/xhtml11.dtd>" & _
            "<html>" & _
                "<head><title>Installed Items</title>" & _
                "<style type=""text/css"">" & _
                    "h1 {font-size:40px;} " & _
                    "h1.sansserif{font-family:Arial,Helvetica,sans-serif;}" & _
                    "h2 {font-size:30px;} " & _
                    "p {font-size:14px;} " & _
                    "table.stat th, table.stat td {font-size : 77%;font-family : ""Myriad Web"",Verdana,Helvetica,Arial,sans-serif;background : #efe none;" & _
                    " color : #630; }" & _
                "</style></head>" & _
                "<body>" & _
                    "<div></div align=""center"">" & _
                        "<h1 >Installed Items</h1><p><b>Date:  " & Now.ToString & "</b></p><p><b>" & CurrentZone & "</b></p>" & _
                        " <table class = stat>" & _
                        "<tr align=""center"">" & _
                        " <td><b>Item Description</td><td><b> Tool ID </td>" & _
                        " <td><b> Tag ID </td> <td><b> Date Checked IN </td> <td><b> Checked In By </td> <td><b> Date Checked Out </td><td><b> Remarks </b></td></tr>"

            ''Now create the rows for each location

            RecordsForZone = DBMgr.GetConsumedItemsForZone(CurrentZone)

            ' Each record becomes one table row in header order: description, tool id, tag id,
            ' date in, worker name, date out, remarks.
            For Each far As FENROZAActivityRecord In RecordsForZone

                sHTML &= "<TR>" & _
                            "<td> " & far.ToolRec.Description & "</td>" & _
                            "<td> " & far.ToolRec.ToolId & "</td>" & _
                            "<td> " & far.TagID & "</td>" & _
                            "<td> " & far.DateIN & "</td>" & _
                            "<td> " & far.FirstName & " " & far.LastName & "</td>" & _
                            "<td> " & far.DateOut & "</td>" & _
                            "<td> " & far.Remarks & "</td>" & _
                        "</tr>"
            Next

            sHTML &= _
                "</table>" & _
            "</body>" & _
        "</html>"

            ' sTitle1 stays empty, so only the built HTML is passed. The window is disposed after
            ' its modal run ends.
            wbForm = New frmWebBrowser(sTitle1 & sHTML, "Consumed Items")
            wbForm.ShowDialog()
            wbForm.Dispose()

        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try

    End Sub



End Class
