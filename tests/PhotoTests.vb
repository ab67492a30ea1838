Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports R1732___QualaTro

''' <summary>Tool photos from the web camera (frmMain's picture panel), clsCamera and the name service.</summary>
Public Class PhotoTests

    Private ReadOnly Id As String = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        ProgramDriver.Exec("Insert Into Zones (Zone) Values (@p0)", Id)
        ProgramDriver.Exec("Insert Into WorkGroups (WorkGroup, Zone) Values ('Welders', @p0)", Id)
        ProgramDriver.Exec("Insert Into Employees (EmployeeId, LastName, FirstName) Values (@p0, 'Smith', 'Ann')", Id)
        ProgramDriver.Exec("Insert Into Tools (ToolId, Description) Values (@p0, 'Torque wrench')", Id)
        ProgramDriver.Exec("Insert Into TagAssoc (TagId, AssetType, AssetId) Values (@p0, 'T', @p0)", Id)
        ProgramDriver.Settings.LastZone = Id
        ' A folder of its own, written as the program writes folders (a trailing backslash).
        ProgramDriver.Settings.PhotoStorageLocation = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ToolSaverPhotos", Id)).FullName & "\"
    End Sub

    ''' <summary>Logs in, checks in the tool by its typed tag and selects its row.</summary>
    Private Function ReadTool(ByVal Driver As ProgramDriver) As frmMain
        Driver.Answer(ProgramDriver.Badge(Id), ProgramDriver.Badge(Id), ProgramDriver.ToolTag(Id))
        Dim Main As frmMain = Driver.Start()
        Return SelectFirstRow(Main, Main.btnCheckInTools)
    End Function

    ''' <summary>Opens the check-in or check-out list with its button and selects the first row.</summary>
    Private Shared Function SelectFirstRow(ByVal Main As frmMain, ByVal Button As Button) As frmMain
        Main.tcMain.SelectedIndex = 0
        Button.PerformClick()
        ProgramDriver.Pump()
        Main.lvCheckInOut.Items(0).Selected = True
        ProgramDriver.Pump()
        Return Main
    End Function

    Private Shared Sub Raise(ByVal Control As Control, ByVal EventName As String, ByVal e As EventArgs)
        Control.GetType().GetMethod("On" & EventName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Control, {e})
        ProgramDriver.Pump()
    End Sub

    ''' <summary>True when the camera puts new frames into the tool picture box.</summary>
    Private Shared Function Moving(ByVal Main As frmMain) As Boolean
        Dim Frame As Image = Main.picTool.Image
        ProgramDriver.Pump()
        Return Main.picTool.Image IsNot Frame
    End Function

    ''' <summary>The image that the box shows once it has loaded its file (in the background).</summary>
    Private Shared Function Loaded(ByVal Box As PictureBox) As Image
        For Wait As Integer = 1 To 100
            If Box.Image IsNot Nothing AndAlso Box.Image IsNot Box.InitialImage Then Exit For
            ProgramDriver.Pump(50)
        Next
        Return Box.Image
    End Function

    ''' <summary>How many colours the control shows on the screen.</summary>
    Private Shared Function ScreenColours(ByVal Box As Control) As Integer
        Using Shot As New Bitmap(Box.Width, Box.Height), G As Graphics = Graphics.FromImage(Shot)
            G.CopyFromScreen(Box.PointToScreen(Point.Empty), Point.Empty, Box.Size)
            Return Enumerable.Range(0, Box.Width * Box.Height).Select(Function(i) Shot.GetPixel(i Mod Box.Width, i \ Box.Width)).Distinct().Count()
        End Using
    End Function

    Private Shared Sub ClickLink(ByVal Link As LinkLabel)
        Raise(Link, "LinkClicked", New LinkLabelLinkClickedEventArgs(Link.Links(0)))
    End Sub

    <Fact>
    Public Sub TakePictureSavesTheLiveFrameAndTheCameraTimerRestartsTheVideo()
        ProgramDriver.Settings.PhotoTimeOutSeconds = "1"
        Using Driver As New ProgramDriver()
            Dim Main As frmMain = ReadTool(Driver)
            Assert.True(Moving(Main))
            Main.btnTakePicture.PerformClick()
            Dim Saved As String = Path.Combine(ProgramDriver.Settings.PhotoStorageLocation.TrimEnd("\"c), Id & "_1.jpg")
            Assert.Equal(ImageFormat.Jpeg.Guid, Image.FromFile(Saved).RawFormat.Guid)
            Assert.Equal(Id & "_1.jpg", ProgramDriver.Rows("Select FileName From PhotoInfo Where ToolID = @p0", Id).Rows(0)(0))
            Assert.Equal("1 Photo", Main.lblPictureTotal.Text)
            Assert.Equal(3, Main.lvCheckInOut.Items(0).ImageIndex)
            ' The video stands still on the picture taken until the camera timer starts it again.
            Assert.False(Moving(Main))
            ProgramDriver.Pump(1000)
            Assert.False(Main.tmrCamera.Enabled)
            Assert.True(Moving(Main))
            ClickLink(Main.llStopVideo)
            Assert.False(Moving(Main))
            ClickLink(Main.llStartVideo)
            Assert.True(Moving(Main))
            ' Selected again, the row shows the photo taken in the box on the screen, not one colour.
            Main.lvCheckInOut.Items(0).Selected = False
            Main.lvCheckInOut.Items(0).Selected = True
            Loaded(Main.picTool)
            ProgramDriver.Pump()
            Assert.InRange(ScreenColours(Main.picTool), 2, Integer.MaxValue)
            Assert.Equal({"Read Badge", "Read Badge", "Read Tool"}, Driver.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub TakePictureForAListedItemWithNoToolRecordSavesTheCapture()
        ' Checked in to the zone for a tool that the Tools table no longer holds.
        ProgramDriver.Exec("Insert Into FENROZA_Activity (ActionCode, Zone, WorkGroup, ToolID, TagID, Disposition, Quantity, TimeStamp, DateIN, DateOut) " &
                           "Values ('I', @p0, 'Welders', @p1, @p1, 1, 1, @p2, @p2, '1900-01-01')", Id, "N" & Id, Now)
        Using Driver As New ProgramDriver(ProgramDriver.Badge(Id), ProgramDriver.Badge(Id), ProgramDriver.Click("Cancel"))
            Dim Main As frmMain = Driver.Start()
            SelectFirstRow(Main, Main.btnCheckOutTools)
            Main.btnTakePicture.PerformClick()
            ProgramDriver.Pump()
            Assert.Equal("No Tool ID", Main.lvCheckInOut.Items(0).Text)
            Assert.True(File.Exists(Path.Combine(ProgramDriver.Settings.PhotoStorageLocation.TrimEnd("\"c), "Photo.jpg")))
            Assert.Equal({"Read Badge", "Read Badge", "Read Tool"}, Driver.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub StoredPhotosShowWhenTheToolIsReadAgainAndCanBeBrowsedEnlargedAndDeleted()
        ' Without a camera, as a fresh start with UseCamera off has it.
        ProgramDriver.Settings.UseCamera = False
        VideoCam = Nothing
        Dim Photos As New List(Of String)
        For Number As Integer = 1 To 2
            Photos.Add(Path.Combine(ProgramDriver.Settings.PhotoStorageLocation.TrimEnd("\"c), Id & "_" & Number & ".jpg"))
            Using Photo As New Bitmap(40 * Number, 30)
                Photo.Save(Photos.Last(), ImageFormat.Jpeg)
            End Using
            ProgramDriver.Exec("Insert Into PhotoInfo (ToolID, PhotoLocation, FileName) Values (@p0, @p1, @p2)", Id, ProgramDriver.Settings.PhotoStorageLocation, Path.GetFileName(Photos.Last()))
        Next
        Try
            Using Driver As New ProgramDriver()
                Dim Main As frmMain = ReadTool(Driver)
                Assert.Equal("2 Photos", Main.lblPictureTotal.Text)
                Assert.Equal(Photos(0), Main.picTool.ImageLocation)
                Assert.Equal(40, Loaded(Main.picTool).Width)
                Main.btnNextPhoto.PerformClick()
                Assert.Equal(Photos(1), Main.picTool.ImageLocation)
                Main.btnPreviousPhoto.PerformClick()
                Assert.Equal(Photos(0), Main.picTool.ImageLocation)
                Raise(Main.picTool, "MouseHover", EventArgs.Empty)
                Assert.Equal(40, Loaded(Application.OpenForms.OfType(Of frmShowPhotoLarge)().Single().picPhotoLarge).Width)
                Raise(Main.picTool, "MouseLeave", EventArgs.Empty)
                Assert.Empty(Application.OpenForms.OfType(Of frmShowPhotoLarge)())
                ClickLink(Main.llDeletePicture)
                Assert.False(File.Exists(Photos(0)))
                Assert.True(File.Exists(Photos(1)))
                Assert.Equal(Path.GetFileName(Photos(1)), ProgramDriver.Rows("Select FileName From PhotoInfo Where ToolID = @p0", Id).Rows.Cast(Of Data.DataRow)().Single()(0))
                Assert.Equal("1", Main.lblPictureTotal.Text)
            End Using
        Finally
            ProgramDriver.Settings.UseCamera = True
        End Try
    End Sub

End Class

''' <summary>clsCamera (nothing in the program creates it) as a caller uses it, and the SOAP name look-up.</summary>
Public Class CameraAndNameServiceTests

    <Fact>
    Public Sub CameraSelectsTheVideoDeviceAndSavesItsPictureUnderTheNextFreeNumber()
        Dim Camera As New clsCamera()
        Assert.True(Camera.GetDevice())
        Assert.Equal("Loopback Video Camera", Camera.DeviceName)
        Camera.SavePath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ToolSaverPhotos", Guid.NewGuid().ToString("N"))).FullName & "/"
        File.WriteAllText(Camera.SavePath & "1.jpg", "")
        Assert.True(Camera.GrabPic())
        Assert.Equal(Camera.CameraMemoryStream.ToArray(), File.ReadAllBytes(Camera.SavePath & "2.jpg"))
        Assert.Equal(ImageFormat.Jpeg.Guid, Image.FromStream(Camera.CameraMemoryStream).RawFormat.Guid)
    End Sub

    <Fact>
    Public Sub GetNameAsksTheServiceAtTheSettingsAddressForThePersonWithThatSSN()
        Dim Port As Integer = RentavikTests.FreePort()
        Using Service As New NameService(Port, "123456789,Ann,Smith", "987654321,Bob,Jones")
            ' In a domain of its own: once Mono's web service client has run, ConfigurationManager
            ' reads System.Web's configuration instead of the application's, for the rest of the domain.
            Dim Domain As AppDomain = AppDomain.CreateDomain("GetName", Nothing, AppDomain.CurrentDomain.SetupInformation)
            Try
                Domain.SetData("Url", "http://127.0.0.1:" & Port & "/TestNameWebService/GetName.asmx")
                Domain.DoCallBack(AddressOf GetName)
                Assert.Equal({"Bob", "Jones"}, Domain.GetData("Person"))
            Finally
                AppDomain.Unload(Domain)
            End Try
        End Using
    End Sub

    ''' <summary>A plain caller: the proxy is its first act, before anything reads the settings.</summary>
    Private Shared Sub GetName()
        Dim Service As New WebM.NIMS_RFID_services_pubService()
        Service.Url = AppDomain.CurrentDomain.GetData("Url")
        Dim Person As WebM.__PersonInfo = Service.GetName("987654321")
        AppDomain.CurrentDomain.SetData("Person", {Person.FirstName, Person.LastName})
    End Sub

End Class
