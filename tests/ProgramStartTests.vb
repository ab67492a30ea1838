Imports R1732___QualaTro

''' <summary>Starting the program and logging in with a badge (frmMain, frmReadBadge, frmSetup).</summary>
Public Class ProgramStartTests

    ''' <summary>
    ''' The zone key is built as in ProgramReaderTests, with "Z" in front, so each test starts with
    ''' its own zone, groups and employee.
    ''' </summary>
    Private ReadOnly Zone As String = "Z" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ' A single statement inserts both groups, and @p1 supplies the zone to each. Welders comes
        ' before Fitters, which is the tab order the login test expects.
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values (@p0, @p1), (@p2, @p1)", "Welders", Zone, "Fitters")
        ' The employee id equals Zone, so Badge(Zone) is a known badge.
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Zone)
        ProgramDriver.Settings.LastZone = Zone
    End Sub

    ''' <summary>
    ''' Logins counts this employee's UserActivity rows with the given action code. The tests below
    ''' expect "I" after login and "O" after the main form closes.
    ''' </summary>
    Private Function Logins(ByVal ActionCode As String) As Integer
        Return ProgramDriver.Rows("Select * From UserActivity Where UserID = @p0 And ActionCode = @p1", Zone, ActionCode).Rows.Count
    End Function

    <Fact>
    Public Sub KnownBadgeLogsInShowsTheZonesWorkGroupsAndClosingLogsOut()
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Zone))
            Dim Main As frmMain = Driver.Start()
            ' Dialogs holds the titles of the prompts shown, in order. A single entry proves that
            ' a known badge is asked for nothing more.
            Assert.Equal({"Read Badge"}, Driver.Dialogs)
            Assert.Equal("Connected", Main.tsslDBStatus.Text)
            Assert.Equal(Zone, Main.lblZoneValue.Text)
            ' The zone's groups come first, in insert order, and "All Work Groups" is last.
            Assert.Equal({"Welders", "Fitters", "All Work Groups"}, Main.tcMain.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
            Assert.True(Main.btnCheckInTools.Enabled)
            Assert.Equal(1, Logins("I"))
            Main.Close()
            ' The count is checked right after Close, so the logout row must be written during
            ' Close itself.
            Assert.Equal(1, Logins("O"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBadgeOpensReadOnly()
        Using Driver As New ProgramDriver(ProgramDriver.Badge(""))
            Dim Main As frmMain = Driver.Start()
            Assert.True(IsReadOnly)
            Assert.False(Main.btnCheckInTools.Enabled Or Main.btnCheckOutTools.Enabled)
            ' An empty badge writes no login row, unlike the known badge above.
            Assert.Equal(0, Logins("I"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownBadgeCreatesTheEmployeeAfterAskingTheName()
        ' The badge keeps Zone's unique digits with a different first letter: Zone "Z1a2b3c4d"
        ' gives "N1a2b3c4d". No employee has that id yet.
        Dim Badge As String = "N" & Zone.Substring(1)
        ' The answers, in order, go to the badge prompt, the first-name prompt and the last-name
        ' prompt.
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Badge), ProgramDriver.Typed("Bob"), ProgramDriver.Typed("Jones"))
            Driver.Start()
            Assert.Equal({"Read Badge", "First Name", "Last Name"}, Driver.Dialogs)
            ' Rows(0) throws if no employee row was created, which also fails the test.
            Dim Employee = ProgramDriver.Rows("Select FirstName, LastName From Employees Where EmployeeId = @p0", Badge).Rows(0)
            Assert.Equal({"Bob", "Jones"}, {Employee(0), Employee(1)})
            ' Both TagId and AssetId are the badge, so the new badge tag points at the employee,
            ' who has asset type "E".
            Assert.Equal("E", ProgramDriver.Rows("Select AssetType From TagAssoc Where TagId = @p0 And AssetId = @p0", Badge).Rows(0)(0))
            Assert.Equal(1, ProgramDriver.Rows("Select * From UserActivity Where UserID = @p0 And ActionCode = 'I'", Badge).Rows.Count)
        End Using
    End Sub

    ''' <summary>The corrected connection (spelt otherwise than app.config's) and reader address are
    ''' also the ones that the next start reads (Reload: the settings read again from their files).</summary>
    <Fact>
    Public Sub UnreachableDatabaseOffersSetupWhereACorrectedConnectionLetsTheLoginGoOn()
        ' Application Name is a valid connection-string keyword. Appending it changes the saved
        ' text without changing the server, so after Reload the value can only have come from the
        ' setup form.
        Dim Corrected As String = ProgramDriver.ConnectionString & ";Application Name=" & Zone
        Dim SetUp As Action(Of Form) = Sub(f)
                                           ' The cast fails at run time if this answer is given to
                                           ' any form other than frmSetup.
                                           Dim Editor As frmSetup = f
                                           Editor.txtSQLConnectionString.Text = Corrected
                                           Editor.txtL400IPAddress.Text = "127.4.0.254"
                                           Editor.btnSave.PerformClick()
                                       End Sub
        ' The answers line up with the prompts that follow: Yes at the database error, the edits
        ' on Setup, then the badge.
        Using Driver As New ProgramDriver(ProgramDriver.Click("Yes"), SetUp, ProgramDriver.Badge(Zone))
            ' Port 1 on loopback has no server, and Connect Timeout=2 makes the first connection
            ' fail within about two seconds. The setting is made after the driver exists but
            ' before Start.
            ProgramDriver.Settings.SQLConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=ToolSaver;User ID=RFID_SVC;Password=x;Connect Timeout=2"
            Dim Main As frmMain = Driver.Start()
            Assert.Equal({"Database Error", "Setup", "Read Badge"}, Driver.Dialogs)
            Assert.Equal("Connected", Main.tsslDBStatus.Text)
            Assert.Equal(1, Logins("I"))
            ProgramDriver.Settings.Reload()
            Assert.Equal({Corrected, "127.4.0.254"}, {ProgramDriver.Settings.SQLConnectionString, ProgramDriver.Settings.L400IPAddress})
        End Using
    End Sub

End Class

''' <summary>Exit in the menu ends the program's own process at once: a user's run, in a display of its own.</summary>
Public Class ProgramExitTests

    Private Shared Function Run(ByVal Program As String, ByVal Arguments As String, ByVal Display As String) As Process
        ' UseShellExecute must be False for the environment variables and the output redirection
        ' to apply. DISPLAY points every process started here at the test's Xvfb server.
        Dim Start As New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Start.EnvironmentVariables("DISPLAY") = Display
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Start)
    End Function

    ''' <summary>xdotool's output; a search that finds nothing in 60 s is ended with none.</summary>
    Private Shared Function Xdo(ByVal Display As String, ByVal Arguments As String) As String
        Using Tool As Process = Run("xdotool", Arguments, Display)
            ' Reading stdout asynchronously before waiting keeps xdotool from blocking on a full
            ' pipe. After Kill, Result still completes with whatever was written.
            Dim Output As Threading.Tasks.Task(Of String) = Tool.StandardOutput.ReadToEndAsync()
            If Not Tool.WaitForExit(60000) Then Tool.Kill()
            Return Output.Result.Trim()
        End Using
    End Function

    ''' <summary>A window's width and height.</summary>
    Private Shared Function Geometry(ByVal Display As String, ByVal Window As String) As Integer()
        ' getwindowgeometry's last line ends with the size, for example "  Geometry: 1280x1024".
        ' Taking the last token and splitting it at "x" gives {1280, 1024}.
        Return Xdo(Display, "getwindowgeometry " & Window).Split(CChar(vbLf)).Last().Split(" "c).Last().Split("x"c).Select(Function(n) CInt(n)).ToArray()
    End Function

    <Fact>
    Public Sub ExitInTheMenuEndsTheProgram()
        ' A screen tall enough for the menu to open below its button.
        Dim Display As String = ":" & New Random().Next(150, 400)
        ' A random display from :150 to :399 keeps parallel runs apart. -nolisten tcp limits
        ' clients to local connections.
        Using Screen As Process = Run("Xvfb", Display & " -screen 0 1280x1600x24 -nolisten tcp", Display)
            Try
                ' The one-second pause lets Xvfb start accepting clients before anything connects
                ' to it.
                Threading.Thread.Sleep(1000)
                ' The path climbs four levels from the test's output directory to the program's
                ' Debug build.
                Dim Exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "003_R1732QualaTro", "src", "bin", "Debug", "net48", "R1732QualaTro.exe")
                Using Program As Process = Run("mono", """" & Exe & """", Display)
                    Try
                        ' --onlyvisible: a window is found once it is mapped and can take the focus.
                        Dim Prompt As String = Xdo(Display, "search --onlyvisible --sync --name ""Read Badge""").Split(CChar(vbLf))(0)
                        ' Return with nothing typed closes the badge prompt with an empty badge,
                        ' which logs the run in without a user.
                        Xdo(Display, "windowfocus --sync " & Prompt & " key Return")
                        Dim Main As String = Xdo(Display, "search --onlyvisible --sync --name ""FENROZA Zone Monitor""").Split(CChar(vbLf))(0)
                        ' The three-second pause lets the main window finish its layout before its
                        ' size is read.
                        Threading.Thread.Sleep(3000)
                        Dim Size() As Integer = Geometry(Display, Main)
                        ' The Menu button at the status strip's right end opens a window of its own; Exit is
                        ' the last of its items (again if a busy machine let the click land too early).
                        Dim Ended As Boolean = False
                        For Attempt As Integer = 1 To 3
                            ' An empty name pattern matches every visible window. The list taken
                            ' before the click and the list taken after differ by the window the
                            ' click opened.
                            Dim Before() As String = Xdo(Display, "search --onlyvisible --name """"").Split(CChar(vbLf))
                            ' The click lands 45 px from the right and 25 px from the bottom, for
                            ' example at (979, 743) in a 1024x768 window.
                            Xdo(Display, String.Format("mousemove --window {0} {1} {2} sleep 1 click 1 sleep 2", Main, Size(0) - 45, Size(1) - 25))
                            Dim Opened As String = Xdo(Display, "search --onlyvisible --name """"").Split(CChar(vbLf)).Except(Before).FirstOrDefault()
                            If Opened IsNot Nothing Then
                                Dim MenuSize() As Integer = Geometry(Display, Opened)
                                ' The click lands mid-width, 12 px above the menu's bottom edge,
                                ' for example at (100, 138) in a 200x150 menu.
                                Xdo(Display, String.Format("mousemove --window {0} {1} {2} sleep 1 click 1", Opened, MenuSize(0) \ 2, MenuSize(1) - 12))
                            End If
                            ' If the program has not ended within 5 s, Escape closes any open menu
                            ' before the next of the three attempts.
                            Ended = Program.WaitForExit(5000)
                            If Ended Then Exit For
                            Xdo(Display, "key Escape")
                        Next
                        Assert.True(Ended)
                        Assert.Equal(0, Program.ExitCode)
                    Finally
                        ' Killing a program that is still running keeps a failed test from leaving
                        ' it holding the display.
                        If Not Program.HasExited Then Program.Kill()
                    End Try
                End Using
            Finally
                Screen.Kill()
            End Try
        End Using
    End Sub

End Class
