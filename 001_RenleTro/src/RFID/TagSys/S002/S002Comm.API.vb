' Drives a serial RFID reader by building S002Command frames, sending them over one StxE2
' transport and turning S002Response data into typed results. Connect opens the port and then runs
' UpdateReaderInfo, whose identification fills mReaderInfo; IsConnected needs both, and
' CheckReader later uses that record to refuse tag families the identified reader does not handle.
' Every reader exchange passes through TxCmdRxRsp, which throws if the port is closed, matches
' each reply to its command and leaves a status code in the shared mError that LastStatusCode and
' the message properties read. ISO15693 tag operations other than ISOInventory wrap an
' ISO15693Command in one generic reader command through ISOCmdExec, and many come as a pair: an
' addressed overload taking a UID and an unaddressed one. Results come back through ByRef
' parameters beside a Boolean success flag.
Imports RenleTro.Utility
Imports System.IO.Ports
Imports RenleTro.RFID.TagSys.S002.StxE2

Namespace RFID.TagSys.S002
Partial Public Class S002Comm

#Region "Local Constants, Data and Types"
    ''' <summary>
    ''' Identification record filled by UpdateReaderInfo: S00xType comes from the VersionQuery
    ''' reply, Version and ReaderType from the IdentifyReader reply. CheckReader, FirmWareVersion
    ''' and ReaderIdentification all read it.
    ''' </summary>
    Private Structure ReaderID
        Public S00xType As S00xReader
        Public ReaderType As String
        Public Version As String
    End Structure

    ''' <summary>
    ''' Baud rate Connect uses when the caller gives none.
    ''' </summary>
    Public Const DEFAULT_BAUD_RATE As Integer = 38400

    ''' <summary>
    ''' Reader type strings for comparison with mReaderInfo.ReaderType, the ASCII text of the
    ''' identification reply; CheckReader compares against S003_STANDARD, S003_LIBRARY and
    ''' S003_PRINTER.
    ''' </summary>
    Private Const S001_STANDARD As String = "LF"
    Private Const S001_R2 As String = "LF10149-S01R2"
    Private Const S002_READER As String = "LF10149"
    Private Const S003_STANDARD As String = "LF11662"
    Private Const S003_LIBRARY As String = "LF11501"
    Private Const S003_PRINTER As String = "LF11663"

    ''' <summary>
    ''' Single transport shared by every command: Connect opens it, Disconnect closes it, and
    ''' TxCmdRxRsp sends and receives on it.
    ''' </summary>
    Private mStxE2 As New StxE2
    ''' <summary>
    ''' Value handed to RxResponse for each reply wait in TxCmdRxRsp.
    ''' </summary>
    Private CMD_RESPONSE_TIME_OUT As Integer = 1000
    Private CMD_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.NOTADDRESSED
    ''' <summary>
    ''' Elapsed milliseconds of the latest TxCmdRxRsp, measured from before sending to after the
    ''' reply is checked; it is not updated when that call ends in its Catch.
    ''' </summary>
    Private mLastCommandTiming As Long
    ''' <summary>
    ''' True only after Connect both opened the port and identified the reader; IsConnected requires
    ''' it, so a port that opened but gave no usable identification still counts as disconnected.
    ''' </summary>
    Private mConnectionStatus As Boolean = False
    Private mReaderInfo As ReaderID
    ''' <summary>
    ''' Tag type from the most recent SetTagType reply; reset to NoTag at the start of each
    ''' SetTagType call and read by CheckTagPresent.
    ''' </summary>
    Private TT As TagType
#End Region

#Region "Communications Control"

    ''' <summary>
    '''     Creates a communication connection with the Reader.
    ''' </summary>
    ''' <param name="ComPort">COM Port Reader Is On</param>
    ''' <param name="BaudRate">Defaults To 38400, Can Be 9600</param>
    ''' <remarks>
    '''     If Baud Rate Is Not Specified, 38400 Is Used.  Baud Rate Should ONLY Be
    '''     Specified If A Different Baud Rate Is Used.
    ''' </remarks>
    Public Sub Connect(ByVal ComPort As String, Optional ByVal BaudRate As Integer = DEFAULT_BAUD_RATE)
        'A Connect Was Called, Connect To The Serial Port
        mStxE2.ConnectSerial(ComPort, BaudRate, Parity.None, 8, StopBits.One)

        'If The Connection Was Successful
        If mStxE2.IsConnected() Then
            ' Identification runs right after the port opens so that CheckReader has a reader type
            ' before any tag command. Its Boolean becomes the connection status, so a failed
            ' identification leaves IsConnected False even though Connect does not close the port.
            mConnectionStatus = UpdateReaderInfo()
        Else
            'No Connection
            mConnectionStatus = False
        End If
    End Sub

    ''' <summary>
    '''     Properly Disconnects From The Reader.  Must Be Called AFTER Connect To
    '''     Re-Connect Must Call Connect Again   
    ''' </summary>
    Public Sub Disconnect()
        ' Each step has its own Try so that a failure while turning RF off still lets the port
        ' close. TurnRFOff is sent only while IsConnected is True, because TxCmdRxRsp throws on a
        ' closed port.
        Try
            If IsConnected() Then TurnRFOff()
        Catch ex As Exception
        End Try
        Try
            mStxE2.Disconnect()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Identifies the reader in two exchanges and fills mReaderInfo, returning True only when both
    ''' replies have the expected shape. The VersionQuery reply must be exactly one data block of at
    ''' least four bytes. Throws InvalidOperationException through TxCmdRxRsp when the port is not
    ''' open.
    ''' </summary>
    Public Function UpdateReaderInfo() As Boolean

        Dim Cmd As S002Command, Rsp As S002Response
        Dim Success As Boolean = False

        Cmd = New S002Command(CommandId.VersionQuery)
        Rsp = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length > 3) Then
                'MAkeup Reader Info
                mReaderInfo = New ReaderID
                ' Only the fourth byte of this reply is kept; the rest is not read.
                mReaderInfo.S00xType = CType(Rsp.Data(0)(3), S00xReader)

                'Get Reader Version
                Cmd = New S002Command(CommandId.IdentifyReader)
                ' Rsp is reused; TxCmdRxRsp resets it to Nothing before this exchange. If this
                ' second exchange fails, mReaderInfo keeps the new S00xType but Version and
                ' ReaderType stay Nothing from the fresh ReaderID.
                If TxCmdRxRsp(Cmd, Rsp) Then
                    If (Not Rsp.Data Is Nothing) AndAlso _
                            (Rsp.Data.Count = 1) AndAlso _
                            (Rsp.Data(0).Length >= 9) Then
                        ' The first two bytes form major.minor in decimal; bytes 2 and 5 give
                        ' "2.5". Requiring at least nine bytes means ReaderType gets at least
                        ' seven characters.
                        mReaderInfo.Version = String.Format("{0}.{1}", Rsp.Data(0)(0), Rsp.Data(0)(1))
                        ' Everything after the two version bytes is read as ASCII; a reply of 2, 5
                        ' followed by the seven characters of S003_STANDARD sets ReaderType equal
                        ' to that constant, which CheckReader then matches.
                        mReaderInfo.ReaderType = System.Text.Encoding.ASCII.GetString(Rsp.Data(0), 2, Rsp.Data(0).Length - 2)
                        Success = True
                    End If
                End If
            End If
        End If

        Return Success
    End Function

    ''' <summary>
    '''     Tells The Reader To Re-Load Itself.
    ''' </summary>
    ''' <returns>True for Success or False for Failure</returns>
    ''' <remarks>
    '''     Do Not Send Any Further Commands To The Reader For 5 Seconds
    ''' </remarks>
    Public Function ResetReader() As Boolean

        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.ResetReader)
        Rsp = Nothing

        ' Success only means the reader acknowledged with a matching reply id; the reply's data is
        ' not inspected.
        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

    ''' <summary>
    '''     Turns On The Reader RF Transmission System.  This Method Disregards
    '''     Whether Or Not The Reader Is Setup As An IO Standalone Device.
    ''' </summary>
    Public Function TurnRFOn(ByVal LowPowerMode As Boolean) As Boolean

        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.RFOn)
        Rsp = Nothing

        ' Low-power mode is selected only by the presence of one extra data byte; otherwise the
        ' RFOn command goes out with an empty payload.
        If LowPowerMode Then
            Dim PwrModeData = New ByteWriter
            PwrModeData.Write(CByte(&H13))
            Cmd.SetData(PwrModeData.Data)
        End If

        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

    ''' <summary>
    '''     Turns Off The Reader RF Transmission System.
    ''' </summary>
    Public Function TurnRFOff() As Boolean

        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.RFOff)
        Rsp = Nothing

        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

#End Region

#Region "Session Management Commands"

    Public Function ScanRF(ByVal ScanChips As TagType, ByVal ReturnID As Boolean, _
                           ByVal ChangeReaderSetting As Boolean, ByRef RFTagType As TagType) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.ScanRF)
        Rsp = Nothing
        RFTagType = TagType.NoTag

        'FYI:  Not Tested
        Return sc
    End Function

    ''' <summary>
    ''' Sends DefineChipType with the requested type as its one data byte and records the answer in
    ''' TT. A reply of one empty data block still counts as success and leaves TT at NoTag; a reply
    ''' with a first byte sets TT to that byte read as a TagType.
    ''' </summary>
    Public Function SetTagType(ByVal RFTagType As TagType) As Boolean
        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.DefineChipType)
        Rsp = Nothing
        ' Cleared before sending so that CheckTagPresent never returns a type left over from an
        ' earlier call when this reply carries none.
        TT = TagType.NoTag
        Dim DataWriter As New ByteWriter
        DataWriter.Write(CByte(RFTagType))
        Cmd.SetData(DataWriter.Data)

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Not Rsp.IsError Then
                If Not (Rsp.Data Is Nothing) AndAlso _
                        (Rsp.Data.Count = 1) Then
                    If Rsp.Data(0).Length = 0 Then
                        'Success, But No Error Rtns
                        sc = True
                    Else
                        TT = CType(Rsp.Data(0)(0), TagType)
                        sc = True
                    End If
                End If
            Else
                mError = CType(Rsp.ErrId, Byte)
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Asks the reader to detect the chip type by defining CAuto, then returns the type SetTagType
    ''' stored in TT. NoTag comes back both when the command fails and when the reply names no type.
    ''' </summary>
    Public Function CheckTagPresent() As TagType
        If SetTagType(TagType.CAuto) Then
            Return TT
        End If
        Return TagType.NoTag
    End Function

    ''' <summary>
    ''' Reads the reader's IO configuration; the reply must be exactly one four-byte block, which
    ''' S00xIO.TryParse turns into IOStatus. IOStatus is Nothing whenever False is returned.
    ''' </summary>
    Public Function GetIO(ByRef IOStatus As S00xIO) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.GetIO)
        Rsp = Nothing
        IOStatus = Nothing

        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length = 4) Then
                IOStatus = S00xIO.TryParse(Rsp.Data(0))
                Success = True
            End If
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Encodes an S00xIO as two data bytes: the first is 0x02 when SignalDetectionPin is set and
    ''' 0x00 otherwise; the second packs VIO1 to VIO4 into bits 0 to 3 and DIO1 to DIO4 into bits 4
    ''' to 7. A Nothing argument returns False without contacting the reader.
    ''' </summary>
    Public Function SetIO(ByVal IOsetting As S00xIO) As Boolean

        Dim Params As Integer

        Dim Cmd As S002Command, Rsp As S002Response
        Cmd = New S002Command(CommandId.SetIO)
        Rsp = Nothing

        If IOsetting Is Nothing Then
            Return False
        Else
            Dim IOConfigPins = New ByteWriter
            If IOsetting.SignalDetectionPin Then
                IOConfigPins.Write(CByte(&H2))
            Else
                IOConfigPins.Write(CByte(&H0))
            End If

            ' Worked example: VIO1, VIO3 and DIO2 set give 0x01 + 0x04 + 0x20 = 0x25. Each flag
            ' adds a distinct bit, so the sum stays within 0xFF and CByte cannot overflow.
            Params = 0
            If IOsetting.VIO1 Then Params += &H1
            If IOsetting.VIO2 Then Params += &H2
            If IOsetting.VIO3 Then Params += &H4
            If IOsetting.VIO4 Then Params += &H8
            If IOsetting.DIO1 Then Params += &H10
            If IOsetting.DIO2 Then Params += &H20
            If IOsetting.DIO3 Then Params += &H40
            If IOsetting.DIO4 Then Params += &H80
            IOConfigPins.Write(CByte(Params))
            Cmd.SetData(IOConfigPins.Data)
        End If

        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

#End Region

#Region "Standalone Mode Commands"

    ''' <summary>
    ''' The payload is the parameter id byte followed by Setting exactly as given; its length and
    ''' content are not checked here, so the reader's reply alone decides success.
    ''' </summary>
    Public Function SetStandaloneMode(ByVal Paramater As StandaloneModeParameter, ByVal Setting As Byte()) As Boolean
        Dim Cmd As New S002Command(CommandId.SetStandAloneMode)
        Dim Rsp As S002Response = Nothing
        Dim CommandData = New ByteWriter

        CommandData.Write(CByte(Paramater))
        CommandData.Write(Setting)
        Cmd.SetData(CommandData.Data)

        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

    ''' <summary>
    ''' Sends only the parameter id and returns the reply's single data block through ArrayEx.Clone.
    ''' Setting is left as the caller passed it when the exchange fails or the reply holds other
    ''' than one block.
    ''' </summary>
    Public Function GetStandaloneModeSetting(ByVal Paramater As StandaloneModeParameter, ByRef Setting As Byte()) As Boolean
        Dim sc As Boolean = False
        Dim Cmd As New S002Command(CommandId.GetStandAloneMode)
        Dim Rsp As S002Response = Nothing
        Dim CommandData = New ByteWriter

        CommandData.Write(CByte(Paramater))
        Cmd.SetData(CommandData.Data)

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.Data.Count = 1 Then
                Setting = ArrayEx.Clone(Rsp.Data(0))
                sc = True
            End If
        End If

        Return sc
    End Function

#End Region

#Region "C210 Commands"

    ''' <summary>
    ''' Reads a C210 identifier. CheckReader refuses printer-type readers with COMMANDNOTSUPPORTED
    ''' before anything is sent, and TagId is then left as passed; otherwise one data byte 0 is sent
    ''' and an eight-byte reply becomes TagId.
    ''' </summary>
    Public Function C210ReadTagId(ByRef TagId As ULong) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CommandData As ByteWriter

        'Create Command
        Cmd = New S002Command(CommandId.C210Read)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C210) = False Then
            mError = COMMANDNOTSUPPORTED
            Return False
        End If

        'Read Tag ID
        TagId = 0
        CommandData = New ByteWriter
        CommandData.Write(CByte(&H0)) ' C210
        Cmd.SetData(CommandData.Data)
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Any other reply shape returns False with TagId 0. On a little-endian machine the
            ' reply bytes 01 02 00 00 00 00 00 00 give TagId 0x0201, that is 513.
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length = 8) Then
                'BitConverter Works On Little Endian, Ie LSB, MSB
                TagId = BitConverter.ToUInt64(Rsp.Data(0), 0)
                sc = True
            End If
        End If

        Return sc
    End Function

#End Region

#Region "C240 Commands"

    ''' <summary>
    ''' Reads page 0 of block 0 as the C240 identifier, using the block-read command with a page
    ''' count of one; the eight-byte page is decoded with ByteReader.ReadUInt64. Uses the same
    ''' reader check as the other C240 methods.
    ''' </summary>
    Public Function C240ReadTagId(ByRef TagId As ULong) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CommandData As ByteWriter
        Dim R As ByteReader

        Cmd = New S002Command(CommandId.C240ReadBlock)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C240) = False Then
            mError = COMMANDNOTSUPPORTED
            Return sc
        End If

        CommandData = New ByteWriter
        CommandData.Write(CByte(&H0)) ' Read Block 0 Page 0 of C240
        CommandData.Write(CByte(&H1)) ' Read One Page
        Cmd.SetData(CommandData.Data)
        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length = 8) Then
                R = New ByteReader(Rsp.Data(0))
                TagId = R.ReadUInt64  'BitConverter Works On Little Endian, Ie LSB, MSB
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Reads all four eight-byte pages of one C240 block in one command. Only blocks 1 to 7 are
    ''' accepted; block 0 is reachable only through the page methods. A block outside that range
    ''' throws ArgumentException, but only after CheckReader has passed.
    ''' </summary>
    Public Function C240ReadBlock(ByVal Block As Byte, ByRef BlockData As ULong()) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CommandData As ByteWriter, R As ByteReader

        Cmd = New S002Command(CommandId.C240ReadBlock)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C240) = False Then
            mError = COMMANDNOTSUPPORTED
            Return False
        End If

        'Check Block #
        If Block < 1 OrElse Block > 7 Then Throw New ArgumentException("Invalid Block", "Block")

        'Validate Parameters
        BlockData = Nothing
        CommandData = New ByteWriter
        ' The block sits in the high nibble with the page bits zero, so block 5 gives 0x50; the
        ' following 0x04 asks for four pages, which is why the reply must be 32 bytes.
        CommandData.Write(CByte((Block << 4) + &H0)) ' Read & Do NOT Change Word Address
        CommandData.Write(CByte(&H4)) ' Read Block
        Cmd.SetData(CommandData.Data)

        'Send Command
        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length = 32) Then  'Read Block Always Returns 4 Pages
                R = New ByteReader(Rsp.Data(0))
                BlockData = R.ReadUInt64Array(4)   '4 8Byte Items
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Reads one eight-byte page. Blocks 0 to 7 and pages 0 to 3 are allowed, except that block 0
    ''' only exposes pages 0 and 1; the block-0 check runs first, so page 2 on block 0 reports
    ''' "Invalid Page for Block 0".
    ''' </summary>
    Public Function C240ReadBlockPage(ByVal Block As Byte, ByVal Page As Byte, ByRef BlockData As ULong) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CommandData As ByteWriter, R As ByteReader

        Cmd = New S002Command(CommandId.C240ReadBlock)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C240) = False Then
            mError = COMMANDNOTSUPPORTED
            Return False
        End If

        'Validate Parameters
        If Block < 0 Or Block > 7 Then Throw New ArgumentException("Invalid Block", "Block")
        If Block = 0 Then If Page = 2 Or Page = 3 Then Throw New ArgumentException("Invalid Page for Block 0")
        If Page < 0 Or Page > 3 Then Throw New ArgumentException("Invalid Page", "Page")

        'Define Parameters
        BlockData = 0

        'Assemble Read Block Command
        CommandData = New ByteWriter
        ' Block in the high nibble, page in the low: block 3 page 2 gives 0x32 and block 0 page 1
        ' gives 0x01. A page count of 1 means the reply must be exactly eight bytes.
        CommandData.Write(CByte((Block << 4) + Page)) 'Read & Do NOT Change Word Address
        CommandData.Write(CByte(&H1)) ' Read 1 Page
        Cmd.SetData(CommandData.Data)

        'Send Command
        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso _
                    (Rsp.Data.Count = 1) AndAlso _
                    (Rsp.Data(0).Length = 8) Then
                R = New ByteReader(Rsp.Data(0))
                BlockData = R.ReadUInt64
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Writes one eight-byte page. Same block and page ranges as C240ReadBlockPage, except that in
    ''' block 0 only page 1 is writable; any other page there throws before the command is built.
    ''' </summary>
    Public Function C240WriteBlockPage(ByVal Block As Byte, ByVal Page As Byte, ByVal BlockData As ULong) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim D As ByteWriter

        Cmd = New S002Command(CommandId.C240WritePage)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C240) = False Then
            mError = COMMANDNOTSUPPORTED
            Return False
        End If

        'Validate Parameters
        If Block < 0 Or Block > 7 Then Throw New ArgumentException("Invalid Block", "Block")
        If Block = 0 Then If Page <> 1 Then Throw New ArgumentException("Invalid Page for Block 0")
        If Page < 0 Or Page > 3 Then Throw New ArgumentException("Invalid Page", "Page")

        D = New ByteWriter
        ' The added 0x08 marks a write address: block 2 page 3 gives 0x20 + 0x08 + 0x03 = 0x2B,
        ' and block 0 page 1 gives 0x09. The 64-bit value follows in the form ByteWriter gives a
        ' ULong.
        D.Write(CByte((Block << 4) + &H8 + Page)) 'C240 Write Block and Do NOT Change Word Address
        D.Write(BlockData)
        Cmd.SetData(D.Data)

        ' Success reflects only the reader's acknowledgement; the page is not read back.
        Return TxCmdRxRsp(Cmd, Rsp)
    End Function

    ''' <summary>
    '''     Performs a C240 Password Check In Anticipation Of A Secure
    '''     Operation
    ''' </summary>
    Public Function C240CheckPassword(ByVal PasswordToCheck As C240Password, ByVal Password As ULong) As Boolean

        ' Only Password0 and Password1 are accepted; anything else throws ArgumentException once
        ' CheckReader has passed. The selector byte is the enum value plus 8, followed by the
        ' 64-bit password, and True comes back only when the exchange succeeds and the reply is
        ' not an error.
        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim Data As ByteWriter

        Cmd = New S002Command(CommandId.C240CheckPassword)
        Rsp = Nothing

        'Make Sure Reader is Type to Perform Command
        If CheckReader(TagType.C240) = False Then
            mError = COMMANDNOTSUPPORTED
            Return False
        End If

        'Check Password #
        If PasswordToCheck <> C240Password.Password0 AndAlso PasswordToCheck <> C240Password.Password1 Then Throw New ArgumentException("Invalid C240 Password", "PasswordToCheck")

        'Set Password Type 
        Data = New ByteWriter
        Data.Write(CByte(PasswordToCheck + 8))
        Data.Write(Password)
        Cmd.SetData(Data.Data)

        'Send Command
        If TxCmdRxRsp(Cmd, Rsp) Then
            sc = (Rsp.IsError = False)
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Two steps, stopping at the first failure: check the Password0 slot with the stored Password1
    ''' field, then write the stored Password2 field into block 0 page 1, the page the protection
    ''' methods use. The function name serves as the result variable, so each assignment sets the
    ''' return value.
    ''' </summary>
    Public Function C240ClearAccessRights() As Boolean

        'Log Into Chip With Password 0
        C240ClearAccessRights = C240CheckPassword(C240Password.Password0, Me.Password1)

        'If Login OK
        If C240ClearAccessRights Then
            C240ClearAccessRights = C240WriteBlockPage(0, 1, Me.Password2)
            If C240ClearAccessRights = False Then
                ' ClearAccessRightsFailed replaces the reader's own code, so LastStatusMessage shows
                ' "Clear Access Rights Failed!" instead of the underlying cause.
                mError = StatusCodes.ClearAccessRightsFailed
            End If
        Else
            ' LoginFailed likewise replaces the reader's code, and it reads as "Login Failed!".
            mError = StatusCodes.LoginFailed
        End If
    End Function

    ''' <summary>
    ''' Reads block 0 page 1, the same page C240WriteProtection and C240ClearAccessRights write.
    ''' </summary>
    Public Function C240ReadProtection(ByRef Protection As ULong) As Boolean
        Return C240ReadBlockPage(0, 1, Protection)
    End Function

    ''' <summary>
    ''' Writes block 0 page 1 directly; C240ClearAccessRights puts a C240CheckPassword call before
    ''' this same write.
    ''' </summary>
    Public Function C240WriteProtection(ByVal Protection As ULong) As Boolean
        Return C240WriteBlockPage(0, 1, Protection)
    End Function

#End Region

#Region "ISO15693 Tag Type Methods"

    ''' <summary>
    ''' Reads two timing bytes: the reply must be one block of exactly two bytes, the first going to
    ''' OptionFlagRequestTiming and the second to RepetitionShiftTiming. Both ByRef values stay as
    ''' passed when False is returned.
    ''' </summary>
    Public Function ISOGetAlikeWritingRequestTimings(ByRef OptionFlagRequestTiming As Byte, _
                                                     ByRef RepetitionShiftTiming As Byte) As Boolean
        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response

        Cmd = New S002Command(CommandId.ISOGetTimings)
        Rsp = Nothing

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If Rsp.Data.Count = 1 AndAlso _
                        Rsp.Data(0).Length = 2 Then
                    OptionFlagRequestTiming = Rsp.Data(0)(0)
                    RepetitionShiftTiming = Rsp.Data(0)(1)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' OptionFlagRequestTiming above 63 throws ArgumentOutOfRangeException before anything is sent,
    ''' while RepetitionShiftTiming goes out unchecked. The two bytes are sent in the order
    ''' ISOGetAlikeWritingRequestTimings returns them.
    ''' </summary>
    Public Function ISOSetAlikeWritingRequestTimings(ByVal OptionFlagRequestTiming As Byte, _
                                                     ByVal RepetitionShiftTiming As Byte) As Boolean
        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CmdData As ByteWriter

        Cmd = New S002Command(CommandId.ISOSetTimings)
        Rsp = Nothing
        If OptionFlagRequestTiming > 63 Then Throw New ArgumentOutOfRangeException("OptionFlagRequestTiming", OptionFlagRequestTiming, "Can Not Exceed 0x3F")
        CmdData = New ByteWriter
        CmdData.Write(OptionFlagRequestTiming)
        CmdData.Write(RepetitionShiftTiming)
        Cmd.SetData(CmdData.Data)

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Wraps one ISO15693 request in the reader's generic ISO command; the payload is request type,
    ''' ISO flags, ISO command id and ISO data in that order. Reads pass UseSavedAirProtocol alone,
    ''' while writes and locks combine it with AlikeWritingRequest.
    ''' </summary>
    Public Function ISOCmdExec(ByVal RequestType As S002ISO15693RequestType, _
                               ByVal ISOCmd As ISO15693.ISO15693Command, _
                               ByRef Response As ISO15693.ISO15693Response) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response

        Cmd = New S002Command(CommandId.ISOGeneric)
        Rsp = Nothing
        Dim CmdData As New ByteWriter
        CmdData.Write(CByte(RequestType))   'Request Type
        CmdData.Write(CByte(ISOCmd.Flags))  'Flags
        CmdData.Write(ISOCmd.CmdId)         'Command
        CmdData.Write(ISOCmd.Data)          'Data
        Cmd.SetData(CmdData.Data)

        If TxCmdRxRsp(Cmd, Rsp) Then
            If (Not Rsp.Data Is Nothing) AndAlso (Rsp.Data.Count = 1) Then
                ' The first byte of the reply block is a status: 0 means TryParse gets the bytes
                ' from offset 1, five of them for a six-byte block. A nonzero byte is stored in
                ' mError for LastISOStatusMessage, and Response is left unassigned.
                If Rsp.Data(0)(0) = 0 Then
                    Response = ISO15693.ISO15693Response.TryParse(Rsp.Data(0), 1, _
                                                                  Rsp.Data(0).Length - 1)
                    sc = True
                Else
                    mError = Rsp.Data(0)(0)
                End If
            Else
                ' No data, or more than one block, counts as a failed exchange even though the
                ' transport succeeded.
                mError = StatusCodes.UnexpectedReply
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' UID-only view of the other ISOInventory overload. It returns False when the inventory fails
    ''' or finds no tags, and TagList then keeps whatever the caller passed; on True it is a new
    ''' list in reply order.
    ''' </summary>
    Public Function ISOInventory(ByRef TagList As List(Of ULong)) As Boolean
        Dim Success As Boolean = False

        Dim TagInfo As List(Of ISO15693.TagInfo) = Nothing

        If ISOInventory(TagInfo) AndAlso _
                TagInfo IsNot Nothing AndAlso _
                TagInfo.Count > 0 Then

            TagList = New List(Of ULong)
            For Each tag As ISO15693.TagInfo In TagInfo
                TagList.Add(tag.UID)
            Next
            Success = True
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Builds the generic ISO command itself instead of calling ISOCmdExec, because ISOCmdExec
    ''' accepts only one reply block while an inventory answers with one block per tag. TagList is
    ''' replaced with a new list before sending, so it is empty on failure.
    ''' </summary>
    Public Function ISOInventory(ByRef TagList As List(Of ISO15693.TagInfo)) As Boolean

        Dim sc As Boolean = False

        'Create ISO15693 Inventory Commmand
        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Inventory, _
            ISO15693.CommandId.Inventory)
        TagList = New List(Of ISO15693.TagInfo)
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(CByte(0)) ' AFI - Not supported
        ISOCmd.SetData(CmdData.Data)

        'Set Up S002 Command For ISO Command Request
        Dim Cmd As New S002Command(CommandId.ISOGeneric)
        Dim Rsp As S002Response = Nothing

        'Set Up S002 Command. Must Specify Acknowledge With UID
        CmdData = New ByteWriter
        CmdData.Write(CByte(&H2))   'Acknowledge With UID Request Mode
        CmdData.Write(CByte(ISOCmd.Flags))  'ISO Flags
        CmdData.Write(ISOCmd.CmdId)         'ISO Commad
        CmdData.Write(ISOCmd.Data)          'ISO Data
        Cmd.SetData(CmdData.Data)

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Not Rsp.Data Is Nothing AndAlso _
                    Rsp.Data.Count > 0 Then
                'Parse Each Successful Inventory
                For Each TagInfoBuf As Byte() In Rsp.Data
                    ' Each block is one tag: the low nibble of byte 0 is the status, byte 1 the
                    ' information flags, byte 2 the DSFID and bytes 3 to 10 the UID. Blocks whose
                    ' status is not NoError are skipped, so True can come back with an empty list.
                    If (TagInfoBuf(0) And &HF) = ISO15693.ErrorId.NoError Then
                        'Chip Successful, Creat Chip Add Info Data Structure
                        Dim TagInfo As New ISO15693.TagInfo
                        TagInfo.InformationFlag = CType(TagInfoBuf(1), ISO15693.InfoFlag)
                        TagInfo.DSFID = TagInfoBuf(2)
                        TagInfo.UID = BitConverter.ToUInt64(TagInfoBuf, 3)
                        TagList.Add(TagInfo)
                    End If
                Next
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed Get System Information: no UID or Addressed flag is sent, so the request is not
    ''' aimed at one particular tag. A tag-level error in the ISO response goes to mError, and
    ''' ISOTagInfo is assigned only on success.
    ''' </summary>
    Public Function ISOGetSystemInfo(ByRef ISOTagInfo As ISO15693.TagInfo) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.GetSystemInformation)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        'Make Function Call
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError = False Then
                ISOTagInfo = ISO15693.TagInfo.TryParse(Rsp)
                sc = True
            Else
                mError = CType(Rsp.ErrId, Byte)
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Addressed form: the UID, the first block and the count minus one make up the ISO data, so
    ''' asking for 4 blocks from block 10 sends 10 and 3. A count of 0 is refused, and so is a first
    ''' block plus count above 255.
    ''' </summary>
    Public Function ISOGetMultipleBlockSecurityStatus _
        (ByVal UID As ULong, ByVal FirstBlockNumber As Byte _
        , ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.GetMultipleBlockSecurityStatus)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        'Validate Parameters
        If NumberOfBlocks = 0 Then Throw New ArgumentException("Invalid Number of Blocks", "NumberOfBlocks")
        If FirstBlockNumber + NumberOfBlocks > 255 Then Throw New ArgumentException("Invalid Combination of First Block and Number of Blocks", "FirstBlock, NumberOfBlocks")

        BlockStatus = Nothing
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(FirstBlockNumber)
        CmdData.Write(CType(NumberOfBlocks - 1, Byte))
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                ' The ISO data must be six bytes longer than the block count; the first six bytes
                ' are skipped and one status byte per block is copied, so 4 blocks need a 10-byte
                ' response and bytes 6 to 9 become BlockStatus. Other lengths return False without
                ' setting mError.
                If Rsp.Data.Length = (NumberOfBlocks + 6) Then
                    ReDim BlockStatus(NumberOfBlocks - 1)
                    Array.Copy(Rsp.Data, 6, BlockStatus, 0, NumberOfBlocks)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Same request without the Addressed flag and UID; the validation and the response layout
    ''' match the addressed overload.
    ''' </summary>
    Public Function ISOGetMultipleBlockSecurityStatus _
        (ByVal FirstBlockNumber As Byte _
        , ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.GetMultipleBlockSecurityStatus)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        'Validate Parameters
        If NumberOfBlocks = 0 Then Throw New ArgumentException("Invalid Number of Blocks", "NumberOfBlocks")
        If FirstBlockNumber + NumberOfBlocks > 255 Then Throw New ArgumentException("Invalid Combination of First Block and Number of Blocks", "FirstBlock, NumberOfBlocks")

        BlockStatus = Nothing
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(FirstBlockNumber)
        CmdData.Write(CType(NumberOfBlocks - 1, Byte))
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If Rsp.Data.Length = (NumberOfBlocks + 6) Then
                    ReDim BlockStatus(NumberOfBlocks - 1)
                    Array.Copy(Rsp.Data, 6, BlockStatus, 0, NumberOfBlocks)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Locks one block on the tag with this UID. It is sent as a write-type request, and
    ''' WriteOptionFlag adds the ISO option flag to the request flags.
    ''' </summary>
    Public Function ISOLockBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.LockBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(BlockNumber)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed form of ISOLockBlock: only the block number is sent as ISO data.
    ''' </summary>
    Public Function ISOLockBlock(ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.LockBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(BlockNumber)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Reads one block from the tag with this UID. BlockSize is not sent; it only fixes the exact
    ''' response length, so reading 8-byte blocks with BlockSize 4 returns False. BlockData is
    ''' Nothing whenever False is returned.
    ''' </summary>
    Public Function ISOReadSingleBlock _
        (ByVal UID As ULong, ByVal BlockNumber As Byte, ByRef BlockData As Byte() _
        , ByVal BlockSize As Byte) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.ReadSingleBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        BlockData = Nothing
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(BlockNumber)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If (Not Rsp.Data Is Nothing) AndAlso _
                        (Rsp.Data.Length = BlockSize) Then
                    ReDim BlockData(BlockSize - 1)
                    Array.Copy(Rsp.Data, 0, BlockData, 0, BlockSize)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed form of ISOReadSingleBlock with the same exact-length rule.
    ''' </summary>
    Public Function ISOReadSingleBlock _
        (ByVal BlockNumber As Byte, ByRef BlockData As Byte() _
        , ByVal BlockSize As Byte) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.ReadSingleBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        BlockData = Nothing
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(BlockNumber)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If (Not Rsp.Data Is Nothing) AndAlso _
                        (Rsp.Data.Length = BlockSize) Then
                    ReDim BlockData(BlockSize - 1)
                    Array.Copy(Rsp.Data, 0, BlockData, 0, BlockSize)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed public form; the UID argument 0 is passed along but never written, because
    ''' WithUID is False.
    ''' </summary>
    Public Function ISOReadMultipleBlocks _
        (ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte() _
        , ByVal BlockSize As Byte) As Boolean

        Return ISOReadMultipleBlocks(0, FirstBlock, NumBlocks, BlockData, BlockSize, False)
    End Function

    ''' <summary>
    ''' Addressed public form; both public overloads forward to the private worker, where WithUID
    ''' decides the frame.
    ''' </summary>
    Public Function ISOReadMultipleBlocks _
        (ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte _
        , ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean

        Return ISOReadMultipleBlocks(UID, FirstBlock, NumBlocks, BlockData, BlockSize, True)
    End Function


    ''' <summary>
    ''' Reads up to BlocksPerRead blocks in one request. BlocksPerRead is 32 \ BlockSize minus one:
    ''' 4-byte blocks allow 7, 8-byte blocks allow 3, and BlockSize 0 throws DivideByZeroException.
    ''' A larger NumBlocks throws ArgumentOutOfRangeException, and the response must be exactly
    ''' NumBlocks * BlockSize bytes.
    ''' </summary>
    Private Function ISOReadMultipleBlocks _
        (ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte _
        , ByRef BlockData As Byte(), ByVal BlockSize As Byte, ByVal WithUID As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim BlocksPerRead As Integer = (32 \ BlockSize) - 1

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.ReadMultipleBlocks)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        'Validate Parameters
        If NumBlocks > BlocksPerRead Then Throw New ArgumentOutOfRangeException("NumBlocks", NumBlocks, "Can Not Exceed: " & BlocksPerRead & " For this BlockSize")

        BlockData = Nothing
        Dim CmdData As New ByteWriter(True)
        ' The UID leads the data and the Addressed flag is set together, only when WithUID is
        ' True, which keeps the flag and the payload consistent.
        If WithUID Then
            CmdData.Write(UID)
            ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.Addressed
        End If
        CmdData.Write(FirstBlock)
        ' The count goes out minus one, so NumBlocks 7 sends 6; NumBlocks 0 makes CType(-1, Byte)
        ' throw an OverflowException.
        CmdData.Write(CType(NumBlocks - 1, Byte))
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If (Not Rsp.Data Is Nothing) AndAlso _
                        Rsp.Data.Length = (NumBlocks * BlockSize) Then
                    ReDim BlockData(NumBlocks * BlockSize - 1)
                    Array.Copy(Rsp.Data, 0, BlockData, 0, NumBlocks * BlockSize)
                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Writes one block to the tag with this UID. BlockData is first resized to BlockSize, so a
    ''' 2-byte array with BlockSize 4 is sent with two zero bytes appended and a longer array is
    ''' cut. ReDim Preserve assigns a new array to the local parameter, so the caller's array stays
    ''' unchanged.
    ''' </summary>
    Public Function ISOWriteSingleBlock _
        (ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal BlockData As Byte() _
        , ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.WriteSingleBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet

        'Validate Parameters
        ReDim Preserve BlockData(BlockSize - 1)
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(BlockNumber)
        CmdData.Write(BlockData)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed form of ISOWriteSingleBlock with the same resizing rule.
    ''' </summary>
    Public Function ISOWriteSingleBlock _
        (ByVal BlockNumber As Byte, ByVal BlockData As Byte() _
        , ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.WriteSingleBlock)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet

        'Validate Parameters
        ReDim Preserve BlockData(BlockSize - 1)
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(BlockNumber)
        CmdData.Write(BlockData)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Private addressed multi-block write; the ISO data is the UID, the first block number, the
    ''' block count minus one, then BlockData.
    ''' </summary>
    Private Function ISOWriteMultipleBlocks _
        (ByVal UID As ULong, ByVal FirstBlockNumber As Byte, ByVal NumberofBlocks As Byte _
        , ByVal BlockData As Byte(), ByVal WriteOptionFlag As Boolean, ByVal BlockSize As Byte) As Boolean

        Dim sc As Boolean = False
        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.WriteMultipleBlocks)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet

        'Validate Parameters
        ReDim Preserve BlockData(BlockSize - 1)
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(FirstBlockNumber)
        CmdData.Write(CType(NumberofBlocks - 1, Byte))
        CmdData.Write(BlockData)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Reads any number of blocks from the tag with this UID by splitting the range into
    ''' ISOReadMultipleBlocks calls of at most BlocksPerRead blocks and copying each chunk to its
    ''' offset in one buffer. The first failed chunk returns False with BlockData Nothing, and
    ''' chunks already read are discarded.
    ''' </summary>
    Public Function ISOReadTagBuffer _
        (ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToRead As Byte _
        , ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = &H4) As Boolean

        'Initialize
        BlockData = Nothing

        'Determine Read Batches
        Dim BlocksPerRead As Integer = (32 \ BlockSize) - 1
        Dim rdSize As Integer
        Dim rdData(CInt(BlocksToRead) * BlockSize - 1) As Byte

        Dim lastBlockNumber As Integer = CInt(StartBlock) + BlocksToRead - 1
        ' Worked example with BlockSize 4, so BlocksPerRead is 7: StartBlock 2 and BlocksToRead 10
        ' give lastBlockNumber 11. The loop reads blocks 2 to 8 into offset 0, then, since 9 + 6 >
        ' 11, blocks 9 to 11 into offset 28, filling 40 bytes. BlocksToRead 0 skips the loop and
        ' returns True with an empty array.
        For curBlock As Integer = StartBlock To lastBlockNumber Step BlocksPerRead

            'Calculate Size To Read
            rdSize = BlocksPerRead 'Assume Maximum Size To Read
            If (curBlock + BlocksPerRead - 1) > lastBlockNumber Then
                rdSize = (lastBlockNumber - curBlock) + 1
            End If

            'Read Blocks
            Dim rdBuf(rdSize * BlockSize - 1) As Byte
            ' rdBuf is passed ByRef and is replaced by the array ISOReadMultipleBlocks returns,
            ' whose length is exactly rdSize * BlockSize; that keeps the copy below inside rdData.
            If Not ISOReadMultipleBlocks(UID, CType(curBlock, Byte), CType(rdSize, Byte), rdBuf, BlockSize) Then Return False

            'Concatinate Into To Rtn Buffer
            Dim rdPos As Integer = (curBlock - StartBlock) * BlockSize
            Array.Copy(rdBuf, 0, rdData, rdPos, rdBuf.Length)
        Next

        'Return Success
        BlockData = rdData
        Return True
    End Function

    ''' <summary>
    ''' Unaddressed form of the UID overload, with the same chunking and failure rules.
    ''' </summary>
    Public Function ISOReadTagBuffer _
        (ByVal StartBlock As Byte, ByVal BlocksToRead As Byte _
         , ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = &H4) As Boolean
        'Initialize
        BlockData = Nothing

        'Determine Read Batches
        Dim BlocksPerRead As Integer = (32 \ BlockSize) - 1
        Dim rdSize As Integer
        Dim rdData(CInt(BlocksToRead) * BlockSize - 1) As Byte

        Dim lastBlockNumber As Integer = CInt(StartBlock) + BlocksToRead - 1
        For curBlock As Integer = StartBlock To lastBlockNumber Step BlocksPerRead

            'Calculate Size To Read
            rdSize = BlocksPerRead 'Assume Maximum Size To Read
            If (curBlock + BlocksPerRead - 1) > lastBlockNumber Then
                rdSize = (lastBlockNumber - curBlock) + 1
            End If

            'Read Blocks
            Dim rdBuf(rdSize * BlockSize - 1) As Byte
            If Not ISOReadMultipleBlocks(CType(curBlock, Byte), CType(rdSize, Byte), rdBuf, BlockSize) Then Return False

            'Concatinate Into To Rtn Buffer
            Dim rdPos As Integer = (curBlock - StartBlock) * BlockSize
            Array.Copy(rdBuf, 0, rdData, rdPos, rdBuf.Length)
        Next

        'Return Success
        BlockData = rdData
        Return True
    End Function

    ''' <summary>
    ''' Writes BlocksToWrite consecutive blocks without a UID, one ISOWriteSingleBlock call at a
    ''' time, after padding BlockData with zeros or cutting it to BlocksToWrite * BlockSize bytes.
    ''' The first failed write returns False, and blocks written before it stay written.
    ''' </summary>
    Public Function ISOWriteTagBuffer _
        (ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer _
        , ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        'Initialize
        Dim curPos As Integer = 0 '32 Byte Buffer Index Position
        Dim singleBlock(BlockSize - 1) As Byte

        'Ensure Buffer Has Correct # Of Bytes For Write
        ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)

        ' The curPos check after each write ends the loop: StartBlock 5, BlocksToWrite 3 and
        ' BlockSize 4 write blocks 5, 6 and 7, and exit with curPos 12.
        For curBlock As Integer = StartBlock To (StartBlock + BlocksToWrite)
            'Get Data, Do Write
            Array.Copy(BlockData, curPos, singleBlock, 0, BlockSize)
            curPos += BlockSize
            If Not ISOWriteSingleBlock(CType(curBlock, Byte), singleBlock, BlockSize, WriteOptionFlag) Then Return False
            If curPos >= (BlocksToWrite * BlockSize) Then Exit For
        Next

        Return True
    End Function

    ''' <summary>
    ''' Addressed form of ISOWriteTagBuffer: each block goes to the tag with this UID through the
    ''' UID overload of ISOWriteSingleBlock, with the same padding and stop-on-failure rules.
    ''' </summary>
    Public Function ISOWriteTagBuffer _
        (ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer _
        , ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        'Initialize
        Dim curPos As Integer = 0 '32 Byte Buffer Index Position
        Dim singleBlock(BlockSize - 1) As Byte

        'Ensure Buffer Has Correct # Of Bytes For Write
        ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)

        For curBlock As Integer = StartBlock To (StartBlock + BlocksToWrite)
            'Get Data, Do Write
            Array.Copy(BlockData, curPos, singleBlock, 0, BlockSize)
            curPos += BlockSize
            If Not ISOWriteSingleBlock(UID, CType(curBlock, Byte), singleBlock, BlockSize, WriteOptionFlag) Then Return False
            If curPos >= (BlocksToWrite * BlockSize) Then Exit For
        Next

        Return True
    End Function

    ''' <summary>
    ''' Writes the DSFID to the tag with this UID as a write-type request; the ISO data is the UID
    ''' followed by the DSFID byte.
    ''' </summary>
    Public Function ISOWriteDSFID _
        (ByVal UID As ULong, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.WriteDSFID)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(DSFID)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed DSFID write; the DSFID byte is the only ISO data.
    ''' </summary>
    Public Function ISOWriteDSFID _
        (ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.WriteDSFID)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(DSFID)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Locks the DSFID of the tag with this UID; the UID is the only ISO data.
    ''' </summary>
    Public Function ISOLockDSFID(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.LockDSFID)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed DSFID lock; no ISO data is set on the command.
    ''' </summary>
    Public Function ISOLockDSFID _
        (ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False
        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.LockDSFID)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Writes the AFI to the tag with this UID; the ISO data is the UID followed by the AFI byte.
    ''' </summary>
    Public Function ISOWriteAFI _
        (ByVal UID As ULong, ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.WriteAFI)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        CmdData.Write(AFI)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed AFI write; the AFI byte is the only ISO data.
    ''' </summary>
    Public Function ISOWriteAFI _
        (ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.WriteAFI)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(AFI)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Locks the AFI of the tag with this UID; the UID is the only ISO data.
    ''' </summary>
    Public Function ISOLockAFI(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
        Dim sc As Boolean = False

        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate Or _
            ISO15693.RequestFlags.Addressed, _
            ISO15693.CommandId.LockAFI)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        Dim CmdData As New ByteWriter(True)
        CmdData.Write(UID)
        ISOCmd.SetData(CmdData.Data)
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unaddressed AFI lock; no ISO data is set on the command.
    ''' </summary>
    Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean

        Dim sc As Boolean = False
        Dim ISOCmd As New ISO15693.ISO15693Command( _
            ISO15693.RequestFlags.FlagDefault Or _
            ISO15693.RequestFlags.HighDataRate, _
            ISO15693.CommandId.LockAFI)
        Dim Rsp As ISO15693.ISO15693Response = Nothing

        If WriteOptionFlag Then ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        If ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or _
                      S002ISO15693RequestType.UseSavedAirProtocol, ISOCmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                sc = True
            End If
        End If

        Return sc
    End Function

#End Region

#Region "C270 Tag Type Methods"

    ''' <summary>
    ''' Reads blocks 0 and 1, eight bytes, through C270ReadBlock and turns them into TagUID. Since
    ''' each 4-byte block arrives already reversed, block 0 received as 00 00 00 01 and block 1 as
    ''' 00 00 00 02 become 01 00 00 00 02 00 00 00, which BitConverter reads on a little-endian
    ''' machine as 0x0000000200000001.
    ''' </summary>
    Public Function C270ReadTag _
        (ByVal ReadType As C270ReadType, ByVal FamilyCode As Byte _
        , ByVal ApplicationNumber As Byte, ByVal TimeSlot As Integer, ByRef TagUID As ULong) As Boolean

        Dim sc As Boolean = False
        Dim BlockData As Byte() = Nothing

        If C270ReadBlock(ReadType, 0, 2, FamilyCode, ApplicationNumber, TimeSlot, BlockData) Then
            If (Not BlockData Is Nothing) AndAlso _
                    BlockData.Length = 8 Then
                TagUID = BitConverter.ToUInt64(BlockData, 0)
                sc = True
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Unselected read with the given family code and application number; the time slot is passed
    ''' as 0 and not sent in this mode.
    ''' </summary>
    Public Function C270UnselectedReadTag(ByVal FamilyCode As Byte _
                               , ByVal ApplicationNumber As Byte, ByRef TagUID As ULong) As Boolean
        Return C270ReadTag(C270ReadType.UnselectedRW, FamilyCode, ApplicationNumber, 0, TagUID)
    End Function

    ''' <summary>
    ''' Unselected read with family code and application number both 0.
    ''' </summary>
    Public Function C270UnselectedReadTag(ByRef TagUID As ULong) As Boolean
        Return C270ReadTag(C270ReadType.UnselectedRW, 0, 0, 0, TagUID)
    End Function

    ''' <summary>
    ''' Selected read in the given time slot; family code and application number are passed as 0 and
    ''' not sent in this mode.
    ''' </summary>
    Public Function C270SelectedReadTag _
        (ByVal TimeSlot As Integer, ByRef TagUID As ULong) As Boolean
        Return C270ReadTag(C270ReadType.SelectedRW, 0, 0, TimeSlot, TagUID)
    End Function

    ''' <summary>
    ''' Shared C270 block read. ReadType must be a defined C270ReadType, and FirstBlock + NumBlocks
    ''' - 1 may not pass 15, so first block 14 with 3 blocks throws. The reply must hold exactly 4
    ''' bytes per block, and each 4-byte block is then reversed in place.
    ''' </summary>
    Public Function C270ReadBlock _
        (ByVal ReadType As C270ReadType, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte _
        , ByVal FamilyCode As Byte, ByVal ApplicationNumber As Byte _
        , ByVal TimeSlot As Integer, ByRef BlockData As Byte()) As Boolean

        Dim sc As Boolean = False
        Dim Cmd As S002Command, Rsp As S002Response
        Dim CmdData As ByteWriter

        'Create Command
        Cmd = New S002Command(CommandId.C270ReadBlock)
        Rsp = Nothing

        'Define Parameters
        If Not [Enum].IsDefined(GetType(C270ReadType), ReadType) Then Throw New ArgumentException("Invalid ICode Read Type", "ReadType")
        If NumBlocks < 0 Then Throw New ArgumentException("Number of Blocks Can NOT be Negative", "NumBlocks")
        If FirstBlock + NumBlocks - 1 > 15 Then Throw New ArgumentException("Invalid First Block, Number of Block Combination")

        'Define Command
        BlockData = Nothing
        CmdData = New ByteWriter
        CmdData.Write(CByte(FirstBlock))
        CmdData.Write(CByte(NumBlocks))

        'Select? 
        If ReadType = C270ReadType.SelectedRW Then
            ' TimeSlot is handed to ByteWriter as an Integer, unlike the byte-cast fields around
            ' it. In unselected mode the family code and application number follow instead, and
            ' any other defined ReadType adds neither.
            CmdData.Write(TimeSlot)
        ElseIf ReadType = C270ReadType.UnselectedRW Then
            'No, Unselect
            CmdData.Write(CByte(FamilyCode))
            CmdData.Write(CByte(ApplicationNumber))
        End If
        Cmd.SetData(CmdData.Data)

        'Send Command
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.IsError Then
                mError = CType(Rsp.ErrId, Byte)
            Else
                If (Not Rsp.Data Is Nothing) AndAlso _
                        (Rsp.Data.Count = 1) AndAlso _
                        (Rsp.Data(0).Length = (NumBlocks * 4)) Then
                    'Load In Byte Array
                    ReDim BlockData(Rsp.Data(0).Length - 1)
                    Array.Copy(Rsp.Data(0), 0, BlockData, 0, Rsp.Data(0).Length)

                    'Reverese ByteOrder
                    For i As Integer = 0 To (NumBlocks * 4 - 1) Step 4
                        ' A block received as 11 22 33 44 comes back as 44 33 22 11.
                        Array.Reverse(BlockData, i, 4)
                    Next

                    sc = True
                End If
            End If
        End If

        Return sc
    End Function

    ''' <summary>
    ''' Wrapper for unselected reads; TimeSlot is passed as 0 and not sent.
    ''' </summary>
    Public Function C270UnselectedReadBlock _
        (ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByVal FamilyCode As Byte _
        , ByVal ApplicationNumber As Byte, ByRef BlockData As Byte()) As Boolean

        Return C270ReadBlock(C270ReadType.UnselectedRW, FirstBlock, NumBlocks, _
                             FamilyCode, ApplicationNumber, _
                             0, BlockData)
    End Function

    ''' <summary>
    ''' Wrapper for selected reads; family code and application number are passed as 0 and not sent.
    ''' </summary>
    Public Function C270SelectedReadBlock _
        (ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByVal TimeSlot As Integer, _
         ByRef BlockData As Byte()) As Boolean

        Return C270ReadBlock(C270ReadType.SelectedRW, FirstBlock, NumBlocks, 0, 0, TimeSlot, BlockData)
    End Function

#End Region

#Region "Sending Commands To The Reader"

    ''' <summary>
    '''     Transmits A Command Frame To The Reader & Waits For & Returns
    '''     A Response Frame.  Error Handling & Updating The Command Timing
    '''     Parameter Are Included.
    ''' </summary>
    ''' <param name="Cmd">The Command To Be Transmitted</param>
    ''' <param name="Rsp">The Response Returned From The Command</param>
    ''' <returns>True If All Operations Succeeded, Otherwise False</returns>
    ''' <remarks>
    '''     Errors Are Reported Through Rsp.
    ''' </remarks>
    Private Function TxCmdRxRsp( _
        ByVal Cmd As S002Command, ByRef Rsp As S002Response) As Boolean

        ' This is the only failure here that throws; everything after it is reported through the
        ' return value and mError. Disconnect checks IsConnected before TurnRFOff for this reason.
        If mStxE2.IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")

        'Initialize
        Dim sc As Boolean = False
        Rsp = Nothing

        ' Exceptions past the connection check are swallowed. The call then returns False, and
        ' mError is set to COMMBUFFEREMPTY.
        Try
            Dim t As Stopwatch = Stopwatch.StartNew
            DebugPrintS00xPayload("Tx", Cmd)

            'Send Command
            If mStxE2.TxCommand(Cmd) Then
                'Read Response
                Rsp = S002Response.TryCreate(mStxE2.RxResponse(CMD_RESPONSE_TIME_OUT))

                'Check For Valid Read
                If Not Rsp Is Nothing Then
                    DebugPrintS00xPayload("Rx", Rsp)
                    'Check Rsp Code
                    If Rsp.IsError = False Then
                        'Ok No Error, Check Return Command
                        If CType(Rsp.ErrId, Byte) = Cmd.FrameId Then
                            ' A good exchange resets mError to 0, so a failure code from an
                            ' earlier call does not linger.
                            mError = COMMSUCCESS
                            sc = True
                        Else
                            ' Any other echoed id means the reply belongs to a different command.
                            ' UnexpectedReply (-9) has no entry in ErrorMsg, so LastStatusMessage
                            ' shows it as an unknown code.
                            mError = StatusCodes.UnexpectedReply
                        End If
                    Else
                        'Got A S00x Error
                        mError = CType(Rsp.ErrId, Byte)
                    End If
                Else
                    'Rx Response Failed
                    mError = COMMPORTERROR
                End If
            Else
                'Tx Command Failed
                mError = COMMBUFFEREMPTY
            End If

            'Record Command Timing
            t.Stop()
            mLastCommandTiming = t.ElapsedMilliseconds
        Catch ex As Exception
            mError = COMMBUFFEREMPTY
        End Try

        Return sc
    End Function

    Private Shared Sub DebugPrintS00xPayload(ByVal Label As String, ByVal Frame As StxE2Frame)

    End Sub

    ''' <summary>
    ''' Decides from mReaderInfo whether the identified reader handles a tag family: C210 and C240
    ''' are refused only for the printer type string, C320 needs an S003 reader, TagIT is refused
    ''' for the library and standard types, ISO15693 is refused on S001, and any other type passes.
    ''' While ReaderType is still Nothing, VB compares it as an empty string, so only the S00xType
    ''' checks can refuse.
    ''' </summary>
    Private Function CheckReader _
        (ByVal TType As TagType) As Boolean

        Select Case TType
            Case TagType.C210, TagType.C240
                If mReaderInfo.ReaderType = S003_PRINTER Then Return False
            Case TagType.C320
                If mReaderInfo.S00xType <> S00xReader.S003 Then Return False
            Case TagType.TagIT
                If mReaderInfo.ReaderType = S003_LIBRARY Or _
                        mReaderInfo.ReaderType = S003_STANDARD Then Return False
            Case TagType.ISO15693
                If mReaderInfo.S00xType = S00xReader.S001 Then Return False
            Case TagType.C220
            Case TagType.C270
        End Select
        Return True
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns True if the reader is connected
    ''' </summary>
    ''' <value>True if Connected</value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Needs both an open port and the successful identification recorded by Connect.
            If mStxE2 Is Nothing _
                    OrElse Not mStxE2.IsConnected _
                    OrElse Not mConnectionStatus Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the result code of the last method call
    ''' </summary>
    ''' <value>Returns an Integer Status Code</value>
    ''' <remarks></remarks>
    Public ReadOnly Property LastStatusCode() As Integer
        Get
            ' Status of the latest exchange: 0 for success, negative COMM constants for host-side
            ' failures, reader error bytes, or StatusCodes values.
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns a readable message for the LastStatusCode value
    ''' </summary>
    ''' <value>Status Message</value>
    ''' <remarks></remarks>
    Public ReadOnly Property LastStatusMessage() As String
        Get
            ' Translates mError through ErrorMsg, whichever method set it.
            Return ErrorMsg(mError)
        End Get
    End Property

    ''' <summary>
    ''' Returns a readable version of ISO15693 status codes
    ''' </summary>
    ''' <value>ISO15693 status message string.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property LastISOStatusMessage() As String
        Get
            ' Reads the same mError through ISOErrorMsg, which fits after an ISO method stored an
            ' ISO status byte; the same number can mean something else in LastStatusMessage.
            Return ISOErrorMsg(mError)
        End Get
    End Property

    ''' <summary>
    ''' Returns the reader FirmWare version as Major.Minor.ReaderType
    ''' </summary>
    ''' <value>String containing Firmware Version</value>
    ''' <remarks></remarks>
    Public ReadOnly Property FirmWareVersion() As String
        Get
            ' Version followed by the numeric S00xType, so version "2.5" with type value n gives
            ' "2.5.n".
            If IsConnected() = False Then Return "0.0.0"
            Return mReaderInfo.Version & "." & CStr(mReaderInfo.S00xType)
        End Get
    End Property

    ''' <summary>
    ''' Returns the reader type identification string
    ''' </summary>
    ''' <value>String containing Reader ID info.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property ReaderIdentification() As String
        Get
            ' Empty while not connected, otherwise the ASCII type text from the identification
            ' reply.
            If IsConnected() = False Then Return ""
            Return mReaderInfo.ReaderType
        End Get
    End Property

#End Region

End Class
End Namespace
