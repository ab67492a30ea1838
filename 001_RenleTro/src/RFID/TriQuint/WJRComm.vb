Imports System.IO.Ports

Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.TriQuint

    ''' <summary>
    ''' Drives one reader through mWJR. Each command blocks until its reply completes or a single
    ''' frame wait times out, and commands throw InvalidOperationException when the reader is not
    ''' connected.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class WJRComm

        ''' <summary>
        ''' This wait in milliseconds is passed to every RxResponse call. A reply spread over many
        ''' frames can take longer in total as long as each frame arrives within it.
        ''' </summary>
        Private CMD_RESPONSE_TIME_OUT As Integer = 2500

        Public Const ReaderAddressAny As Byte = 0           'Broadcast Address Used for any command

        Private mWJR As New WJRProtocol
        Private mPortName As String
        Private mBaudRate As Integer
        Private mParity As Parity
        Private mStopBits As StopBits
        Private mDataBits As Integer
        Private mHandShake As Handshake
        Private mAddress As Byte
        Private mConnectionStatus As Boolean = False

        'Reader Attributes       
        Private mReaderInformation As ReaderInformation
        'Public Reader Accessor
        Public ReadOnly Property DeviceModelNumber() As String
            Get
                ' Every identity property returns "" until the first successful UpdateReaderInfo.
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.DeviceModelNumber
            End Get
        End Property
        Public ReadOnly Property DeviceSerialNumber() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.DeviceSerialNumber
            End Get
        End Property
        Public ReadOnly Property HardwareVersion() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.HardwareVersion
            End Get
        End Property
        Public ReadOnly Property ManufactureDate() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.ManufactureDate
            End Get
        End Property
        Public ReadOnly Property ManufacturerName() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.ManufacturerName
            End Get
        End Property

        Public ReadOnly Property FirmwareVersion() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.FirmwareVersion
            End Get
        End Property
        Public ReadOnly Property BootLoaderVersion() As String
            Get
                If mReaderInformation Is Nothing Then Return ""
                Return mReaderInformation.BootloaderVersion
            End Get
        End Property

        'Command Operation Properties
        'Public Antenna Accessor
        Private mActiveAntenna As Antenna = Antenna.AntennaA
        Public Property ActiveAntenna() As Antenna
            Get
                Return mActiveAntenna
            End Get
            Set(ByVal value As Antenna)
                mActiveAntenna = value
            End Set
        End Property

        'Public Accessor
        Private mLastStatus As StatusCode
        Public ReadOnly Property LastStatusCode() As Byte
            Get
                Return mLastStatus
            End Get
        End Property
        Public ReadOnly Property LastStatusMessage() As String
            Get
                Return mLastStatus.ToString
            End Get
        End Property
        Private mLastError As ErrorCode
        Public ReadOnly Property LastError() As ErrorCode
            Get
                Return mLastError
            End Get
        End Property

        Private mRFPower As Byte = 22
        'Antenna B - 21 to 30dBm
        'Antenna A - 18 to 30dBm
        Public Property RFPowerLevel() As Byte
            Get
                Return Me.mRFPower
            End Get
            Set(ByVal Value As Byte)
                ' Accepted values are 18 to 30 inclusive. The stored byte goes unchanged into
                ' every command payload.
                If Value < 18 Or Value > 30 Then
                    Throw New ArgumentOutOfRangeException("Value", "Invalid Read Power Level")
                Else
                    Me.mRFPower = Value
                End If
            End Set
        End Property

        'type properties
        Private mSL As SL = SL.AllTags
        Public Property Gen2SL() As SL 'Select List
            Get
                Return mSL
            End Get
            Set(ByVal value As SL)
                ' Only the three listed select-list values are accepted. The value is written
                ' as-is into each command.
                If value <> SL.AllTags And value <> SL.SLNOTSET And value <> SL.SLSET Then Throw New ArgumentOutOfRangeException("value", "Invalid Select List Value") Else mSL = value
            End Set
        End Property

        Private mSession As Session = Session.S0
        Public Property Gen2Session() As Session
            Get
                Return mSession
            End Get
            Set(ByVal value As Session)
                ' Gen 2 defines sessions S0 to S3 only.
                If value < 0 Or value > 3 Then Throw New ArgumentOutOfRangeException("Value", "Invalid Session Value!, Must Be 0 - 3")
                mSession = value
            End Set
        End Property

        Private mTarget As Target = Target.A
        Public Property Gen2Target() As Target
            Get
                Return mTarget
            End Get
            Set(ByVal value As Target)
                If value <> Target.A And value <> Target.B Then Throw New ArgumentOutOfRangeException("value", "Invalid Target Value") Else mTarget = value
            End Set
        End Property

        Private mStartingQ As Byte = 4  'Initial Q Value
        Public Property Gen2StartingQ() As Byte
            Get
                Return mStartingQ
            End Get
            Set(ByVal value As Byte)
                ' Q sets the starting slot count to 2^Q. The default of 4 gives 16 slots, and 15
                ' gives 32768.
                If value < 0 Or value > 15 Then Throw New ArgumentOutOfRangeException("Value", "Invalid Q Value, Must be 0 - 15") Else mStartingQ = value
            End Set
        End Property

        'Port Settings
        Public Property PortName() As String
            Get
                Return mPortName
            End Get
            Set(ByVal value As String)
                mPortName = value
            End Set
        End Property

        Public Property BaudRate() As Integer
            Get
                Return mBaudRate
            End Get
            Set(ByVal value As Integer)
                mBaudRate = value
            End Set
        End Property

        Public Property Parity() As Parity
            Get
                Return mParity
            End Get
            Set(ByVal value As Parity)
                mParity = value
            End Set
        End Property

        Public Property DataBits() As Integer
            Get
                Return mDataBits
            End Get
            Set(ByVal value As Integer)
                mDataBits = value
            End Set
        End Property

        Public Property StopBits() As StopBits
            Get
                Return mStopBits
            End Get
            Set(ByVal value As StopBits)
                mStopBits = value
            End Set
        End Property

#Region "Class Structure Init"
        ''' <summary>
        ''' These defaults repeat the field initialisers, so a new default has to be changed in both
        ''' places.
        ''' </summary>
        Sub New()

            'Set Default Command Operation Parameters
            Me.mRFPower = 22
            Me.mActiveAntenna = Antenna.AntennaA

            'Type Inventory Command -- SL0,S0,A (Refer to GEN 2 Spec)
            Me.mSL = SL.AllTags
            Me.mSession = Session.S0
            Me.mTarget = Target.A
            Me.mStartingQ = 4
            mBaudRate = 57600
            mParity = Parity.None
            mDataBits = 8
            mStopBits = StopBits.One
            mHandShake = Handshake.None
            mAddress = 0

        End Sub
#End Region

#Region "Configuration and Connection Management"
        ''' <summary>
        ''' Stores the settings only. Nothing is sent and no open port is reconfigured.
        ''' </summary>
        Public Sub Config(ByVal BaudRate As Integer, _
                          ByVal Parity As Parity, _
                          ByVal DataBits As Integer, _
                          ByVal StopBits As StopBits, _
                          ByVal HandShaking As Handshake)


            mBaudRate = BaudRate
            mParity = Parity
            mDataBits = DataBits
            mStopBits = StopBits
            mHandShake = HandShaking

        End Sub
        ''' <summary>
        ''' Uses the same verification as the serial path: wait, read the identity, and close again
        ''' on failure.
        ''' </summary>
        Public Sub ConnectEthernet(ByVal IPAddress As String, _
                           ByVal Port As Integer)

            'connect and open com port
            mWJR.ConnectEthernet(IPAddress, Port)

            If mWJR.IsConnected Then

                'When turning on a GPIO or M3/4 serial lines (insert stuff here),
                'we use a nominal 100ms wait after the line de-asserts and before the next line asserts.
                'Otherwise, some chip level errors may result.
                System.Threading.Thread.Sleep(100)

                'Get Reader information to test communication and reader presence


                mConnectionStatus = UpdateReaderInfo()

                ' A failed identity read closes the transport again. Otherwise the port stays open
                ' while IsConnected is False, and the next Connect(PortName) has to close it
                ' first.
                If mConnectionStatus = False Then
                    'Disconnect reader
                    mWJR.Disconnect()
                End If

            Else
                mConnectionStatus = False
            End If

        End Sub
        Public Sub Connect()

            'connect and open com port
            mWJR.ConnectSerial(mPortName, mBaudRate, mParity, mDataBits, mStopBits)


            If mWJR.IsConnected Then

                'When turning on a GPIO or M3/4 serial lines (insert stuff here),
                'we use a nominal 100ms wait after the line de-asserts and before the next line asserts.
                'Otherwise, some chip level errors may result.
                System.Threading.Thread.Sleep(100)

                'Get Reader information to test communication and reader presence


                mConnectionStatus = UpdateReaderInfo()

                If mConnectionStatus = False Then
                    'Disconnect reader
                    mWJR.Disconnect()
                End If

            Else
                mConnectionStatus = False
            End If

        End Sub
        Public Sub Connect(ByVal PortName As String)
            ' The call is refused only when the reader is fully verified. A transport that is open
            ' but unverified is closed on the next line and then reopened.
            If IsConnected Then Throw New InvalidOperationException("The Reader is already Connected")

            If mWJR.IsConnected Then mWJR.Disconnect()

            mPortName = PortName
            Connect()

        End Sub
        Public Sub Connect(ByVal PortName As String, _
                           ByVal BaudRate As Integer, _
                           ByVal Parity As Parity, _
                           ByVal DataBits As Integer, _
                           ByVal StopBits As StopBits, _
                           ByVal HandShaking As Handshake)


            ' This overload checks the transport alone, so it refuses even an open but unverified
            ' port that Connect(PortName) would have closed and reopened.
            If mWJR.IsConnected Then Throw New InvalidOperationException("The port is already open")

            Config(BaudRate, Parity, DataBits, StopBits, HandShaking)

            Connect(PortName)


        End Sub
        ''' <summary>
        ''' Exceptions from closing are ignored. mConnectionStatus is not reset, but IsConnected
        ''' turns False once the transport reports closed.
        ''' </summary>
        Public Sub Disconnect()

            Try
                'Close the port
                mWJR.Disconnect()
            Catch ex As Exception
            Finally
            End Try

        End Sub
        Public Function UpdateReaderInfo() As Boolean
            Dim Success As Boolean = False
            'Call command to request reader info
            Dim CmdReaderInfo As New WJRCommand(CmdId.ReaderInfo)
            'Parse the reader info from command response data
            'setup response object
            Dim Rsp As WJRResponse = Nothing

            If TxCmdRxRsp(CmdReaderInfo, Rsp) Then

                ' The identity reply must be exactly 56 bytes: 8 + 12 + 8 + 8 + 16 text bytes plus
                ' two version byte pairs. Any other length returns False and leaves the previous
                ' mReaderInformation in place.
                If Rsp.Data IsNot Nothing AndAlso Rsp.Data.Length = 56 Then

                    'Read data into new reader info structure
                    Dim br As New ByteReader(Rsp.Data)

                    mReaderInformation = New ReaderInformation

                    ' Each text field has a fixed width and is decoded at full width. Padding
                    ' bytes from the reader stay in the string because nothing trims them.
                    mReaderInformation.DeviceModelNumber = System.Text.Encoding.ASCII.GetString(br.ReadBytes(8), 0, 8)
                    mReaderInformation.DeviceSerialNumber = System.Text.Encoding.ASCII.GetString(br.ReadBytes(12), 0, 12)
                    mReaderInformation.HardwareVersion = System.Text.Encoding.ASCII.GetString(br.ReadBytes(8), 0, 8)
                    ' The "/" at position 6 is inserted before the one at position 4, so index 4
                    ' still points into the original eight characters. For example, "ABCDEFGH"
                    ' becomes "ABCD/EF/GH".
                    mReaderInformation.ManufactureDate = System.Text.Encoding.ASCII.GetString(br.ReadBytes(8), 0, 8).Insert(6, "/").Insert(4, "/")
                    mReaderInformation.ManufacturerName = System.Text.Encoding.ASCII.GetString(br.ReadBytes(16), 0, 16)
                    ' The two bytes are read left to right as major then minor, each shown with at
                    ' least two digits. For example, bytes 1 and 5 give "01.05".
                    mReaderInformation.FirmwareVersion = System.String.Format("{0:d2}.{1:d2}", br.ReadByte, br.ReadByte)
                    mReaderInformation.BootloaderVersion = System.String.Format("{0:d2}.{1:d2}", br.ReadByte, br.ReadByte)

                    Success = True

                End If
            End If

            Return Success

        End Function
        Public Function EnterBootloader() As Boolean
            Dim Success As Boolean = False

            Dim CmdEnterBootLoader As New WJRCommand(CmdId.EnterBootloader)
            Dim Rsp As WJRResponse = Nothing

            ' Only the send is checked. No reply is awaited, so True means the frame went out.
            If TxCmd(CmdEnterBootLoader) Then

                Success = True

            End If

            Return Success

        End Function

        Public ReadOnly Property IsConnected() As Boolean
            Get
                ' The reader counts as connected only when the transport is open and the last
                ' identity read succeeded. An open port whose reader never answered
                ' UpdateReaderInfo reports False.
                If mWJR Is Nothing OrElse mWJR.IsConnected = False OrElse mConnectionStatus = False Then Return False Else Return True

            End Get
        End Property
#End Region

#Region "Reader Commands"
        Public Const InventoryDefaultQ As Byte = 4

        'Perform Tag Inventory Method - refer to pseudocode in W7 Programming Guide
        Public Function Gen2Inventory(ByRef TagList As List(Of RFIDTag), _
                                      ByRef ResponseSummary As InventorySummary) As Boolean
            Dim Success As Boolean = False
            Dim Stop_Flag As Boolean = False  '(CRC Error or Command Timeout)
            Dim End_Flag As Boolean = False   'Last Data Packet Received (CmdComplete) and Data Parsed Successfully

            'Create Command Request Object
            Dim InventoryCmd As New WJRCommand(CmdId.Gen2Command)

            'Setup Response Object
            Dim InventoryRsp As WJRResponse = Nothing
            Dim LastResponseData As Byte() = Nothing

            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")

            'advance status in a loop until the finish status is detected, TRIQUINT_CMD_COMPLETE
            'or error condition
            '1) TRIQUINT_CMD_IN_PROGRESS - When command is in progress. (Note: Each response data should be
            'concatenated with the previous response data.)
            '2) TRIQUINT_CMD_COMPLETE - Last response data of WJP as per the Gen2 protocol specification.
            '(Note: This is added to the previous response data to form the entire response data.)
            '3) TRIQUINT_CMD_ERROR - When command fails.
            '4) CRC error or command timeout.
            '5) The caller does not want to receive further responses from the reader.
            'Send Inventory Command
            'Add Command Payload
            Dim InventoryArgs As New ByteWriter
            ' The seven fields are written in this fixed order. The reader takes them by position,
            ' so the order is part of the command format.
            InventoryArgs.Write(CByte(1))
            InventoryArgs.Write(mActiveAntenna)
            InventoryArgs.Write(Me.mRFPower)
            InventoryArgs.Write(mSL)
            InventoryArgs.Write(mSession)
            InventoryArgs.Write(mTarget)
            InventoryArgs.Write(mStartingQ)

            InventoryCmd.SetData(InventoryArgs.Data)

            If TxCmd(InventoryCmd) = True Then
                'Start Receiving Data
                Do
                    'Receive Response
                    If RxRsp(InventoryRsp) = True Then

                        ' Status values other than Complete, InProgress and Error fall through,
                        ' and the loop waits for the next frame.
                        Select Case CType(InventoryRsp.StatCode, StatusCode)

                            Case StatusCode.Complete

                                'Parse Response Summary
                                If InventoryRsp.Data.Length = 12 Then ResponseSummary = InventorySummary.TryParse(InventoryRsp.Data)

                                'Check to see if LastResponseData holds Inventory Data
                                If LastResponseData IsNot Nothing Then

                                    '=================================
                                    '   parse tag info from last response data
                                    '   (consolidate into one function)

                                    'Setup ByteReader
                                    Dim BR As New ByteReader(LastResponseData)

                                    ' The word count is one byte, so an EPC here is at most 255
                                    ' words.
                                    Dim WordCount As Byte = 0

                                    'Loop through payload reading frames
                                    While Not BR.EndOfData

                                        'Read first word of data to setup tag object
                                        Dim Tag As New RFIDTag

                                        ' Each tag record is one word-count byte, a two-byte PC
                                        ' word, then that many 16-bit EPC words. With a count of
                                        ' 6, a record takes 1 + 2 + 12 = 15 bytes, and the next
                                        ' record starts right after it.
                                        WordCount = BR.ReadByte
                                        Tag.Gen2PC = BR.ReadUInt16
                                        Tag.EPC = BR.ReadUInt16Array(WordCount)
                                        ' The antenna is the one the command was sent on. The
                                        ' reply does not report an antenna for each tag.
                                        Tag.Antenna = Me.mActiveAntenna

                                        'Add Tag Data to TagList
                                        TagList.Add(Tag)

                                    End While

                                End If

                                'End Inventory Command Execution
                                End_Flag = True

                            Case StatusCode.InProgress

                                'Concatenate Response Data if Cmd Iss in Progress, Do Not Parse
                                LastResponseData = ArrayEx.Concat(LastResponseData, InventoryRsp.Data)


                            ' On an error status no tags are added, since parsing happens only on
                            ' Complete, and the method returns False.
                            Case StatusCode.Error

                                'Raise the Stop Flag & End Loop
                                Stop_Flag = True


                        End Select

                    Else
                        'Raise the Stop Flag, a Response TimeOut has Occured
                        Stop_Flag = True

                    End If

                Loop Until (Stop_Flag Or End_Flag)

            End If

            ' True only when a Complete frame was received. A timeout or error after some
            ' InProgress frames still returns False.
            Return End_Flag

        End Function

        ''' <summary>
        ''' Adds a select record 
        ''' </summary>
        ''' <param name="Record"></param>
        ''' <param name="Index"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Gen2AddSelectRecord(ByVal Record As SelectRecord, ByRef Index As Integer) As Boolean
            Dim Success As Boolean = False

            'create command object for WJP type and subtype & payload
            Dim Cmd As New WJRCommand(CmdId.Gen2Command)                          '($60)
            Dim WriteRsp As WJRResponse = Nothing


            'Check that reader is connected
            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")

            'add payload
            Dim Args As New ByteWriter
            ' The first byte selects the select-list operation, and the remaining fields are read
            ' by position.
            Args.Write(CType(Gen2Subcommands.SelectAdd, Byte))                     '16
            Args.Write(Record.Target)
            Args.Write(Record.Action)
            Args.Write(Record.MemBank)
            Args.Write(Record.Pointer(0))
            Args.Write(Record.Pointer(1))
            Args.Write(Record.Length)
            Args.Write(Record.Mask)
            Args.Write(Record.Truncate)

            Cmd.SetData(Args.Data)

            'send command and get response
            If TxCmdRxRsp(Cmd, WriteRsp) Then

                'Read the index of the new record from the response
                Index = WriteRsp.Data(4)

                Success = True

            End If

            Return Success

        End Function

        Public Function Gen2RemoveSelectRecord(ByVal Index As Byte) As Boolean
            Dim Success As Boolean = False

            'create command object for WJP type and subtype & payload
            Dim Cmd As New WJRCommand(CmdId.Gen2Command)                             '($60)
            Dim WriteRsp As WJRResponse = Nothing

            'Check that reader is connected
            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")

            'add payload
            Dim Args As New ByteWriter
            Args.Write(CType(Gen2Subcommands.SelectRemove, Byte))
            Args.Write(Index)
            Cmd.SetData(Args.Data) 'use Index value

            'send command and get response

            If TxCmdRxRsp(Cmd, WriteRsp) Then

                ' Removal counts as successful only when the reply carries exactly 6 data bytes.
                ' Any other length returns False.
                If WriteRsp.Data.Length = 6 Then

                    Success = True

                End If

            End If

            Return Success


        End Function

        'remark: like inventory, where a 5 word response is posted for each tag, 
        'a response is posted for each select record 
        Public Function Gen2ReadSelectRecords(ByRef SelectList As SelectRecord()) As Boolean
            Dim Success As Boolean = False
            Dim Stop_Flag As Boolean = False  '(CRC Error or Command Timeout)
            Dim End_Flag As Boolean = False   'Last Data Packet Received (CmdComplete) and Data Parsed Successfully


            'create command object for WJP type and subtype & payload
            Dim Cmd As New WJRCommand(CmdId.Gen2Command)                         '($60)            
            Dim WriteRsp As WJRResponse = Nothing
            Dim LastData As Byte() = Nothing
            Dim i As Integer = 0

            ' SelectList is cleared first, so a failure leaves Nothing instead of an earlier
            ' array.
            SelectList = Nothing

            'Check that reader is connected
            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")

            'add payload
            Dim Args As New ByteWriter
            Args.Write(CType(Gen2Subcommands.SelectRead, Byte))
            Cmd.SetData(Args.Data) 'use Index value

            'send command and get response
            'advance status in a loop until the finish status is detected, TRIQUINT_CMD_COMPLETE
            'or error condition
            '1) TRIQUINT_CMD_IN_PROGRESS - When command is in progress. (Note: Each response data should be
            'concatenated with the previous response data.)
            '2) TRIQUINT_CMD_COMPLETE - Last response data of WJP as per the Gen2 protocol specification.
            '(Note: This is added to the previous response data to form the entire response data.)
            '3) TRIQUINT_CMD_ERROR - When command fails.
            '4) CRC error or command timeout.
            '5) The caller does not want to receive further responses from the reader.

            If TxCmd(Cmd) Then
                Do
                    'Receive Response
                    If RxRsp(WriteRsp) Then

                        Select Case CType(WriteRsp.StatCode, StatusCode)

                            Case StatusCode.Complete

                                'Concatenate Response Data to Last Data
                                LastData = ArrayEx.Concat(LastData, WriteRsp.Data)

                                'Setup ByteReader
                                Dim BR As New ByteReader(LastData)

                                'Read Token Count - Number of Records to Process
                                Dim TokenCount As Byte = BR.ReadByte()

                                ' VB takes the upper bound, so TokenCount - 1 gives TokenCount elements.
                                ReDim SelectList(TokenCount - 1)

                                'Loop Thru Tokens Reading Select Record
                                For i = 1 To (TokenCount * 39) - 1 Step 39

                                    SelectList(i \ 39) = New SelectRecord(BR.ReadBytes(39))


                                Next 'Record Data

                                'End Command Execution
                                End_Flag = True


                            Case StatusCode.InProgress
                                'Concatenate Response Data, Do Not Parse
                                LastData = ArrayEx.Concat(LastData, WriteRsp.Data)

                            Case StatusCode.Error
                                'Raise the Stop Flag & End Loop
                                Stop_Flag = True


                        End Select

                    Else
                        'Raise the Stop Flag, a Response TimeOut has Occured
                        Stop_Flag = True

                    End If
                Loop Until (Stop_Flag Or End_Flag)

            End If

            Return End_Flag

        End Function


        Public Function Gen2ReadMemoryBank(ByVal Bank As MemoryBank, _
                                           ByVal WordPointer As Byte, _
                                           ByVal WordCount As Byte, _
                                           ByRef TagList As List(Of RFIDTag), _
                                           ByRef ResponseSummary As InventorySummary) As Boolean


            ' This overload sends access password 0, and its Byte WordPointer widens to the UInt16
            ' the full overload expects.
            Return Me.Gen2ReadMemoryBank(0, Bank, WordPointer, WordCount, TagList, ResponseSummary)

        End Function
        Public Function Gen2ReadMemoryBank(ByVal AccessPassword As UInt32, _
                                           ByVal Bank As MemoryBank, _
                                           ByVal WordPointer As UInt16, _
                                           ByVal WordCount As Byte, _
                                           ByRef TagList As List(Of RFIDTag), _
                                           ByRef ResponseSummary As InventorySummary) As Boolean
            Dim Success As Boolean = False
            Dim Stop_Flag As Boolean = False  '(CRC Error or Command Timeout)
            Dim End_Flag As Boolean = False   'Last Data Packet Received (CmdComplete) and Data Parsed Successfully


            'create command object for WJP type and subtype & payload
            Dim ReadMemoryBankCmd As New WJRCommand(CmdId.Gen2Command)        '($20)
            Dim ReadMemoryBankRsp As WJRResponse = Nothing
            Dim LastResponseData As Byte() = Nothing

            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")
            ' Only the four Gen 2 banks, 0 to 3, are accepted. The check runs before anything is
            ' sent.
            If Bank > 3 Or Bank < 0 Then Throw New ArgumentOutOfRangeException("Bank", "Invalid Gen 2 Memory Bank")

            'add payload
            Dim CmdArgs As New ByteWriter
            CmdArgs.Write(CType(Gen2Subcommands.Read, Byte))
            CmdArgs.Write(Me.mActiveAntenna)
            CmdArgs.Write(Me.mRFPower)
            CmdArgs.Write(Me.mSL)
            CmdArgs.Write(Me.mSession)
            CmdArgs.Write(Me.mTarget)
            CmdArgs.Write(Me.mStartingQ)
            ' The password, bank, pointer and count follow the same seven inventory fields in this
            ' fixed order. The reader reads them by position, so reordering changes the command.
            CmdArgs.Write(AccessPassword)
            CmdArgs.Write(Bank)
            CmdArgs.Write(WordPointer)
            CmdArgs.Write(WordCount)
            ReadMemoryBankCmd.SetData(CmdArgs.Data)


            'send command and get response
            'advance status in a loop until the finish status is detected, TRIQUINT_CMD_COMPLETE
            'or error condition
            '1) TRIQUINT_CMD_IN_PROGRESS - When command is in progress. (Note: Each response data should be
            'concatenated with the previous response data.)
            '2) TRIQUINT_CMD_COMPLETE - Last response data of WJP as per the Gen2 protocol specification.
            '(Note: This is added to the previous response data to form the entire response data.)
            '3) TRIQUINT_CMD_ERROR - When command fails.
            '4) CRC error or command timeout.
            '5) The caller does not want to receive further responses from the reader.

            If TxCmd(ReadMemoryBankCmd) Then
                Do
                    'Receive Response
                    If RxRsp(ReadMemoryBankRsp) = True Then

                        Select Case CType(ReadMemoryBankRsp.StatCode, StatusCode)

                            Case StatusCode.Complete

                                'Parse Response Summary
                                If ReadMemoryBankRsp.Data.Length = 12 Then
                                    ResponseSummary = InventorySummary.TryParse(ReadMemoryBankRsp.Data)
                                End If

                                'Check to see if LastResponseData holds any Tag Data
                                If ResponseSummary.Tags > 0 Then

                                    'Setup ByteReader
                                    'take last response data
                                    Dim BR As New ByteReader(LastResponseData)

                                    'Local Temp Variables

                                    'Loop through payload reading frames
                                    While Not BR.EndOfData

                                        'Read first word of data to setup tag object
                                        Dim Tag As New RFIDTag

                                        WordCount = BR.ReadByte
                                        Tag.Gen2PC = BR.ReadUInt16
                                        Tag.EPC = BR.ReadUInt16Array(WordCount)
                                        Tag.Antenna = Me.mActiveAntenna

                                        'Read Next Word to Determine Access Status and Data Length
                                        Tag.Gen2TagAccessStatus = BR.ReadByte

                                        'Read Remaining Data Based on Access Status Condition
                                        Select Case CType(Tag.Gen2TagAccessStatus, Gen2AccessStatus)
                                            Case Gen2AccessStatus.OK
                                                'Read Rest of Data Based on Data Returned in Header
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16
                                                ' The length is in bytes and is halved to get words.
                                                ' For example, a length of 8 reads 4 words.
                                                Tag.Gen2ReadData = BR.ReadUInt16Array(Tag.Gen2ReadDataLength \ 2)
                                            ' For non-OK statuses the record ends after the length
                                            ' and, for TagError, one error byte. An unlisted
                                            ' status reads nothing more, so the next byte is taken
                                            ' as the start of a new record.
                                            Case Gen2AccessStatus.TagError
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16
                                                Tag.Gen2AccessDataError = BR.ReadByte
                                            Case Gen2AccessStatus.TagLost
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16
                                            Case Gen2AccessStatus.ResponseCRCError
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16
                                        End Select

                                        'Add Tag Data to TagList
                                        TagList.Add(Tag)

                                    End While

                                End If
                                'End Command Execution
                                End_Flag = True


                            Case StatusCode.InProgress
                                'Concatenate Response Data, Do Not Parse
                                LastResponseData = ArrayEx.Concat(LastResponseData, ReadMemoryBankRsp.Data)

                            Case StatusCode.Error
                                'Raise the Stop Flag & End Loop
                                Stop_Flag = True

                        End Select

                    Else
                        'Raise the Stop Flag, a Response TimeOut has Occured
                        Stop_Flag = True

                    End If
                Loop Until (Stop_Flag Or End_Flag)

                ' True means the command completed, not that every tag was read. Check each tag's
                ' Gen2TagAccessStatus.
                Success = End_Flag

            End If

            Return Success


        End Function
        Public Function Gen2WriteMemoryBank(ByVal AccessPassword As UInt32, _
                                            ByVal WriteOption As WriteOptions, _
                                            ByVal LockOption As LockOptions, _
                                            ByVal Bank As MemoryBank, _
                                            ByVal WordPointer As UInt16, _
                                            ByVal Data() As UInt16, _
                                            ByRef TagList As List(Of RFIDTag), _
                                            ByRef ResponseSummary As InventorySummary) As Boolean
            Dim Success As Boolean = False
            Dim Stop_Flag As Boolean = False  '(CRC Error or Command Timeout)
            Dim End_Flag As Boolean = False   'Last Data Packet Received (CmdComplete) and Data Parsed Successfully


            'create command object for WJP type and subtype & payload
            Dim WriteCmd As New WJRCommand(CmdId.Gen2Command)        '($21)
            Dim WriteRsp As WJRResponse = Nothing
            Dim LastResponseData As Byte() = Nothing

            If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")
            If Bank > 3 Or Bank < 0 Then Throw New ArgumentOutOfRangeException("Bank", "Invalid Gen 2 Memory Bank")

            'add payload
            Dim CmdArgs As New ByteWriter
            CmdArgs.Write(CType(Gen2Subcommands.Write, Byte))         '(CmdWordCount ($21))
            CmdArgs.Write(Me.mActiveAntenna)
            CmdArgs.Write(Me.mRFPower)
            CmdArgs.Write(Me.mSL)
            CmdArgs.Write(Me.mSession)
            CmdArgs.Write(Me.mTarget)
            CmdArgs.Write(Me.mStartingQ)
            CmdArgs.Write(AccessPassword)
            CmdArgs.Write(WriteOption)
            CmdArgs.Write(LockOption)
            CmdArgs.Write(Bank)
            CmdArgs.Write(WordPointer)
            ' The word count goes out as a single byte, so Data must not be Nothing and can hold
            ' at most 255 words.
            CmdArgs.Write(CType(Data.Length, Byte))
            CmdArgs.Write(Data)
            WriteCmd.SetData(CmdArgs.Data)

            'send command and get response
            'advance status in a loop until the finish status is detected, TRIQUINT_CMD_COMPLETE
            'or error condition
            '1) TRIQUINT_CMD_IN_PROGRESS - When command is in progress. (Note: Each response data should be
            'concatenated with the previous response data.)
            '2) TRIQUINT_CMD_COMPLETE - Last response data of WJP as per the Gen2 protocol specification.
            '(Note: This is added to the previous response data to form the entire response data.)
            '3) TRIQUINT_CMD_ERROR - When command fails.
            '4) CRC error or command timeout.
            '5) The caller does not want to receive further responses from the reader.

            If TxCmd(WriteCmd) Then
                Do
                    'Receive Response
                    If RxRsp(WriteRsp) = True Then

                        Select Case CType(WriteRsp.StatCode, StatusCode)

                            Case StatusCode.Complete

                                'Parse Response Summary
                                'Exe successful, get the result and the EPC
                                If WriteRsp.Data.Length = 12 Then
                                    ResponseSummary = InventorySummary.TryParse(WriteRsp.Data)
                                End If

                                'Check to see if LastResponseData holds any Tag Data
                                If LastResponseData IsNot Nothing Then
                                    '=================================

                                    'Setup ByteReader
                                    Dim BR As New ByteReader(LastResponseData)

                                    'Local Temp Variables
                                    Dim WordCount As Byte = 0
                                    ' The caller's list is replaced only when tag data arrived.
                                    ' With no InProgress data, TagList is left as passed in.
                                    TagList = New List(Of RFIDTag)

                                    'Loop through payload reading frames
                                    While Not BR.EndOfData

                                        'Read first word of data to setup tag object
                                        Dim Tag As New RFIDTag

                                        WordCount = BR.ReadByte
                                        Tag.Gen2PC = BR.ReadUInt16
                                        Tag.EPC = BR.ReadUInt16Array(WordCount)
                                        Tag.Antenna = Me.mActiveAntenna

                                        'Read Next Word to Determine Access Status and Data Length
                                        Tag.Gen2TagAccessStatus = BR.ReadByte

                                        'Read Remaining Data Based on Access Status Condition
                                        Select Case CType(Tag.Gen2TagAccessStatus, Gen2AccessStatus)

                                            Case Gen2AccessStatus.OK
                                                'Read Rest of Data Based on Data Returned in Header
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16          'Data MSB
                                                ' An OK write record carries the two-byte length and
                                                ' then a single result byte, with no data words
                                                ' after it.
                                                Tag.Gen2WriteResult = BR.ReadByte               'Return Value
                                                ' Success becomes True as soon as any tag reports
                                                ' OK. Gen2WriteResult must still be checked on each
                                                ' tag.
                                                Success = True


                                            Case Gen2AccessStatus.TagError
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16          'Data MSB
                                                Tag.Gen2AccessDataError = BR.ReadByte           'Return Value

                                            Case Gen2AccessStatus.TagLost
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16          'Data MSB

                                            Case Gen2AccessStatus.ResponseCRCError
                                                Tag.Gen2ReadDataLength = BR.ReadUInt16          'Data MSB

                                        End Select

                                        'Add Tag Data to TagList
                                        TagList.Add(Tag)

                                    End While

                                End If
                                'End Command Execution
                                End_Flag = True


                            Case StatusCode.InProgress
                                'Concatenate Response Data, Do Not Parse
                                LastResponseData = ArrayEx.Concat(LastResponseData, WriteRsp.Data)

                            Case StatusCode.Error
                                'Raise the Stop Flag & End Loop
                                Stop_Flag = True


                        End Select

                    Else
                        'Raise the Stop Flag, a Response TimeOut has Occured
                        Stop_Flag = True

                    End If
                Loop Until (Stop_Flag Or End_Flag)

            End If

            ' This returns Success, not End_Flag, so a completed command with no OK tag returns
            ' False.
            Return Success


        End Function

#End Region

#Region "Low Level Tx/Rx"

        ''' <summary>
        ''' This method send AND receive a command and returns the response
        ''' handles errors and debug info
        ''' </summary>
        ''' <param name="Cmd"></param>
        ''' <param name="Rsp"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function TxCmdRxRsp(ByVal Cmd As WJRCommand, ByRef Rsp As WJRResponse) As Boolean

            ' This checks only the transport, not IsConnected. UpdateReaderInfo runs through here
            ' during Connect, before mConnectionStatus is set, and would be refused if this used
            ' the stricter check.
            If mWJR.IsConnected = False Then
                Throw New InvalidOperationException("Reader is Not Connected")
            Else
                'the connection should be good
            End If

            Dim Success As Boolean = False

            Try
                If TxCmd(Cmd) Then
                    Success = RxRsp(Rsp)
                End If


            Catch ex As Exception
                ' Exceptions from sending or receiving are logged and turned into False, so
                ' callers see a failed command, not an exception.
                AppLogger.LogMsg(LogLevel.Error, "WJRComm: Exception in TxCmdRxRsp: {0}", ex.Message)

            Finally

            End Try

            Return Success


        End Function

        ''' <summary>
        ''' Sends a command an prints debug information
        ''' </summary>
        ''' <param name="Cmd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function TxCmd(ByVal Cmd As WJRCommand) As Boolean
            'TEST THE CONNECTION
            If mWJR.IsConnected = False Then
                Throw New InvalidOperationException("Reader is Not Connected")
            Else
                'the connection should be good
            End If

            Dim Success As Boolean = False

            Try
                DebugPrintWJRPayload("Tx", Cmd)
                ' Send failures and exceptions become False. Only the not-connected case throws,
                ' because that check sits before the Try.
                If mWJR.TxCommand(Cmd) Then
                    Success = True
                End If
            Catch ex As Exception
            End Try

            Return Success
        End Function

        ''' <summary>
        ''' Waits for a response then prints debug info
        ''' </summary>
        ''' <param name="Rsp"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RxRsp(ByRef Rsp As WJRResponse) As Boolean
            'TEST THE CONNECTION
            If mWJR.IsConnected = False Then
                Throw New InvalidOperationException("Reader is Not Connected")
            Else
                'the connection should be good
            End If

            Dim Success As Boolean = False

            Rsp = Nothing
            Try
                ' Nothing here means no frame arrived in time or the bytes did not form a
                ' response. Exceptions are swallowed and reported as False.
                Rsp = WJRResponse.TryCreate(mWJR.RxResponse(CMD_RESPONSE_TIME_OUT))

                If Not Rsp Is Nothing Then
                    DebugPrintWJRPayload("Rx", Rsp)
                    mLastStatus = Rsp.StatCode
                    ' An error response is still returned in Rsp but yields False, so the command
                    ' loops stop on it. Its first data byte is the error id.
                    If Rsp.IsError Then
                        mLastError = CType(Rsp.Data(0), ErrorCode)
                    Else
                        mLastError = ErrorCode.NoError
                        Success = True
                    End If
                Else
                    AppLogger.LogMsg(LogLevel.Error, "Response Timed Out")
                End If


            Catch ex As Exception

            End Try

            Return Success
        End Function

        Private Shared Sub DebugPrintWJRPayload(ByVal Label As String, ByVal Frame As WJRFrame)
            'Stub - could add data here to see packets received
        End Sub
#End Region

    End Class

    Public Module WJRSupport

#Region "Debug helper`s"
        Public Function CommandIdToString(ByVal CmdId As Byte) As String
            ' Values that have no CmdId member come back as their decimal number, since
            ' Enum.ToString does that.
            Return CType(CmdId, CmdId).ToString
        End Function

        Public Function ErrorIdToString(ByVal ErrId As Byte) As String
            Select Case CType(ErrId, ErrorCode)

                Case ErrorCode.NoError
                    Return "No Error"

                Case ErrorCode.Gen2SelectListFull
                    Return "Gen 2 Select List Full"

                Case ErrorCode.Gen2UnknownSelectRecord
                    Return "Gen 2 Unknown Select Record"

                Case ErrorCode.PingMaskOverflow
                    Return "Ping Mask Overflow"

                Case ErrorCode.PingMaskNegativeShift
                    Return "Ping Mask Negative Shift"

                Case ErrorCode.PingJobOverflow
                    Return "Ping Job Overflow"

                Case ErrorCode.CurrentOutOfRange
                    Return "Current Out Of Range"

                Case ErrorCode.VoltageOutOfRange
                    Return "Voltage Out Of Range"

                Case ErrorCode.AppHeaderAccessError
                    Return "App Header Access Error"

                Case ErrorCode.Class0PlusErrorErasingPage
                    Return "Class 0+ Error Erasing Page"

                Case ErrorCode.Class0PlusErrorProgrammingPage
                    Return "Class 0+ Error Programming Page"

                Case ErrorCode.Class0PlusErrorProgrammingTIB
                    Return "Class 0+ Error Programming TIB"

                Case ErrorCode.Class0PlusErrorLockingPage
                    Return "Class 0+ Error Locking Page"

                Case ErrorCode.Class0PlusErrorPageLocked
                    Return "Class 0+ Error Page Locked"

                Case ErrorCode.Class0PlusErrorVerifyFailed
                    Return "Class 0+ Error Verify Failed"

                Case ErrorCode.Class0PlusErrorReadingPage
                    Return "Class 0+ Error Reading Page"

                Case ErrorCode.Class0PlusErrorNoTagSingulated
                    Return "Class 0+ Error No Tag Singulated"


                Case ErrorCode.InvalidParams
                    Return "Invalid Parameters"

                Case ErrorCode.InsufficientData
                    Return "Insufficient Data"

                Case ErrorCode.UnsupportedCommand
                    Return "Unsupported Command"

                Case ErrorCode.UnsupportedPowerLevel
                    Return "Unsupported Power Level"

                Case ErrorCode.PLLLockFail
                    Return "PLL Lock Fail"

                Case ErrorCode.AntennaFault
                    Return "Antenna Fault"

                Case ErrorCode.UnsupportedSubcommand
                    Return "Unsupported Sub Command"

                Case ErrorCode.InvalidSubCommandParameter
                    Return "Invalid Sub Command Parameter"

                Case ErrorCode.InvalidNVSTable
                    Return "Invalid NVS Table"

                Case ErrorCode.NVSAlignError
                    Return "NVS Align Error"

                Case ErrorCode.NVSProtectionViolation
                    Return "NVS Protection Violation"

                Case ErrorCode.NVSAccessError
                    Return "NVC Access Error"

                Case ErrorCode.NVSWriteVerifyFail
                    Return "NVS Write Verify Failed"

                Case ErrorCode.IncorrectPasscode
                    Return "Incorrect Passcode"

                Case ErrorCode.InvalidCommand
                    Return "Invalid Command"

                Case ErrorCode.UndefinedError
                    Return "Undefined Error"


                Case Else
                    ' Ids without a name are shown as two hex digits, for example 127 gives
                    ' "Unknown Error Id: 7F".
                    Return String.Format("Unknown Error Id: {0:X2}", ErrId)

            End Select
        End Function
#End Region

    End Module

    <CLSCompliant(False)> _
    Public Class InventorySummary
        Public Tags As UInt16              'Number of good tags
        Public Slots As UInt16             'Number of tag slots and initial later overridden Q value if not PingType
        Public EPC_CRC_Errors As UInt16    'Adjusted number of tags with CRC errors EPC CRC errors ( ex. No vellisha tags: these can be tags wrapped in aluminum foil )
        Public Response_CRC_Errors As UInt16   'Number of Response CRC errors
        Public Collisions As UInt16        'EPC Collisions
        Public Rounds As UInt16            'Number of rounds to read the slots ( low numbers better than high - More read points means better reads )


        ''' <summary>
        ''' From the Summary
        ''' EPC:   08 8C F8 FD DF B4 8E 86 31 61 36 35 (21 Words)
        ''' Tags:  00 00 00 00
        ''' Slots: 00 08 00 08
        ''' CRCError: 00 00 00 00
        ''' Coll: 00 00 00 00 
        ''' Round: 00 01 00 01
        ''' </summary>
        ''' <param name="Data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function TryParse(ByVal Data As Byte()) As InventorySummary
            ' Anything other than exactly 12 bytes gives Nothing. The six counters are read in
            ' this fixed order, two bytes each.
            If Data Is Nothing OrElse Data.Length <> 12 Then Return Nothing


            Dim rVal As InventorySummary = Nothing

            Try
                Dim br As New ByteReader(Data)

                rVal = New InventorySummary

                rVal.Tags = br.ReadUInt16
                rVal.Slots = br.ReadUInt16
                rVal.EPC_CRC_Errors = br.ReadUInt16
                rVal.Response_CRC_Errors = br.ReadUInt16
                rVal.Collisions = br.ReadUInt16
                rVal.Rounds = br.ReadUInt16

            Catch ex As Exception
                ' A parse exception is logged and the partly filled object is still returned.
                AppLogger.LogMsg(LogLevel.Warning, "Exception: in InventorySummary.TryParse: {0}", ex.Message)

            End Try

            Return rVal

        End Function

    End Class

    <CLSCompliant(False)> _
    Public Class RFIDTag
        'Tag ID Values - used in Inventory Type WJPs
        Public EPC As UInt16()
        Public Gen2PC As UInt16
        Public EPCCRC As UInt16


        'AccessData
        Public Gen2TagAccessStatus As Gen2AccessStatus
        Public Gen2ReadData As UInt16()
        Public Gen2ReadDataLength As UInt16
        Public Gen2AccessDataError As Gen2ErrorCodes
        Public Gen2WriteResult As Gen2WriteResultCode

        Public Enum Gen2ReadResultCode As Byte
            ReadSuccess                     '$00
            NoResponse                      '$01 
            CRCError                        '$02
            MemoryLocked                    '$03
            MemoryOverrun                   '$04               'AKA Read Count Error
            OtherTagError                   '$05
            OtherReaderError                '$06
        End Enum

        Public Antenna As Antenna
        Public Gen2Handle As UInt16

        Public ReadOnly Property EPCString() As String
            Get
                Return ArrayEx.AsString(EPC, "X4", "")
            End Get
        End Property

        Public ReadOnly Property DataString() As String
            Get
                Return ArrayEx.AsString(Gen2ReadData, "X4", "")
            End Get
        End Property


        Public ReadOnly Property IsEPCApplication() As Boolean
            Get
                ' Bit 8 of the Gen 2 PC word is the toggle bit. When it is clear the tag uses an
                ' EPC application. For example, &H3000 is EPC and &H3100 is ISO 15961.
                Return ((Gen2PC And &H100) = 0)
            End Get
        End Property

        Public ReadOnly Property IsIS15961Application() As Boolean
            Get
                Return Not IsEPCApplication
            End Get
        End Property

        Public ReadOnly Property NSIApplicationByte() As Byte
            Get
                ' The low byte of PC is the numbering-system identifier. It is meaningful only
                ' when IsIS15961Application is True, for example &H31A5 gives &HA5.
                Return (Gen2PC And &HFF)
            End Get
        End Property

        Public ReadOnly Property AntennaString() As String
            Get
                Dim rVal As String = ""

                ' The antenna is treated as flags and can give "A", "B" or "A,B". The leading
                ' comma is dropped below, and the result is "" when neither bit is set.
                If (Me.Antenna And Antenna.AntennaA) <> 0 Then
                    rVal += ",A"
                End If

                If (Me.Antenna And Antenna.AntennaB) <> 0 Then
                    rVal += ",B"
                End If

                If rVal.Length <> 0 Then
                    rVal = rVal.Substring(1)
                End If

                Return rVal
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("RFID Tag Ntf: {0}, {1:X4}h, {2:X4}h, {3}, {4}", Me.EPCString, Me.Gen2PC, Me.EPCCRC, Me.DataString, Me.AntennaString)

        End Function

    End Class

End Namespace
