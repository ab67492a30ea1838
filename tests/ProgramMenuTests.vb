Imports System.IO
Imports R1732___QualaTro

''' <summary>frmMain's menu jobs as a user does them: sign in and out, the reports and their dates,
''' CSV export, import and backup, Clear History and About.</summary>
Public Class ProgramMenuTests

    ''' <summary>
    ''' Eight hex characters from a new GUID give each test its own rows in the shared database.
    ''' With a one-letter prefix, each badge is nine characters long, for example "E" and eight
    ''' characters. ProgramDriver.Badge submits a nine-character badge as it is typed, so these
    ''' answers never click OK.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Zone As String = "Z" & Id
    Private ReadOnly Badge As String = "E" & Id
    Private ReadOnly Tool As String = "T" & Id
    ' Where C:\FENROZAExport and the others land under Mono (README): a folder "C:" in the current directory.
    Private Const Export As String = "C:/FENROZAExport/", Import As String = "C:/FENROZAImport/", Backup As String = "C:/FENROZABackup/"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh zone, work group,
    ''' employee, tool and tag. The tag's id is "G" and Id, which points at the tool.
    ''' </summary>
    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values ('Welders', @p0)", Zone)
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Badge)
        ProgramDriver.Exec("Insert Into Tools (ToolId, Description) Values (@p0, @p1)", Tool, "Wrench " & Id)
        ProgramDriver.Exec("Insert Into TagAssoc (TagId, AssetType, AssetId) Values (@p0, 'T', @p1)", "G" & Id, Tool)
        ProgramDriver.Settings.LastZone = Zone
    End Sub

    ''' <summary>A FENROZA_Activity row of this test's tool in its zone, timed now.</summary>
    Private Sub Activity(ByVal Code As String, ByVal Disposition As Integer, ByVal Remark As String, ByVal DateOut As Date)
        ' @p2 (Now) fills both TimeStamp and DateIN. The remark gets " " and Id appended, so the
        ' reports test can find its own rows in pages that also hold other tests' rows. TagID
        ' matches the TagAssoc row made in the constructor.
        ProgramDriver.Exec("Insert Into FENROZA_Activity (ActionCode, CartID, Zone, FirstName, LastName, WorkGroup, TimeStamp, ToolID, TagID, Remarks, Disposition, Inspected, Lanyard, Quantity, DateIN, DateOut) " &
                           "Values (@p0, 'Cart', @p1, 'Ann', 'Smith', 'Welders', @p2, @p3, @p4, @p5, @p6, 1, 0, 2, @p2, @p7)", Code, Zone, Now, Tool, "G" & Id, Remark & " " & Id, Disposition, DateOut)
    End Sub

    ''' <summary>A click, then the time a user takes before the next one.</summary>
    Private Shared Sub Click(ByVal Item As ToolStripItem)
        ' The default 300 ms pump gives the driver's 50 ms timer several ticks. Any dialog the
        ' click opens is answered within that time, before the next click.
        Item.PerformClick()
        ProgramDriver.Pump()
    End Sub

    Private Shared Function Count(ByVal TableAndWhere As String, ParamArray Values() As Object) As Integer
        ' Only the values are parameters; the table name and Where clause are joined into the SQL
        ' text. The first cell of the single row is the count.
        Return CInt(ProgramDriver.Rows("Select Count(*) From " & TableAndWhere, Values).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SignInAndSignOutRecordTheUserAndKeepTheListOfCurrentUsers()
        ' A second employee, "F" and Id, is also nine characters. The answers follow the dialogs
        ' in order: the login badge at Start, Other for sign-in, Other for sign-out, then an empty
        ' badge, which gets OK clicked because its length is not nine.
        Dim Other As String = "F" & Id
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Jones', 'Bob')", Other)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), ProgramDriver.Badge(Other), ProgramDriver.Badge(Other), ProgramDriver.Badge(""))
            Dim Main As frmMain = Driver.Start()
            Click(Main.SignInToolStripMenuItem1)
            ' CurrentUsers keeps sign-in order: the login badge first, then Other.
            Assert.Equal({Badge, Other}, CurrentUsers.Select(Function(u) u.EmployeeId))
            Click(Main.SignOutToolStripMenuItem1)
            Assert.Equal({Badge}, CurrentUsers.Select(Function(u) u.EmployeeId))
            ' An empty badge signs no one in (not the last badge read again).
            Click(Main.SignInToolStripMenuItem1)
            Assert.Equal({Badge}, CurrentUsers.Select(Function(u) u.EmployeeId))
            Main.Close()
            Assert.Equal({"Read Badge", "Read Badge", "Read Badge", "Read Badge"}, Driver.Dialogs)
            For Each User As String In {Badge, Other}
                ' Sorting by ActionCode puts "I" before "O", so the comparison does not depend on
                ' insert order.
                Assert.Equal({"I", "O"}, ProgramDriver.Rows("Select ActionCode From UserActivity Where UserID = @p0 Order By ActionCode", User).Rows.Cast(Of Data.DataRow)().Select(Function(r) r(0)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ReportsShowTheZonesRowsOfTheReportDatesThatSetReportDatesChanges()
        ' The three rows are all timed now, so the report range of 2000 to 2001 excludes them. The
        ' first four pages should hold none of them; after the Report Dates editor sets today to
        ' tomorrow, the second four pages should hold them.
        Dim Out As Date = Today.AddDays(1)
        Activity("I", 1, "kept", New Date(1900, 1, 1))
        Activity("I", 3, "fitted", Out)
        Activity("E", -1, "stray", New Date(1900, 1, 1))
        ProgramDriver.Settings.ReportDateFrom = New Date(2000, 1, 1)
        ProgramDriver.Settings.ReportDateTo = New Date(2001, 1, 1)
        Dim Pages As New List(Of String)
        Dim Page As Action(Of Form) = Sub(f)
                                          Pages.Add(CType(f, frmWebBrowser).wbReport.Tag)
                                          f.Close()
                                      End Sub
        Dim Dates As Action(Of Form) = Sub(f)
                                           Dim Editor As frmReportDates = f
                                           Editor.dtpFrom.Value = Today
                                           Editor.dtpTo.Value = Today.AddDays(1)
                                           Editor.btnOK.PerformClick()
                                       End Sub
        ' There are ten answers: the login badge, four report pages, the date editor, and four
        ' report pages again. Each Page answer keeps the browser's Tag and closes the window.
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), Page, Page, Page, Page, Dates, Page, Page, Page, Page)
            Dim Main As frmMain = Driver.Start()
            Dim Reports() As ToolStripMenuItem = {Main.ItemsCheckedInToolStripMenuItem, Main.ItemsLeftInZoneToolStripMenuItem, Main.HistoryToolStripMenuItem, Main.ExceptionLogToolStripMenuItem}
            ' There are nine clicks: the four reports, Report Dates, then the same four reports.
            For Each Report As ToolStripMenuItem In Reports.Concat({Main.ReportDatesMenuItem}).Concat(Reports)
                Click(Report)
            Next
            Assert.Equal({"Read Badge", "Items in Zone", "Consumed Items", "History Report", "Exception Log", "Report Dates", "Items in Zone", "Consumed Items", "History Report", "Exception Log"}, Driver.Dialogs)
            Assert.Equal({Today, Today.AddDays(1)}, {ProgramDriver.Settings.ReportDateFrom, ProgramDriver.Settings.ReportDateTo})
            ' Each page's rows of this test, by remark: none out of the dates, then the right ones.
            Assert.Equal({"", "", "", "", "kept", "fitted", "kept fitted stray", "stray"}, Pages.Select(Function(p) String.Join(" ", {"kept", "fitted", "stray"}.Where(Function(w) p.Contains(w & " " & Id)))))
            ' Every page, including the empty first four, carries the zone's heading.
            Assert.All(Pages, Sub(p) Assert.Contains("<p><b>" & Zone & "</b></p>", p))
            ' Installed Items: each of its seven columns filled; History: how long the item stayed.
            Assert.Contains("<td> Ann Smith</td><td> " & Out & "</td><td> fitted " & Id & "</td></tr>", Pages(5))
            ' The History page is the seventh page (index 6), taken after the date change.
            Assert.Contains("<td> Not available</td>", Pages(6))
            ' The days part is optional. Both "2 Days and 3 Hours and 5 Minutes" and "3 Hours and
            ' 5 Minutes" match.
            Assert.Matches("<td> (\d+ Days and )?\d+ Hours and \d+ Minutes</td>", Pages(6))
        End Using
    End Sub

    ''' <summary>The user's copy of an export file for import, with this test's row swapped for a new one.</summary>
    Private Shared Function Swap(ByVal Name As String, ByVal Old As String, ByVal [New] As String) As Integer
        ' The export folder's file is read, and exactly one line must start with Old, so a prefix
        ' that matched twice or never fails here. The new row is appended, and the result is
        ' written under the same name in the import folder.
        Dim Lines As List(Of String) = File.ReadAllLines(Export & Name).ToList()
        Assert.Equal(1, Lines.RemoveAll(Function(l) l.StartsWith(Old)))
        Lines.Add([New])
        File.WriteAllLines(Import & Name, Lines)
        ' The line count is returned so the test can compare it with the table's row count after
        ' import. With one line removed and one added, a five-line file stays five lines.
        Return Lines.Count
    End Function

    <Fact>
    Public Sub ExportWritesFiveTablesToCsvFilesAndImportReplacesEachTableFromItsFile()
        ProgramDriver.Exec("Insert Into ToolDescriptionList (ToolDescription) Values (@p0)", "Wrench " & Id)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Driver.Start()
            For Each Item As ToolStripMenuItem In {Main.EmployeesToolStripMenuItem1, Main.WorkGroupsToolStripMenuItem, Main.ZonesToolStripMenuItem, Main.ToolsToolStripMenuItem1, Main.TagAssociationsToolStripMenuItem1}
                Click(Item)
            Next
            ' The five export clicks leave six files, ToolDescriptionList.csv among them. The
            ' Tools prefix ends in a comma so it matches only that tool's line, while the new
            ' Tools line has just two fields.
            Dim Counts() As Integer = {
                Swap("Employees.csv", """" & Badge & """,""Smith"",""Ann""", """N" & Id & """,""Jones"",""Bob"""),
                Swap("WorkGroup.csv", """Welders"",""" & Zone & """", """Fitters"",""" & Zone & """"),
                Swap("Zones.csv", """" & Zone & """", """Y" & Id & """"),
                Swap("ToolDescriptionList.csv", """Wrench " & Id & """", """Drill " & Id & """"),
                Swap("Tools.csv", """" & Tool & """,""Wrench " & Id & """,", """U" & Id & """,""Drill " & Id & """"),
                Swap("TagAssoc.csv", """G" & Id & """,""T"",""" & Tool & """", """H" & Id & """,""T"",""U" & Id & """")}
            ' These are the five import items, in the same order as the export loop.
            For Each Item As ToolStripMenuItem In {Main.EmployeesToolStripMenuItem, Main.WorkGroupsToolStripMenuItem1, Main.ZonToolStripMenuItem, Main.ToolsToolStripMenuItem, Main.TagAssociationsToolStripMenuItem}
                Click(Item)
            Next
            ' Only the login dialog was opened, so export and import raised no message box.
            Assert.Equal({"Read Badge"}, Driver.Dialogs)
            ' Each table's row count must equal its file's line count, in the same order as the
            ' six Swap calls. This means the whole table was replaced by the file, which has no
            ' header line.
            Assert.Equal(Counts, {"Employees", "WorkGroups", "Zones", "ToolDescriptionList", "Tools", "TagAssoc"}.Select(Function(t) Count(t)))
            Assert.Equal({0, 1}, {Count("Employees Where EmployeeId = @p0", Badge), Count("Employees Where EmployeeId = @p0 And LastName = 'Jones' And FirstName = 'Bob'", "N" & Id)})
            Assert.Equal({0, 1}, {Count("WorkGroups Where Zone = @p0 And WorkGroup = 'Welders'", Zone), Count("WorkGroups Where Zone = @p0 And WorkGroup = 'Fitters'", Zone)})
            Assert.Equal({0, 1}, {Count("Zones Where Zone = @p0", Zone), Count("Zones Where Zone = @p0", "Y" & Id)})
            Assert.Equal({0, 1}, {Count("ToolDescriptionList Where ToolDescription = @p0", "Wrench " & Id), Count("ToolDescriptionList Where ToolDescription = @p0", "Drill " & Id)})
            Assert.Equal({0, 1}, {Count("Tools Where ToolId = @p0", Tool), Count("Tools Where ToolId = @p0 And Description = @p1", "U" & Id, "Drill " & Id)})
            Assert.Equal({0, 1}, {Count("TagAssoc Where TagId = @p0", "G" & Id), Count("TagAssoc Where TagId = @p0 And AssetType = 'T' And AssetId = @p1", "H" & Id, "U" & Id)})
        End Using
    End Sub

    <Fact>
    Public Sub BackUpWritesACsvFileOfEveryTableWithItsRows()
        ' The quotes inside the remark check quote doubling in the backup, for example kept "1"
        ' written as ""1"".
        Activity("I", 1, "kept ""1""", New Date(1900, 1, 1))
        ProgramDriver.Exec("Insert Into PhotoInfo (ToolID, PhotoLocation, FileName) Values (@p0, 'photos/', @p1)", Tool, Id & ".jpg")
        ProgramDriver.Exec("Insert Into Remarks (RemarkText) Values (@p0)", "Remark """ & Id & """")
        ' 13:30 today is checked later in 24-hour form, for example 13:30:00 rather than 01:30:00.
        ProgramDriver.Exec("Insert Into TagAssocHistory (TagId, AssetType, AssetId, ActionCode, Timestamp) Values (@p0, 'T', @p1, 'A', @p2)", "G" & Id, Tool, Today.AddHours(13.5))
        ProgramDriver.Exec("Insert Into ToolDescriptionList (ToolDescription) Values (@p0)", "Wrench " & Id)
        ProgramDriver.Exec("Insert Into ToolStatus (ToolID, TimeStamp, CurrentStatus, EmployeeID, CurrentZone, CurrentWorkGroup, Quantity) Values (@p0, @p1, 'I', @p2, @p3, 'Welders', 1)", Tool, Now, Badge, Zone)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Driver.Start()
            Click(Main.BackUpDBToolStripMenuItem)
            ' The file name drops underscores, so FENROZA_Activity is written as
            ' FENROZAActivity.csv. Line count equals row count, so there is no header line.
            ' NextSeqNumber is not checked for Id because this test inserts no row there.
            For Each Table As String In {"Employees", "FENROZA_Activity", "NextSeqNumber", "PhotoInfo", "Remarks", "TagAssoc", "TagAssocHistory", "ToolDescriptionList", "Tools", "ToolStatus", "UserActivity", "WorkGroups", "Zones"}
                Dim Lines() As String = File.ReadAllLines(Backup & Table.Replace("_", "") & ".csv")
                Assert.True(Count(Table) = Lines.Length, Table)
                If Table <> "NextSeqNumber" Then Assert.True(Lines.Any(Function(l) l.Contains(Id)), Table)
            Next
            ' The whole field is quoted and its inner quotes are doubled: Remark "Id" becomes
            ' "Remark ""Id""".
            Assert.Contains("""Remark """"" & Id & """""""", File.ReadAllLines(Backup & "Remarks.csv"))
            Assert.Contains(",""kept """"1"""" " & Id & """,""", File.ReadAllText(Backup & "FENROZAActivity.csv"))
            Assert.Contains("""G" & Id & """,""T"",""" & Tool & """,""A"",""" & Today.AddHours(13.5).ToString("MM/dd/yyyy HH:mm:ss") & """", File.ReadAllLines(Backup & "TagAssocHistory.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub ClearHistoryDeletesEveryToolWithItsTagsPhotosAndActivity()
        Activity("I", 1, "kept", New Date(1900, 1, 1))
        ProgramDriver.Exec("Insert Into PhotoInfo (ToolID, PhotoLocation, FileName) Values (@p0, 'photos/', @p1)", Tool, Id & ".jpg")
        ProgramDriver.Exec("Insert Into TagAssocHistory (TagId, AssetType, AssetId, ActionCode, Timestamp) Values (@p0, 'T', @p1, 'A', @p2)", "G" & Id, Tool, Now)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Driver.Start()
            Click(Main.ClearHistoryToolStripMenuItem)
            Assert.Equal("Everything has been deleted", Main.tsslMessage.Text)
            ' The counts have no Where clause, so these five tables must be empty of every test's
            ' rows, not just this test's.
            Assert.Equal({0, 0, 0, 0, 0}, {"Tools", "TagAssoc", "TagAssocHistory", "PhotoInfo", "FENROZA_Activity"}.Select(Function(t) Count(t)))
            ' Employees and Zones must keep this test's rows.
            Assert.Equal({1, 1}, {Count("Employees Where EmployeeId = @p0", Badge), Count("Zones Where Zone = @p0", Zone)})
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheSplashAgain()
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge))
            Dim Main As frmMain = Driver.Start()
            Click(Main.AboutToolStripMenuItem)
            ' A second of pumping gives the About splash time to open on frmMain's worker thread.
            ProgramDriver.Pump(1000)
            Dim Shown As frmSplashTrans = ProgramDriver.OpenForms().OfType(Of frmSplashTrans)().Single()
            ' The label belongs to the splash's own thread, so it is read through Invoke.
            Assert.Equal("R1732QualaTro", Shown.Invoke(Function() Shown.lblname.Text))
            ' On the screen (mapped), not only open, while it fades.
            Using Xdo As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name frmSplashTrans") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                ' xdotool prints the ids of matching visible windows, so non-empty output means
                ' the splash is mapped. The driver's Dispose then clicks the splash away before
                ' the forms are disposed.
                Assert.NotEqual("", Xdo.StandardOutput.ReadToEnd().Trim())
            End Using
        End Using
    End Sub

End Class
