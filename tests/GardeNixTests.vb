Imports System.Data
Imports System.IO
Imports System.Threading
Imports GardeNix
Imports Microsoft.Win32
Imports OpenNETCF.Desktop.Communication

Public Class ActiveSyncManagerTests

    ''' <summary>The handheld is the stand-in's folder: docked when it is made, taken away when it is deleted.</summary>
    <Fact>
    Public Sub ActiveSyncManagerMovesFilesToAndFromTheHandheld()
        ' A fresh folder under the temp path per run, holding both the handheld side and the
        ' desktop side.
        Dim Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        RAPI.DeviceFolder = Path.Combine(Root, "handheld")
        ' HH is not created yet; its program files\artifacttrac path is where the handheld copies
        ' land.
        Dim HH As String = Path.Combine(RAPI.DeviceFolder, "program files", "artifacttrac")
        ' DesktopDirectory carries a trailing backslash because every use below appends a bare
        ' file name with &.
        ActiveSyncManager.DesktopDirectory = Directory.CreateDirectory(Path.Combine(Root, "desktop")).FullName & "\"
        File.WriteAllText(ActiveSyncManager.DesktopDirectory & "locations.xml", "<locations/>")
        Dim Mgr As ActiveSyncManager = ActiveSyncManager.GetInstance()
        Dim Events As New List(Of String)
        Dim Changed As New AutoResetEvent(False)
        AddHandler Mgr.ActiveSyncStateChange, Sub(s, State)
                                                  Events.Add(State.ToString())
                                                  Changed.Set()
                                              End Sub
        AddHandler Mgr.RAPIStateChange, Sub(s, State) Events.Add("RAPI " & State.ToString())

        ' With no handheld folder yet the copy fails, and the thrown exception wraps an inner one
        ' whose message names the device folder.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Function() Mgr.CopyFileToHandHeld("locations.xml", False))
        Assert.Contains(RAPI.DeviceFolder, Ex.InnerException.Message)

        Directory.CreateDirectory(HH)
        ' Creating HH brings the manager up; several state changes come before Active, so the loop
        ' waits for each one for at most 5 seconds.
        While Mgr.ActiveSyncState <> ActiveSyncManager.ActiveSyncStates.Active
            Assert.True(Changed.WaitOne(5000))
        End While
        Assert.True(Mgr.IsDevicePresent)
        ' The returned path is the device-side one, backslash-separated and rooted at the device
        ' folder, not the local path.
        Assert.Equal("\program files\artifacttrac\locations.xml", Mgr.CopyFileToHandHeld("locations.xml", False))
        Assert.Equal("<locations/>", File.ReadAllText(Path.Combine(HH, "locations.xml")))
        File.WriteAllText(Path.Combine(HH, "moves.xml"), "<moves/>")
        File.WriteAllText(Path.Combine(HH, "notes.txt"), "")
        ' notes.txt is left out of the listing while both .xml files are in; OrderBy makes the
        ' check independent of listing order.
        Assert.Equal({"locations.xml", "moves.xml"}, Mgr.ListHHFiles().OrderBy(Function(n) n))
        ' Copying to the desktop returns the full desktop path of the new file.
        Assert.Equal(ActiveSyncManager.DesktopDirectory & "moves.xml", Mgr.CopyFileToDesktop("moves.xml", False))
        Assert.Equal("<moves/>", File.ReadAllText(ActiveSyncManager.DesktopDirectory & "moves.xml"))
        ' A file missing on the handheld gives an empty string rather than an exception.
        Assert.Equal("", Mgr.CopyFileToDesktop("missing.xml", False))
        ' Deleting returns True only when a file was removed, so a second call on the same name
        ' gives False.
        Assert.True(Mgr.DeleteFileFromHandHeld("moves.xml"))
        Assert.False(Mgr.DeleteFileFromHandHeld("moves.xml"))
        Assert.False(File.Exists(Path.Combine(HH, "moves.xml")))

        ' The manager is stopped, then the device folder removed; the loop waits through the
        ' disconnect changes until Inactive.
        Mgr.StopWithWait()
        Directory.Delete(RAPI.DeviceFolder, True)
        While Mgr.ActiveSyncState <> ActiveSyncManager.ActiveSyncStates.Inactive
            Assert.True(Changed.WaitOne(5000))
        End While
        ' The whole order of state events, RAPI ones included, from docking to undocking; any
        ' extra or missing change fails the test.
        Assert.Equal({"Answer", "IPChange", "Active", "RAPI Connected", "RAPI Disconnected", "Disconnect", "Inactive"}, Events)
    End Sub

End Class

Public Class UtilitiesTests

    ''' <summary>HKCU and HKCR are Mono's own registry here.</summary>
    <Fact>
    Public Sub RegistryHelpersAndMimeTypes()
        ' A random key under Software\GardeNixTests keeps runs apart; the Finally removes the
        ' whole GardeNixTests tree.
        Dim Key As String = "Software\GardeNixTests\" & Guid.NewGuid().ToString("N")
        Try
            Assert.True(Utilities.RegCreateKey(Key))
            Assert.True(Utilities.RegSetValue(Key, "Zone", "Bay 4"))
            Assert.Equal("Bay 4", Utilities.RegGetValue(Key, "Zone"))
            ' Reading a value that is not there throws a plain Exception that carries an inner
            ' one.
            Dim Ex As Exception = Assert.Throws(Of Exception)(Function() Utilities.RegGetValue(Key, "Missing"))
            ' getFullErrorMessage writes one CRLF-separated line per exception, outermost first;
            ' empty entries are dropped before indexing.
            Dim Lines() As String = Utilities.getFullErrorMessage(Ex).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("   [GardeNix.Utilities.RegGetValue()][Exception] Error in RegGetValue().", Lines(0))
            ' The second line is the inner NullReferenceException tagged with the same method;
            ' only its start is checked, since its own message follows.
            Assert.StartsWith("   [GardeNix.Utilities.RegGetValue()][NullReferenceException] ", Lines(1))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\GardeNixTests")
        End Try

        ' Neither the leading dot nor the letter case of the extension matters to the lookup.
        Assert.Equal("image/jpeg", Utilities.getMIMEType(".Jpg"))
        Assert.Equal("application/pdf", Utilities.getMIMEType("PDF"))
        ' A random six-hex extension after "t" has no registered type, so the lookup gives an
        ' empty string.
        Dim Ext As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.Equal("", Utilities.getMIMEType(Ext))
        ' The key is made in upper case while the lookup passes the lower-case extension, so a
        ' match shows the case of the name does not matter.
        Using TypeKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("." & Ext.ToUpper())
            TypeKey.SetValue("Content Type", "text/x-tool")
        End Using
        Try
            Assert.Equal("text/x-tool", Utilities.getMIMEType(Ext))
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree("." & Ext.ToUpper())
        End Try
    End Sub

    <Fact>
    Public Sub ExtendedFileMoveFindsAFreeName()
        ' Trailing backslash so file names can be appended directly.
        Dim Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName & "\"
        For Each Name In {"a.pdf", "b.pdf", "report.pdf", "report[1].pdf", "memo", "notes"}
            File.WriteAllText(Dir & Name, Name)
        Next
        ' report.pdf and report[1].pdf are both taken, so the move counts on to report[2].pdf and
        ' returns the name only, not the path.
        Assert.Equal("report[2].pdf", Utilities.ExtendedFileMove(Dir & "a.pdf", Dir & "report.pdf"))
        ' The three-argument form takes the folder and the wanted name separately; new.pdf is
        ' free, so it is kept.
        Assert.Equal("new.pdf", Utilities.ExtendedFileMove(Dir & "b.pdf", Dir, "new.pdf"))
        Assert.Equal("a.pdf", File.ReadAllText(Dir & "report[2].pdf"))
        Assert.Equal("b.pdf", File.ReadAllText(Dir & "new.pdf"))
        ' A name with no extension gets the [1] suffix at its end.
        Assert.Equal("notes[1]", Utilities.ExtendedFileMove(Dir & "memo", Dir & "notes"))
        ' a.pdf was moved away above, so moving it again throws, with the reason in the inner
        ' exception.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Function() Utilities.ExtendedFileMove(Dir & "a.pdf", Dir & "c.pdf"))
        Assert.Equal("Input file does not exist.", Ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub TimeStringBooleanAndPathHelpers()
        ' 3725 s = 1 h + 2 min + 5 s; 90000 s gives 25:00:00, so hours run past 24 rather than
        ' rolling into days.
        Assert.Equal("01:02:05", Utilities.SecondsToTime(3725))
        Assert.Equal("25:00:00", Utilities.SecondsToTime(90000))
        Assert.Equal("ababab", Utilities.strRepeat("ab", 3))
        Assert.Equal("", Utilities.strRepeat("ab", 0))
        ' A padded "true" and a non-zero number such as -2 count as True; "0", "Yes", DBNull and
        ' Nothing all give False.
        Assert.Equal({True, True, False, False, False, False},
                     {" true ", "-2", "0", "Yes", DBNull.Value, Nothing}.Select(Function(v) Utilities.anythingToBoolean(v)))
        ' Path keeps its trailing backslash, and PathAndFilenameNoExt is that path plus the bare
        ' name.
        Dim Bits As Utilities.tFilePathBits = Utilities.getFilePathBits("C:\TEST\TEST.JPEG")
        Assert.Equal({"TEST.JPEG", "TEST", "JPEG", "C:\TEST\", "C:\TEST\TEST"}, {Bits.Filename, Bits.FilenameNoExt, Bits.Extension, Bits.Path, Bits.PathAndFilenameNoExt})
    End Sub

    <Fact>
    Public Sub SortDataSetOrdersTheFirstTable()
        Dim DS As New DataSet()
        Dim Table As DataTable = DS.Tables.Add("Tools")
        Table.Columns.Add("Name")
        Table.Columns.Add("Qty", GetType(Integer))
        For Each Row In {({"saw", 2}), ({"drill", 5}), ({"axe", 2})}
            Table.Rows.Add(Row)
        Next
        ' Qty desc puts drill (5) first; axe and saw tie at 2, and the Name asc key orders them.
        Dim Sorted As DataSet = Utilities.SortDataSet(DS, "Qty desc, Name asc")
        Assert.Equal({"drill", "axe", "saw"}, Sorted.Tables("Tools").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        ' The caller's own view is left as it was.
        Assert.Equal("", Table.DefaultView.Sort)
        ' Sorting on a column the table lacks throws.
        Assert.Throws(Of Exception)(Function() Utilities.SortDataSet(DS, "Weight"))
    End Sub

    <Fact>
    Public Sub ALPEncryptionRoundTrips()
        Dim Plain As String = "Tool #42 in Zone B: O'Neil ~ {ok}"
        Dim Hidden As String = Utilities.ALPEncryption.EncryptWithALP(Plain)
        ' Each plain character becomes two characters of output, with 10 more characters around
        ' them.
        Assert.Equal(2 + 2 * Plain.Length + 8, Hidden.Length)
        Assert.DoesNotContain("Tool", Hidden)
        Assert.Equal(Plain, Utilities.ALPEncryption.DecryptWithALP(Hidden))
        ' Two encryptions of the same text differ, yet each decrypts back to it.
        Assert.NotEqual(Hidden, Utilities.ALPEncryption.EncryptWithALP(Plain))
    End Sub

    <Fact>
    Public Sub ShowSplashScreenShowsTheSplashForm()
        Utilities.ShowSplashScreen()
        Dim Until As Date = Now.AddSeconds(10)
        Dim Splash As Form = Nothing
        ' Drawn: the screen where the splash lies is no longer all one colour.
        While Splash Is Nothing OrElse ScreenColours(Splash.Bounds) < 2
            Assert.True(Now < Until, "no splash drawn")
            Thread.Sleep(50)
            Splash = Application.OpenForms.OfType(Of RenleTro.Windows.Forms.SplashScreen)().FirstOrDefault()
        End While
        Splash.Close()
    End Sub

    Private Shared Function ScreenColours(ByVal Area As Drawing.Rectangle) As Integer
        Using Shot As New Drawing.Bitmap(Area.Width, Area.Height)
            Using G As Drawing.Graphics = Drawing.Graphics.FromImage(Shot)
                G.CopyFromScreen(Area.Location, Drawing.Point.Empty, Area.Size)
            End Using
            ' Samples every second pixel across and down, a quarter of the area, and counts the
            ' distinct colours; an area of one colour gives 1.
            Return (From X In Enumerable.Range(0, Area.Width \ 2) From Y In Enumerable.Range(0, Area.Height \ 2) Select Shot.GetPixel(2 * X, 2 * Y)).Distinct().Count()
        End Using
    End Function

End Class
