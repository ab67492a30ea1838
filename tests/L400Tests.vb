Imports System.Threading
Imports L400Reader
Imports RenleTro.RFID.TagSys.L400

Public Class L400Tests

    ''' <summary>
    ''' Id and UID are the same eight bytes, once as hex text and once as a byte array.
    ''' </summary>
    Private Const Id As String = "E004010012345678"
    Private Shared ReadOnly UID As Byte() = {&HE0, 4, 1, 0, &H12, &H34, &H56, &H78}

    <Fact>
    Public Sub L400CommReadsSystemInformationAndTheConfigurationPairs()
        Using Reader As New L400Device()
            Dim L400 As New L400Comm(), Info As SystemInformation = Nothing, Baud As BaudRates, Eth As EthernetConfig = Nothing
            Dim P1, P2, Param As UShort, Flag As Boolean, Mode As LCDMode, Rtc As RTCConfig = Nothing, Rf As RFConfiguration = Nothing, Mask As TagEventMask, ReadMode As ReadModeMask
            L400.ConnectEthernet("127.0.0.1", Reader.Port)
            Assert.True(L400.SystemSetInformation("Gate 2", "Store", "tools@example.org") AndAlso L400.SystemGetInformation(Info))
            Assert.Equal({"Gate 2", "Store", "tools@example.org"}, {Info.ReaderDescription, Info.ReaderLocation, Info.ContactEmailAddress})
            Assert.True(L400.SerialSetConfig(BaudRates.BAUD_38400) AndAlso L400.SerialGetConfig(Baud) AndAlso Baud = BaudRates.BAUD_38400)
            Assert.True(L400.EthernetSetConfig(New EthernetConfig With {.IPAddress = &H1F00A8C0UI, .Gateway = &H100A8C0UI}) AndAlso L400.EthernetGetConfig(Eth))
            Assert.Equal({"192.168.0.31", "192.168.0.1"}, {Eth.IPAddressString, Eth.GatewayString})
            Assert.True(L400.StxNGSetConfig(4000, 4001) AndAlso L400.StxNGGetConfig(P1, P2) AndAlso P1 = 4000 AndAlso P2 = 4001)
            Assert.True(L400.LCDSetBacklight(True) AndAlso L400.LCDGetBacklight(Flag) AndAlso Flag)
            Assert.True(L400.LCDSetMode(LCDMode.UserMessage) AndAlso L400.LCDGetMode(Mode) AndAlso Mode = LCDMode.UserMessage)
            ' The clock keeps a two-digit year, so 2024 comes back as 24.
            Assert.True(L400.RTCSetConfig(New RTCConfig(#5/6/2024 7:08:09 AM#)) AndAlso L400.RTCGetConfig(Rtc) AndAlso Rtc.Year = 24 AndAlso Rtc.Seconds = 9)
            Assert.True(L400.RFSetConfig(New RFConfiguration(TagType.ISO15693, 3, 1, 500)) AndAlso L400.RFGetConfig(Rf))
            ' OutPutPower_mW is converted so that all three values fit in one UInteger array.
            Assert.Equal({3UI, 1UI, 500UI}, {Rf.EmitChannelMask, Rf.RcvChannelMask, CUInt(Rf.OutPutPower_mW)})
            Assert.True(L400.EventSetMask(TagEventMask.TagNew) AndAlso L400.EventGetMask(Mask) AndAlso Mask = TagEventMask.TagNew)
            Assert.True(L400.ReadSetModeMask(ReadModeMask.Multiplexer) AndAlso L400.ReadGetModeMask(ReadMode) AndAlso ReadMode = ReadModeMask.Multiplexer)
            Assert.True(L400.TagSetParam(TagType.ISO15693, 7, 28) AndAlso L400.TagGetParam(TagType.ISO15693, 7, Param) AndAlso Param = 28)
            L400.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub L400CommReadingReportsTheTagsGivenToTheReader()
        Using Reader As New L400Device()
            Dim L400 As New L400Comm(), Events As List(Of TagEvent) = Nothing, IsOn As Boolean
            L400.ConnectEthernet("127.0.0.1", Reader.Port)
            ' Reading cannot start while the RF field is off; the call fails and LastStatusCode
            ' says why.
            Assert.False(L400.ReadStart())
            Assert.Equal(StatusCodes.RFFieldIsOFF, L400.LastStatusCode)
            Assert.True(L400.TurnRFOn() AndAlso L400.RFIsOn(IsOn) AndAlso IsOn AndAlso L400.ReadStart())
            ' The tag is given only once reading runs, and a single poll must return exactly one
            ' event for it.
            Reader.GiveTag(Id)
            Assert.True(L400.EventsPoll(Events, Nothing))
            Assert.Equal(Id, Events.Single().DecodeTagId())
            Assert.True(L400.ReadStop() AndAlso L400.TurnRFOff() AndAlso L400.RFIsOn(IsOn) AndAlso Not IsOn)
            L400.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub L400CommWritesAndReadsIso15693BlocksOverSerial()
        ' SocatPty joins a pseudo-terminal to the reader's TCP port, so the same reader is reached
        ' as a serial port.
        Using Reader As New L400Device(), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(Id)
            Dim L400 As New L400Comm(), Data As Byte() = Nothing
            L400.ConnectSerial(Pty.PortName)
            Assert.True(L400.LoopBack({1, 2, 3}))
            Assert.True(L400.TurnRFOn())
            ' Block 2 is written on its own with the UID, blocks 3 and 4 together without it;
            ' reading three blocks from 2 returns bytes 1 to 12, four bytes per block.
            Assert.True(L400.ISO15693WriteSingleBlock(2, {1, 2, 3, 4}, UID))
            Assert.True(L400.ISO15693WriteMultipleBlocks(3, 2, {5, 6, 7, 8, 9, 10, 11, 12}))
            Assert.True(L400.ISO15693ReadMultipleBlocks(2, 3, Data, UID))
            Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CByte(i)), Data)
            ' Block 63 is the tag's last: writes that run past it fail and say why.
            Assert.False(L400.ISO15693WriteTagBuffer(62, 4, New Byte(15) {}, UID))
            Assert.Equal(StatusCodes.COMMINVPAR, L400.LastStatusCode)
            ' The two overruns fail with different codes: the buffer write as an invalid
            ' parameter, the multiple-block write as an ISO15693 error.
            Assert.False(L400.ISO15693WriteMultipleBlocks(63, 2, New Byte(7) {}))
            Assert.Equal(StatusCodes.ISO15693Error, L400.LastStatusCode)
            L400.Disconnect()
        End Using
    End Sub

    ''' <summary>Starts the control auto scanning, gives the reader the tag and returns the first tag id raised.</summary>
    Private Function FirstTagRead(ByVal Control As L400Control, ByVal Reader As L400Device, ByVal Milliseconds As Integer) As String
        ' Got is set on the thread that raises the event, and Done lets the test wait for it.
        Dim Got As String = Nothing, Done As New ManualResetEvent(False)
        AddHandler Control.RFIDTagsRead, Sub(s, Tags)
                                             ' Empty reads are ignored, so only a read with a tag
                                             ' sets the result.
                                             If Tags.Count = 0 Then Return
                                             Got = Tags(0).DecodeTagId()
                                             Done.Set()
                                         End Sub
        ' The control is started before auto scanning is turned on, and the tag is given last.
        Control.Start()
        Control.AutoScanning = True
        Reader.GiveTag(Id)
        Assert.True(Done.WaitOne(Milliseconds))
        ' The control is shut down, with up to 5 seconds to finish, before the id is returned.
        Control.ShutdownWithWait(5000)
        Return Got
    End Function

    <Fact>
    Public Sub L400ControlAutoScanningRaisesTheTagsOfTheReaderAtItsAddress()
        Dim Address As String = "127.4." & New Random().Next(1, 255) & "." & New Random().Next(1, 255)
        Using Reader As New L400Device(Address, 4000)
            Assert.Equal(Id, FirstTagRead(New L400Control With {.IPAddress = Address}, Reader, 10000))
        End Using
    End Sub

    <Fact>
    Public Sub L400ControlScansAgainWhenTheLostReaderIsBack()
        Dim Address As String = "127.5." & New Random().Next(1, 255) & "." & New Random().Next(1, 255)
        Dim Control As New L400Control With {.IPAddress = Address}, Seen As New AutoResetEvent(False)
        ' Seen is an AutoResetEvent: each wait uses up one signal, so the second wait needs a new
        ' read.
        AddHandler Control.RFIDTagsRead, Sub(s, Tags) If Tags.Count > 0 Then Seen.Set()
        Dim First As New L400Device(Address, 4000)
        Control.Start()
        Control.AutoScanning = True
        First.GiveTag(Id)
        Assert.True(Seen.WaitOne(10000))
        ' The first reader is stopped and a second one starts at the same address and port; the
        ' control must find it again within 15 seconds.
        First.Stop()
        Using Second As New L400Device(Address, 4000)
            Second.GiveTag(Id)
            Assert.True(Seen.WaitOne(15000))
        End Using
        Control.ShutdownWithWait(5000)
    End Sub

    <Fact>
    Public Sub L400ControlWithUseUSBKeepsTheReaderOfTheFirstSerialPortThatAnswers()
        ' Mono's SerialPort.GetPortNames lists /dev/ttyUSB* links; the second link, a line with no reader, is tried after the first.
        Dim N As Integer = New Random().Next(1000, 9000)
        ' N is 1000 to 8999; the first link is joined to the reader, the second to none, and the
        ' control must settle on the first.
        Using Reader As New L400Device(), Found As New SocatPty("TCP:127.0.0.1:" & Reader.Port, "/dev/ttyUSB" & N), Later As New SocatPty(, "/dev/ttyUSB" & (N + 1))
            Assert.Equal(Id, FirstTagRead(New L400Control With {.UseUSB = True}, Reader, 15000))
        End Using
    End Sub

End Class
