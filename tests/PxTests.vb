Imports System.Threading
Imports RenleTro
Imports RenleTro.RFID.TagSys.Px
Imports StxE2Reader

Public Class PxTests

    ''' <summary>
    ''' UID.ToString("X") gives "E004010012345678", the text handed to the device, which the
    ''' inventories must return as this same number.
    ''' </summary>
    Private Const UID As ULong = &HE004010012345678UL

    <Fact>
    Public Sub PxCommRunsTheReaderCommandsOverEthernet()
        Using Reader As New StxE2Device(StxE2Device.Families.Px)
            ' Level and IO are both Byte. The ByRef arguments start as Nothing and are filled by
            ' the calls that succeed.
            Dim Px As New PxComm(), Level, IO As Byte, Value As String = Nothing, Type As TagType, Tags As List(Of ULong) = Nothing
            Px.ConnectEthernet("127.0.0.1", Reader.Port)
            Assert.True(Px.IsConnected)
            Assert.Equal({"STANDIN", "1.0"}, {Px.ReaderIdentification, Px.FirmWareVersion})
            ' An inventory taken before RF is turned on fails, and LastStatusCode records the
            ' reason.
            Assert.False(Px.C270Inventory(Tags))
            Assert.Equal(StatusCodes.RFIsNotOn, CType(Px.LastStatusCode, StatusCodes))
            ' AndAlso stops at the first call that fails, so Level is compared only after
            ' PowerSupplyLevel has filled it.
            Assert.True(Px.ResetReader() AndAlso Px.TurnRFOn() AndAlso Px.PowerSupplyLevel(Level) AndAlso Level = 12)
            Assert.True(Px.getStandAloneSettings(1, Value))
            Assert.Equal("ID:", Value)
            Assert.True(Px.SetIO(True) AndAlso Px.GetIO(IO) AndAlso IO = 1)
            Reader.GiveTag(UID.ToString("X"))
            ' The tag goes into the field only now, so the chip-type check and the second
            ' inventory are the first commands to see it.
            Assert.True(Px.DetectChipType(False, Type) AndAlso Type = TagType.ISO15693)
            Assert.True(Px.C270Inventory(Tags))
            Assert.Equal({UID}, Tags)
            Assert.True(Px.TurnRFOff())
            Px.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub PxCommRunsTheIso15693SetOverSerial()
        Using Reader As New StxE2Device(StxE2Device.Families.Px), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            Dim Px As New PxComm(), Tags As List(Of ULong) = Nothing, Info As RenleTro.RFID.ISO15693.TagInfo = Nothing, Data As Byte() = Nothing
            Px.Connect(Pty.PortName)
            Assert.True(Px.TurnRFOn() AndAlso Px.ISOInventory(Tags))
            Assert.Equal({UID}, Tags)
            ' A single-block read returns block 1's bytes in the reverse of the order written: {1,
            ' 2, 3, 4} comes back as {4, 3, 2, 1}.
            Assert.True(Px.ISOWriteSingleBlock(UID, 1, {1, 2, 3, 4}, 4, False) AndAlso Px.ISOReadSingleBlock(1, Data, 4))
            Assert.Equal(New Byte() {4, 3, 2, 1}, Data)
            ' Eight bytes written from block 2 fill blocks 2 and 3. Reading three blocks from
            ' block 1 through the buffer call returns them in written order, so the result is 1 to
            ' 12.
            Assert.True(Px.ISOWriteTagBuffer(UID, 2, 2, {5, 6, 7, 8, 9, 10, 11, 12}, 4, False) AndAlso Px.ISOReadTagBuffer(UID, 1, 3, Data))
            Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CByte(i)), Data)
            Assert.True(Px.ISOLockBlock(UID, 1, False) AndAlso Px.ISOGetMultipleBlockSecurityStatus(UID, 0, 3, Data))
            ' There is one status byte for each of blocks 0, 1 and 2, and only block 1 is locked.
            Assert.Equal(New Byte() {0, 1, 0}, Data)
            ' The overload without a UID writes block 1 again. Block 1 is now locked, so the write
            ' fails with status &H12.
            Assert.False(Px.ISOWriteSingleBlock(1, {9, 9, 9, 9}, 4, False))
            Assert.Equal(&H12, Px.LastStatusCode)
            Assert.True(Px.ISOWriteAFI(7, False) AndAlso Px.ISOWriteDSFID(UID, 9, False) AndAlso Px.ISOLockAFI(UID, False) AndAlso Px.ISOLockDSFID(False))
            Assert.True(Px.ISOGetSystemInfo(Info))
            Assert.Equal({UID, 7UL, 9UL}, {Info.UID, CULng(Info.AFI), CULng(Info.DSFID)})
            Px.Disconnect()
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PxControlAutoScanningRaisesTheTagsInTheField(ByVal Ethernet As Boolean)
        Using Reader As New StxE2Device(StxE2Device.Families.Px), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            ' Over Ethernet the control connects straight to the device's port. Otherwise it goes
            ' through the pty.
            Dim Control As PxControl = If(Ethernet, New PxControl("127.0.0.1", Reader.Port, "gate"), New PxControl(Pty.PortName, "gate"))
            Dim Got As List(Of ULong) = Nothing, Done As New ManualResetEvent(False)
            AddHandler Control.RFIDTagsRead, Sub(s, Tags)
                                                 ' Scans that see no tag are ignored, so only a read
                                                 ' that includes the tag ends the wait.
                                                 If Tags.Count = 0 Then Return
                                                 Got = Tags
                                                 Done.Set()
                                             End Sub
            Control.Start()
            Control.AutoScanning = True
            Assert.True(Done.WaitOne(10000))
            ' Scanning is stopped before the assertion, so no later event replaces Got.
            Control.StopWithWait()
            Assert.Equal({UID}, Got)
        End Using
    End Sub

End Class
