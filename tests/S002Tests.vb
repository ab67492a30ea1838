Imports System.Threading
Imports RenleTro.RFID.TagSys.S002
Imports StxE2Reader

Public Class S002Tests

    Private Const UID As ULong = &HE004010012345678UL

    <Fact>
    Public Sub S002CommIdentifiesAndSetsUpTheReaderOnItsSerialLine()
        ' The simulated reader is reached through socat, which joins the pseudo-terminal at
        ' Pty.PortName to the device's TCP port, so S002Comm talks to it as to a serial line.
        Using Reader As New StxE2Device(StxE2Device.Families.S002), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            ' T1 and T2 are both Byte, and the ByRef outputs IO and Setting start as Nothing until
            ' GetIO and GetStandaloneModeSetting fill them.
            Dim S002 As New S002Comm(), IO As S00xIO = Nothing, Setting As Byte() = Nothing, T1, T2 As Byte
            S002.Connect(Pty.PortName)
            Assert.True(S002.IsConnected)
            Assert.Equal({"STANDIN", "1.0.2"}, {S002.ReaderIdentification, S002.FirmWareVersion})
            ' Before TurnRFOn, a tag command fails and leaves RFIsNotOn in LastStatusCode, so RF
            ' has to be turned on before any tag command.
            Assert.False(S002.C210ReadTagId(0))
            Assert.Equal(StatusCodes.RFIsNotOn, CType(S002.LastStatusCode, StatusCodes))
            Assert.True(S002.TurnRFOn(False))
            ' With RF on but no tag given to the device, CheckTagPresent reports NoTag; after
            ' GiveTag with the UID in hex, it reports ISO15693.
            Assert.Equal(TagType.NoTag, S002.CheckTagPresent())
            Reader.GiveTag(UID.ToString("X"))
            Assert.Equal(TagType.ISO15693, S002.CheckTagPresent())
            Assert.True(S002.SetIO(New S00xIO With {.SignalDetectionPin = True, .VIO2 = True, .DIO1 = True}) AndAlso S002.GetIO(IO))
            ' Only the three pins set to True read back True; VIO1 and DIO2, which were not set,
            ' read back False.
            Assert.Equal({True, False, True, True, False}, {IO.SignalDetectionPin, IO.VIO1, IO.VIO2, IO.DIO1, IO.DIO2})
            Assert.True(S002.SetStandaloneMode(StandaloneModeParameter.HeaderString, {65, 66}))
            Assert.True(S002.GetStandaloneModeSetting(StandaloneModeParameter.HeaderString, Setting))
            Assert.Equal(New Byte() {65, 66}, Setting)
            Assert.True(S002.ISOSetAlikeWritingRequestTimings(5, 7) AndAlso S002.ISOGetAlikeWritingRequestTimings(T1, T2))
            Assert.Equal(New Byte() {5, 7}, {T1, T2})
            ' AndAlso stops at the first call that fails, so all three calls must succeed in this
            ' order: reset, RF on, RF off.
            Assert.True(S002.ResetReader() AndAlso S002.TurnRFOn(True) AndAlso S002.TurnRFOff())
            S002.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub S002CommReadsAndWritesC210C240AndC270Chips()
        Using Reader As New StxE2Device(StxE2Device.Families.S002), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            Dim S002 As New S002Comm(), Id210, Id240, Id270, Page As ULong, Pages As ULong() = Nothing
            S002.Connect(Pty.PortName)
            Assert.True(S002.TurnRFOn(False))
            ' The three chip families' ID reads each return the one UID given to the device.
            Assert.True(S002.C210ReadTagId(Id210) AndAlso S002.C240ReadTagId(Id240) AndAlso S002.C270UnselectedReadTag(Id270))
            Assert.Equal({UID, UID, UID}, {Id210, Id240, Id270})
            Dim Blocks As Byte() = Nothing
            ' Block 0, read through the C270 selected path, holds the UID's eight bytes in
            ' BitConverter's host byte order, so the expected array is built the same way.
            Assert.True(S002.C270SelectedReadBlock(0, 2, 0, Blocks))
            Assert.Equal(BitConverter.GetBytes(UID), Blocks)
            ' Page 2 of block 3 is written and then read alone; read as a whole block, it comes
            ' back as four pages with only page 2 set.
            Assert.True(S002.C240WriteBlockPage(3, 2, &H1122334455667788UL) AndAlso S002.C240ReadBlockPage(3, 2, Page))
            Assert.Equal(&H1122334455667788UL, Page)
            Assert.True(S002.C240ReadBlock(3, Pages))
            Assert.Equal({0UL, 0UL, &H1122334455667788UL, 0UL}, Pages)
            Assert.True(S002.C240CheckPassword(C240Password.Password0, 0))
            S002.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub S002CommRunsTheIso15693Set()
        Using Reader As New StxE2Device(StxE2Device.Families.S002), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            Dim S002 As New S002Comm(), Tags As List(Of ULong) = Nothing, Info As RenleTro.RFID.ISO15693.TagInfo = Nothing, Data As Byte() = Nothing
            S002.Connect(Pty.PortName)
            Assert.True(S002.TurnRFOn(False))
            Assert.True(S002.ISOInventory(Tags))
            Assert.Equal({UID}, Tags)
            ' Block 1 is written and read back unchanged; the 4 passed to both calls matches four
            ' bytes per block, as the ten-block read below bears out.
            Assert.True(S002.ISOWriteSingleBlock(UID, 1, {1, 2, 3, 4}, 4, False) AndAlso S002.ISOReadSingleBlock(UID, 1, Data, 4))
            Assert.Equal(New Byte() {1, 2, 3, 4}, Data)
            ' Nine blocks from block 2 take the 36 bytes 5 to 40, so with block 1 holding 1 to 4,
            ' a ten-block read from block 1 gives bytes 1 to 40.
            Assert.True(S002.ISOWriteTagBuffer(UID, 2, 9, Enumerable.Range(5, 36).Select(Function(i) CByte(i)).ToArray(), 4, False))
            Assert.True(S002.ISOReadTagBuffer(UID, 1, 10, Data) AndAlso S002.ISOReadMultipleBlocks(1, 1, Data, 4))
            ' This overload takes no UID and must return the same 40 bytes.
            Assert.True(S002.ISOReadTagBuffer(1, 10, Data))
            Assert.Equal(Enumerable.Range(1, 40).Select(Function(i) CByte(i)), Data)
            Assert.True(S002.ISOLockBlock(UID, 1, False) AndAlso S002.ISOGetMultipleBlockSecurityStatus(UID, 0, 3, Data))
            ' Security status for blocks 0 to 2: only block 1, locked just before, is marked 1.
            Assert.Equal(New Byte() {0, 1, 0}, Data)
            ' Writing the locked block through the overload without a UID fails, and the status is
            ' then checked.
            Assert.False(S002.ISOWriteSingleBlock(1, {9, 9, 9, 9}, 4, False))
            Assert.Equal(&H12, S002.LastStatusCode)
            Assert.True(S002.ISOWriteAFI(UID, 7, False) AndAlso S002.ISOWriteDSFID(9, False) AndAlso S002.ISOLockAFI(UID, False) AndAlso S002.ISOLockDSFID(False))
            ' After LockAFI, a second AFI write fails, and the system info still shows the AFI 7
            ' written before the lock.
            Assert.False(S002.ISOWriteAFI(8, False))
            Assert.True(S002.ISOGetSystemInfo(Info))
            Assert.Equal({UID, 7UL, 9UL}, {Info.UID, CULng(Info.AFI), CULng(Info.DSFID)})
            S002.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub S002ControlAutoScanningRaisesTheTagsInTheField()
        Using Reader As New StxE2Device(StxE2Device.Families.S002), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            Dim Control As New S002Control(Pty.PortName), Got As List(Of ULong) = Nothing, Done As New ManualResetEvent(False)
            ' Empty tag lists are skipped, so a scan that reads nothing does not end the wait; the
            ' first non-empty list is kept and Done is set.
            AddHandler Control.RFIDTagsRead, Sub(s, Tags)
                                                 If Tags.Count = 0 Then Return
                                                 Got = Tags
                                                 Done.Set()
                                             End Sub
            Control.Start()
            Control.AutoScanning = True
            Assert.True(Done.WaitOne(10000))
            ' The control is shut down before the assertion, so its scanning is stopped whatever
            ' Got holds.
            Control.ShutdownWithWait(5000)
            Assert.Equal({UID}, Got)
        End Using
    End Sub

    <Fact>
    Public Sub S002ControlOnAPortThatCannotOpenWaitsBetweenTriesAndShutsDown()
        ' The GUID gives a device path that does not exist, so every attempt to open the port
        ' fails.
        Dim Control As New S002Control("/dev/ttyNoSuchPort" & Guid.NewGuid().ToString("N")), Errors As Integer
        AddHandler Control.StatusChange, Sub(s, Status)
                                             ' Interlocked keeps the count correct if StatusChange
                                             ' is raised on another thread than the test's.
                                             If Status = S002Control.ReaderTask.Errored Then Interlocked.Increment(Errors)
                                         End Sub
        Control.Start()
        Control.AutoScanning = True
        Thread.Sleep(1500)
        Assert.True(Control.ShutdownWithWait(5000))
        ' In 1.5 s, at least one failed try must be reported and no more than 20, which bounds how
        ' quickly the control retries.
        Assert.InRange(Errors, 1, 20)
    End Sub

    <Fact>
    Public Sub AVariableLengthReplyIsCutWholeFromTheBytesAfterIt()
        ' Two tags' parts (count, data), FFh and the CRC; then the next reply.
        Dim Bytes As Byte() = {&HE, &H28, &HFF, 2, &HAA, &HBB, 1, &HCC, &HFF, 0, 0, &HE, &H28, 0, 0, 0}
        ' Parse takes the array by reference and cuts away the bytes of the reply it returns,
        ' leaving only the next reply's five bytes.
        Assert.NotNull(RenleTro.RFID.TagSys.StxE2Frame.Parse(Bytes))
        Assert.Equal(New Byte() {&HE, &H28, 0, 0, 0}, Bytes)
        ' Parts of more than 255 bytes in all fail to parse: the bytes are dropped, not kept to fail again.
        Bytes = New Byte() {&HE, &H28, &HFF, 200}.Concat(New Byte(199) {}).Concat({100}).Concat(New Byte(99) {}).Concat({&HFF, 0, 0}).ToArray()
        Assert.Null(RenleTro.RFID.TagSys.StxE2Frame.TryParse(Bytes))
        Assert.Empty(Bytes)
    End Sub

    <Fact>
    Public Sub ANotSecuredFrameIsSentWithNoCrc()
        Dim Frame As New RenleTro.RFID.TagSys.StxE2Frame(&H6) With {.Adrs = 1, .FrameId = &H28}
        Frame.SetData(New Byte() {&HAA})
        ' The expected bytes are the constructor's 6, the address 1, the frame id 28h, the data
        ' length 1 and the data byte, with nothing after them.
        Assert.Equal(New Byte() {6, 1, &H28, 1, &HAA}, Frame.GetFrameBytes())
    End Sub

End Class
