Imports RenleTro.RFID.ISO15693
Imports RenleTro.Utility

Namespace RFID.TagSys.Px
    ''' <summary>
    ''' Wraps one reader connection. The connect methods open mStxE2 and identify the reader. Each
    ''' command method builds a PxCommand and sends it through TxCmdRxRsp. ISO15693 tag operations
    ''' are tunnelled through the reader's raw-request command by ISOCmdExec. Most methods return
    ''' Boolean and leave the detailed status in mError, which the LastStatus properties read.
    ''' Overloads that take a UID send addressed requests, and the overloads without one send
    ''' non-addressed requests.
    ''' </summary>
    Public Class PxComm
        ''' <summary>
        ''' Default for Connect's BaudRate and for mBaudRate. Connect hands its BaudRate argument
        ''' straight to the transport, so a different rate applies to that link only.
        ''' </summary>
        Public Const DEFAULT_BAUD_RATE As Integer = 38400

        ''' <summary>
        ''' Reader-type codes that CheckReader compares, as whole strings, with the 7 ASCII
        ''' characters UpdateReaderInfo takes from the identify reply. Each constant is 7 characters
        ''' long to match that slice.
        ''' </summary>
        Private Const P101_LIBRARY As String = "LF12039"
        Private Const P101_TEXTILE As String = "LF12041"
        Private Const P101_IL As String = "LF12040"
        Private Const P013 As String = "LF11504"

        ''' <summary>
        ''' Filled only by UpdateReaderInfo. As a structure it is never Nothing, but both strings
        ''' are Nothing until identification succeeds, which is why the public properties read it
        ''' only while IsConnected is True.
        ''' </summary>
        Private Structure ReaderID
            Dim ReaderType As String
            Dim Version As String
        End Structure

        ''' <summary>
        ''' The single transport behind this instance, created with the object and reused across
        ''' connect and disconnect calls. Every command is framed and exchanged through it by
        ''' TxCmdRxRsp, and IsConnected reads its link state directly.
        ''' </summary>
        Private mStxE2 As New StxE2
        ''' <summary>
        ''' Handed to RxResponse as the wait limit for each reply. A reply that does not arrive in
        ''' time gives no parsable response, so the call returns False with COMMNOTACTIVE in mError.
        ''' </summary>
        Private CMD_RESPONSE_TIME_OUT As Integer = 1000
        Private CMD_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.NOTADDRESSED

        Private mReaderInfo As ReaderID 'Only Valid When Connected!!!!
        Private Password1() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Private Password2() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0} 'Primary Password!!!

        Private mBaudRate As Integer = DEFAULT_BAUD_RATE
        ''' <summary>
        ''' Status of the most recent operation, shared by every method. TxCmdRxRsp sets it on each
        ''' exchange, and the ISO methods may then overwrite it with a tag-side error code, so its
        ''' meaning depends on which step failed last. LastStatusCode, LastStatusMessage and
        ''' LastISOStatusMessage all read it.
        ''' </summary>
        Private mError As Integer

        Private TT As TagType
        ''' <summary>
        ''' Elapsed milliseconds of the last exchange that finished without an exception, measured
        ''' from before the transmit to after the reply was parsed or given up on.
        ''' </summary>
        Private mLastCommandTiming As Long

        ''' <summary>
        ''' Set by the connect methods from the identify result. IsConnected needs both this flag
        ''' and the transport's own link state, so an open link to a reader that never identified
        ''' still counts as not connected.
        ''' </summary>
        Private mConnectionStatus As Boolean = False

#Region "Connect/Disconnect Functions"

        ''' <summary>
        ''' Opens a TCP link through mStxE2 to the given address, on port 4000 unless another is
        ''' given, and then identifies the reader the same way the serial Connect does. The outcome
        ''' is read through IsConnected, not returned.
        ''' </summary>
        Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal PortNumber As Integer = 4000)
            mStxE2.ConnectEthernet(IPAddress, PortNumber)

            If mStxE2.IsConnected Then
                ' Connected status needs the transport to be open and the reader to have answered
                ' GetVersions. IsConnected checks both, so mReaderInfo is only read after a
                ' successful identification.
                mConnectionStatus = UpdateReaderInfo()
            Else
                ' Cleared so an earlier successful session cannot make IsConnected report True for
                ' a link that failed to open.
                mConnectionStatus = False
            End If
        End Sub

        ''' <summary>
        ''' Serial counterpart of ConnectEthernet. If the port opens but the reader does not answer
        ''' the identify command, IsConnected stays False, and the code here does not close the
        ''' port.
        ''' </summary>
        Public Sub Connect(ByVal ComPort As String, Optional ByVal BaudRate As Integer = PxComm.DEFAULT_BAUD_RATE)
            ' Serial framing is fixed at 8 data bits, no parity and one stop bit. Only the port
            ' and baud rate vary.
            mStxE2.ConnectSerial(ComPort, BaudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)

            If mStxE2.IsConnected Then
                ' UpdateReaderInfo goes through TxCmdRxRsp, which only needs the transport to be
                ' open, so the identify exchange can run before mConnectionStatus is set.
                mConnectionStatus = UpdateReaderInfo()
            Else
                mConnectionStatus = False
            End If
        End Sub

        ''' <summary>
        ''' The RF field is switched off while the link is still open. Each step has its own Try, so
        ''' a failed RF-off never prevents closing the link.
        ''' </summary>
        Public Sub Disconnect()
            Try
                ' Gating on IsConnected means RF-off is sent only to a reader that was identified.
                ' A link that opened without identification is closed without it.
                If Me.IsConnected Then
                    TurnRFOff()
                End If
            Catch ex As Exception
            End Try

            Try
                ' Attempted whatever happened to RF-off, and its own errors are swallowed.
                ' Disconnect therefore never throws and can be called on an instance that was
                ' never connected.
                mStxE2.Disconnect()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Sends the identify command and, on a well-formed reply, replaces mReaderInfo. On failure
        ''' it returns False and keeps the previous mReaderInfo. Calling it later re-reads the
        ''' identity but does not change mConnectionStatus, which only the connect methods set.
        ''' </summary>
        Public Function UpdateReaderInfo() As Boolean
            Dim B As Boolean = False
            Dim Cmd As New PxCommand(CommandId.IdentifyReader)
            Dim Rsp As PxResponse = Nothing
            ' GetVersions must return exactly 9 bytes. There are 2 version bytes and then 7 ASCII
            ' bytes of reader type. For example, bytes 1 and 5 give "1.5", and the type is a
            ' 7-character code compared against the P101_ constants in CheckReader.
            If TxCmdRxRsp(Cmd, Rsp) AndAlso Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count > 0 AndAlso Rsp.Data(0).Length = 9 Then
                mReaderInfo = New ReaderID
                ' Each version byte is written as a decimal number, so bytes 2 and 10 give "2.10",
                ' not "2.A".
                mReaderInfo.Version = String.Format("{0}.{1}", Rsp.Data(0)(0), Rsp.Data(0)(1))
                ' The length check of 9 above guarantees that the 7 bytes from offset 2 exist.
                mReaderInfo.ReaderType = System.Text.Encoding.ASCII.GetString(Rsp.Data(0), 2, 7)
                B = True
            End If
            Return B
        End Function

#End Region

#Region "Control Commands"

        ''' <summary>
        ''' Succeeds when the reader acknowledges, and no reply data is read. mReaderInfo and the
        ''' connection status are not touched, so a fresh identification needs an explicit
        ''' UpdateReaderInfo call.
        ''' </summary>
        Public Function ResetReader() As Boolean
            Dim B As Boolean
            Dim Cmd As New PxCommand(CommandId.Reset)
            Dim Rsp As PxResponse = Nothing
            B = TxCmdRxRsp(Cmd, Rsp)
            Return B
        End Function

        ''' <summary>
        ''' Acknowledgement-only, like ResetReader. The result is TxCmdRxRsp's result, and mError
        ''' holds the reader's code when the reader refuses.
        ''' </summary>
        Public Function TurnRFOn() As Boolean
            Dim B As Boolean
            Dim Cmd As New PxCommand(CommandId.RFOn)
            Dim Rsp As PxResponse = Nothing
            B = TxCmdRxRsp(Cmd, Rsp)
            Return B
        End Function

        ''' <summary>
        ''' Same shape as TurnRFOn. Disconnect calls it while the link is still open and ignores
        ''' both its result and any exception.
        ''' </summary>
        Public Function TurnRFOff() As Boolean
            Dim B As Boolean
            Dim Cmd As New PxCommand(CommandId.RFOff)
            Dim Rsp As PxResponse = Nothing
            B = TxCmdRxRsp(Cmd, Rsp)
            Return B
        End Function

        ''' <summary>
        ''' RangeValue is written only when the reply carries exactly one data item of exactly one
        ''' byte. Otherwise it keeps the caller's value and False is returned, even if the exchange
        ''' itself succeeded.
        ''' </summary>
        Public Function PowerSupplyLevel(ByRef RangeValue As Byte) As Boolean
            Dim B As Boolean = False
            Dim Cmd As New PxCommand(CommandId.MonitorPowerSupply)
            Dim Rsp As PxResponse = Nothing
            If TxCmdRxRsp(Cmd, Rsp) AndAlso Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count = 1 AndAlso Rsp.Data(0).Length = 1 Then
                RangeValue = Rsp.Data(0)(0)
                B = True
            End If
            Return B
        End Function

        ''' <summary>
        ''' Asks the reader for one stand-alone setting, chosen by Parameter and sent as a single
        ''' byte, and decodes the reply as ASCII text into Value.
        ''' </summary>
        Public Function getStandAloneSettings(ByVal Parameter As Byte, ByRef Value As String) As Boolean
            Dim B As Boolean = False
            Dim Cmd As New PxCommand(CommandId.GetStandAloneMode)
            Dim Rsp As PxResponse = Nothing


            ' Reader-level payloads in this class are built with ByteWriter(False) and ISO-level
            ' payloads with ByteWriter(True). Keep that pairing when adding commands.
            Dim Payload As New Utility.ByteWriter(False)
            Call Payload.Write(Parameter)
            Call Cmd.SetData(Payload.Data)

            If TxCmdRxRsp(Cmd, Rsp) Then
                ' With Parameter 0, or an empty reply, Value is left unchanged. The call still
                ' returns True whenever the exchange itself succeeded.
                If Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count = 1 AndAlso Rsp.Data(0).Length > 0 AndAlso Parameter <> 0 Then
                    ' The whole first data item is decoded, so a 3-byte reply gives a 3-character
                    ' string. Bytes outside the ASCII range come out as the decoder's replacement
                    ' character.
                    Value = System.Text.Encoding.ASCII.GetString(Rsp.Data(0))
                End If

                B = True
            End If

            Return B
        End Function

#End Region

        ''' <summary>
        ''' Asks the reader which chip type is in the field and maps its one-byte answer onto
        ''' TagType. The request always carries the single byte written below.
        ''' </summary>
        Public Function DetectChipType(ByVal ReturnId As Boolean, ByRef RFTagType As TagType) As Boolean
            Dim B As Boolean = False

            Dim Cmd As New PxCommand(CommandId.DetectChipType)
            Dim Rsp As PxResponse = Nothing
            ' Set before sending, so any failure reports NoTag.
            RFTagType = TagType.NoTag


            Dim Payload As New Utility.ByteWriter(False)
            Call Payload.Write(CByte(&H0)) 'Not Implemented in this version
            Call Cmd.SetData(Payload.Data)

            If TxCmdRxRsp(Cmd, Rsp) Then
                If Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count = 1 AndAlso Rsp.Data(0).Length = 1 Then
                    ' The raw byte becomes the TagType value unchecked, so a code with no matching
                    ' member still comes through.
                    RFTagType = Rsp.Data(0)(0)
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' State is the reader's raw one-byte IO reading, passed through unchanged. It is written
        ''' only when the reply is one item of one byte.
        ''' </summary>
        Public Function GetIO(ByRef State As Byte) As Boolean
            Dim B As Boolean = False
            Dim CMD As New PxCommand(CommandId.GetIO)
            Dim Rsp As PxResponse = Nothing
            If TxCmdRxRsp(CMD, Rsp) AndAlso Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count = 1 AndAlso Rsp.Data(0).Length = 1 Then
                State = Rsp.Data(0)(0)
                B = True
            End If
            Return B
        End Function

        ''' <summary>
        ''' The Boolean is handed to ByteWriter.Write as it is, so ByteWriter decides its wire
        ''' encoding. Success means only that the reader acknowledged the frame.
        ''' </summary>
        Public Function SetIO(ByVal OutPutState As Boolean) As Boolean
            Dim B As Boolean = False
            Dim CMD As New PxCommand(CommandId.SetIO)
            Dim Rsp As PxResponse = Nothing

            Dim Payload As New Utility.ByteWriter(False)
            Call Payload.Write(OutPutState)
            CMD.SetData(Payload.Data)

            B = TxCmdRxRsp(CMD, Rsp)

            Return B
        End Function

        ''' <summary>
        ''' Tunnels one ISO15693 command through the reader's raw-request command and parses the
        ''' single reply item into Response. The single-tag ISO methods below all go through here.
        ''' RequestType carries the reader-level flags, and tag-side errors are left in Response for
        ''' the caller to inspect.
        ''' </summary>
        Public Function ISOCmdExec(ByVal RequestType As PxISO15693CommandFlags, ByVal ISOCmd As ISO15693Command, ByRef Response As ISO15693Response) As Boolean
            Dim B As Boolean = False
            Dim Cmd As New PxCommand(CommandId.ISORawRequest)
            Dim Rsp As PxResponse = Nothing

            Dim Payload As New Utility.ByteWriter(False)
            ' Reader frame layout: reader request flags, ISO request flags, ISO command id, then
            ' the ISO command data.
            Call Payload.Write(CByte(RequestType))
            Call Payload.Write(CByte(ISOCmd.Flags))
            Call Payload.Write(ISOCmd.CmdId)
            Call Payload.Write(ISOCmd.Data)
            Call Cmd.SetData(Payload.Data)

            If TxCmdRxRsp(Cmd, Rsp) Then
                If Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count = 1 Then
                    ' B becomes True whenever exactly one reply item arrived. Whether the tag
                    ' itself reported an error is up to the caller, through Response.IsError.
                    Response = ISO15693Response.TryParse(Rsp.Data(0))
                    B = True
                Else
                    ' No item, or several items, counts as a reader-level mismatch even though the
                    ' exchange succeeded, and Response keeps the caller's value.
                    mError = StatusCodes.UnexpectedReply
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Runs one ISO inventory round and builds one TagInfo per tag entry. It wraps the command
        ''' itself instead of calling ISOCmdExec, because this reply holds one data item per tag
        ''' while ISOCmdExec accepts exactly one item.
        ''' </summary>
        Public Function ISOInventory(ByRef TagList As List(Of RFID.ISO15693.TagInfo)) As Boolean
            Dim B As Boolean = False

            ' Sets inventory, high data rate and two subcarriers. Every other ISO method in the
            ' class uses the same rate and subcarrier flags, with Addressed or NotAddressed in
            ' place of Inventory.
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Inventory Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.Inventory)
            ' Replaced up front, so the caller always gets a new list, which is empty on failure.
            TagList = New List(Of RFID.ISO15693.TagInfo)

            Dim Payload As New Utility.ByteWriter(True)
            ' An inventory mask length of zero with no mask value lets every tag in the field
            ' answer.
            Call Payload.Write(CByte(0))
            Call ISOCmd.SetData(Payload.Data)

            'Encap Command
            Dim Cmd As New PxCommand(CommandId.ISORawRequest)
            Dim Rsp As PxResponse = Nothing
            ' A new writer starts the reader-level frame in the order ISOCmdExec uses: request
            ' byte, ISO flags, ISO command id, ISO data.
            Payload = New Utility.ByteWriter(False)
            Call Payload.Write(CByte(&H4)) 'Wait for Reply...
            Call Payload.Write(CByte(ISOCmd.Flags))
            Call Payload.Write(ISOCmd.CmdId)
            Call Payload.Write(ISOCmd.Data)
            Call Cmd.SetData(Payload.Data)

            If TxCmdRxRsp(Cmd, Rsp) AndAlso Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count > 0 Then
                For Each ChipData As Byte() In Rsp.Data
                    ' Entries whose low four bits are non-zero are skipped without error. A round
                    ' where no entry qualifies still returns True with an empty list.
                    If (ChipData(0) And &H0F) = 0 Then
                        'Parse ISO15693
                        Dim Ti As New RFID.ISO15693.TagInfo
                        ' Byte 1 is cast to InfoFlag and byte 2 is taken as DSFID, following the
                        ' entry layout described below.
                        Ti.InformationFlag = CType(ChipData(1), RFID.ISO15693.InfoFlag)
                        Ti.DSFID = ChipData(2)
                        ' Each kept entry must hold at least 11 bytes: status, info flags, DSFID,
                        ' then an 8-byte UID read from offset 3 in the platform's byte order.
                        Ti.UID = System.BitConverter.ToUInt64(ChipData, 3)
                        TagList.Add(Ti)
                    End If
                Next
                ' True means the reader replied with data, not that any tag was found.
                B = True
            End If

            Return B
        End Function

        ''' <summary>
        ''' Returns UIDs only, in the order the reader reported the tags. Unlike the TagInfo
        ''' overload, an empty round returns False.
        ''' </summary>
        Public Function ISOInventory(ByRef TagList As List(Of UInt64)) As Boolean
            Dim B As Boolean = False
            Dim TList As New List(Of RFID.ISO15693.TagInfo)
            ' TagList is only assigned when at least one tag was found. Otherwise the caller's
            ' list is left untouched and False is returned.
            If ISOInventory(TList) AndAlso TList IsNot Nothing AndAlso TList.Count > 0 Then
                TagList = New List(Of UInt64)
                For Each ti As RFID.ISO15693.TagInfo In TList
                    TagList.Add(ti.UID)
                Next
                B = True
            End If
            Return B
        End Function

        ''' <summary>
        ''' Sends a non-addressed system-information request and parses the reply into a TagInfo.
        ''' ISOTagInfo is Nothing unless the tag answered without error.
        ''' </summary>
        Public Function ISOGetSystemInfo(ByRef ISOTagInfo As RFID.ISO15693.TagInfo) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.GetSystemInformation)
            Dim Response As ISO15693Response = Nothing

            ISOTagInfo = Nothing
            ' When ISOCmdExec fails, mError already holds a reader-level code and ISOTagInfo stays
            ' Nothing.
            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Not Response.IsError Then
                    ISOTagInfo = RFID.ISO15693.TagInfo.TryParse(Response)
                    B = True
                Else
                    ' A tag-side ISO error replaces the 0 that TxCmdRxRsp set, so LastStatusCode
                    ' now holds an ISO code.
                    mError = CByte(Response.ErrId)
                End If
            End If
            Return B
        End Function

        ''' <summary>
        ''' Addressed form. The UID leads the ISO data, so only the tag with that UID answers.
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal UID As ULong, ByVal FirstBlockNumber As Byte, ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.GetMultipleBlockSecurityStatus)
            Dim Response As ISO15693Response = Nothing

            ' Zero is rejected here because NumberOfBlocks - 1 would not fit in a byte further
            ' down.
            If NumberOfBlocks = 0 Then
                Throw New ArgumentException("Invalid Number of Blocks", "NumberOfBlocks")
            ElseIf CInt(FirstBlockNumber) + NumberOfBlocks > &HFF Then
                Throw New ArgumentException("Invalid Combination of First Block and Number of Blocks", "FirstBlock, NumberOfBlocks")
            End If
            ' Cleared only after the checks, so an exception leaves the caller's array as it was.
            BlockStatus = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            ' Write order follows the ISO data layout: UID, first block, then the block count
            ' minus one.
            Call Payload.Write(UID)
            Call Payload.Write(FirstBlockNumber)
            ' The command carries the block count minus one, so 4 blocks are sent as 3.
            Call Payload.Write(CByte(NumberOfBlocks - 1))
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                ' The reply is 6 leading bytes plus one status byte per block, so 4 blocks give 10
                ' bytes. Any other length returns False with BlockStatus left Nothing.
                If Response.Data.Length = NumberOfBlocks + 6 Then
                    ' Sized to NumberOfBlocks, so 4 blocks give indexes 0 to 3.
                    ReDim BlockStatus(NumberOfBlocks - 1) 'Number of Blocks
                    ' Status bytes start at offset 6 of the ISO response data, one per block.
                    Array.Copy(Response.Data, 6, BlockStatus, 0, NumberOfBlocks)

                    ' After reversing, index 0 holds the status of the highest requested block.
                    Array.Reverse(BlockStatus)
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form with the same range checks and reply handling. The ISO data holds
        ''' only the first block and the count minus one.
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal FirstBlockNumber As Byte, ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.GetMultipleBlockSecurityStatus)
            Dim Response As ISO15693Response = Nothing

            If NumberOfBlocks = 0 Then
                Throw New ArgumentException("Invalid Number of Blocks", "NumberOfBlocks")
            ElseIf CInt(FirstBlockNumber) + NumberOfBlocks > &HFF Then
                Throw New ArgumentException("Invalid Combination of First Block and Number of Blocks", "FirstBlock, NumberOfBlocks")
            End If
            BlockStatus = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(FirstBlockNumber)
            Call Payload.Write(CByte(NumberOfBlocks - 1))
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                ' Same length rule as the addressed overload, 6 leading bytes plus one status byte
                ' per block, and the same reversal follows.
                If Response.Data.Length = NumberOfBlocks + 6 Then
                    ReDim BlockStatus(NumberOfBlocks - 1) 'Number of Blocks
                    Array.Copy(Response.Data, 6, BlockStatus, 0, NumberOfBlocks)

                    Array.Reverse(BlockStatus)
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Locks one block of the tag with this UID. WriteOptionFlag sets the ISO option flag, and
        ''' the reader-level flags add WriteRequest, as for every write and lock here.
        ''' </summary>
        Public Function ISOLockBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockBlock)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ' ORed onto the constructor's flags, so the addressing, rate and subcarrier bits
                ' stay set.
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call Payload.Write(BlockNumber)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    ' A tag-side refusal returns False with the ISO code in mError, to be read
                    ' through LastISOStatusMessage.
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form. The ISO data is the block number alone.
        ''' </summary>
        Public Function ISOLockBlock(ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockBlock)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(BlockNumber)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Reads one block of the tag with this UID. BlockSize must equal the number of bytes the
        ''' tag returns, and a reply of any other length returns False with BlockData Nothing.
        ''' </summary>
        Public Function ISOReadSingleBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.ReadSingleBlock)
            Dim Response As ISO15693Response = Nothing

            ' Cleared first, so a False result always comes with BlockData Nothing.
            BlockData = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)  'Write Long...
            Call Payload.Write(BlockNumber)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                ElseIf Response.Data IsNot Nothing AndAlso Response.Data.Length = BlockSize Then 'number of bytes
                    ' With BlockSize 4 this allocates indexes 0 to 3.
                    ReDim BlockData(BlockSize - 1) 'Number of Bytes - 1
                    Array.Copy(Response.Data, 0, BlockData, 0, BlockSize)
                    ' Single-block reads come back byte-reversed. A reply of 01 02 03 04 is
                    ' returned as 04 03 02 01. The multiple-block reads do not reverse.
                    Array.Reverse(BlockData)
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form with the same length check and byte reversal.
        ''' </summary>
        Public Function ISOReadSingleBlock(ByVal BlockNumber As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.ReadSingleBlock)
            Dim Response As ISO15693Response = Nothing

            BlockData = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(BlockNumber)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                ElseIf Response.Data IsNot Nothing AndAlso Response.Data.Length = BlockSize Then
                    ReDim BlockData(BlockSize - 1) 'Number of Bytes - 1
                    Array.Copy(Response.Data, 0, BlockData, 0, BlockSize)
                    Array.Reverse(BlockData)
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Reads NumBlocks consecutive blocks in one exchange. The reply must be exactly NumBlocks
        ''' times BlockSize bytes and is copied in the order received, with no status bytes and no
        ''' reversal.
        ''' </summary>
        Public Function ISOReadMultipleBlocks(ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.ReadMultipleBlocks)
            Dim Response As ISO15693Response = Nothing

            BlockData = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            Payload.Write(UID)   'Write Long!!!!!!...
            Payload.Write(FirstBlock)
            ' The count minus one must fit in a byte, so a NumBlocks of 0 is not a valid request.
            Payload.Write(CByte(NumBlocks - 1))
            ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                ElseIf Response.Data IsNot Nothing AndAlso Response.Data.Length = CByte(NumBlocks * BlockSize) Then
                    ReDim BlockData(CByte(NumBlocks * BlockSize) - 1)
                    Array.Copy(Response.Data, 0, BlockData, 0, CByte(NumBlocks * BlockSize))
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form. The ISO data is the first block and the count minus one.
        ''' </summary>
        Public Function ISOReadMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.ReadMultipleBlocks)
            Dim Response As ISO15693Response = Nothing

            BlockData = Nothing

            Dim Payload As New Utility.ByteWriter(True)
            Payload.Write(FirstBlock)
            Payload.Write(CByte(NumBlocks - 1))
            ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                ElseIf Response.Data IsNot Nothing AndAlso Response.Data.Length = CByte(NumBlocks * BlockSize) Then
                    ReDim BlockData(CByte(NumBlocks * BlockSize) - 1)
                    Array.Copy(Response.Data, 0, BlockData, 0, CByte(NumBlocks * BlockSize))
                    B = True
                End If
            End If
            Return B
        End Function

        ''' <summary>
        ''' Writes one block of the tag with this UID. The ISO data is the UID, the block number and
        ''' exactly BlockSize data bytes, plus one extra byte when WriteOptionFlag is set.
        ''' </summary>
        Public Function ISOWriteSingleBlock(ByVal UID As ULong, ByVal Block As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteSingleBlock)
            Dim Response As ISO15693Response = Nothing


            ' BlockData is ByVal, so this resizes only the local copy. Short data is padded with
            ' zeros (2 bytes with BlockSize 4 gives the data plus 00 00), long data is cut, and
            ' the caller's array keeps its size.
            ReDim Preserve BlockData(BlockSize - 1) ' 0 to BlockSize-1, thus BlockSize Bytes!
            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call Payload.Write(Block)
            Call Payload.Write(BlockData)

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
                ' This byte is appended after the block data and only when the option flag is set,
                ' so it must be written after BlockData.
                Call Payload.Write(CByte(&H20))
            End If

            ' SetData comes after the optional extra byte, so that byte is part of the ISO data.
            Call ISOCmd.SetData(Payload.Data)

            ' Writes and locks add WriteRequest to WaitReply in the reader-level flags. Reads and
            ' GetSystemInfo send WaitReply alone.
            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form with the same sizing, option byte and error handling. The ISO data
        ''' starts with the block number.
        ''' </summary>
        Public Function ISOWriteSingleBlock(ByVal Block As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteSingleBlock)
            Dim Response As ISO15693Response = Nothing

            ReDim Preserve BlockData(BlockSize - 1)
            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(Block)
            Call Payload.Write(BlockData)

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
                Call Payload.Write(CByte(&H20))
            End If

            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Builds an addressed write-multiple-blocks request of UID, first block, count minus one
        ''' and block data. It returns ISOCmdExec's result as it is, so a tag-side error in Response
        ''' does not turn the result False.
        ''' </summary>
        Private Function ISOWriteMultipleBlocks(ByVal UID As ULong, ByVal FirstBlockNumber As Byte, ByVal NumberofBlocks As Byte, ByVal BlockData As Byte(), ByVal WriteOptionFlag As Boolean, ByVal BlockSize As Byte) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteMultipleBlocks)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            ReDim Preserve BlockData(BlockSize - 1)
            Dim Payload As New Utility.ByteWriter(True)
            Payload.Write(UID)
            Payload.Write(FirstBlockNumber)
            ' NumberofBlocks must be at least 1 for the count minus one to fit in a byte.
            Payload.Write(CByte(NumberofBlocks - 1))
            Payload.Write(BlockData)

            ISOCmd.SetData(Payload.Data)

            Return ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response)
        End Function

        'Card Buffer Can Hold 72 Bytes, One Block Remains Reserved For SRAD Operation
        Public Function ISOReadTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = 4) As Boolean
            ' Reads BlocksToRead blocks from StartBlock by splitting them into chunks of at most
            ' BufSize blocks, one ISOReadMultipleBlocks call each, and assembles the chunks in
            ' order.
            BlockData = Nothing
            ' Integer division gives the blocks per reader call. With 4-byte blocks that is 18
            ' blocks, and with 8-byte blocks it is 9.
            Dim BufSize As Integer = 72 \ BlockSize
            ' With BlocksToRead = 0 the buffer is empty, the loop never runs, and True is returned
            ' with an empty array.
            Dim ApexBufferData((CInt(BlocksToRead) * BlockSize) - 1) As Byte
            ' Last block index, inclusive. StartBlock 10 with 20 blocks gives 29.
            Dim EndBlock As Integer = (CInt(StartBlock) + BlocksToRead) - 1
            'Read Times: BlocksToRead /BufSize
            For Block As Integer = StartBlock To EndBlock Step BufSize
                ' A full chunk unless fewer blocks remain. With 4-byte blocks, 20 blocks from
                ' block 0 are read as 18 blocks from block 0 and then 2 from block 18.
                Dim BlocksRead As Integer = BufSize
                If Block + BufSize - 1 > EndBlock Then
                    BlocksRead = EndBlock - Block + 1
                End If
                Dim TempData(BlocksRead * BlockSize - 1) As Byte

                ' A failed chunk abandons the whole read. BlockData stays Nothing and chunks
                ' already read are discarded.
                If (Not ISOReadMultipleBlocks(UID, Block, BlocksRead, TempData, BlockSize)) Then
                    Return False
                End If

                'Get Index In BufferData And Copy 13(Or 18 Chips Data
                Dim Index As Integer = (Block - StartBlock) * BlockSize
                ' Each chunk lands at its byte offset from StartBlock. The second chunk above
                ' starts at (18 - 0) * 4 = 72.
                Array.Copy(TempData, 0, ApexBufferData, Index, TempData.Length)

            Next
            ' Handed to the caller only after every chunk succeeded.
            BlockData = ApexBufferData
            Return True
        End Function

        Public Function ISOReadTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = 4) As Boolean
            BlockData = Nothing
            Dim BufSize As Integer = 72 \ BlockSize
            ' Same chunking as the UID-addressed overload, but every read goes out
            ' non-addressed.
            Dim ApexBufferData((CInt(BlocksToRead) * BlockSize) - 1) As Byte
            Dim EndBlock As Integer = (CInt(StartBlock) + BlocksToRead) - 1
            'Read Times: BlocksToRead /BufSize
            For Block As Integer = StartBlock To EndBlock Step BufSize
                ' With 8-byte blocks BufSize is 9, so 12 blocks from block 4 are read as 9 blocks
                ' from block 4 and then 3 from block 13.
                Dim BlocksRead As Integer = BufSize
                If Block + BufSize - 1 > EndBlock Then
                    BlocksRead = EndBlock - Block + 1
                End If
                Dim TempData(BlocksRead * BlockSize - 1) As Byte

                If (Not ISOReadMultipleBlocks(Block, BlocksRead, TempData, BlockSize)) Then
                    Return False
                End If

                'Get Index In BufferData And Copy 13(Or 18 Chips Data
                Dim Index As Integer = (Block - StartBlock) * BlockSize
                ' In that 8-byte example the second chunk goes to offset (13 - 4) * 8 = 72.
                Array.Copy(TempData, 0, ApexBufferData, Index, TempData.Length)

            Next
            BlockData = ApexBufferData
            Return True
        End Function

        ''' <summary>
        ''' Writes BlocksToWrite consecutive blocks from StartBlock, one non-addressed single-block
        ''' write per block, taking BlockSize bytes at a time from BlockData.
        ''' </summary>
        Public Function ISOWriteTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            'SinglesBlockData holds the data to be written to a single block
            Dim BufferOffset As Integer = 0  'Index the source byte buffer
            Dim SinglesBlockData(BlockSize - 1) As Byte   'Allocate Memory for one block of data
            ' The source is padded with zeros or cut to exactly BlocksToWrite blocks, on a local
            ' copy only.
            ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)
            ' With StartBlock 5, 3 blocks and 4-byte blocks it writes blocks 5, 6 and 7, and
            ' leaves through the exit below once BufferOffset reaches 12.
            For Block As Integer = StartBlock To CInt(StartBlock + BlocksToWrite)
                Array.Copy(BlockData, BufferOffset, SinglesBlockData, 0, BlockSize)   'Copy one block from BufferOffset In Source Buffer To SinglesBlockData
                BufferOffset += BlockSize    'Advance By One Block
                ' Blocks are written one at a time. The first failure returns False, and blocks
                ' already written stay written on the tag.
                If (Not ISOWriteSingleBlock(Block, SinglesBlockData, BlockSize, WriteOptionFlag)) Then
                    Return False
                End If
                ' This exit ends the loop after BlocksToWrite blocks. The For bound alone would
                ' run one block further.
                If (BufferOffset >= CInt(BlocksToWrite * BlockSize)) Then
                    Exit For
                End If
            Next

            ' Reached only after the last block was written without a reader or tag error.
            Return True
        End Function

        ''' <summary>
        ''' Addressed counterpart. Every block goes through the UID single-block write, with the
        ''' same padding, order and stop rule as the overload above.
        ''' </summary>
        Public Function ISOWriteTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim BufferOffset As Integer = 0
            Dim SinglesBlockData(BlockSize - 1) As Byte
            ' BlocksToWrite must be at least 1. With 0 the padded array is empty and the first
            ' Array.Copy throws an ArgumentException.
            ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)
            For Block As Integer = StartBlock To CInt(StartBlock + BlocksToWrite)
                Array.Copy(BlockData, BufferOffset, SinglesBlockData, 0, BlockSize)
                BufferOffset += BlockSize
                If (Not ISOWriteSingleBlock(UID, Block, SinglesBlockData, BlockSize, WriteOptionFlag)) Then
                    Return False
                End If
                If (BufferOffset >= CInt(BlocksToWrite * BlockSize)) Then
                    Exit For
                End If
            Next
            Return True

        End Function

        ''' <summary>
        ''' Writes the DSFID byte of the tag with this UID. The ISO data is the UID followed by that
        ''' byte, and a tag-side error leaves its code in mError.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal UID As ULong, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteDSFID)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call Payload.Write(DSFID)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form. The ISO data is the DSFID byte alone.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteDSFID)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(DSFID)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Locks the DSFID of the tag with this UID. The UID is the only ISO data.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockDSFID)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed lock that takes no parameters, so no payload is built and SetData is not
        ''' called.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockDSFID)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If


            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Writes the AFI byte of the tag with this UID, with the same flag and error handling as
        ''' ISOWriteDSFID.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal UID As ULong, ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteAFI)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call Payload.Write(AFI)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed form. The ISO data is the AFI byte alone.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.WriteAFI)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(AFI)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Locks the AFI of the tag with this UID. The UID is the only ISO data.
        ''' </summary>
        Public Function ISOLockAFI(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.Addressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockAFI)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If

            Dim Payload As New Utility.ByteWriter(True)
            Call Payload.Write(UID)
            Call ISOCmd.SetData(Payload.Data)

            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Non-addressed AFI lock with no payload, mirroring the parameterless ISOLockDSFID.
        ''' </summary>
        Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean
            Dim B As Boolean = False
            Dim ISOCmd As New ISO15693Command(RFID.ISO15693.RequestFlags.NotAddressed Or RFID.ISO15693.RequestFlags.HighDataRate Or RFID.ISO15693.RequestFlags.TwoSubCarriers, RFID.ISO15693.CommandId.LockAFI)
            Dim Response As ISO15693Response = Nothing

            If WriteOptionFlag Then
                ISOCmd.Flags = ISOCmd.Flags Or RFID.ISO15693.RequestFlags.OptionFlagSet
            End If


            If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, ISOCmd, Response) Then
                If Response.IsError Then
                    mError = CByte(Response.ErrId)
                Else
                    B = True
                End If
            End If

            Return B
        End Function

        ''' <summary>
        ''' Runs the reader's own C270 selection command, not an ISO request, and returns one 64-bit
        ''' value per reply data item. Reader errors arrive in Rsp.ErrId and are stored in mError.
        ''' </summary>
        Public Function C270Inventory(ByVal FamilyCode As Byte, ByVal ApplicationNumber As Byte, ByVal NumTimeSlots As Byte, ByVal NumBlocks As Byte, ByVal FirstBlock As Byte, ByVal MaxRound As Byte, ByVal MaxChips As Byte, ByRef C270Tags As List(Of UInt64)) As Boolean
            Dim B As Boolean = False
            Dim CMD As New PxCommand(CommandId.C270Select)
            Dim Rsp As PxResponse = Nothing
            ' C270Tags stays Nothing when the exchange fails or the reader reports an error.
            C270Tags = Nothing

            ' Parameters are checked before anything is sent. A bad value throws, and there is no
            ' False return for it.
            Select Case NumTimeSlots
                Case 1, 4, 8, 16, 32, 64, 128
                    If (MaxRound > &H3F) Then '63
                        Throw New ArgumentOutOfRangeException("MaxRound", "Invalid Maximum Round: Cannot be greater than 0x3F")
                    ElseIf (MaxChips > &H3F) Then   '63
                        Throw New ArgumentOutOfRangeException("MaxChips", "Invalid Maximum Chips: Cannot be greater than 0x3F")
                    ElseIf (CByte(FirstBlock + NumBlocks) - 1 > 15) Then 'Page #
                        Throw New ArgumentException("First Block and Number of Blocks to Read must follow the rule: Fb + Nb - 1 <= 15")
                    End If
                    Dim Payload As New Utility.ByteWriter(False)
                    ' The first two request bytes are always zero, and the parameters follow in
                    ' this fixed order.
                    Call Payload.Write(CByte(0))
                    Call Payload.Write(CByte(0))
                    Call Payload.Write(FamilyCode)
                    Call Payload.Write(ApplicationNumber)
                    Call Payload.Write(NumTimeSlots)
                    ' NumBlocks must be at least 1 for this to fit in a byte.
                    Call Payload.Write(CByte(NumBlocks - 1))
                    Call Payload.Write(FirstBlock)
                    Call Payload.Write(MaxRound)
                    Call Payload.Write(MaxChips)
                    Call CMD.SetData(Payload.Data)

                    If TxCmdRxRsp(CMD, Rsp) Then
                        If Rsp.IsError Then
                            ' A reader-level error returns False with C270Tags still Nothing.
                            mError = CByte(Rsp.ErrId)
                        Else
                            ' Created before the data is checked, so an error-free reply with no
                            ' items returns False with an empty list, not Nothing.
                            C270Tags = New List(Of UInt64)

                            If Rsp.Data IsNot Nothing AndAlso Rsp.Data.Count > 0 Then
                                Dim LastByteMissing As Boolean = False
                                Dim Index As Integer = 0
                                'LastByteMissing - Then Chip ID Dropped First byte!!!!!
                                For Each b1 As Byte() In Rsp.Data
                                    ' Each item is read as a UInt64 from its first 8 bytes, in the
                                    ' platform's byte order. An item shorter than 8 bytes makes
                                    ' BitConverter throw, and that exception is not caught here.
                                    C270Tags.Add(BitConverter.ToUInt64(b1, 0))

                                Next


                                B = True
                            End If
                        End If
                    End If
                Case Else
                    ' Any other slot count throws here, before MaxRound, MaxChips or the block
                    ' rule are examined.
                    Throw New ArgumentOutOfRangeException("NumTimeSlots", "Invalid Number of Time Slots: " & vbNewLine & "Must be 1,4,8,16,32,64, or 128")
            End Select

            Return B

        End Function

        Public Function C270Inventory(ByRef C270Tags As List(Of UInt64)) As Boolean
            ' The defaults are family 0, application 0, 8 time slots, 2 blocks from block 0, at
            ' most 3 rounds and 8 chips. All of them pass the checks above.
            Return C270Inventory(0I, 0I, 8I, 2I, 0I, 3I, 8I, C270Tags)
        End Function

        ''' <summary>
        ''' True only when the transport exists, reports an open link, and the last connect
        ''' identified the reader. FirmWareVersion and ReaderIdentification rely on it.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                If mStxE2 Is Nothing OrElse Not mStxE2.IsConnected OrElse Not mConnectionStatus Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Raw mError. Its range tells which table applies: negative host-side codes, reader codes
        ''' from 0 to 255, or ISO tag codes after a tag error.
        ''' </summary>
        Public ReadOnly Property LastStatusCode() As Integer
            Get
                Return mError
            End Get
        End Property

        ''' <summary>
        ''' Looks mError up in ErrorMsg, so an unlisted code such as 300 comes back as "Unknown SRAD
        ''' Error Code: 300".
        ''' </summary>
        Public ReadOnly Property LastStatusMessage() As String
            Get
                Return ErrorMsg(mError)
            End Get
        End Property

        ''' <summary>
        ''' This reads the same mError as LastStatusMessage. The caller picks the table that matches
        ''' where the last failure came from: ISO codes after a tag error, reader codes otherwise.
        ''' </summary>
        Public ReadOnly Property LastISOStatusMessage() As String
            Get
                Return ISOErrorMsg(mError)
            End Get
        End Property

        Public ReadOnly Property FirmWareVersion() As String
            Get
                ' Before identification succeeds this returns "0.0", never a stale version.
                If Not IsConnected() Then
                    Return "0.0"
                Else
                    Return mReaderInfo.Version
                End If
            End Get
        End Property

        ''' <summary>
        ''' Empty while not connected, otherwise the 7-character reader type read at identification.
        ''' </summary>
        Public ReadOnly Property ReaderIdentification() As String
            Get
                If Not IsConnected() Then
                    Return ""
                Else
                    Return mReaderInfo.ReaderType
                End If
            End Get
        End Property

#Region "SRAD Error Codes"

        ''' <summary>
        ''' Negative codes are set on the host side, and codes 0 to 255 come from the reader.
        ''' </summary>
        Private Shared ReadOnly Property ErrorMsg(ByVal ErrCode As Integer) As String
            Get
                Select Case ErrCode
                    Case 0
                        Return "Ok"
                    Case -1
                        Return "Unable To Communicate With The Tag Reader.  Check Power As Well As All Cables."
                    Case -2
                        Return "Unable To Communicate With The Tag Reader.  Check Power As Well As All Cables."
                    Case -3
                        Return "Failed CRC-16 check"
                    Case -4
                        Return "Invalid Buffer Size. Must Use Buffer Size Of 223."
                    Case -5
                        Return "Command Not Supported by This Reader"
                    Case -7
                        Return "Invalid Parameter"
                    Case -8
                        Return "General Reader System Error"

                    Case 1
                        Return "RFID Reader Is Not Active!!!" & vbLf & vbLf & "Please Call The Function OpenReader"
                    Case 2
                        Return "No TagIT ChipAddress!!!" & vbLf & vbLf & "A TagIT Chip MUST Be Scanned To Write Data"
                    Case 55
                        Return "COM Port Already Is In Use. Stop Active Sync."
                    Case &H80I
                        Return "Unknown Tag"
                    Case &H81I
                        Return "Incorrect Number Of Pages!"
                    Case &H82I
                        Return "Invalid Number of Pages and/or Number of Blocks"
                    Case &H83I
                        Return "Incompatible Number Of Pages To Be Returned With The Origin"
                    Case &H85I
                        Return "Either Password 0 or 1"
                    Case &H86I
                        Return "Incorrect Chip Configuration for this Command"
                    Case &H87I
                        Return "Synchronization Time Out: RF Is Not Turned On!"
                    Case &H88I
                        Return "RF is NOT On"
                    Case &H8AI
                        Return "Standalone Mode Command Setting Error"
                    Case &H8BI
                        Return "Standalone Mode IO Setting Error"
                    Case &H8CI
                        Return "Command Failed Because The EEPROM Is Faulty"
                    Case &H8DI
                        Return "RF is in LOW Power"
                    Case &H8EI
                        Return "Command Not Allowed in a Network Configuration"
                    ' Cases are tested in order and none before this one equals 15, so 0x0F
                    ' matches here even though it is listed among the 0x80 codes.
                    Case &HFI
                        Return "No Chip to Scan"
                    Case &H96I
                        Return "No Pins Allocated!"

                    Case &HA0I
                        Return "Unknown Command"
                    Case &HA2I
                        Return "Incorrect Setup"
                    Case &HA3I
                        Return "Impossible In Trigger Mode"
                    Case &HA4I
                        Return "Incorrect Number of Data"
                    Case &HABI
                        Return "Missing LED Control Operand Field"
                    Case &HAFI
                        Return "EEPROM Failure"
                    Case &HC0I
                        Return "Non Valid Tag ATR: Memory Size Bits ms[2..0] Not Supported!"
                    Case &HC1I
                        Return "No Tag Detected"
                    Case &HC2I
                        Return "2 To Miller Period Superior To The Maximum Value"
                    Case &HC3I
                        Return "2 To Miller Period Superior To The Minimum Value"
                    Case &HC4I
                        Return "No Chip Found In The Field"
                    Case &HC5I
                        Return "Can NOT Read the Chip"
                    Case &HC6I
                        Return "Frame Disappeared"
                    Case &HC7I
                        Return "Incorrect Password"
                    Case &HC8I
                        Return "Error with Write Checking"
                    Case &HC9I
                        Return "Impossible to Write Data in Block 7 Page 3 (C240)"
                    Case &HCAI
                        Return "Locked Access or Temporary Inhibition Chip (C240)"
                    Case &HCBI
                        Return "Error in Temporary Inhibition Wake Up (C240)"
                    Case &HCCI
                        Return "Collision"
                    Case &HCDI
                        Return "Impossible Read After Write"
                    Case &HCEI
                        Return "Incorrect Location Number (C270)"
                    Case &HD0I
                        Return "Tag-IT™ Command Unavailable"
                    Case &HD1I
                        Return "Tag-IT™ Block Can NOT be Accessed"
                    Case &HD2I
                        Return "Tag-IT™ Block is Write Protected"
                    Case &HD3I
                        Return "Failure During Tag-IT™ Block Lock"
                    Case &HE0I
                        Return "Too Many C220 Chips in the Field to Write"
                    Case &HE3I
                        Return "Failed Security Check"
                    Case &HFAI
                        Return "Login Failed!"
                    Case &HFBI
                        Return "Clear Access Rights Failed!"
                    Case &HFCI
                        Return "TagIT Get Chip Version Command Failed"

                    ' These codes exceed 255, so the CByte conversion in TxCmdRxRsp never yields
                    ' them.
                    Case &H12DI
                        Return "Incorrect Read Type For This Chip - Must Be 1 or 2"
                    Case &H12EI
                        Return "Not All Time Slot Blocks Were Written"

                    Case &H3E6I
                        Return "Invalid COM Port"
                    Case &H3E7I
                        Return "Failed Security Check"

                    ' -6 and every other unlisted code fall through here and are shown by number.
                    Case Else
                        Return String.Format("Unknown SRAD Error Code: {0}", ErrCode)
                End Select
            End Get
        End Property

#End Region

#Region "ISO Error Codes"

        ''' <summary>
        ''' Used by LastISOStatusMessage to interpret mError as a tag-side ISO code.
        ''' </summary>
        Private Shared ReadOnly Property ISOErrorMsg(ByVal ErrorCode As Integer) As String
            Get
                ' Only 0, 1, 2, 4, 8 and 15 have text, and any other code is shown by number.
                Select Case ErrorCode
                    Case 0
                        Return "Success"
                    Case 1
                        Return "No Tag"
                    Case 2
                        Return "Chip Collision"
                    Case 4
                        Return "Bad Framing"
                    Case 8
                        Return "Bad CRC"
                    Case 15
                        Return "Buffer Full"
                    Case Else
                        Return "Unkown ISO Error Code: " & ErrorCode
                End Select
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Central exchange used by every reader command. It transmits one PxCommand, waits for one
        ''' reply, checks it and sets mError. It returns True only for a non-error reply whose ErrId
        ''' echoes Cmd.FrameId, and every other outcome returns False with a code in mError.
        ''' </summary>
        Private Function TxCmdRxRsp(ByVal Cmd As PxCommand, ByRef Rsp As PxResponse) As Boolean
            ' This throws instead of returning False. Callers on a closed link get an exception,
            ' which is why Disconnect wraps TurnRFOff in its own Try.
            If Not mStxE2.IsConnected Then
                Throw New InvalidOperationException("Reader is Not Connected")
            End If

            Dim B As Boolean = False

            ' Cleared first so a caller never reads a response left over from an earlier command.
            Rsp = Nothing
            ' An exception in here is dropped and the call returns False. mError is set to
            ' COMMNOTACTIVE, and mLastCommandTiming is not updated.
            Try
                Dim s As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                ' Logged before sending, so the Tx line appears even when the transmit fails.
                DebugPrintPxPayload("Tx", Cmd)
                If mStxE2.TxCommand(Cmd) Then
                    ' A missing or unparsable frame leaves Rsp Nothing, which the Else branch
                    ' below turns into COMMNOTACTIVE.
                    Rsp = PxResponse.TryCreate(mStxE2.RxResponse(CMD_RESPONSE_TIME_OUT))
                    If Rsp IsNot Nothing Then
                        DebugPrintPxPayload("Rx", Rsp)
                        If Not Rsp.IsError Then
                            ' The reader answers a good frame by echoing the command's frame id in
                            ' the ErrId field. Any other value counts as a mismatched reply and
                            ' fails the call.
                            If CByte(Rsp.ErrId) = Cmd.FrameId Then
                                ' OKAY is stored only on this path, so every other outcome leaves
                                ' a failure code for the caller.
                                mError = StatusCodes.OKAY
                                B = True
                            Else
                                ' ErrorMsg has no case for UnexpectedReply (-9), so
                                ' LastStatusMessage shows "Unknown SRAD Error Code: -9".
                                mError = StatusCodes.UnexpectedReply
                            End If
                        Else
                            ' Reader-side error codes pass through CByte, so they land in 0 to
                            ' 255. These are the hex cases ErrorMsg looks up.
                            mError = CByte(Rsp.ErrId)
                        End If
                    Else
                        ' COMMNOTACTIVE means nothing parsable came back within
                        ' CMD_RESPONSE_TIME_OUT. COMMBUFFEREMPTY below means the transmit itself
                        ' failed. Both map to the same user message.
                        mError = StatusCodes.COMMNOTACTIVE
                    End If
                Else
                    mError = StatusCodes.COMMBUFFEREMPTY
                End If
                s.Stop()
                ' The timing is recorded only when no exception occurred.
                mLastCommandTiming = s.ElapsedMilliseconds
            Catch ex As Exception
                ' Any exception from transmit, receive, parsing or logging is reported as a lost
                ' link.
                mError = StatusCodes.COMMNOTACTIVE
            End Try

            Return B
        End Function

        ''' <summary>
        ''' Frame bytes are shown as dash-separated hex pairs, for example 02-1A-FF.
        ''' </summary>
        Private Shared Sub DebugPrintPxPayload(ByVal Label As String, ByVal Frame As StxE2Frame)
            ' Debug.Print is compiled only into debug builds, so release builds do not log the
            ' frames.
            System.Diagnostics.Debug.Print("{0}: {1}", Label, System.BitConverter.ToString(Frame.GetFrameBytes()))
        End Sub

        ''' <summary>
        ''' Rules by tag type: C210/C240 need the textile reader, C220/C320 need the library reader,
        ''' C270 works on any reader but the library one, and other types are allowed everywhere.
        ''' </summary>
        Private Function CheckReader(ByVal TType As TagType) As Boolean

            Select Case TType
                Case TagType.C210, TagType.C240
                    ' ReaderType is Nothing before identification, and Nothing compares unequal
                    ' here, so the textile and library types fail then while C270 passes.
                    If mReaderInfo.ReaderType = P101_TEXTILE Then
                        Return True
                    Else
                        Return False
                    End If
                Case TagType.C220, TagType.C320
                    If mReaderInfo.ReaderType = P101_LIBRARY Then
                        Return True
                    Else
                        Return False
                    End If
                Case TagType.C270
                    If mReaderInfo.ReaderType = P101_LIBRARY Then
                        Return False
                    Else
                        Return True
                    End If
                ' Types without a rule, including NoTag, reach the final Return True.
                Case Else
            End Select
            Return True
        End Function

    End Class

End Namespace
