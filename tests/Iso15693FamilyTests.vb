Imports RenleTro.RFID.Infineon
Imports RenleTro.RFID.ISO15693
Imports RenleTro.RFID.KSW
Imports RenleTro.RFID.NXP
Imports RenleTro.RFID.TagSys.Px
Imports RenleTro.Utility
Imports StxE2Reader

' Each maker's commands go through PxComm's ISO command call to a tag of that maker in the stand-in's field.
Public Class Iso15693FamilyTests

    ''' <summary>
    ''' Opens PxComm on the reader's local TCP port and turns the RF field on, which each test needs
    ''' before sending ISO commands.
    ''' </summary>
    Private Shared Function Connect(ByVal Reader As StxE2Device) As PxComm
        Dim Px As New PxComm()
        Px.ConnectEthernet("127.0.0.1", Reader.Port)
        Assert.True(Px.TurnRFOn())
        Return Px
    End Function

    ''' <summary>
    ''' WaitReply makes ISOCmdExec wait for the tag's answer, which comes back through the ByRef
    ''' response; a failed exchange fails the test here.
    ''' </summary>
    Private Shared Function Send(ByVal Px As PxComm, ByVal Cmd As ISO15693Command) As ISO15693Response
        Dim Rsp As ISO15693Response = Nothing
        Assert.True(Px.ISOCmdExec(PxISO15693CommandFlags.WaitReply, Cmd, Rsp))
        Return Rsp
    End Function

    <Fact>
    Public Sub NxpSliCommandsAreAnsweredByAnSliTag()
        ' UID.ToString("X") gives the 16 hex digits E004010012345678, the tag the reader is given.
        Const UID As ULong = &HE004010012345678UL
        Using Reader As New StxE2Device(StxE2Device.Families.Px)
            ' GiveTag returns the tag object, so the test can check its EAS flag directly.
            Dim Tag = Reader.GiveTag(UID.ToString("X")), Px As PxComm = Connect(Reader), Random As UShort, Status As Byte() = Nothing, ErrorCode As Byte
            Assert.True(SLI.ParseSetEAS(Send(Px, SLI.BuildSetEAS(UID))) AndAlso Tag.EAS)
            ' ResetEAS is built without the UID and still reaches the one tag in the field.
            Assert.True(SLI.ParseResetEAS(Send(Px, SLI.BuildResetEAS())) AndAlso Not Tag.EAS)
            Assert.True(SLI.ParseLockEAS(Send(Px, SLI.BuildLockEAS(UID))))
            ' After LockEAS a further SetEAS is refused; the parser returns False and puts the
            ' tag's error byte, &H12, in ErrorCode.
            Assert.False(SLI.ParseSetEAS(Send(Px, SLI.BuildSetEAS()), ErrorCode))
            Assert.Equal(&H12, CInt(ErrorCode))
            Assert.True(SLI.ParseGetRandomNumber(Send(Px, SLI.BuildGetRandomNumber(UID)), Random))
            ' Multiplying the 16-bit random number by &H10001 repeats it in both halves of a
            ' 32-bit value, e.g. &H1234 gives &H12341234.
            Assert.True(SLI.ParseSetPassword(Send(Px, SLI.BuildSetPassword(UID, SLI.PasswordIdentifier.Read, Random * &H10001UI))))
            Assert.True(SLI.ParseWritePassword(Send(Px, SLI.BuildWritePassword(UID, SLI.PasswordIdentifier.Read, 1234UI))))
            Assert.True(SLI.ParseLockPassword(Send(Px, SLI.BuildLockPassword(UID, SLI.PasswordIdentifier.Read))))
            Assert.True(SLI.Parse64bitPasswordProtection(Send(Px, SLI.Build64bitPasswordProtection(UID))))
            Assert.True(SLI.ParseProtectPage(Send(Px, SLI.BuildProtectPage(UID, 2, SLI.ProtectionStatus.WritePassword))))
            Assert.True(SLI.ParseLockPageProtection(Send(Px, SLI.BuildLockPageProtection(2))))
            ' After page 2 is protected with the write password, the first protection status byte
            ' read back is &H12.
            Assert.True(SLI.ParseGetMultipleBlockProtectionStatus(Send(Px, SLI.BuildGetMultipleBlockProtectionStatus(UID, 2, 1)), Status))
            Assert.Equal(&H12, Status(0))
            Assert.True(SLI.ParseInventoryPageRead(Send(Px, SLI.BuildInventoryPageRead(1, 2))))
            ' The fast form takes one more leading argument, and its answer is read by the same
            ' ParseInventoryPageRead.
            Assert.True(SLI.ParseInventoryPageRead(Send(Px, SLI.BuildFastInventoryPageRead(0, 1, 2))))
            Px.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub InfineonMyDVicinityCommandsAreAnsweredByAMyDTag()
        Const UID As ULong = &HE005000012345678UL
        Using Reader As New StxE2Device(StxE2Device.Families.Px)
            Reader.GiveTag(UID.ToString("X"))
            Dim Px As PxComm = Connect(Reader), Data As ULong
            ' BitConverter.GetBytes turns the 64-bit value into the eight bytes written to block
            ' 3; ParseRead rebuilds a ULong, so the round trip is checked by value.
            Assert.True(myDVicinity.ParseWrite(Send(Px, myDVicinity.BuildWrite(UID, 3, BitConverter.GetBytes(&H1122334455667788UL)))))
            Assert.True(myDVicinity.ParseRead(Send(Px, myDVicinity.BuildRead(3)), Data))
            Assert.Equal(&H1122334455667788UL, Data)
            ' The single-byte write is only checked for success; the next call overwrites block 3
            ' and returns what it then holds.
            Assert.True(myDVicinity.ParseWriteByte(Send(Px, myDVicinity.BuildWriteByte(UID, 3, 7, &H99))))
            Assert.True(myDVicinity.ParseWriteAndReread(Send(Px, myDVicinity.BuildWriteAndReread(3, BitConverter.GetBytes(5UL))), Data))
            Assert.Equal(5UL, Data)
            ' The restricted write to block 4 is only checked for success; the restricted
            ' write-and-reread on block 3 returns the new value 6.
            Assert.True(myDVicinity.ParseRestrictedWrite(Send(Px, myDVicinity.BuildRestrictedWrite(UID, 4, 7UI))))
            Assert.True(myDVicinity.ParseRestrictedWriteAndReread(Send(Px, myDVicinity.BuildRestrictedWriteAndReread(3, 6UI)), Data))
            Assert.Equal(6UL, Data)
            Px.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub KswVarioSensLoggerIsSetUpStartedAndReadBack()
        Const UID As ULong = &HE017000012345678UL
        Using Reader As New StxE2Device(StxE2Device.Families.Px)
            Reader.GiveTag(UID.ToString("X"))
            Dim Px As PxComm = Connect(Reader), Log As VarioSens.LogState = Nothing, Timer As VarioSens.TimerState = Nothing, State As VarioSens.TagState = Nothing
            Dim Block As Byte() = Nothing, ErrorCode As Byte, Mode As New BitSet(32), Interval As New BitSet(32), Start As New BitSet(32)
            ' The Level1 password is set to 4321; a wrong password 1 is then refused with
            ' WrongPassword and the right one accepted.
            Assert.True(VarioSens.ParseSetPassword(Send(Px, VarioSens.BuildSetPassword(UID, VarioSens.KSWPassword.Level1, 4321UI))))
            Assert.False(VarioSens.ParseVerifyPassword(Send(Px, VarioSens.BuildVerifyPassword(VarioSens.KSWPassword.Level1, 1UI)), ErrorCode))
            Assert.Equal(VarioSens.ErrorId.WrongPassword, CType(ErrorCode, VarioSens.ErrorId))
            Assert.True(VarioSens.ParseVerifyPassword(Send(Px, VarioSens.BuildVerifyPassword(UID, VarioSens.KSWPassword.Level1, 4321UI))))
            ' Init with 8 is read back later as NumberUserBlocks = 8.
            Assert.True(VarioSens.ParseInit(Send(Px, VarioSens.BuildInit(UID, 8))))
            ' The log interval 60 sits in bits 31 to 18 of the timer word and comes back as
            ' LogInterval.
            Interval.SetBits(60UL, 31, 18)
            Assert.True(VarioSens.ParseSetLogTimer(Send(Px, VarioSens.BuildSetLogTimer(Interval))))
            ' The log mode goes in bits 1 to 0; raw 600 in bits 19 to 10 and raw 200 in bits 29 to
            ' 20 come back as the limits 30.0 and -10.0.
            Mode.SetBits(CULng(VarioSens.LogState.LogMode.AllValues), 1, 0)
            Mode.SetBits(600UL, 19, 10)
            Mode.SetBits(200UL, 29, 20)
            Assert.True(VarioSens.ParseSetLogMode(Send(Px, VarioSens.BuildSetLogMode(UID, Mode))))
            ' 1700000000 in all 32 bits comes back as StartTime, the moment that many seconds
            ' after the Unix epoch.
            Start.SetBits(1700000000UL, 31, 0)
            Assert.True(VarioSens.ParseStartLog(Send(Px, VarioSens.BuildStartLog(UID, Start))))
            Assert.True(VarioSens.ParseGetLogState(Send(Px, VarioSens.BuildGetLogState(UID)), Log))
            ' One measurement has been logged, and NextBlock is 17, the block after block &H10
            ' read further down.
            Assert.Equal({60, 1, 17}, {CInt(Log.LogInterval), CInt(Log.NumberOfMeasurements), CInt(Log.NextBlock)})
            Assert.Equal({30.0, -10.0}, {Log.UpperLimit, Log.LowerLimit})
            Assert.True(Log.InitSuccess AndAlso Log.LoggingMode = VarioSens.LogState.LogMode.AllValues AndAlso Log.StartTime = #11/14/2023 10:13:20 PM#)
            Assert.True(VarioSens.ParseGetTimerState(Send(Px, VarioSens.BuildGetTimerState(UID)), Timer) AndAlso Timer.StartFlag = 1)
            ' Compared to six decimal places, since ComputeBatteryVoltage gives a Double.
            Assert.Equal(1.4, Log.ComputeBatteryVoltage(Timer.BatteryVoltageLevel), 6)
            Assert.True(VarioSens.ParseGetState(Send(Px, VarioSens.BuildGetState()), State) AndAlso State.NumberUserBlocks = 8)
            Assert.True(VarioSens.ParseGetOneBlock(Send(Px, VarioSens.BuildGetOneBlock(UID, 9)), Block))
            ' Block 9 holds exactly the bytes the log timer was set to.
            Assert.Equal(Interval.GetBytes(), Block)
            ' PxComm's own multiple-block read fetches block &H10, where the one measurement lies.
            Assert.True(Px.ISOReadMultipleBlocks(&H10, 1, Block, 4))
            ' ComputeTemp turns the raw first measurement into 15.0.
            Assert.Equal(15.0, Log.ComputeTemp(New VarioSens.MeasurementData(Block).MeasurementData1))
            Assert.True(VarioSens.ParseTimerSync(Send(Px, VarioSens.BuildTimerSync(UID))) AndAlso VarioSens.ParseGetVoltage(Send(Px, VarioSens.BuildGetVoltage())))
            ' After SetPassive the non-addressed state request shows the log stopped.
            Assert.True(VarioSens.ParseSetPassive(Send(Px, VarioSens.BuildSetPassive(UID))) AndAlso VarioSens.ParseGetLogState(Send(Px, VarioSens.BuildGetLogState()), Log))
            Assert.True(Log.LogStopped)
            Px.Disconnect()
        End Using
    End Sub

End Class
