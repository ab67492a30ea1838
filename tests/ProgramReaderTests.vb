Imports L400Reader
Imports StxE2Reader
Imports R1732___QualaTro

''' <summary>Check-in with the reader that the settings name (SystemManager), or with none reachable.</summary>
Public Class ProgramReaderTests
    Implements IDisposable

    ''' <summary>
    ''' "R" plus the first eight hex digits of a new GUID gives a nine-character key, such as
    ''' "R1a2b3c4d". It is the zone, the employee id and the tool id at once, so each test's rows
    ''' stay apart from those of other runs.
    ''' </summary>
    Private ReadOnly Zone As String = "R" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ' A UID whose decimal text fits TagAssoc's TagId.
    Private ReadOnly UID As ULong = CULng(New Random().Next()) << 16
    ''' <summary>
    ''' The four settings a test may change are read before any test touches them. Dispose writes
    ''' them back by index 0 to 3. xUnit builds a new instance for each test, so each test restores
    ''' what it found.
    ''' </summary>
    Private ReadOnly Saved As Object() = {ProgramDriver.Settings.ReaderType, ProgramDriver.Settings.L400IPAddress, ProgramDriver.Settings.S002ComPort, ProgramDriver.Settings.MessageTimeOutSeconds}

    ''' <summary>
    ''' Every inserted row is keyed by Zone. The TagAssoc row maps the UID's decimal text to asset
    ''' type 'T' and tool id Zone. LastZone points the program at this zone.
    ''' </summary>
    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Zone)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values ('Welders', @p0)", Zone)
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Zone)
        ProgramDriver.Exec("Insert Into Tools (ToolId, Description) Values (@p0, @p1)", Zone, "Wrench " & Zone)
        ' Next() is at most 2^31-1, so after the 16-bit shift the decimal text has at most 15
        ' digits. For example, Next() = 1 gives UID 65536, stored as TagId "65536" and given to a
        ' reader as the hex "10000".
        ProgramDriver.Exec("Insert Into TagAssoc (TagId, AssetType, AssetId) Values (@p0, 'T', @p1)", CStr(UID), Zone)
        ProgramDriver.Settings.LastZone = Zone
        ' The repeat window: a tag read again within it is not handled again.
        ProgramDriver.Settings.MessageTimeOutSeconds = 60
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ProgramDriver.Settings.ReaderType = Saved(0) : ProgramDriver.Settings.L400IPAddress = Saved(1)
        ProgramDriver.Settings.S002ComPort = Saved(2) : ProgramDriver.Settings.MessageTimeOutSeconds = Saved(3)
    End Sub

    ''' <summary>Logs in, starts a check-in in the zone's work group and closes the tool prompt with ToolTag.</summary>
    Private Function StartCheckIn(ByVal Driver As ProgramDriver, ByVal ToolTag As String) As frmMain
        ' The two badge answers use the seeded employee's id. In TagReadDuringCheckInIsHandledOnce
        ' ToolTag is "", so the tool must come from the reader; WithNoReaderATypedTagIsCheckedIn
        ' passes the decimal TagId itself.
        Driver.Answer(ProgramDriver.Badge(Zone), ProgramDriver.Badge(Zone), ProgramDriver.ToolTag(ToolTag))
        Dim Main As frmMain = Driver.Start()
        ' Tab 0 is the zone's only work group here, Welders.
        Main.tcMain.SelectedIndex = 0
        Main.btnCheckInTools.PerformClick()
        ProgramDriver.Pump()
        Return Main
    End Function

    ''' <summary>The tag given to the reader fills the tool's details and adds its row, once though read twice.</summary>
    Private Sub TagReadDuringCheckInIsHandledOnce(ByVal Reader As Object)
        Using Driver As New ProgramDriver()
            Dim Main As frmMain = StartCheckIn(Driver, "")
            ' The reader gets hex text while TagAssoc holds decimal text, so the description check
            ' below passes only if the read tag is matched to that row.
            Reader.GiveTag(UID.ToString("X"))
            Dim Until As Date = Now.AddSeconds(15)
            ' The loop polls for up to 15 s, pumping messages 100 ms at a time, and ends as soon
            ' as a row appears. On timeout it falls through and the next assertion fails.
            Do While Main.lvCheckInOut.Items.Count = 0 AndAlso Now < Until
                ProgramDriver.Pump(100)
            Loop
            Assert.Equal("Wrench " & Zone, Main.txtDescription.Text)
            ' The status text is cleared so that the last assertion can catch any message raised
            ' by the second read.
            Main.tsslMessage.Text = ""
            Reader.GiveTag(UID.ToString("X"))
            ' The second read comes well inside the 60 s window, and 1.5 s of pumping gives it
            ' time to be handled if it were going to be.
            ProgramDriver.Pump(1500)
            Assert.Equal({Zone}, Main.lvCheckInOut.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
            Assert.Equal("", Main.tsslMessage.Text)
        End Using
    End Sub

    <Fact>
    Public Sub L400ReaderTagIsCheckedIn()
        ' This is a random loopback address 127.4.x.y with x and y from 1 to 254, because Next's
        ' upper bound is exclusive. Each test's L400Device therefore gets its own address on port
        ' 4000.
        Dim Address As String = "127.4." & New Random().Next(1, 255) & "." & New Random().Next(1, 255)
        ProgramDriver.Settings.ReaderType = "L400" : ProgramDriver.Settings.L400IPAddress = Address
        Using Reader As New L400Device(Address, 4000)
            TagReadDuringCheckInIsHandledOnce(Reader)
        End Using
    End Sub

    <Fact>
    Public Sub S002ReaderTagIsCheckedIn()
        ' socat bridges a pseudo-terminal to the device's TCP port, so the program opens PortName
        ' as a serial port.
        Using Reader As New StxE2Device(StxE2Device.Families.S002), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            ProgramDriver.Settings.ReaderType = "S002" : ProgramDriver.Settings.S002ComPort = Pty.PortName
            TagReadDuringCheckInIsHandledOnce(Reader)
        End Using
    End Sub

    <Fact>
    Public Sub WithNoReaderATypedTagIsCheckedIn()
        ProgramDriver.Settings.ReaderType = "L400" : ProgramDriver.Settings.L400IPAddress = "127.4.0.255"
        Using Driver As New ProgramDriver()
            Dim Main As frmMain = StartCheckIn(Driver, CStr(UID))
            Assert.Equal("Wrench " & Zone, Main.txtDescription.Text)
            Assert.Equal(1, Main.lvCheckInOut.Items.Count)
        End Using
    End Sub

End Class
