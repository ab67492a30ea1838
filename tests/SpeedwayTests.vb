Imports System.Collections.Concurrent
Imports RenleTro.RFID.Impinj

' Run alone: the driver's 1 s connect and 3 s status waits rest on thread-pool callbacks, which
' tests running beside them can hold up under Mono.
<CollectionDefinition("Speedway", DisableParallelization:=True)>
Public Class SpeedwayCollection
End Class

<Collection("Speedway")>
Public Class SpeedwayTests

    ''' <summary>
    ''' Starts the simulated reader, connects on the loopback address and, unless Boot is False,
    ''' boots the modem; each step is asserted, so a failure shows here and not later.
    ''' </summary>
    Private Shared Function Connected(ByVal Reader As SpeedwayReader, Optional ByVal Boot As Boolean = True) As Speedway
        Reader.Start()
        Dim Driver As New Speedway()
        Assert.True(Driver.ConnectAndWait("127.0.0.1", Reader.Port))
        If Boot Then Assert.True(Driver.BootModemAndWait())
        Return Driver
    End Function

    ''' <summary>The last EPC word of the next Count tags reported, "!" after a halted one.</summary>
    Private Shared Function Reported(ByVal Seen As BlockingCollection(Of InventoryNtf), ByVal Count As Integer) As String
        ' Each notification is waited for up to 5 s; on a timeout the loop stops and the string
        ' comes out short, so a missing report fails the comparison instead of hanging.
        Dim Words As New List(Of String)
        Dim Ntf As InventoryNtf = Nothing
        For I As Integer = 1 To Count
            If Not Seen.TryTake(Ntf, 5000) Then Exit For
            ' Substring(20) keeps the last four hex digits of a 24-digit EPC, for example 0001
            ' from 300833B2DDD9014000000001.
            Words.Add(Ntf.EPCString.Substring(20) & If(Ntf.ModemIsHalted, "!", ""))
        Next
        Return String.Join(" ", Words)
    End Function

    <Fact>
    Public Sub ConnectAndWaitReadsIdentityAndStateAndTellsAFailedConnection()
        Dim Reader As New SpeedwayReader()
        ' The modem is not booted here, so the state and refusal checks below see it off.
        Dim Driver As Speedway = Connected(Reader, False)
        Dim Mcs As String = Nothing, Ocs As String = Nothing, Info As ReaderInformation, State As ModemStates
        Assert.True(Driver.GetMCSVersion(Mcs))
        Assert.Equal("2.1.3.0", Mcs)
        Assert.True(Driver.GetReaderInfo(Info))
        Assert.Equal("2.1.3.0", Info.FPGAVersionAsString)
        Assert.True(Driver.GetState(State))
        Assert.Equal(ModemStates.Off, State)
        ' The reader refuses operating commands while its modem is off.
        Assert.False(Driver.GetOCSVersion(Ocs))
        Assert.Equal(CInt(CommandStatusCodes.InvalidCommand), Driver.LastCommandReturnCode)
        ' It serves one client: a second one is told that the connection failed.
        Assert.False(New Speedway().ConnectAndWait("127.0.0.1", Reader.Port))
        Driver.Disconnect()
        Assert.False(Driver.IsConnected)
        Reader.Stop()
    End Sub

    <Fact>
    Public Sub BootsConfiguresRadioAndReportsThenShutsDown()
        Dim Reader As New SpeedwayReader()
        Dim Driver As Speedway = Connected(Reader)
        Dim Ocs As String = Nothing, P1, P2, P3, P4, Working, Flush As Byte, Antennas() As Boolean = Nothing, State As ModemStates
        Assert.True(Driver.GetOCSVersion(Ocs))
        Assert.True(Driver.SetRegulatoryRegionAndWait(RegulatoryRegion.ETSI_EN_302_208_LBT))
        Assert.True(Driver.SetTxPower(&H80, &H90, &H44, &HC6))
        Assert.True(Driver.GetTxPower(P1, P2, P3, P4))
        ' Each transmit power byte reads back as set.
        Assert.Equal({&H80, &H90, &H44, &HC6}, {P1, P2, P3, P4})
        Assert.True(Driver.SetAntenna({True, True}))
        Assert.True(Driver.GetAntenna(Antennas))
        ' Two antennas are given and four are returned, the last two False.
        Assert.Equal({True, True, False, False}, Antennas)
        Assert.True(Driver.CheckAntennaWithWait(Working))
        ' With the two antennas enabled above, the check reports 3 in Working.
        Assert.Equal(CByte(3), Working)
        Assert.True(Driver.SetGen2Params(SessionCode.Session1, AutoSetCode.UseModeIdFromApplication, ModeIdCode.MaxMiller, InventorySearchModeCode.SingleTargetInventory))
        Assert.True(Driver.SetRxConfig(1, New SByte() {-70, -70, -70, -70}))
        Assert.True(Driver.SetInventoryReport(True, True))
        Assert.True(Driver.SetStatusReport(True))
        Assert.True(Driver.SetTCPConnectionOptions(1))
        Assert.True(Driver.GetTCPConnectionOptions(Flush))
        Assert.Equal(CByte(1), Flush)
        Assert.True(Driver.ShutdownModem())
        Assert.True(Driver.GetState(State))
        ' After ShutdownModem, the state reads Off again.
        Assert.Equal(ModemStates.Off, State)
        Driver.Disconnect()
        Reader.Stop()
    End Sub

    <Fact>
    Public Sub InventoryReportsTagsPlainFilteredAndHaltedUntilStopped()
        Dim Reader As New SpeedwayReader()
        For Each Epc As String In {"300833B2DDD9014000000001", "300833B2DDD9014000000002", "E28011052000000000000003"}
            Reader.AddTag(Epc)
        Next
        Dim Driver As Speedway = Connected(Reader)
        Dim Seen As New BlockingCollection(Of InventoryNtf)
        ' Notifications from the driver's event are queued, so Reported can take them in order
        ' with a timeout.
        AddHandler Driver.EvInventoryNtf, Sub(s, Ntf) Seen.Add(Ntf)
        ' Filter A: EPC bank, the first EPC byte (bit 32, after CRC and PC) is 30h.
        Dim Sgtin As New Speedway.InventoryFilter(0, 1, 32, 8, {&H30}, 0)
        Assert.True(Driver.Inventory())
        ' Plain inventory reports all three tags, in the order they were added.
        Assert.Equal("0001 0002 0003", Reported(Seen, 3))
        Assert.True(Driver.ModemStopAndWait())
        Assert.True(Driver.InventoryWithInventoryFilterA(Sgtin))
        ' Only the tags whose EPC starts with 30h pass filter A; the third starts with E2h.
        Assert.Equal("0001 0002", Reported(Seen, 2))
        Assert.True(Driver.ModemStopAndWait())
        Assert.True(Driver.InventoryWithHaltOnAny())
        ' HaltOnAny stops on the first tag and marks it halted; InventoryContinue then moves to
        ' the next tag, which is also halted.
        Assert.Equal("0001!", Reported(Seen, 1))
        Assert.True(Driver.InventoryContinue())
        Assert.Equal("0002!", Reported(Seen, 1))
        Assert.True(Driver.ModemStopAndWait())
        ' Halt filter A on the EPC's last word (EPC bank word 7).
        Assert.True(Driver.InventoryWithHaltFilterA(1, 7, &HFFFF, 3, 0))
        ' The value 3 matches only the last word 0003, so the first two tags are reported unhalted
        ' and the third halted.
        Assert.Equal("0001 0002 0003!", Reported(Seen, 3))
        Assert.True(Driver.ModemStopAndWait())
        ' Bit 112 is word 7 (112 / 16 = 7); the mask FFFF with value bytes 00 02 matches only tag
        ' 0002, and filter A already keeps out tag 0003.
        Assert.True(Driver.InventoryWithInventoryFilterAHaltFilterA(Sgtin, New Speedway.HaltFilter(0, 1, 112, 16, {&HFF, &HFF}, {0, 2}, 0)))
        Assert.Equal("0001 0002!", Reported(Seen, 2))
        Assert.True(Driver.ModemStopAndWait())
        ' Every report was taken, so nothing was reported after a stop.
        Assert.Equal(0, Seen.Count)
        Driver.Disconnect()
        Reader.Stop()
    End Sub

    <Fact>
    Public Sub TagWriteReadAndLockTheHaltedTag()
        Dim Reader As New SpeedwayReader()
        Reader.AddTag("300833B2DDD9014000000001")
        Dim Driver As Speedway = Connected(Reader)
        ' The halted tag is the one the write, read and lock below act on.
        Assert.True(Driver.InventoryWithHaltOnAny())
        Assert.True(Driver.TagWrite(3, 2, New UShort() {&H1234, &H5678}))
        Assert.Equal(TagWriteNtf.WriteResultCode.WriteSucceded, Driver.GetTagWriteNtf(2000).WriteResult)
        ' The read uses the write's first two arguments with a count of 2 and must return the two
        ' words written.
        Assert.True(Driver.TagRead(3, 2, 2, &H8765UI))
        Dim Read As TagReadNtf = Driver.GetTagReadNtf(2000)
        Assert.Equal(TagReadNtf.ReadResultCode.ReadSucceded, Read.ReadResult)
        Assert.Equal(New UShort() {&H1234, &H5678}, Read.ReadData)
        Assert.True(Driver.TagLock(&H802UI, 0))
        ' Each access result arrives as a notification, fetched with a 2 s wait.
        Assert.Equal(TagLockNtf.LockResultCode.LockSucceded, Driver.GetTagLockNtf(2000).LockResult)
        Assert.True(Driver.ModemStopAndWait())
        Driver.Disconnect()
        Reader.Stop()
    End Sub

End Class
