Imports RenleTro.RFID.FEIG.LR200

' The FEIG LR200 driver on a serial line: a socat pty joined to the LR200 stand-in at bus address 7.
Public Class LR200Tests
    Implements IDisposable

    ''' <summary>
    ''' The server and the driver share bus address 7, so the driver's frames are addressed to this
    ''' server.
    ''' </summary>
    Private ReadOnly Stand As New LR200Reader.ReaderServer With {.Address = 7}
    Private ReadOnly Pty As SocatPty
    Private ReadOnly Reader As New LR200Comm With {.Address = 7}

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own server, pty and open driver;
    ''' the pty comes after Start because it needs Stand.Port.
    ''' </summary>
    Public Sub New()
        Stand.Start(0)
        Pty = New SocatPty("TCP:127.0.0.1:" & Stand.Port)
        Reader.Open(Pty.PortName)
    End Sub

    ''' <summary>
    ''' Teardown runs in reverse order of setup: driver, then pty, then server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Reader.Close()
        Pty.Dispose()
        Stand.Stop()
    End Sub

    ''' <summary>
    ''' Test UIDs differ only in the last byte; N must stay within 0 to 255 for CByte.
    ''' </summary>
    Private Shared Function Uid(ByVal N As Integer) As Byte()
        Return {&HE0, 4, 1, 0, 0, 0, 0, CByte(N)}
    End Function

    ''' <summary>
    ''' Closing the driver also switches the server's RF field off.
    ''' </summary>
    <Fact> Public Sub OpenAndCloseTurnRFOff()
        Assert.True(Reader.IsOpen)
        Reader.Close()
        Assert.False(Reader.IsOpen)
        Assert.False(Stand.RFOn)
    End Sub

    <Fact> Public Sub SystemCommands()
        Dim Cfg() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14}, Back() As Byte = Nothing
        Stand.ReaderId = &H12345678UI
        Assert.True(Reader.ReaderLogin(&H12345678UI))
        ' The 14 bytes go to RAM and are saved to EEPROM; resetting RAM to defaults then reads
        ' back zeros.
        Assert.True(Reader.WriteConfiguration(3, CfgLocation.RAM, Cfg))
        Assert.True(Reader.SaveConfigurationToEEPROM())
        Assert.True(Reader.SetDefaultConfiguration(CfgLocation.RAM))
        Assert.True(Reader.ReadConfiguration(3, CfgLocation.RAM, Back))
        Assert.Equal(New Byte(13) {}, Back)
        ' After CPUReset the saved configuration is loaded again, so the read gives the written
        ' bytes.
        Assert.True(Reader.CPUReset())
        Assert.True(Reader.ReadConfiguration(3, CfgLocation.RAM, Back))
        Assert.Equal(Cfg, Back)
        Assert.True(Reader.SetSystemTimer(New TimeSpan(0, 13, 45, 7, 250)))
        ' 13:45:07.250 is packed as hours &H0D, minutes &H2D and 7250 milliseconds (&H1C52) in the
        ' low 16 bits.
        Assert.Equal(&HD2D1C52UI, Stand.SystemTimer)
        Assert.True(Reader.BaudRateDetection())
        Assert.True(Reader.GetSoftwareVersion())
        Assert.Equal("02-16-05", Reader.SoftwareRevision)
    End Sub

    <Fact> Public Sub RFCommands()
        Dim Min, Avg, Max As UShort
        Assert.True(Reader.RFOnOff(False))
        Assert.False(Stand.RFOn)
        ' RFReset turns the field back on after it was switched off.
        Assert.True(Reader.RFReset())
        Assert.True(Stand.RFOn)
        Assert.True(Reader.SetNoiseLevel(300, 400, 500))
        Assert.True(Reader.GetNoiseLevel(Min, Avg, Max))
        Assert.Equal({300US, 400US, 500US}, {Min, Avg, Max})
    End Sub

    <Fact> Public Sub ISO15693InventoryAndTagStates()
        Dim Found As List(Of LR200Comm.ISOTransponderData) = Nothing
        ' With no tags the inventory fails and LastStatus is NoTransponder.
        Assert.False(Reader.ISO15693Inventory(Found))
        Assert.Equal(StatusCode.NoTransponder, Reader.LastStatus)
        For N As Integer = 1 To 25 : Stand.AddTag(Uid(N)) : Next     ' more than one reply holds
        Assert.True(Reader.ISO15693Inventory(Found))
        ' UIDs come back in the order they were added.
        Assert.Equal(Enumerable.Range(1, 25).Select(AddressOf Uid), Found.Select(Function(T) T.UID))
        ' StayQuiet takes tag 1 out of inventories; selecting it and resetting the selected tag to
        ' ready brings it back, so the count goes 24, then 25.
        Assert.True(Reader.ISO15693StayQuiet(Uid(1)))
        Assert.True(Reader.ISO15693Inventory(Found))
        Assert.Equal(24, Found.Count)
        Assert.True(Reader.ISO15693Select(Uid(1)))
        Assert.True(Reader.ISO15693ResetToReady(ISOMode.Selected, Nothing))
        Assert.True(Reader.ISO15693Inventory(Found))
        Assert.Equal(25, Found.Count)
    End Sub

    <Fact> Public Sub ISO15693TagMemory()
        Dim Data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}, Back() As Byte = Nothing, Sec() As Byte = {}
        Dim Info As New LR200Comm.ISOSystemInfo
        Stand.AddTag(Uid(1))
        ' The eight bytes fill two 4-byte blocks starting at block 2, as the read below shows.
        Assert.True(Reader.ISO15693WriteMultipleBlocks(ISOMode.Addressed, Uid(1), 2, 2, 4, Data))
        ' Block 3 is locked without addressing, so the later write to it fails with BlockIsLocked.
        Assert.True(Reader.ISO15693LockMultipleBlocks(ISOMode.NonAddressed, Nothing, 3, 1))
        Assert.False(Reader.ISO15693WriteMultipleBlocks(ISOMode.Addressed, Uid(1), 3, 1, 4, {9, 9, 9, 9}))
        Assert.Equal(StatusCode.ISO15693Error, Reader.LastStatus)
        Assert.Equal(ISOErrorCode.BlockIsLocked, Reader.LastISO15693Error)
        Assert.True(Reader.ISO15693ReadMultipleBlocks(ISOMode.Addressed, Uid(1), 2, 2, Back, Sec))
        Assert.Equal(Data, Back)
        ' Sec holds one security byte per block read: block 2 open (0), block 3 locked (1).
        Assert.Equal(New Byte() {0, 1}, Sec)
        Assert.True(Reader.ISO15693GetMultipleBlockSecurityStatus(ISOMode.Addressed, Uid(1), 1, 3, Sec))
        ' Blocks 1 to 3 give 0, 0, 1, with only block 3 locked.
        Assert.Equal(New Byte() {0, 0, 1}, Sec)
        Assert.True(Reader.ISO15693WriteAFI(ISOMode.Addressed, Uid(1), &H12))
        Assert.True(Reader.ISO15693LockAFI(ISOMode.Addressed, Uid(1)))
        ' Once AFI is locked, a further AFI write fails.
        Assert.False(Reader.ISO15693WriteAFI(ISOMode.Addressed, Uid(1), 0))
        Assert.True(Reader.ISO15693WriteDSFID(ISOMode.Addressed, Uid(1), &H34))
        Assert.True(Reader.ISO15693LockDSFID(ISOMode.Addressed, Uid(1)))
        Assert.True(Reader.ISO15693GetSystemInformation(ISOMode.Addressed, Uid(1), Info))
        Assert.Equal(Uid(1), Info.UID)
        Assert.Equal({&H12, &H34, 112}, {Info.AFI, Info.DSFID, Info.TotalMemory})
        ' 1024 = (3 + 1) * (255 + 1).
        Assert.Equal(1024, New LR200Comm.ISOSystemInfo With {.BlockSize = 3, .NumBlocks = 255}.TotalMemory)
    End Sub

End Class
