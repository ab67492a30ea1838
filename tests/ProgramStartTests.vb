Imports R1732___QualaTro

''' <summary>Starting the program and logging in with a badge (frmMain, frmReadBadge, frmSetup).</summary>
Public Class ProgramStartTests

    Private ReadOnly Zone As String = "Z" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values (@p0, @p1), (@p2, @p1)", "Welders", Zone, "Fitters")
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Zone)
        ProgramDriver.Settings.LastZone = Zone
    End Sub

    Private Function Logins(ByVal ActionCode As String) As Integer
        Return ProgramDriver.Rows("Select * From UserActivity Where UserID = @p0 And ActionCode = @p1", Zone, ActionCode).Rows.Count
    End Function

    <Fact>
    Public Sub KnownBadgeLogsInShowsTheZonesWorkGroupsAndClosingLogsOut()
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Zone))
            Dim Main As frmMain = Driver.Start()
            Assert.Equal({"Read Badge"}, Driver.Dialogs)
            Assert.Equal("Connected", Main.tsslDBStatus.Text)
            Assert.Equal(Zone, Main.lblZoneValue.Text)
            Assert.Equal({"Welders", "Fitters", "All Work Groups"}, Main.tcMain.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
            Assert.True(Main.btnCheckInTools.Enabled)
            Assert.Equal(1, Logins("I"))
            Main.Close()
            Assert.Equal(1, Logins("O"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBadgeOpensReadOnly()
        Using Driver As New ProgramDriver(ProgramDriver.Badge(""))
            Dim Main As frmMain = Driver.Start()
            Assert.True(IsReadOnly)
            Assert.False(Main.btnCheckInTools.Enabled Or Main.btnCheckOutTools.Enabled)
            Assert.Equal(0, Logins("I"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownBadgeCreatesTheEmployeeAfterAskingTheName()
        Dim Badge As String = "N" & Zone.Substring(1)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), ProgramDriver.Typed("Bob"), ProgramDriver.Typed("Jones"))
            Driver.Start()
            Assert.Equal({"Read Badge", "First Name", "Last Name"}, Driver.Dialogs)
            Dim Employee = ProgramDriver.Rows("Select FirstName, LastName From Employees Where EmployeeId = @p0", Badge).Rows(0)
            Assert.Equal({"Bob", "Jones"}, {Employee(0), Employee(1)})
            Assert.Equal("E", ProgramDriver.Rows("Select AssetType From TagAssoc Where TagId = @p0 And AssetId = @p0", Badge).Rows(0)(0))
            Assert.Equal(1, ProgramDriver.Rows("Select * From UserActivity Where UserID = @p0 And ActionCode = 'I'", Badge).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableDatabaseOffersSetupWhereACorrectedConnectionLetsTheLoginGoOn()
        Dim SetUp As Action(Of Form) = Sub(f)
                                           Dim Editor As frmSetup = f
                                           Editor.txtSQLConnectionString.Text = ProgramDriver.ConnectionString
                                           Editor.btnSave.PerformClick()
                                       End Sub
        Using Driver As New ProgramDriver(ProgramDriver.Click("Yes"), SetUp, ProgramDriver.Badge(Zone))
            ProgramDriver.Settings.SQLConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=ToolSaver;User ID=RFID_SVC;Password=x;Connect Timeout=2"
            Dim Main As frmMain = Driver.Start()
            Assert.Equal({"Database Error", "Setup", "Read Badge"}, Driver.Dialogs)
            Assert.Equal(ProgramDriver.ConnectionString, ProgramDriver.Settings.SQLConnectionString)
            Assert.Equal("Connected", Main.tsslDBStatus.Text)
            Assert.Equal(1, Logins("I"))
        End Using
    End Sub

End Class
