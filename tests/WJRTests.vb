Imports RenleTro.RFID.TriQuint
Imports WJRReader

' Alone: its blocking waits would otherwise starve the thread pool that the other classes' socket
' connects complete on.
<CollectionDefinition("WJR", DisableParallelization:=True)>
Public Class WJRCollection
End Class

''' <summary>
''' Joins the WJR collection above, so these tests never run alongside other classes.
''' </summary>
<Collection("WJR")>
Public Class WJRTests
    Implements IDisposable

    ''' <summary>
    ''' Created per test instance, so each test gets its own reader, port and comm object.
    ''' </summary>
    Private ReadOnly Reader As New WJRReaderStandIn
    Private ReadOnly Port As Integer = RentavikTests.FreePort()
    Private ReadOnly Comm As New WJRComm

    ''' <summary>
    ''' The tags are added before Start so that inventories and reads see both from the first
    ''' command.
    ''' </summary>
    Public Sub New()
        Reader.Tags.Add(New WJRReaderStandIn.Tag("300833B2DDD9014000000001"))
        Reader.Tags.Add(New WJRReaderStandIn.Tag("300833B2DDD9014000000002"))
        Reader.Start(Port)
    End Sub

    ''' <summary>
    ''' Disconnects the client before stopping the reader it is talking to.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Comm.Disconnect()
        Reader.Stop()
    End Sub

    Private Sub ConnectEthernet()
        Comm.ConnectEthernet("127.0.0.1", Port)
        Assert.True(Comm.IsConnected)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms for up to 5 seconds, then asserts once more. A timeout therefore fails the
    ''' test instead of passing quietly.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Now.AddSeconds(5)
        Do Until Condition() OrElse Now > Deadline
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(Condition())
    End Sub

    <Fact>
    Public Sub ConnectOverSerialAndEthernetReadsTheReadersIdentity()
        ' socat bridges a pseudo-terminal to the reader's TCP port, and PortName is the serial
        ' device that Comm opens.
        Using Pty As New SocatPty("TCP:127.0.0.1:" & Port)
            Comm.Connect(Pty.PortName, 19200, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One, IO.Ports.Handshake.None)
            Assert.True(Comm.IsConnected)
            ' The line is opened at the speed asked for.
            Dim Stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & Pty.PortName & " speed") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Assert.Equal("19200", Stty.StandardOutput.ReadToEnd().Trim())
            ' The model number keeps its trailing space as returned.
            Assert.Equal("WJR7000 ", Comm.DeviceModelNumber)
            Assert.Equal("2009/04/01", Comm.ManufactureDate)
            Assert.Equal("02.05", Comm.FirmwareVersion)
            Comm.Disconnect()
        End Using
        ' Set before the Ethernet connection, so the serial number read over Ethernet is this new
        ' value.
        Reader.SerialNumber = "SN0000000042"
        ConnectEthernet()
        Assert.Equal("SN0000000042", Comm.DeviceSerialNumber)
        Assert.Equal("01.03", Comm.BootLoaderVersion)
    End Sub

    <Fact>
    Public Sub Gen2InventoryReturnsTheTagsAndTheSummary()
        ConnectEthernet()
        Dim Tags As New List(Of RFIDTag)
        Dim Summary As InventorySummary = Nothing
        ' Fills the caller's list and sets Summary through its argument.
        Assert.True(Comm.Gen2Inventory(Tags, Summary))
        ' Tags come back in the order they were added to the reader.
        Assert.Equal({"300833B2DDD9014000000001", "300833B2DDD9014000000002"}, Tags.Select(Function(t) t.EPCString))
        Assert.Equal(&H3000US, Tags(0).Gen2PC)
        Assert.Equal(2US, Summary.Tags)
        Assert.Equal(16US, Summary.Slots)
    End Sub

    <Fact>
    Public Sub Gen2WriteMemoryBankThenReadMemoryBankGivesTheWords()
        ConnectEthernet()
        Dim Tags As List(Of RFIDTag) = Nothing
        Dim Summary As InventorySummary = Nothing
        ' Tags is passed as Nothing, so the call must create the list that Assert.All then walks.
        Assert.True(Comm.Gen2WriteMemoryBank(0, WriteOptions.NONE, LockOptions.NONE, MemoryBank.USER, 2, {&H1234US, &HABCDUS}, Tags, Summary))
        Assert.All(Tags, Sub(t) Assert.Equal(Gen2WriteResultCode.OK, t.Gen2WriteResult))
        Tags = New List(Of RFIDTag)
        ' Three words from address 1: word 1 was never written and reads 0, and words 2 and 3 hold
        ' &H1234 and &HABCD from the write above.
        Assert.True(Comm.Gen2ReadMemoryBank(MemoryBank.USER, 1, 3, Tags, Summary))
        Assert.Equal(2, Tags.Count)
        Assert.Equal({0US, &H1234US, &HABCDUS}, Tags(1).Gen2ReadData)
        ' Past the end of the bank each tag reports a memory overrun.
        Tags = New List(Of RFIDTag)
        Assert.True(Comm.Gen2ReadMemoryBank(MemoryBank.USER, 7, 2, Tags, Summary))
        Assert.Equal(Gen2ErrorCodes.MemoryOverrun, Tags(0).Gen2AccessDataError)
    End Sub

    <Fact>
    Public Sub Gen2SelectRecordsAreAddedReadAndRemoved()
        ConnectEthernet()
        Dim First, Second As Integer
        Assert.True(Comm.Gen2AddSelectRecord(New SelectRecord(0, 1, MemoryBank.EPC, {0, &H20}, 16, {&H30, &H8}, 0), First))
        Assert.True(Comm.Gen2AddSelectRecord(New SelectRecord(1, 0, MemoryBank.TID, {0, 0}, 8, {&HE2}, 1), Second))
        ' Record numbers are handed out in order from 0.
        Assert.Equal({0, 1}, {First, Second})
        Dim Records() As SelectRecord = Nothing
        Assert.True(Comm.Gen2ReadSelectRecords(Records))
        Assert.Equal(2, Records.Length)
        ' The mask is padded with zeros to MaskByteLength, so the first three bytes are &H30, &H8,
        ' 0.
        Assert.Equal({&H30, &H8, 0}, Records(0).Mask.Take(3).Select(Function(b) CInt(b)))
        Assert.Equal(SelectRecord.MaskByteLength, Records(0).Mask.Length)
        Assert.Equal(MemoryBank.TID, CType(Records(1).MemBank, MemoryBank))
        Assert.True(Comm.Gen2RemoveSelectRecord(0))
        ' The reader answers an unknown record with an error status.
        Assert.False(Comm.Gen2RemoveSelectRecord(0))
        Assert.Equal({"FF", "Error", "Gen2UnknownSelectRecord"}, {Comm.LastStatusCode.ToString("X2"), Comm.LastStatusMessage, Comm.LastError.ToString()})
        Assert.True(Comm.Gen2ReadSelectRecords(Records))
        ' After record 0 is removed, only the TID record with length 8 remains.
        Assert.Equal(CByte(8), Records.Single().Length)
    End Sub

    <Fact>
    Public Sub EnterBootloaderThenTheBootloaderSendsItsDataAndReset()
        Using Pty As New SocatPty("TCP:127.0.0.1:" & Port)
            Comm.Connect(Pty.PortName)
            ' Waits until the reader reports bootloader mode before dropping the serial link.
            Assert.True(Comm.EnterBootloader())
            WaitFor(Function() Reader.InBootloader)
            Comm.Disconnect()
        End Using
        Using Pty As New SocatPty("TCP:127.0.0.1:" & Port)
            Dim Loader As New WJRBootloader
            Loader.ConnectSerial(Pty.PortName)
            ' The line is 19 characters plus the carriage return, which makes the 20 bytes counted
            ' below.
            Loader.SendASCII(":0400000001020304F2" & vbCr)
            ' Paced like a line-by-line loader: SerialConnection.Send drops output not yet sent.
            WaitFor(Function() Reader.BootloaderBytes.Count = 20)
            Loader.SendReset()
            WaitFor(Function() Not Reader.InBootloader)
            ' The reader must have received the line followed by the three reset bytes, in that
            ' order.
            Assert.Equal(Text.Encoding.ASCII.GetBytes(":0400000001020304F2" & vbCr).Concat(New Byte() {0, 16, 0}), Reader.BootloaderBytes)
            Loader.Disconnect()
        End Using
    End Sub

End Class
