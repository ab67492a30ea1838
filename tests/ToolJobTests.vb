Imports System.Data
Imports System.Drawing
Imports R1732___QualaTro

''' <summary>frmMain's tool jobs as a user does them: zones and work groups, check-in, check-out,
''' tag initialisation and decommissioning, and the editors.</summary>
Public Class ToolJobTests

    ''' <summary>
    ''' Each test instance gets its own 8-character id, used in every name it inserts, so its rows
    ''' do not collide with other tests' or earlier runs' rows in the same database.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Zone As String = "Z" & Id
    Private ReadOnly WorkGroup As String = "W" & Id
    Private ReadOnly Badge As String = "E" & Id

    ''' <summary>
    ''' Runs before each test: it inserts a zone, a work group in that zone, and the employee whose
    ''' badge the tests answer with, then saves the zone as the program's last zone so the program
    ''' starts there.
    ''' </summary>
    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values (@p0, @p1)", WorkGroup, Zone)
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Badge)
        ProgramDriver.Settings.LastZone = Zone
    End Sub

    ''' <summary>Logs in (the driver clicks the start-up splash away: it reads the display's events
    ''' on its own thread, and a list box that scrolls under Mono would wait for good for one of
    ''' them) and opens the first tab.</summary>
    Private Function Start(ByVal Driver As ProgramDriver) As frmMain
        ' Driver.Start shows frmMain after the badge login; selecting tab 0 and pumping lets the
        ' tab's selection handling run before the test reads any control.
        Dim Main As frmMain = Driver.Start()
        Main.tcMain.SelectedIndex = 0
        ProgramDriver.Pump()
        Return Main
    End Function

    ''' <summary>A tool with its tag; with a quantity, also checked in to the work group.</summary>
    Private Function AddTool(ByVal Name As String, Optional ByVal Quantity As Integer = 0) As String
        ' The tag and the tool id are the same string, and that string is also both TagId and
        ' AssetId in TagAssoc.
        Dim Tag As String = Name & Id
        ProgramDriver.Exec("Insert Into Tools (ToolId, Description, LastCalDate, CalDueDate, InServiceDate, OutServiceDate, SAMM_ID) " &
                           "Values (@p0, @p1, '2024-01-02', '2030-05-06', '2024-01-01', '1801-01-01', 'S-1')", Tag, "Tool " & Name)
        ProgramDriver.Exec("Insert Into TagAssoc (TagId, AssetType, AssetId) Values (@p0, 'T', @p0)", Tag)
        ' An open check-in row (ActionCode I, disposition 1) is added only for a quantity above 0,
        ' dated now for both TimeStamp and DateIN.
        If Quantity > 0 Then ProgramDriver.Exec("Insert Into FENROZA_Activity (ActionCode, Zone, WorkGroup, ToolID, TagID, Disposition, Quantity, TimeStamp, DateIN, DateOut) " &
                                                "Values ('I', @p0, @p1, @p2, @p2, 1, @p3, @p4, @p4, '1900-01-01')", Zone, WorkGroup, Tag, Quantity, Now)
        Return Tag
    End Function

    ''' <summary>A click on a control that has no PerformClick.</summary>
    Private Shared Sub Raise(ByVal Target As Control, ByVal OnEvent As String, ByVal Args As EventArgs)
        ' GetMethod finds the control's non-public On... method by name; if the name does not
        ' match, it returns Nothing and the Invoke call throws.
        Target.GetType().GetMethod(OnEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {Args})
        ProgramDriver.Pump()
    End Sub

    ''' <summary>A click, then the time a user takes before the next one.</summary>
    Private Shared Sub Click(ByVal Target As Button)
        Target.PerformClick()
        ProgramDriver.Pump()
    End Sub

    Private Shared Function Rows(ByVal Sql As String, ParamArray Values() As Object) As DataRowCollection
        Return ProgramDriver.Rows(Sql, Values).Rows
    End Function

    <Fact>
    Public Sub TheZoneChosenFromTheZoneLabelIsSavedAndItsWorkGroupTabsListItsTools()
        ' The tool is checked in to Zone's work group while the program starts in zone Y, which
        ' has no work groups, so at first only the All Work Groups tab shows.
        Dim Tool As String = AddTool("Z", 1)
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", "Y" & Id)
        ProgramDriver.Settings.LastZone = "Y" & Id
        Dim Choose As Action(Of Form) = Sub(f)
                                            Dim Zones As frmZoneSelect = f
                                            ' This is the handler for the Select Zone dialog: it
                                            ' picks the seeded zone and confirms.
                                            Zones.lstZones.SelectedItem = Zone
                                            Zones.btnOK.PerformClick()
                                        End Sub
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), Choose)
            Dim Main As frmMain = Start(Driver)
            Assert.Equal({"All Work Groups"}, Main.tcMain.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
            ' The zone label has no PerformClick, so its OnClick is invoked; Choose answers the
            ' dialog it opens.
            Raise(Main.lblZoneValue, "OnClick", EventArgs.Empty)
            Assert.Equal({"Read Badge", "Select Zone"}, Driver.Dialogs)
            ' The chosen zone shows on the label and is saved as LastZone.
            Assert.Equal({Zone, Zone}, {Main.lblZoneValue.Text, ProgramDriver.Settings.LastZone})
            Assert.Equal({WorkGroup, "All Work Groups"}, Main.tcMain.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
            ' The one list view moves to whichever tab is selected, and it lists the tool both
            ' under its work group tab and under All Work Groups.
            For Each Page As TabPage In Main.tcMain.TabPages
                Main.tcMain.SelectedTab = Page
                ProgramDriver.Pump()
                Assert.Same(Page, Main.lvTemplate.Parent)
                Assert.Equal({Tool}, Main.lvTemplate.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
            Next
            ' The loop ends on All Work Groups, where items are grouped under their work group's
            ' header.
            Assert.Equal(WorkGroup, Main.lvTemplate.Items(0).Group.Header)
        End Using
    End Sub

    <Fact>
    Public Sub CheckInFillsAKnownToolRecordsANewOneAndSavesTheirInRows()
        Dim Known As String = AddTool("K")
        ' A reader's tag as the program writes it: a 64-bit number in decimal, 20 digits.
        Dim NewTag As String = CStr(ULong.MaxValue - CULng(New Random().Next()))
        ProgramDriver.Exec("Insert Into Remarks (RemarkText) Values (@p0)", "Boxed " & Id)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Start(Driver)
            ' Answers are used in order by the next dialogs: the badge for check-in, then the
            ' known tool's tag.
            Driver.Answer(ProgramDriver.Badge(Badge), ProgramDriver.ToolTag(Known))
            Click(Main.btnCheckInTools)
            Assert.Equal("Tool K", Main.txtDescription.Text)
            ' The read tag fills the description from the Tools row and adds the tool to the
            ' check-in list.
            Assert.Equal(Known, Main.lvCheckInOut.Items(0).Text)

            Driver.Answer(ProgramDriver.ToolTag(NewTag))
            Click(Main.btnAddNewItem)
            ' An unknown tag is shown as the new item's tag id, and the tool's details are left
            ' for the user to type.
            Assert.Equal(NewTag, Main.lblTagID.Text)
            Main.txtToolID.Text = "N" & Id
            Main.txtDescription.Text = "Torque wrench"
            Main.txtQuantityCheckedIn.Text = "3"
            ' The button opens the remarks list; choosing a remark copies it to txtRemarks and
            ' hides the list.
            Click(Main.btnSelectRemark)
            Main.lstRemarks.SelectedItem = "Boxed " & Id
            Assert.Equal({"Boxed " & Id, "False"}, {Main.txtRemarks.Text, Main.lstRemarks.Visible.ToString()})
            Main.chkInspected.Checked = True
            Main.chkLanyard.Checked = True
            ' Saving the item opens another Read Tool dialog, which the Cancel answer closes.
            Driver.Answer(ProgramDriver.Click("Cancel"))
            Click(Main.btnSaveItem)
            ' The two Read Badge entries are the login and the check-in; the three Read Tool
            ' entries are the known tag, the new tag and the one after the save.
            Assert.Equal({"Read Badge", "Read Badge", "Read Tool", "Read Tool", "Read Tool"}, Driver.Dialogs)
            Dim Tool As DataRow = Rows("Select Description, LastCalDate From Tools Where ToolId = @p0", "N" & Id)(0)
            ' A tool added at check-in gets a LastCalDate of 1801-01-01.
            Assert.Equal({"Torque wrench", CObj(New Date(1801, 1, 1))}, Tool.ItemArray)
            Assert.Equal("N" & Id, Rows("Select AssetId From TagAssoc Where TagId = @p0 And AssetType = 'T'", NewTag)(0)(0))
            ' Saving the new item also adds an A row to TagAssocHistory, stamped with the current
            ' time.
            Dim History As DataRow = Rows("Select AssetId, ActionCode, Timestamp From TagAssocHistory Where TagId = @p0", NewTag)(0)
            Assert.Equal({"N" & Id, "A"}, {History(0), History(1)})
            Assert.InRange(CDate(History(2)), Now.AddMinutes(-2), Now.AddMinutes(1))

            Click(Main.btnSaveAll)
            Dim Saved = Rows("Select ToolID, TagID, Quantity, Remarks, Inspected, Lanyard, Disposition, WorkGroup, FirstName From FENROZA_Activity " &
                             "Where Zone = @p0 And ActionCode = 'I' Order By ToolID", Zone)
            Assert.Equal(2, Saved.Count)
            Assert.Equal({Known, Known, 1, "", False, False, 1, WorkGroup, "Ann"}, Saved(0).ItemArray)
            Assert.Equal({"N" & Id, NewTag, 3, "Boxed " & Id, True, True, 1, WorkGroup, "Ann"}, Saved(1).ItemArray)
            ' Both tools are now listed on the work group view.
            Assert.Equal(2, Main.lvTemplate.Items.Count)

            ' An item with no tag is checked in under a made-up id once the user agrees.
            Driver.Dialogs.Clear()
            ' The badge answers the new check-in; the two Cancels close the Read Tool dialogs that
            ' check-in and Add New Item open, so the item gets no tag.
            Driver.Answer(ProgramDriver.Badge(Badge), ProgramDriver.Click("Cancel"), ProgramDriver.Click("Cancel"))
            Click(Main.btnCheckInTools)
            Click(Main.btnAddNewItem)
            Main.txtDescription.Text = "Rag " & Id
            Main.txtQuantityCheckedIn.Text = "1"
            ' Yes agrees at the Not RFID Enabled prompt, and Cancel closes the Read Tool dialog
            ' that follows the save.
            Driver.Answer(ProgramDriver.Click("Yes"), ProgramDriver.Click("Cancel"))
            Click(Main.btnSaveItem)
            Assert.Equal({"Read Badge", "Read Tool", "Read Tool", "Not RFID Enabled", "Read Tool"}, Driver.Dialogs)
            ' The made-up tool id begins with MAN.
            Assert.StartsWith("MAN", CStr(Rows("Select ToolId From Tools Where Description = @p0", "Rag " & Id)(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub CheckOutListsTheOpenRowsMarksATagReadAndAManualOneAndSavesTheirDisposition()
        ' Three tools are checked in, with quantities 1, 5 and 1.
        Dim One As String = AddTool("A", 1), Five As String = AddTool("B", 5), Kept As String = AddTool("C", 1)
        ' A row with no date out is still listed under its tool.
        ProgramDriver.Exec("Update FENROZA_Activity Set DateOut = Null Where ToolID = @p0", Kept)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Start(Driver)
            ' Check-out reads the badge and then One's tag, which marks that row green.
            Driver.Answer(ProgramDriver.Badge(Badge), ProgramDriver.ToolTag(One))
            Click(Main.btnCheckOutTools)
            Dim Items = Main.lvCheckInOut.Items.Cast(Of ListViewItem)().OrderBy(Function(i) i.Text).ToList()
            Assert.Equal({One, Five, Kept}, Items.Select(Function(i) i.Text))
            ' Only the row read by tag is marked; the others stay white.
            Assert.Equal({Color.LightGreen, Color.White, Color.White}, Items.Select(Function(i) i.BackColor))

            ' Items is sorted by text, so index 2 is Kept; the Yes answer confirms removing it
            ' from the list.
            Items(2).Selected = True
            Driver.Answer(ProgramDriver.Click("Yes"))
            Main.DeleteItemFromCheckInOut.PerformClick()
            ProgramDriver.Pump()
            Assert.Equal(2, Main.lvCheckInOut.Items.Count)

            ' Index 1 is Five; typing 2 checks out two of its five, leaving 3, and marks the row
            ' green.
            Items(1).Selected = True
            ProgramDriver.Pump()
            Driver.Answer(ProgramDriver.Typed("2"))
            Click(Main.btnManualCheckOut)
            Assert.Equal({"3", Color.LightGreen.Name}, {Items(1).SubItems(2).Text, Items(1).BackColor.Name})

            Click(Main.btnSaveAll)
            Dim Saved = Rows("Select ToolID, ActionCode, Disposition, Quantity, DateOut From FENROZA_Activity Where Zone = @p0 Order By ToolID", Zone)
            Assert.Equal({One, "O", 0, 0}, Saved(0).ItemArray.Take(4))
            Assert.Equal({Five, "O", 1, 3}, Saved(1).ItemArray.Take(4))
            Assert.Equal({Kept, "I", 1, 1}, Saved(2).ItemArray.Take(4))
            Assert.InRange(CDate(Saved(0)("DateOut")), Now.AddMinutes(-2), Now.AddMinutes(1))
            ' Only tools with something still checked in stay on the work group view, so One drops
            ' off.
            Assert.Equal({Five, Kept}, Main.lvTemplate.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t))
        End Using
    End Sub

    <Fact>
    Public Sub TagInitializationAssociatesANewToolAndDecommissionRemovesTheAssociation()
        Dim Tag As String = "T" & Id
        ' The tool tag answers the Read Tool dialog that Tag Initialization opens after the login
        ' badge.
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), ProgramDriver.ToolTag(Tag))
            Dim Main As frmMain = Start(Driver)
            Main.TagInitializationToolStripMenuItem.PerformClick()
            ProgramDriver.Pump()
            ' The read tag shows as the item's tag id, and the panel's heading reads Tag
            ' Initialization.
            Assert.Equal({Tag, "Tag Initialization"}, {Main.lblTagID.Text, Main.lblWorkGroupCheckInOut.Text})
            Main.txtToolID.Text = "I" & Id
            Main.txtDescription.Text = "Grinder"
            Main.txtQuantityCheckedIn.Text = "1"
            ' Cancel closes the Read Tool dialog that saving the item opens.
            Driver.Answer(ProgramDriver.Click("Cancel"))
            Click(Main.btnSaveItem)
            Click(Main.btnSaveAll)
            ' Save All hides the check-in panel.
            Assert.False(Main.pnlCheckInOut.Visible)
            Assert.Equal("Grinder", Rows("Select Description From Tools Where ToolId = @p0", "I" & Id)(0)(0))
            Assert.Equal("I" & Id, Rows("Select AssetId From TagAssoc Where TagId = @p0", Tag)(0)(0))
            Assert.Equal("A", Rows("Select ActionCode From TagAssocHistory Where TagId = @p0 And AssetId = @p1", Tag, "I" & Id)(0)(0))

            ' Decommission reads the tag, asks for confirmation in Delete Tag, and ends with a
            ' message titled R1732QualaTro; the three answers are used in that order.
            Driver.Answer(ProgramDriver.ToolTag(Tag), ProgramDriver.Click("Yes"), ProgramDriver.Click("OK"))
            Main.DecommissionToolStripMenuItem.PerformClick()
            ProgramDriver.Pump()
            ' The tag's association is deleted, and a D row is added to its history.
            Assert.Equal(0, Rows("Select * From TagAssoc Where TagId = @p0", Tag).Count)
            Assert.Equal(1, Rows("Select * From TagAssocHistory Where TagId = @p0 And AssetId = @p1 And ActionCode = 'D'", Tag, "I" & Id).Count)
            Assert.Equal({"Read Badge", "Read Tool", "Read Tool", "Read Tool", "Delete Tag", "R1732QualaTro"}, Driver.Dialogs)
            ' CurrentState is the program's shared state, which must be back to IDLE after the
            ' job.
            Assert.Equal(AppState.IDLE, CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickingAListedToolOpensItsEditorWhoseChangesAreSaved()
        Dim Tool As String = AddTool("E", 2)
        ' The editor opens showing the row's tag id, description and quantity before the handler
        ' changes them and saves.
        Dim Edit As Action(Of Form) = Sub(f)
                                          Dim Editor As frmEditToolRecord = f
                                          Assert.Equal({Tool, "Tool E", "2"}, {Editor.lblTagID.Text, Editor.txtDescription.Text, Editor.txtQuantityCheckedIn.Text})
                                          Editor.txtDescription.Text = "Drill"
                                          Editor.txtQuantityCheckedIn.Text = "4"
                                          Editor.txtRemarks.Text = "Worn"
                                          Editor.chkInspected.Checked = True
                                          Editor.rbDispo2.Checked = True
                                          Editor.btnSaveItem.PerformClick()
                                      End Sub
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), Edit)
            Dim Main As frmMain = Start(Driver)
            Main.lvTemplate.Items(0).Selected = True
            ' The list view's OnDoubleClick is invoked for the selected item, which opens the
            ' editor that Edit handles.
            Raise(Main.lvTemplate, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal({"Read Badge", "Edit Tool Record"}, Driver.Dialogs)
            ' The saved activity row has quantity 4, the remark Worn, Inspected set, no lanyard,
            ' and disposition 3 after rbDispo2 was chosen.
            Assert.Equal({4, "Worn", True, False, 3}, Rows("Select Quantity, Remarks, Inspected, Lanyard, Disposition From FENROZA_Activity Where ToolID = @p0", Tool)(0).ItemArray)
            ' The new description is saved, while the calibration dates and SAMM id keep their
            ' seeded values.
            Assert.Equal({"Drill", CObj(New Date(2024, 1, 2)), CObj(New Date(2030, 5, 6)), "S-1"},
                         Rows("Select Description, LastCalDate, CalDueDate, SAMM_ID From Tools Where ToolId = @p0", Tool)(0).ItemArray)
            ' After the edit, the tool is no longer listed.
            Assert.Equal(0, Main.lvTemplate.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AToolWithANullDateIsLookedUpWithTheColumnsAfterIt()
        Dim Tool As String = AddTool("L")
        ' LastCalDate is set to NULL, and both UTCNumber and SAMM_ID, which follow it, must still
        ' be read by the lookup.
        ProgramDriver.Exec("Update Tools Set LastCalDate = NULL, UTCNumber = 'U-1' Where ToolId = @p0", Tool)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Start(Driver)
            Dim Found As ToolRecord = DBMgr.LookUpToolByTagID(Tool)
            Assert.Equal({"U-1", "S-1"}, {Found.UTCNumber, Found.SAMMId})
        End Using
    End Sub

    <Fact>
    Public Sub TheListEditorsAddAndDeleteToolDescriptionsRemarksZonesAndWorkGroups()
        ' Each Old entry is to be removed by its editor.
        ProgramDriver.Exec("Insert Into ToolDescriptionList (ToolDescription) Values (@p0)", "Old " & Id)
        ProgramDriver.Exec("Insert Into Remarks (RemarkText) Values (@p0)", "Old " & Id)
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", "Old " & Id)
        ' Each editor handler removes the Old entry, adds a New one and closes; the four handlers
        ' are queued in the same order as the menu items below.
        Dim Tools As Action(Of Form) = Sub(f)
                                           Dim Editor As frmEditToolList = f
                                           Editor.lstEditedTools.SelectedItem = "Old " & Id
                                           Editor.btnRemoveSelected.PerformClick()
                                           Editor.txtEditBox.Text = "New " & Id
                                           Editor.btnAddThis.PerformClick()
                                           Editor.btnExitAndSave.PerformClick()
                                       End Sub
        Dim Remarks As Action(Of Form) = Sub(f)
                                             Dim Editor As frmEditRemarks = f
                                             Editor.lstRemarks.SelectedItem = "Old " & Id
                                             Editor.btnRemoveRemark.PerformClick()
                                             Editor.txtNewRemark.Text = "New " & Id
                                             Editor.btnAddRemark.PerformClick()
                                             Editor.btnDone.PerformClick()
                                         End Sub
        Dim Zones As Action(Of Form) = Sub(f)
                                           Dim Editor As frmEditZone = f
                                           Editor.lstZones.SelectedItem = "Old " & Id
                                           ' The remove link has no PerformClick, so OnLinkClicked
                                           ' is invoked with the label's first link.
                                           Raise(Editor.llRemoveZone, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Editor.llRemoveZone.Links(0)))
                                           Editor.txtNewZone.Text = "New " & Id
                                           Editor.btnSaveZone.PerformClick()
                                           Editor.btnDone.PerformClick()
                                       End Sub
        Dim Groups As Action(Of Form) = Sub(f)
                                            Dim Editor As frmEditWorkGroups = f
                                            ' Remove with nothing selected does nothing.
                                            Editor.btnRemoveWorkGroup.PerformClick()
                                            Editor.lstWorkGroups.SelectedItem = WorkGroup
                                            ' Removing the selected group opens a Remove Group
                                            ' confirmation, which the last queued Yes answers.
                                            Editor.btnRemoveWorkGroup.PerformClick()
                                            Editor.txtNewWorkGroup.Text = "New " & Id
                                            Editor.btnAddWorkGroup.PerformClick()
                                            Editor.btnDone.PerformClick()
                                        End Sub
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), Tools, Remarks, Zones, Groups, ProgramDriver.Click("Yes"))
            Dim Main As frmMain = Start(Driver)
            ' The menu items open the editors in the order the handlers were queued.
            For Each Item As ToolStripItem In {Main.EditToolListToolStripMenuItem, Main.EditRemarksToolStripMenuItem, Main.EditZonesMenuItem, Main.EditWorkGroupsToolStripMenuItem}
                Item.PerformClick()
                ProgramDriver.Pump()
            Next
            Assert.Equal({"Read Badge", "frmEditToolList", "Edit Remarks", "Edit Zones", "Edit WorkGroups", "Remove Group"}, Driver.Dialogs)
            For Each Table As String() In {({"ToolDescriptionList", "ToolDescription"}), ({"Remarks", "RemarkText"}), ({"Zones", "Zone"}), ({"WorkGroups", "WorkGroup"})}
                ' For each table, only the New entry remains of the two names.
                Assert.Equal({"New " & Id}, Rows("Select " & Table(1) & " From " & Table(0) & " Where " & Table(1) & " In (@p0, @p1)", "Old " & Id, "New " & Id).Cast(Of DataRow)().Select(Function(r) r(0)))
            Next
            Assert.Equal(0, Rows("Select * From WorkGroups Where WorkGroup = @p0", WorkGroup).Count)
            ' The removed group's tab is gone, and the added group now has one.
            Assert.Equal({"New " & Id, "All Work Groups"}, Main.tcMain.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
            ' The program's in-memory remark list includes the added remark.
            Assert.Contains("New " & Id, AllRemarks)
            ' Saving the list as it stands tells its success.
            Assert.True(DBMgr.SaveToolDescriptions(Rows("Select ToolDescription From ToolDescriptionList").Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()))
        End Using
    End Sub

End Class
