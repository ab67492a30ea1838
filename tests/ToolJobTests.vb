Imports System.Data
Imports R1732___QualaTro

''' <summary>frmMain's tool jobs as a user does them: zones and work groups, check-in, check-out,
''' tag initialisation and decommissioning, and the editors (issue 8).</summary>
Public Class ToolJobTests

    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Zone As String = "Z" & Id
    Private ReadOnly WorkGroup As String = "W" & Id
    Private ReadOnly Badge As String = "E" & Id

    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values (@p0, @p1)", WorkGroup, Zone)
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Badge)
        ProgramDriver.Settings.LastZone = Zone
    End Sub

    ''' <summary>Logs in and opens the work group's tab.</summary>
    Private Function Start(ByVal Driver As ProgramDriver) As frmMain
        Dim Main As frmMain = Driver.Start()
        Main.tcMain.SelectedIndex = 0
        ProgramDriver.Pump()
        Return Main
    End Function

    ''' <summary>A tool with its tag; with a quantity, also checked in to the work group.</summary>
    Private Function AddTool(ByVal Name As String, Optional ByVal Quantity As Integer = 0) As String
        Dim Tag As String = Name & Id
        ProgramDriver.Exec("Insert Into Tools (ToolId, Description, CalDueDate, SAMM_ID) Values (@p0, @p1, '2030-05-06', 'S-1')", Tag, "Tool " & Name)
        ProgramDriver.Exec("Insert Into TagAssoc (TagId, AssetType, AssetId) Values (@p0, 'T', @p0)", Tag)
        If Quantity > 0 Then ProgramDriver.Exec("Insert Into FENROZA_Activity (ActionCode, Zone, WorkGroup, ToolID, TagID, Disposition, Quantity, DateIN) " &
                                                "Values ('I', @p0, @p1, @p2, @p2, 1, @p3, @p4)", Zone, WorkGroup, Tag, Quantity, Now)
        Return Tag
    End Function

    ''' <summary>A click, then the time a user takes before the next one.</summary>
    Private Shared Sub Click(ByVal Target As Button)
        Target.PerformClick()
        ProgramDriver.Pump()
    End Sub

    Private Shared Function Rows(ByVal Sql As String, ParamArray Values() As Object) As DataRowCollection
        Return ProgramDriver.Rows(Sql, Values).Rows
    End Function

    <Fact>
    Public Sub CheckInFillsAKnownToolRecordsANewOneAndSavesTheirInRows()
        Dim Known As String = AddTool("K")
        ' A reader's tag as the program writes it: a 64-bit number in decimal, 20 digits.
        Dim NewTag As String = CStr(ULong.MaxValue - CULng(New Random().Next()))
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Start(Driver)
            Driver.Answer(ProgramDriver.Badge(Badge), ProgramDriver.ToolTag(Known))
            Click(Main.btnCheckInTools)
            Assert.Equal("Tool K", Main.txtDescription.Text)
            Assert.Equal(Known, Main.lvCheckInOut.Items(0).Text)

            Driver.Answer(ProgramDriver.ToolTag(NewTag))
            Click(Main.btnAddNewItem)
            Assert.Equal(NewTag, Main.lblTagID.Text)
            Main.txtToolID.Text = "N" & Id
            Main.txtDescription.Text = "Torque wrench"
            Main.txtQuantityCheckedIn.Text = "3"
            Main.txtRemarks.Text = "Boxed"
            Main.chkInspected.Checked = True
            Main.chkLanyard.Checked = True
            Driver.Answer(ProgramDriver.Click("Cancel"))
            Click(Main.btnSaveItem)
            Assert.Equal({"Read Badge", "Read Badge", "Read Tool", "Read Tool", "Read Tool"}, Driver.Dialogs)
            Dim Tool As DataRow = Rows("Select Description, LastCalDate From Tools Where ToolId = @p0", "N" & Id)(0)
            Assert.Equal({"Torque wrench", CObj(New Date(1801, 1, 1))}, Tool.ItemArray)
            Assert.Equal("N" & Id, Rows("Select AssetId From TagAssoc Where TagId = @p0 And AssetType = 'T'", NewTag)(0)(0))
            Dim History As DataRow = Rows("Select AssetId, ActionCode, Timestamp From TagAssocHistory Where TagId = @p0", NewTag)(0)
            Assert.Equal({"N" & Id, "A"}, {History(0), History(1)})
            Assert.InRange(CDate(History(2)), Now.AddMinutes(-2), Now.AddMinutes(1))

            Click(Main.btnSaveAll)
            Dim Saved = Rows("Select ToolID, TagID, Quantity, Remarks, Inspected, Lanyard, Disposition, WorkGroup, FirstName From FENROZA_Activity " &
                             "Where Zone = @p0 And ActionCode = 'I' Order By ToolID", Zone)
            Assert.Equal(2, Saved.Count)
            Assert.Equal({Known, Known, 1, "", False, False, 1, WorkGroup, "Ann"}, Saved(0).ItemArray)
            Assert.Equal({"N" & Id, NewTag, 3, "Boxed", True, True, 1, WorkGroup, "Ann"}, Saved(1).ItemArray)
            Assert.Equal(2, Main.lvTemplate.Items.Count)
        End Using
    End Sub

End Class
