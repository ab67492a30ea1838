Imports RenleTro.RFID.TagSys.S004
Imports StxE2Reader

Public Class S004Tests

    Private Const UID As ULong = &HE004010012345678UL

    <Fact>
    Public Sub S004CommDetectsTheChipAndRunsTheIso15693Set()
        Using Reader As New StxE2Device(StxE2Device.Families.S004), Pty As New SocatPty("TCP:127.0.0.1:" & Reader.Port)
            Reader.GiveTag(UID.ToString("X"))
            Dim S004 As New S004Comm(), Type As TagType, Tags As List(Of ULong) = Nothing, Info As RenleTro.RFID.ISO15693.TagInfo = Nothing, Data As Byte() = Nothing
            S004.Connect(Pty.PortName)
            Assert.True(S004.IsConnected)
            ' Chip detection fails with RFIsOff before TurnRFOn; once RF is on, both detection
            ' modes succeed.
            Assert.False(S004.DetectChipType(DetectionMode.DoNotReadID, Type))
            Assert.Equal(StatusCodes.RFIsOff, CType(S004.LastStatusCode, StatusCodes))
            Assert.True(S004.TurnRFOn() AndAlso S004.DetectChipType(DetectionMode.DoNotReadID, Type) AndAlso S004.DetectChipType(DetectionMode.ReadID, Type))
            Assert.Equal(TagType.ISO15693, Type)
            Assert.True(S004.ISOInventory(Tags))
            Assert.Equal({UID}, Tags)
            Assert.True(S004.ISOWriteSingleBlock(UID, 1, {1, 2, 3, 4}, 4, False) AndAlso S004.ISOReadSingleBlock(UID, 1, Data, 4))
            ' The S004 single-block read returns block 1's bytes in the reverse of the order
            ' written, while the buffer read below returns them in written order.
            Assert.Equal(New Byte() {4, 3, 2, 1}, Data)
            ' Two blocks from block 2 take bytes 5 to 12, so three blocks from block 1 give 12
            ' bytes, 1 to 12.
            Assert.True(S004.ISOWriteTagBuffer(2, 2, {5, 6, 7, 8, 9, 10, 11, 12}, 4, False) AndAlso S004.ISOReadTagBuffer(UID, 1, 3, Data, 4))
            Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CByte(i)), Data)
            ' 64 blocks of 4 bytes each give 256 bytes.
            Assert.True(S004.ISOReadTagBuffer(UID, 0, 64, Data, 4))
            Assert.Equal(256, Data.Length)
            Assert.True(S004.ISOLockBlock(UID, 1, False) AndAlso S004.ISOGetMultipleBlockSecurityStatus(UID, 0, 3, Data))
            Assert.Equal(New Byte() {0, 1, 0}, Data)
            Assert.False(S004.ISOWriteSingleBlock(1, {9, 9, 9, 9}, 4, False))
            Assert.Equal(&H12, CInt(S004.LastStatusCode))
            ' Here the UID goes to LockDSFID and not to LockAFI, the reverse of the S002 test, so
            ' each lock overload is used in one of the two tests.
            Assert.True(S004.ISOWriteAFI(UID, 7, False) AndAlso S004.ISOWriteDSFID(9, False) AndAlso S004.ISOLockAFI(False) AndAlso S004.ISOLockDSFID(UID, False))
            Assert.True(S004.ISOGetSystemInfo(Info))
            Assert.Equal({UID, 7UL, 9UL}, {Info.UID, CULng(Info.AFI), CULng(Info.DSFID)})
            S004.Disconnect()
        End Using
    End Sub

End Class
