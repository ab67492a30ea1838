Imports System.Threading
Imports RenleTro.RFID.ISO15693
Imports RenleTro.Utility.Parsers

Namespace RFID.TagSys.S004

    ''' <summary>
    ''' Driver for the S004 reader over an StxE2 serial link. Each operation sends one reader
    ''' command through TxCmdRxRsp. Tag operations wrap an ISO 15693 request in reader command
    ''' &amp;H21. Results come back as Boolean, with the detail left in LastStatusCode, which all
    ''' calls on an instance share.
    ''' </summary>
    Public Class S004Comm
        Public Const DEFAULT_BAUD_RATE As Integer = 115200  'Default baud rate for S004 serial communication.
        Private mStxE2 As New StxE2

        ''' <summary>
        ''' Passed to RxResponse for every command. A reply slower than this is reported as
        ''' ResponseTimedOut.
        ''' </summary>
        Private CMD_RESPONSE_TIME_OUT As Integer = 1000
        Private CMD_FRAME_TYPE As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.STANDARD


        Private mLastCommandTiming As Long

        'This Variable makes shore the IsConnected property works.
        Private mConnectionStatus As Boolean = False

        Private mReaderInfo As ReaderID

        Private mBaudRate As Integer = DEFAULT_BAUD_RATE
        Private mError As Byte

        Private TT As TagType

        ''' <summary>
        ''' Connects to S004 Reader.
        ''' </summary>
        ''' <param name="ComPort">The Com port of the reader.</param>
        ''' <param name="BaudRate">The baud rate of the reader.</param>
        ''' <remarks>Baud rate rarely needs to change</remarks>
        Public Sub Connect(ByVal ComPort As String, Optional ByVal BaudRate As Integer = DEFAULT_BAUD_RATE)
            mStxE2.ConnectSerial(ComPort, BaudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)

            If mStxE2.IsConnected Then
                ' The link counts as connected only if the reader also answers the info request.
                ' An open port with no valid reply leaves IsConnected False, although TxCmdRxRsp
                ' still sends commands over it.
                mConnectionStatus = UpdateReaderInfo()
            Else
                mConnectionStatus = False
            End If

        End Sub

        ''' <summary>
        ''' Disconnects from S004 Reader.
        ''' </summary>
        Public Sub Disconnect()
            Try
                If IsConnected Then
                    ' RF is switched off first, while the link is still open. A failure or
                    ' exception there is ignored, so the port is still closed.
                    TurnRFOff()
                End If
            Catch ex As Exception

            End Try


            Try
                ' Errors while closing are ignored, so Disconnect never throws.
                mStxE2.Disconnect()
            Catch ex As Exception

            End Try

        End Sub

        'Process Used to store hard ware and firm ware Version for the connected S004 reader.
        Public Function UpdateReaderInfo() As Boolean
            Dim RetVal As Boolean = False

            Dim ReaderInfoCommand As New S004Command(&H60)
            Dim RespFrame As S004Response = Nothing
            If TxCmdRxRsp(ReaderInfoCommand, RespFrame) Then

                ' The reply must be one entry of exactly 9 bytes: two version bytes, then seven
                ' ASCII characters of reader type. Otherwise mReaderInfo keeps its earlier value
                ' and False is returned.
                If RespFrame.Data IsNot Nothing _
                    AndAlso RespFrame.Data.Count = 1 _
                    AndAlso RespFrame.Data.Item(0).Length = 9 Then


                    mReaderInfo = New ReaderID
                    ' Version bytes are printed as decimal numbers, so bytes 2 and 10 give "2.10".
                    mReaderInfo.FWVersion = String.Format("{0}.{1}", RespFrame.Data.Item(0)(0), RespFrame.Data.Item(0)(1))
                    mReaderInfo.ReaderType = System.Text.Encoding.ASCII.GetString(RespFrame.Data.Item(0), 2, 7)


                    RetVal = True

                End If
            End If
            Return RetVal

        End Function
        'Function Resets the S004 Reader.
        Public Function ResetReader() As Boolean
            Dim ResetCmd As New S004Command(&H6)
            Dim RspFrame As S004Response = Nothing

            Return TxCmdRxRsp(ResetCmd, RspFrame)
        End Function
        ''' <summary>
        ''' Turns The Radio Frequence On
        ''' </summary>
        Public Function TurnRFOn() As Boolean
            ' Like every command here, returns True only on an acknowledged reply. Throws
            ' InvalidOperationException when the serial link is closed.
            Dim RFCmd As New S004Command(&HC) 'Define RF on Command
            Dim RspFrame As S004Response = Nothing

            Return TxCmdRxRsp(RFCmd, RspFrame)

        End Function
        ''' <summary>
        ''' Turns the radio frequency off
        ''' </summary>
        Public Function TurnRFOff() As Boolean
            Dim RFCmd As New S004Command(&HD) 'Define the RF Off command
            Dim RspFrame As S004Response = Nothing

            Return TxCmdRxRsp(RFCmd, RspFrame)

        End Function
        'process used to detected the current type of the tag.
        Public Function DetectChipType(ByVal Mode As DetectionMode, ByRef RFTagType As TagType) As Boolean
            Dim Retval As Boolean = False

            Dim GetChipCmd As New S004Command(&H0)
            Dim RspFrame As S004Response = Nothing

            ' Reset first, so the caller never sees a type from an earlier call when this one
            ' fails.
            RFTagType = TagType.NoTag

            Dim bw As New Utility.ByteWriter
            bw.Write(Mode)
            GetChipCmd.SetData(bw.Data)
            If TxCmdRxRsp(GetChipCmd, RspFrame) Then
                If (Not RspFrame.IsError) Then

                    If (RspFrame.Data IsNot Nothing) AndAlso (RspFrame.Data.Count = 1) Then
                        If Mode = DetectionMode.DoNotReadID Then
                            ' Without ID reading, success needs a reply of exactly one byte, the
                            ' tag type.
                            If RspFrame.Data.Item(0).Length = 1 Then
                                RFTagType = CType(RspFrame.Data.Item(0)(0), TagType)
                                Retval = True
                            End If
                        Else
                            If RspFrame.Data.Item(0).Length > 1 Then
                                RFTagType = CType(RspFrame.Data.Item(0)(0), TagType)
                                Select Case RFTagType
                                    Case TagType.MFC
                                    Case TagType.MFU
                                    Case TagType.EPC
                                    Case TagType.C270, TagType.ISO15693
                                    Case TagType.UID


                                End Select
                                Retval = True
                            End If
                        End If

                    End If


                Else
                    ' Only a reader-level error is stored here. Transfer failures were already
                    ' recorded by TxCmdRxRsp.
                    mError = RspFrame.ErrId
                End If

            End If
            Return Retval
        End Function
        ''' <summary>
        ''' Process used to execute a ISO15693 Command Frame on a Tag
        ''' </summary>
        ''' <param name="CommandFlags">Flags telling the reader how to execute the command.</param>
        ''' <param name="ISOCmd">ISO Command Frame to be executed on a tag</param>
        ''' <param name="Response">The ISO15693 response returned by the tag.</param>
        Public Function ISOCmdExec(ByVal CommandFlags As S004ISO15693CommandFlags _
                                   , ByVal ISOCmd As ISO15693Command _
                                   , ByRef Response As ISO15693Response) As Boolean

            Dim bw As Utility.ByteWriter
            Dim RFID_CmdExecCmd = New S004Command(&H21)
            Dim RspFrame As S004Response = Nothing
            Dim Retval As Boolean = False

            bw = New Utility.ByteWriter()
            ' Frame layout for reader command &H21: reader flags, ISO request flags, ISO command
            ' id, then the command data. Both flag values must fit in one byte.
            bw.Write(CType(CommandFlags, Byte))

            bw.Write(CType(ISOCmd.Flags, Byte))
            bw.Write(CType(ISOCmd.CmdId, Byte))
            bw.Write(ISOCmd.Data)


            RFID_CmdExecCmd.SetData(bw.Data)
            If TxCmdRxRsp(RFID_CmdExecCmd, RspFrame) Then
                If (RspFrame.Data IsNot Nothing) AndAlso (RspFrame.Data.Count = 1) Then
                    If RspFrame.Data.Item(0)(0) = &H0 Then  'Execution Success 

                        ' Byte 0 of the single response entry is the reader's execution status.
                        ' The tag's ISO 15693 response starts at byte 1, so its length is one less
                        ' than the entry.
                        Response = ISO15693Response.TryParse(RspFrame.Data.Item(0), 1, RspFrame.Data.Item(0).Length - 1)
                        Retval = True
                    Else
                        ' A nonzero execution status becomes the last status code. The call
                        ' returns False and leaves Response unchanged.
                        mError = RspFrame.Data.Item(0)(0)

                    End If

                Else
                    mError = StatusCodes.UnexpectedReply
                End If
            End If
            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to perform an inventory on the field of coverage.
        ''' </summary>
        ''' <param name="TagList">List of tags within Field of coverage</param>
        Public Function ISOInventory(ByRef TagList As List(Of TagInfo)) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.Addressed Or RequestFlags.HighDataRate Or RequestFlags.Inventory, ISO15693.CommandId.Inventory)

            ' TagList is replaced before the exchange, so on failure the caller receives an empty
            ' list, not its old one.
            TagList = New List(Of TagInfo)

            bw = New Utility.ByteWriter(True)
            bw.Write(CType(0, Byte)) 'AFI
            RFIDCommand.SetData(bw.Data)


            ' Built here instead of through ISOCmdExec, which accepts only one response entry. An
            ' inventory can return one entry per tag.
            Dim S004Command As New S004Command(&H21) 'Create the Command frame type
            Dim RspFrame As S004Response = Nothing

            bw = New Utility.ByteWriter()
            bw.Write(CType(S004ISO15693CommandFlags.GetMultipleResponses Or _
                           S004ISO15693CommandFlags.WaitReply Or _
                           S004ISO15693CommandFlags.LimitNumOfResp, Byte))
            bw.Write(CType(RFIDCommand.Flags, Byte))
            bw.Write(RFIDCommand.CmdId)
            bw.Write(RFIDCommand.Data)

            S004Command.SetData(bw.Data)


            If TxCmdRxRsp(S004Command, RspFrame) Then
                If RspFrame.IsError Then
                    mError = RspFrame.ErrId
                Else
                    If (RspFrame.Data IsNot Nothing) AndAlso (RspFrame.Data.Count > 0) Then

                        For Each TagArray As Byte() In RspFrame.Data
                            ' An entry is used only when the low four bits of its first byte are
                            ' zero. Other entries are skipped without setting mError.
                            If (TagArray(0) And &HF) = 0 Then
                                Dim TInfo As New TagInfo

                                ' Entry layout read here: byte 1 information flags, byte 2 DSFID,
                                ' bytes 3 to 10 the UID. Each accepted entry must be at least 11
                                ' bytes, or BitConverter throws.
                                TInfo.InformationFlag = CType(TagArray(1), InfoFlag)
                                TInfo.DSFID = TagArray(2)
                                ' BitConverter reads the eight UID bytes in the machine's byte
                                ' order, which is little-endian on x86 and x64.
                                TInfo.UID = BitConverter.ToUInt64(TagArray, 3)

                                TagList.Add(TInfo)
                            End If
                        Next

                    End If

                    ' Returns True even when no tag answered. TagList is then empty, not Nothing.
                    Retval = True

                End If
            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to perform an inventory on the field of coverage.
        ''' </summary>
        ''' <param name="TagList">List of tags within Field of coverage</param>
        Public Function ISOInventory(ByRef TagList As List(Of ULong)) As Boolean

            Dim RetVal As Boolean = False
            Dim ISOTagList As List(Of TagInfo) = Nothing
            If ISOInventory(ISOTagList) Then
                ' This overload returns False when no tag is found and leaves TagList as the
                ' caller passed it. The TagInfo overload instead returns True with an empty list.
                If ISOTagList IsNot Nothing AndAlso ISOTagList.Count > 0 Then

                    TagList = New List(Of ULong)
                    For Each TagInf As TagInfo In ISOTagList
                        TagList.Add(TagInf.UID)
                    Next
                    RetVal = True
                End If

            End If
            Return RetVal

        End Function
        ''' <summary>
        ''' Process is used to read the Tags's Information
        ''' </summary>
        ''' <returns>UID and DSFID of a ISO15693 Tag</returns>
        Public Function ISOGetSystemInfo(ByRef ISOTagInfo As TagInfo) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.GetSystemInformation)

            Dim RFIDResponse As ISO15693Response = Nothing
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    ISOTagInfo = TagInfo.TryParse(RFIDResponse)
                    Retval = True
                End If
            End If
            Return Retval
        End Function
        ''' <summary>
        ''' Process Used to Check the Security Status of a block. (Without UID)
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal FirstBlockNumber As Byte, _
                                                          ByVal NumberOfBlocks As Byte, _
                                                          ByRef BlockStatus As Byte()) As Boolean

            ' The 0 passed as UID is never sent, because WithUID is False.
            Return ISOGetMultipleBlockSecurityStatus(0, FirstBlockNumber, NumberOfBlocks, BlockStatus, False)

        End Function
        ''' <summary>
        ''' Process Used to Check the Security Status of a block.(using UID)
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal UID As ULong, _
                                                          ByVal FirstBlockNumber As Byte, _
                                                          ByVal NumberOfBlocks As Byte, _
                                                          ByRef BlockStatus As Byte()) As Boolean

            Return ISOGetMultipleBlockSecurityStatus(UID, FirstBlockNumber, NumberOfBlocks, BlockStatus, True)

        End Function
        Private Function ISOGetMultipleBlockSecurityStatus(ByVal UID As ULong, _
                                                           ByVal FirstBlockNumber As Byte, _
                                                           ByVal NumberofBlocks As Byte, _
                                                           ByRef BlockStatus As Byte(), _
                                                           ByVal WithUID As Boolean) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.GetMultipleBlockSecurityStatus)

            Dim RFIDResponse As ISO15693Response = Nothing

            ' Zero blocks is refused because the count is sent as NumberofBlocks - 1.
            If NumberofBlocks = 0 Then
                Throw New ArgumentException("Invalid Number of Blocks", "NumberOfBlocks")
            End If

            ' Sums above 255 are refused. With FirstBlockNumber 250, at most 5 blocks can be
            ' requested.
            If (FirstBlockNumber + NumberofBlocks) > &HFF Then
                Throw New ArgumentException("Invalid Combination of First Block and Number of Blocks", "FirstBlock, NumberOfBlocks")
            End If

            ' Cleared before sending, so a failed call never returns a stale array.
            BlockStatus = Nothing

            bw = New Utility.ByteWriter(True)
            ' When addressed, the UID goes first in the data and the Addressed flag is added.
            ' Without it the same command is sent unaddressed, and the UID argument is never
            ' written. Every WithUID method below follows this pattern.
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If
            bw.Write(FirstBlockNumber)
            bw.Write(CType((NumberofBlocks - 1), Byte))
            RFIDCommand.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    ' Security status bytes start at offset 6 of the response data, one per block.
                    ' For 3 blocks the data must be 9 bytes, and bytes 6 to 8 are copied.
                    If RFIDResponse.Data.Length = (NumberofBlocks + 6) Then 'ISO says greater than this is permissible.. but this is exact
                        Retval = True
                        ReDim BlockStatus(NumberofBlocks - 1)
                        Array.Copy(RFIDResponse.Data, 6, BlockStatus, 0, NumberofBlocks)
                    End If

                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to lock a block with UID
        ''' (All block sizes are 4 bytes on Philips DNA chips except for Block 58, which is 1 byte).
        ''' </summary>
        ''' <param name="UID">Takes the UID of an ISO15693 Tag</param>
        ''' <param name="BlockNumber">Block to Lock</param>
        ''' <param name="WriteOptionFlag">Additional parameter to couple with Lock i.e. Lock AFI or Lock DSFID</param> 
        Public Function ISOLockBlock(ByVal UID As ULong, _
                                     ByVal BlockNumber As Byte, _
                                     ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockBlock(UID, BlockNumber, WriteOptionFlag, True)

        End Function
        ''' <summary>
        ''' Process is used to lock a block with no UID
        ''' (All block sizes are 4 bytes on Philips DNA chips except for Block 58, which is 1 byte).
        ''' </summary>
        ''' <param name="BlockNumber">Block to Lock</param>
        ''' <param name="WriteOptionFlag">Additional parameter to couple with Lock i.e. Lock AFI or Lock DSFID</param> 
        Public Function ISOLockBlock(ByVal BlockNumber As Byte, _
                                     ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockBlock(0, BlockNumber, WriteOptionFlag, False)

        End Function
        Private Function ISOLockBlock(ByVal UID As ULong, _
                                      ByVal BlockNumber As Byte, _
                                      ByVal WriteOptionFlag As Boolean, _
                                      ByVal WithUID As Boolean) As Boolean

            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.LockBlock)


            Dim RFIDResponse As ISO15693Response = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If
            bw.Write(BlockNumber)

            If WriteOptionFlag Then
                ' OptionFlagSet is already part of the initial flags. WriteOptionFlag therefore
                ' changes only whether the extra &H3F byte follows the block number.
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
                bw.Write(CByte(&H3F))
            End If

            RFIDCommand.SetData(bw.Data)

            ' WriteRequest is added to the reader flags for the commands that change tag memory
            ' and for no others.
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True
                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to read data from the Tag Block walls (Without UID).
        ''' </summary>
        ''' <param name="BlockNumber">The block to be read</param>
        ''' <param name="BlockData">The block data read</param>
        ''' <param name="BlockSize">The size of block data</param>
        ''' <remarks>BlockSize is found in the model table of tag</remarks>
        Public Function ISOReadSingleBlock(ByVal BlockNumber As Byte, _
                                           ByRef BlockData As Byte(), _
                                           ByVal BlockSize As Byte) As Boolean

            Return ISOReadSingleBlock(0, BlockNumber, BlockData, BlockSize, False)

        End Function
        ''' <summary>
        ''' Process is used to read data from the Tag Block walls(Using UID).
        ''' </summary>
        ''' <param name="BlockNumber">The block to be read</param>
        ''' <param name="BlockData">The block data to be read</param>
        ''' <param name="BlockSize">The size of block data</param>
        ''' <remarks>BlockSize is found in the model table of tag </remarks>
        Public Function ISOReadSingleBlock(ByVal UID As ULong, _
                                           ByVal BlockNumber As Byte, _
                                           ByRef BlockData As Byte(), _
                                           ByVal BlockSize As Byte) As Boolean

            Return ISOReadSingleBlock(UID, BlockNumber, BlockData, BlockSize, True)

        End Function
        Private Function ISOReadSingleBlock(ByVal UID As ULong, _
                                            ByVal BlockNumber As Byte, _
                                            ByRef BlockData As Byte(), _
                                            ByVal BlockSize As Byte, _
                                            ByVal WithUID As Boolean) As Boolean


            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter

            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.ReadSingleBlock)


            Dim RFIDResponse As ISO15693Response = Nothing

            BlockData = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If
            bw.Write(BlockNumber)
            RFIDCommand.SetData(bw.Data)


            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    If (RFIDResponse.Data IsNot Nothing) AndAlso (RFIDResponse.Data.Length = BlockSize) Then
                        Retval = True

                        ReDim BlockData(BlockSize - 1)

                        Array.Copy(RFIDResponse.Data, 0, BlockData, 0, BlockSize)

                        ' Single-block reads return the block byte-reversed relative to the
                        ' response. ISOReadMultipleBlocks and ISOReadTagBuffer do not reverse, so
                        ' the two give opposite byte order for the same block.
                        Array.Reverse(BlockData)
                    End If

                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to read array of blocks from the Tags's memory 
        ''' </summary>
        ''' <param name="UID">Takes the UID of the Tag</param>
        ''' <param name="FirstBlock">The first block number from which the data has to be read</param>
        ''' <param name="NumBlocks">The number of blocks to be read</param>
        ''' <param name="BlockData">The block Data read </param>
        ''' <param name="BlockSize">The size of block data</param>
        ''' <remarks>BlockSize is found in the model table of tag </remarks>
        Public Function ISOReadMultipleBlocks(ByVal UID As ULong, _
                                              ByVal FirstBlock As Byte, _
                                              ByVal NumBlocks As Byte, _
                                              ByRef BlockData As Byte(), _
                                              ByVal BlockSize As Byte) As Boolean

            Return ISOReadMultipleBlocks(UID, FirstBlock, NumBlocks, BlockData, BlockSize, True)

        End Function
        ''' <summary>
        ''' Process is used to read array of blocks from the Tags's memory
        ''' </summary>
        ''' <param name="FirstBlock">The first block number from which the data has to be read</param>
        ''' <param name="NumBlocks">The number of blocks to be read</param>
        ''' <param name="BlockData">The block Data read </param>
        ''' <param name="BlockSize">The size of block data</param>
        ''' <remarks>BlockSize is found in the model table of tag </remarks>
        Public Function ISOReadMultipleBlocks(ByVal FirstBlock As Byte, _
                                              ByVal NumBlocks As Byte, _
                                              ByRef BlockData As Byte(), _
                                              ByVal BlockSize As Byte) As Boolean


            Return ISOReadMultipleBlocks(0, FirstBlock, NumBlocks, BlockData, BlockSize, False)

        End Function
        Private Function ISOReadMultipleBlocks(ByVal UID As ULong, _
                                               ByVal FirstBlock As Byte, _
                                               ByVal NumBlocks As Byte, _
                                               ByRef BlockData As Byte(), _
                                               ByVal BlockSize As Byte, _
                                               ByVal WithUID As Boolean) As Boolean

            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter


            ' Responses are limited to &H48 (72) bytes of block data, so MaxBlocksPerResp is 72 \
            ' BlockSize. That gives 18 for 4-byte blocks and 9 for 8-byte blocks. BlockSize 0
            ' throws DivideByZeroException.
            Const MaxRespSize As Integer = &H48
            Dim MaxBlocksPerResp = MaxRespSize \ BlockSize

            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.ReadMultipleBlocks)

            Dim RFIDResponse As ISO15693Response = Nothing

            ' Requests above the 72-byte limit are refused before anything is sent.
            If (NumBlocks > MaxBlocksPerResp) Then
                Throw New ArgumentOutOfRangeException("NumBlocks", NumBlocks, "Can Not Exceed: " & MaxBlocksPerResp & " For this BlockSize")
            End If

            BlockData = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If
            bw.Write(FirstBlock)
            ' The count byte carries NumBlocks - 1, so 3 blocks are sent as 2. NumBlocks 0 makes
            ' the value -1, and the Byte conversion throws OverflowException.
            bw.Write(CType((NumBlocks - 1), Byte))
            RFIDCommand.SetData(bw.Data)


            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    ' Only an exact length of NumBlocks * BlockSize is accepted. Anything else
                    ' returns False with BlockData still Nothing, while LastStatusCode still
                    ' reports the successful exchange.
                    If (RFIDResponse.Data IsNot Nothing) AndAlso (RFIDResponse.Data.Length = NumBlocks * BlockSize) Then
                        Retval = True

                        ReDim BlockData((NumBlocks * BlockSize) - 1)
                        ' Bytes are returned in the order received, not reversed as in
                        ' ISOReadSingleBlock.
                        Array.Copy(RFIDResponse.Data, 0, BlockData, 0, NumBlocks * BlockSize)

                    End If

                End If


            End If

            Return Retval

        End Function
        Public Function ISOWriteSingleBlock(ByVal UID As ULong, _
                                            ByVal BlockNumber As Byte, _
                                            ByVal BlockData As Byte(), _
                                            ByVal BlockSize As Byte, _
                                            ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteSingleBlock(UID, BlockNumber, BlockData, BlockSize, WriteOptionFlag, True)

        End Function
        ''' <summary>
        ''' Process is used to write data on a block of tag(Without UID)
        ''' </summary>
        ''' <param name="BlockNumber">Block of the data to be written</param>
        ''' <param name="BlockData">The Block Data to be updated.</param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        ''' <remarks>BlockSize is found in the model table of the tag.
        ''' WriteOptionFlag is set from the UI</remarks>
        Public Function ISOWriteSingleBlock(ByVal BlockNumber As Byte, _
                                            ByVal BlockData As Byte(), _
                                            ByVal BlockSize As Byte, _
                                            ByVal WriteOptionFlag As Boolean) As Boolean

            Return ISOWriteSingleBlock(0, BlockNumber, BlockData, BlockSize, WriteOptionFlag, False)
        End Function
        ''' <summary>
        ''' Process is used to write a tag data block.
        ''' </summary>
        ''' <param name="UID">Addressed mode, include UID, WithUID</param>
        ''' <param name="BlockNumber">Block of the data to be written</param>
        ''' <param name="BlockData">The Block Data to be updated </param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        ''' <param name="WithUID">Boolean value needed to know if UID is needed.</param>
        ''' <remarks>
        ''' BlockSize is found in the model table of the tag 
        ''' WriteOptionFlag is set from the UI.
        ''' </remarks>
        Private Function ISOWriteSingleBlock(ByVal UID As ULong, _
                                             ByVal BlockNumber As Byte, _
                                             ByVal BlockData As Byte(), _
                                             ByVal BlockSize As Byte, _
                                             ByVal WriteOptionFlag As Boolean, _
                                             ByVal WithUID As Boolean) As Boolean

            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            ' Starts from Select_Flag instead of OptionFlagSet, unlike the read and lock commands.
            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.[Select], ISO15693.CommandId.WriteSingleBlock)


            Dim RFIDResponse As ISO15693Response = Nothing


            ' Data is padded with zeros or trimmed to exactly BlockSize bytes, so the frame always
            ' carries one full block. BlockData is ByVal, so the caller's array keeps its size.
            ReDim Preserve BlockData(BlockSize - 1)
            bw = New Utility.ByteWriter(True)

            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If

            bw.Write(BlockNumber)
            bw.Write(BlockData)

            If WriteOptionFlag Then
                ' Here the option flag is not in the initial flags. WriteOptionFlag sets both the
                ' flag and the trailing &H3F byte, which follows the block data.
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
                bw.Write(CByte(&H3F))
            End If

            RFIDCommand.SetData(bw.Data)


            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True


                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process is used to write a data on array of blocks (One time)
        ''' </summary>
        ''' <param name="UID">Used as a place holder for addressed mode of a tag</param>
        ''' <param name="FirstBlockNumber">Block of the data to be written</param>
        ''' <param name="NumberofBlocks">Needed to decide number of blocks</param>
        ''' <param name="BlockData">The Block Data to be updated </param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>  
        ''' <remarks>WriteOptionFlag and BlockSize is found in the model table of the tag </remarks>
        Private Function ISOWriteMultipleBlocks(ByVal UID As ULong, _
                                        ByVal FirstBlockNumber As Byte, _
                                        ByVal NumberofBlocks As Byte, _
                                        ByVal BlockData() As Byte, _
                                        ByVal WriteOptionFlag As Boolean, _
                                        ByVal BlockSize As Byte) As Boolean


            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.[Select], ISO15693.CommandId.WriteMultipleBlocks)
            Dim RFIDResponse As ISO15693Response = Nothing

            If WriteOptionFlag Then
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
            End If


            ReDim Preserve BlockData(BlockSize - 1)

            bw = New Utility.ByteWriter(True)
            bw.Write(UID)
            bw.Write(FirstBlockNumber)
            bw.Write(CType(NumberofBlocks - 1, Byte))
            bw.Write(BlockData)

            RFIDCommand.SetData(bw.Data)

            Return ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse)


        End Function
        ''' <summary>
        ''' Process is used to read tag buffer memory (with UID).
        ''' </summary>
        ''' <param name="UID">Addressed mode, include UID, WithUID</param>
        ''' <param name="StartBlock">Block of data to be read</param>
        ''' <param name="BlocksToRead">Total number of blocks to be read</param>
        ''' <param name="BlockData">The Block Data which is required</param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>
        ''' <remarks>BlockSize is found in the model table of the tag </remarks>
        Public Function ISOReadTagBuffer(ByVal UID As ULong, _
                                         ByVal StartBlock As Byte, _
                                         ByVal BlocksToRead As Byte, _
                                         ByRef BlockData As Byte(), _
                                         ByVal BlockSize As Byte) As Boolean

            Return ISOReadTagBuffer(UID, StartBlock, BlocksToRead, BlockData, BlockSize, True)

        End Function
        ''' <summary>
        ''' Process is used to read tag buffer memory (Without UID).
        ''' </summary>
        ''' <param name="StartBlock">Block of data to be read</param>
        ''' <param name="BlocksToRead">Total number of blocks to be read</param>
        ''' <param name="BlockData">The Block Data </param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>
        ''' <remarks>BlockSize is found in the model table of the tag </remarks>
        Public Function ISOReadTagBuffer(ByVal StartBlock As Byte, _
                                         ByVal BlocksToRead As Byte, _
                                         ByRef BlockData As Byte(), _
                                         ByVal BlockSize As Byte) As Boolean

            Return ISOReadTagBuffer(0, StartBlock, BlocksToRead, BlockData, BlockSize, False)

        End Function
        Private Function ISOReadTagBuffer(ByVal UID As ULong, _
                                          ByVal StartBlock As Byte, _
                                          ByVal BlocksToRead As Byte, _
                                          ByRef BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal WithUID As Boolean) As Boolean

            BlockData = Nothing

            Dim LastBlock As Integer
            ' Uses the same 72-byte limit as ISOReadMultipleBlocks, so each request asks for at
            ' most 72 \ BlockSize blocks. BlockSize 0 throws DivideByZeroException.
            Dim MaxBlocksPerResp As Integer = &H48 \ BlockSize

            ' The result buffer is sized up front, and each chunk is copied into its slot. The
            ' buffer is handed back only if every chunk succeeded. BlocksToRead 0 gives an empty
            ' buffer, the loop never runs and the call returns True.
            Dim RetBuffer As Byte() = New Byte((CInt(BlocksToRead) * BlockSize) - 1) {}

            LastBlock = (CInt(StartBlock) + BlocksToRead) - 1

            ' Example: StartBlock 2, BlocksToRead 40, BlockSize 4 gives LastBlock 41. That makes
            ' requests of 18, 18 and 4 blocks starting at 2, 20 and 38.
            For CurrBlock As Integer = StartBlock To LastBlock Step MaxBlocksPerResp

                Dim NumBlocks As Integer = MaxBlocksPerResp

                ' The final chunk is shortened so no block past LastBlock is requested.
                If ((CurrBlock + MaxBlocksPerResp) - 1) > LastBlock Then
                    NumBlocks = (LastBlock - CurrBlock) + 1
                End If

                Dim ArrData As Byte() = New Byte((NumBlocks * BlockSize) - 1) {}

                ' CurrBlock and NumBlocks are narrowed to Byte here, so a chunk starting above
                ' block 255 throws OverflowException. A failed chunk leaves BlockData as Nothing,
                ' and data from earlier chunks is discarded.
                If ISOReadMultipleBlocks(UID, CurrBlock, NumBlocks, ArrData, BlockSize, WithUID) = False Then

                    Return False

                End If

                ' Offset of this chunk in the result. For the chunk starting at block 20 above,
                ' (20 - 2) * 4 = 72.
                Dim ResultIndex As Integer = (CurrBlock - StartBlock) * BlockSize

                Array.Copy(ArrData, 0, RetBuffer, ResultIndex, ArrData.Length)

            Next

            BlockData = RetBuffer

            Return True

        End Function
        ''' <summary>
        ''' Process is used to write on tag bufffer memory. First the data is written on the Tag 
        ''' Buff er and then verified.
        ''' </summary>
        ''' <param name="StartBlock">Block of the data to be written</param>
        ''' <param name="BlocksToWrite">Number of blocks to write</param>
        ''' <param name="BlockData">The Block Data to be updated </param>
        ''' <param name="BlockSize">Size of the Block Data, i.e. 4 bytes</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        ''' <remarks>WriteOptionFlag and BlockSize is found in the model table of the tag </remarks>
        Public Function ISOWriteTagBuffer(ByVal StartBlock As Byte, _
                                          ByVal BlocksToWrite As Integer, _
                                          ByVal BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal WriteOptionFlag As Boolean) As Boolean

            Return ISOWriteTagBuffer(0, StartBlock, BlocksToWrite, BlockData, BlockSize, WriteOptionFlag, False)

        End Function
        Public Function ISOWriteTagBuffer(ByVal UID As ULong, _
                                          ByVal StartBlock As Byte, _
                                          ByVal BlocksToWrite As Integer, _
                                          ByVal BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal WriteOptionFlag As Boolean) As Boolean

            Return ISOWriteTagBuffer(UID, StartBlock, BlocksToWrite, BlockData, BlockSize, WriteOptionFlag, True)

        End Function
        Private Function ISOWriteTagBuffer(ByVal UID As ULong, _
                                           ByVal StartBlock As Byte, _
                                           ByVal BlocksToWrite As Integer, _
                                           ByVal BlockData() As Byte, _
                                           ByVal BlockSize As Byte, _
                                           ByVal WriteOptionFlag As Boolean, _
                                           ByVal WithUID As Boolean) As Boolean

            Dim BufferIndex As Integer = 0
            Dim SingleBlock(BlockSize - 1) As Byte

            ' Pads with zeros or trims the data to exactly BlocksToWrite * BlockSize bytes, so
            ' every pass copies a full block. BlockData is ByVal, so the caller's array keeps its
            ' size. BlocksToWrite must be at least 1: with 0 the array becomes empty and the first
            ' Array.Copy throws.
            ReDim Preserve BlockData(((BlocksToWrite * BlockSize) - 1))


            ' The upper bound is one past the last block, so the Exit For below is what ends the
            ' loop after exactly BlocksToWrite blocks. Without it the extra pass would copy from
            ' past the end of BlockData. Example: StartBlock 10, BlocksToWrite 3, BlockSize 4
            ' writes blocks 10, 11 and 12, then BufferIndex reaches 12 and the loop exits.
            For index As Integer = StartBlock To (StartBlock + BlocksToWrite)

                Array.Copy(BlockData, BufferIndex, SingleBlock, 0, BlockSize)
                BufferIndex += BlockSize

                ' Stops at the first block the tag rejects. Blocks already written stay written,
                ' and mError holds the rejection. An index above 255 makes CByte throw
                ' OverflowException.
                If ISOWriteSingleBlock(UID, CByte(index), SingleBlock, BlockSize, WriteOptionFlag, WithUID) = False Then
                    Return False

                End If

                If BufferIndex >= BlocksToWrite * BlockSize Then Exit For

            Next

            Return True
        End Function
        ''' <summary>
        ''' Process is used to write a tags DSFID byte(Without UID).
        ''' </summary>
        ''' <param name="DSFID">Takes the DSFID and changes it to new value</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        Public Function ISOWriteDSFID(ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteDSFID(0, DSFID, WriteOptionFlag, False)


        End Function
        ''' <summary>
        ''' Process is used to write a tags DSFID byte(With UID).
        ''' </summary>
        ''' <param name="DSFID">Takes the DSFID and changes it to new value</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        Public Function ISOWriteDSFID(ByVal UID As ULong, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteDSFID(UID, DSFID, WriteOptionFlag, True)


        End Function
        Private Function ISOWriteDSFID(ByVal UID As ULong, _
                                       ByVal DSFID As Byte, _
                                       ByVal WriteOptionFlag As Boolean, _
                                       ByVal WithUID As Boolean) As Boolean

            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.WriteDSFID)


            Dim RFIDResponse As ISO15693Response = Nothing

            bw = New Utility.ByteWriter(True)

            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If

            bw.Write(DSFID)

            If WriteOptionFlag Then
                ' As in ISOLockBlock, the option flag is already set, so only the trailing &H3F
                ' byte depends on WriteOptionFlag.
                bw.Write(CByte(&H3F))
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
            End If

            RFIDCommand.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True
                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process Used to Lock a Tags DSFID byte.
        ''' </summary>
        ''' <param name="WriteOptionFlag">Option defauted to true, so the Lock of DSFID occurs</param>
        Public Function ISOLockDSFID(ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockDSFID(0, WriteOptionFlag, False)
        End Function
        ''' <summary>
        ''' Process Used to Lock a Tags DSFID byte.
        ''' </summary>
        ''' <param name="UID">Addressed mode, include UID </param>
        ''' <param name="WriteOptionFlag">Option defauted to true, so the Lock of DSFID occurs</param>
        Public Function ISOLockDSFID(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockDSFID(UID, WriteOptionFlag, True)
        End Function
        Private Function ISOLockDSFID(ByVal UID As ULong, _
                                      ByVal WriteOptionFlag As Boolean, _
                                      ByVal WithUID As Boolean) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.LockDSFID)


            Dim RFIDResponse As ISO15693Response = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If

            If WriteOptionFlag Then
                ' As in ISOLockBlock, the option flag is already set, so only the &H3F byte
                ' depends on WriteOptionFlag. With no UID and no option, the command carries no
                ' data.
                bw.Write(CByte(&H3F))
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
            End If

            RFIDCommand.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True
                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process used to write a tags AFI byte(Without UID).
        ''' </summary>
        ''' <param name="AFI">Takes the AFI and changes it to a new value</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet</param>
        Public Function ISOWriteAFI(ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteAFI(0, AFI, WriteOptionFlag, False)
        End Function
        ''' <summary>
        ''' Process used to write a tags AFI byte(with UID).
        ''' </summary>
        ''' <param name="AFI">Takes the AFI and changes it to a new value</param>
        ''' <param name="WriteOptionFlag">OptionFlagSet False</param>
        Public Function ISOWriteAFI(ByVal UID As ULong, _
                                    ByVal AFI As Byte, _
                                    ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteAFI(UID, AFI, WriteOptionFlag, True)
        End Function
        Private Function ISOWriteAFI(ByVal UID As ULong, _
                                     ByVal AFI As Byte, _
                                     ByVal WriteOptionFlag As Boolean, _
                                     ByVal WithUID As Boolean) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.WriteAFI)


            Dim RFIDResponse As ISO15693Response = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If

            bw.Write(AFI)

            If WriteOptionFlag Then
                ' As in ISOLockBlock, only the trailing &H3F byte depends on WriteOptionFlag.
                bw.Write(CByte(&H3F))
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
            End If

            RFIDCommand.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True
                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Process Used to Lock a Tags AFI bute.(Without UID)
        ''' </summary>
        ''' <param name="WriteOptionFlag">Option defauted to true, so the Lock of AFI occurs</param>
        Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockAFI(0, WriteOptionFlag, False)
        End Function
        ''' <summary>
        ''' Process Used to Lock a Tags AFI bute.(with UID)
        ''' </summary>
        ''' <param name="WriteOptionFlag">Option defauted to true, so the Lock of AFI occurs</param>
        Public Function ISOLockAFI(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockAFI(UID, WriteOptionFlag, True)
        End Function
        Private Function ISOLockAFI(ByVal UID As ULong, _
                                    ByVal WriteOptionFlag As Boolean, _
                                    ByVal WithUID As Boolean) As Boolean
            Dim RFIDCommand As ISO15693Command
            Dim bw As Utility.ByteWriter
            Dim Retval As Boolean = False

            RFIDCommand = New ISO15693Command(RequestFlags.HighDataRate Or RequestFlags.OptionFlagSet, ISO15693.CommandId.LockAFI)


            Dim RFIDResponse As ISO15693Response = Nothing

            bw = New Utility.ByteWriter(True)
            If WithUID Then
                bw.Write(UID)
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.Addressed
            End If

            If WriteOptionFlag Then
                ' As in ISOLockDSFID, only the &H3F byte depends on WriteOptionFlag.
                bw.Write(CByte(&H3F))
                RFIDCommand.Flags = RFIDCommand.Flags Or RequestFlags.OptionFlagSet
            End If

            RFIDCommand.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or S004ISO15693CommandFlags.WriteRequest, RFIDCommand, RFIDResponse) Then
                If RFIDResponse.IsError Then
                    mError = RFIDResponse.ErrId
                Else
                    Retval = True
                End If

            End If

            Return Retval

        End Function
        ''' <summary>
        ''' Stores boolean value as to weather the reader is connected or not 
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                ' True only when the link object exists, its port is open and the reader answered
                ' the info request during Connect.
                If (mStxE2 Is Nothing) OrElse (mStxE2.IsConnected = False) OrElse (mConnectionStatus = False) Then


                    Return False


                End If

                Return True
            End Get
        End Property
        'Process used to store the last status code raised by the reader.
        Public ReadOnly Property LastStatusCode() As Byte
            Get
                ' Holds the code from whichever stage ran last: the link result from TxCmdRxRsp,
                ' the reader execution status from ISOCmdExec, or the tag error from the ISO
                ' response.
                Return mError
            End Get
        End Property
        ' Stores The last Message from the reader.
        Public ReadOnly Property LastStatusMessage() As String
            Get
                Return S004Support.ErrorIdToString(mError)
            End Get
        End Property
        ' Stores The reader's FWVersion
        Public ReadOnly Property FirmWareVersion() As String
            Get
                ' Returns Nothing until a reader-info request has succeeded. Disconnect does not
                ' clear it.
                Return mReaderInfo.FWVersion
            End Get
        End Property
        'Stores the reader's type
        Public ReadOnly Property ReaderIdentification() As String
            Get
                ' Unlike FirmWareVersion, this returns an empty string while not connected.
                If Not IsConnected() Then
                    Return ""
                End If

                Return mReaderInfo.ReaderType
            End Get
        End Property
        ''' <summary>
        ''' Process is used to send a Command and receive response.
        ''' </summary>
        ''' <param name="Cmd">Takes the command</param>
        ''' <param name="Rsp">Gets the Response </param>
        Private Function TxCmdRxRsp(ByVal Cmd As S004Command, _
                                   ByRef Rsp As S004Response) As Boolean


            Dim RetVal As Boolean = False

            ' Throws rather than returning False when the serial link is closed. This checks only
            ' the serial link, not the reader-info result that IsConnected also requires.
            If (mStxE2.IsConnected = False) Then

                Throw New InvalidOperationException("Reader is Not Connected")

            End If

            ' Cleared first so callers never read a response left from an earlier exchange.
            Rsp = Nothing

            ' Every path through this block sets mError, so LastStatusCode reflects the latest
            ' exchange, including resetting it to Success. An exception during the exchange is
            ' caught, and the call returns whatever RetVal already held. mLastCommandTiming is
            ' then not updated.
            Try
                'Clock the time until after the response.
                Dim watch = System.Diagnostics.Stopwatch.StartNew()
                DebugPrintS004Payload("Tx", Cmd)

                If (mStxE2.TxCommand(Cmd)) Then

                    ' A Nothing result here, from no usable reply within CMD_RESPONSE_TIME_OUT, is
                    ' reported as ResponseTimedOut.
                    Rsp = S004Response.TryCreate(mStxE2.RxResponse(CMD_RESPONSE_TIME_OUT))

                    If (Rsp IsNot Nothing) Then
                        DebugPrintS004Payload("Rx", Rsp)
                        If (Rsp.IsError = False) Then
                            ' A non-error response counts only when its ErrId matches the
                            ' command's FrameId. Any other value is reported as InvalidResponse.
                            If Rsp.ErrId = Cmd.FrameId Then

                                mError = StatusCodes.OKAY ' 0 'this is ok
                                RetVal = True
                            Else
                                mError = StatusCodes.UnexpectedReply  '8
                            End If
                        Else
                            mError = Rsp.ErrId
                        End If
                    Else
                        mError = StatusCodes.COMMNOTACTIVE    '1 
                    End If
                Else
                    mError = StatusCodes.COMMBUFFEREMPTY
                End If
                watch.Stop()
                ' The time covers sending, waiting and parsing for this exchange only.
                mLastCommandTiming = watch.ElapsedMilliseconds
            Catch ex As Exception
                mError = StatusCodes.COMMBUFFEREMPTY
            End Try

            Return (RetVal)
        End Function


        Private Shared Sub DebugPrintS004Payload(ByVal Label As String, ByVal Frame As StxE2Frame)
        End Sub
        ''' <summary>
        ''' Filled only by UpdateReaderInfo. As a structure, its fields stay Nothing until then.
        ''' </summary>
        Private Structure ReaderID
            Dim ReaderType As String
            Dim FWVersion As String
        End Structure
    End Class

End Namespace
