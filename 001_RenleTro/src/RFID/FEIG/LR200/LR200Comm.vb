' Wraps a serial RFID reader: each public command packs its parameters into a byte payload, which
' SendReceive sends under a control byte through the protocol object in mOBID. TxCmdRxRsp does the
' single transmit-and-receive exchange and accepts a reply only if its control byte matches the
' command's. ISO 15693 transponder commands pass through SendReceiveISO15693, which puts a command
' code and mode byte before the request data. Every exchange records its status in mLastStatus,
' and ISO 15693 error codes go to mLastISO15693Error for later inspection. Port settings must be
' set before Open, and callers should Close to switch RF off and disconnect.
Imports System.IO.Ports
Imports RenleTro.Logger

Namespace RFID.FEIG.LR200
Public Class LR200Comm

    ''' <summary>
    ''' Passed to RxResponse as the wait for every reply in TxCmdRxRsp. The configurable
    ''' DefaultRxTimeout does not feed into it.
    ''' </summary>
    Private CMD_RESPONSE_TIME_OUT As Integer = 2500

    '
    ' Reader Address Constants
    '
    Public Const ReaderAddressAny As Byte = &HFF

    '
    ' Configuration Record Constants
    '
    Public Const CfgAddressMask As Byte = &H3F
    ''' <summary>
    ''' Configuration bytes pack three fields: a 0–63 block address in the low six bits
    ''' (CfgAddressMask), this mode bit, and the location bit 7.
    ''' </summary>
    Public Const CfgModeMask As Byte = &H40
    Public Const CfgLocationMask As Byte = &H80

    '
    ' Instanciate OBID Interface
    '
    Private mOBID As New OBIDProtocol

    '
    ' Private Storage For Properties 
    '
    Private mPortName As String
    Private mBaudRate As Integer
    Private mParity As Parity
    Private mStopBits As StopBits
    Private mDataBits As Integer
    Private mHandShake As Handshake
    Private mAddress As Byte
    Private mDefaultRxTimeout As Integer = 2000
    ''' <summary>
    ''' Overwritten by every SendReceive call, so it describes only the most recent exchange.
    ''' </summary>
    Private mLastStatus As StatusCode
    ''' <summary>
    ''' Updated only when a reply carries ISO15693Error, so it keeps its old value after other
    ''' outcomes.
    ''' </summary>
    Private mLastISO15693Error As ISOErrorCode
    ''' <summary>
    ''' These version fields stay zero until GetSoftwareVersion() succeeds and fills them from the
    ''' reply.
    ''' </summary>
    Private mSoftwareRev(1) As Byte
    Private mDevFirmwareRev As Byte
    Private mDecoderFirmware As Byte
    Private mHardwareType As Byte
    Private mReaderFirmware As Byte
    Private mTransponderTypes As UInt16

#Region " Properties "
    Public Property PortName() As String
        Get
            PortName = Me.mPortName
        End Get
        Set(ByVal Value As String)
            Me.mPortName = Value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            BaudRate = Me.mBaudRate
        End Get
        Set(ByVal Value As Integer)
            Me.mBaudRate = Value
        End Set
    End Property

    Public Property Parity() As System.IO.Ports.Parity
        Get
            Parity = Me.mParity
        End Get
        Set(ByVal Value As System.IO.Ports.Parity)
            Me.mParity = Value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            DataBits = Me.mDataBits
        End Get
        Set(ByVal Value As Integer)
            Me.mDataBits = Value
        End Set
    End Property

    Public Property StopBits() As System.IO.Ports.StopBits
        Get
            StopBits = Me.mStopBits
        End Get
        Set(ByVal Value As System.IO.Ports.StopBits)
            Me.mStopBits = Value
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            IsOpen = Me.mOBID.IsConnected
        End Get
    End Property

    Public Property DefaultRxTimeout() As Integer
        Get
            DefaultRxTimeout = Me.mDefaultRxTimeout
        End Get
        Set(ByVal Value As Integer)
            Me.mDefaultRxTimeout = Value
        End Set
    End Property

    Public Property Address() As Byte
        Get
            Address = mAddress
        End Get
        Set(ByVal Value As Byte)
            mAddress = Value
        End Set
    End Property

    Public ReadOnly Property LastStatus() As StatusCode
        Get
            LastStatus = Me.mLastStatus
        End Get
    End Property

    Public ReadOnly Property LastStatusMessage() As String
        Get
            ' The ISO error text is added only when the last status is ISO15693Error, the one case
            ' where SendReceive refreshed mLastISO15693Error in the same exchange.
            Dim StatusMessage As String = GetStatusMessage(Me.mLastStatus)
            If (Me.mLastStatus = StatusCode.ISO15693Error) Then
                StatusMessage = StatusMessage & ": " & Me.LastISO15693ErrorMessage
            End If
            LastStatusMessage = StatusMessage
        End Get
    End Property

    Public ReadOnly Property LastISO15693Error() As ISOErrorCode
        Get
            LastISO15693Error = Me.mLastISO15693Error
        End Get
    End Property

    Public ReadOnly Property LastISO15693ErrorMessage() As String
        Get
            LastISO15693ErrorMessage = GetISO15693ErrorMessage(Me.mLastISO15693Error)
        End Get
    End Property

    Public ReadOnly Property SoftwareRevision() As String
        Get
            ' Formats each part as two decimal digits, e.g. bytes 2, 10 and 5 give "02-10-05".
            SoftwareRevision = Me.mSoftwareRev(0).ToString("D2") + "-" + Me.mSoftwareRev(1).ToString("D2") + "-" + Me.mDevFirmwareRev.ToString("D2")
        End Get
    End Property

    Public ReadOnly Property DecoderFirmware() As Byte
        Get
            DecoderFirmware = Me.mDecoderFirmware
        End Get
    End Property

    Public ReadOnly Property HardwareType() As Byte
        Get
            HardwareType = Me.mHardwareType
        End Get
    End Property

    Public ReadOnly Property ReaderFirmware() As Byte
        Get
            ReaderFirmware = Me.mReaderFirmware
        End Get
    End Property

    Public ReadOnly Property TransponderTypes() As UInt16
        Get
            TransponderTypes = Me.mTransponderTypes
        End Get
    End Property
#End Region

#Region " Constructor, Open, Close "

    '
    ' Constructor
    '
    Public Sub New()
        ' &H1C200 is 115200 baud; with 8 data bits, no parity and one stop bit this is the default
        ' frame. The address defaults to ReaderAddressAny.
        Me.mBaudRate = &H1C200
        Me.mParity = System.IO.Ports.Parity.None
        Me.mDataBits = 8
        Me.mStopBits = System.IO.Ports.StopBits.One
        Me.mHandShake = System.IO.Ports.Handshake.None
        Me.mAddress = ReaderAddressAny

    End Sub

    ''' <summary>
    ''' Only stores the settings; they take effect at the next Open, because ConnectSerial reads
    ''' them only then.
    ''' </summary>
    Public Sub Config(ByVal BaudRate As Integer, ByVal Parity As Parity, _
                        ByVal DataBits As Integer, ByVal StopBits As StopBits)

        Me.mBaudRate = BaudRate
        Me.mParity = Parity
        Me.mDataBits = DataBits
        Me.mStopBits = StopBits

    End Sub

    '
    ' Open
    '
    Public Sub Open()

        ' Makes no already-open check, unlike the overloads below, and uses whatever port name and
        ' settings are stored.
        Me.mOBID.ConnectSerial(Me.mPortName, Me.mBaudRate, Me.mParity, Me.mDataBits, Me.mStopBits)

    End Sub

    Public Sub Open(ByVal PortName As String)

        ' The check comes before the stored port name changes, so a failed call leaves the open
        ' connection's settings alone.
        If Me.mOBID.IsConnected Then
            Throw New InvalidOperationException("The port is already open")
        End If

        Me.mPortName = PortName

        Me.Open()

    End Sub

    Public Sub Open(ByVal PortName As String, _
                    ByVal BaudRate As Integer, _
                    ByVal Parity As Parity, _
                    ByVal DataBits As Integer, _
                    ByVal StopBits As StopBits)

        If Me.mOBID.IsConnected Then
            Throw New InvalidOperationException("The port is already open")
        End If

        Me.mPortName = PortName
        Me.Config(BaudRate, Parity, DataBits, StopBits)
        Me.Open()

    End Sub

    '
    ' Close
    '
    Public Sub Close()

        ' Turn Off RF
        Try

            ' RFOnOff goes through TxCmdRxRsp, which throws when not connected, so RF is switched
            ' off only on a live link. Each step has its own Try so a failed RF-off still lets
            ' Disconnect run.
            If Me.mOBID.IsConnected Then
                Me.RFOnOff(False)
            End If

        Catch Ex As Exception

        End Try

        ' Disconnect the LF Reader
        Try
            Me.mOBID.Disconnect()
        Catch Ex As Exception

        End Try

    End Sub

#End Region

    Public Function GetStatusMessage(ByVal Status As StatusCode) As String

        Select Case Status
            Case StatusCode.OK
                Return "Okay"
            Case StatusCode.NoTransponder
                Return "No Transponder"
            Case StatusCode.DataFalse
                Return "Data False (CRC16 Error)"
            Case StatusCode.WriteError
                Return "Write Error"
            Case StatusCode.AddressError
                Return "Address Error"
            Case StatusCode.WrongTransponderType
                Return "Wrong Transponder Type"
            Case StatusCode.EEPROMFailer
                Return "EPROMP Failure"
            Case StatusCode.ParameterRangeError
                Return "Parameter Range Error"
            Case StatusCode.LoginRequest
                Return "Login Request"
            Case StatusCode.LoginError
                Return "Login Error"
            Case StatusCode.ReadProtect
                Return "Read Protect"
            Case StatusCode.WriteProtect
                Return "Write Protect"
            Case StatusCode.UnknownCommand
                Return "Unknown Command"
            Case StatusCode.LengthError
                Return "Length Error -- Wrong Number of Parameters"
            Case StatusCode.CommandNotAvailable
                Return "Command Not Available"
            Case StatusCode.RFCommunicationError
                Return "RF Communications Error"
            Case StatusCode.RFWarning
                Return "RF Warning"
            Case StatusCode.SynchronizationError
                Return "Synchronization Error"
            Case StatusCode.NoValidData
                Return "No Valid Data"
            Case StatusCode.DataBufferOverflow
                Return "Data Buffer Overflow"
            Case StatusCode.MoreData
                Return "This is More Data Available"
            Case StatusCode.ISO15693Error
                Return "ISO 15693 Error"
            Case StatusCode.InternalClassError
                Return "Internal FEIG Class Error"
            Case Else
                ' Codes outside the list are shown in hex, e.g. a status of &H5A gives "Unknown
                ' FEIG Status Code: 5Ah".
                Return "Unknown FEIG Status Code: " & CByte(Status).ToString("X2") & "h"
        End Select

    End Function

    Public Function GetISO15693ErrorMessage(ByVal ErrorCode As ISOErrorCode) As String

        Select Case ErrorCode
            Case ISOErrorCode.NoError
                Return "No Error"
            Case ISOErrorCode.CommandNotSupported
                Return "The command is not supported, i.e. the request code is not recognized"
            Case ISOErrorCode.CommandNotRecognized
                Return "The command is not recognized, for example: a format error occurred"
            Case ISOErrorCode.OptionNotSupported
                Return "The option is not supported"
            Case ISOErrorCode.UnknownError
                Return "Unknown Error"
            Case ISOErrorCode.BlockNotAvailable
                Return "The specified block is not available (doesn’t exist)"
            Case ISOErrorCode.BlockAlreadyLocked
                Return "The specified block is already locked and thus cannot be locked again"
            Case ISOErrorCode.BlockIsLocked
                Return "The specified block is locked and its content cannot be changed"
            Case ISOErrorCode.BlockProgFailed
                Return "The specified block was not successfully programmed"
            Case ISOErrorCode.BlockLockFailed
                Return "The specified block was not successfully locked"
            Case Else
                Return "Unknown ISO Error Code: " & CByte(ErrorCode).ToString("X2") & "h"
        End Select

    End Function

#Region " 3.3 System Commands "

    'ISO attempts to re-log in order to read / write EEPROM
    Public Function ReaderLogin(ByVal ReaderId As UInt32) As Boolean

        ' The ID is sent as four big-endian bytes, e.g. &H12345678 goes out as 12 34 56 78.
        Return (SendReceive(ControlByte.ReaderLogin, UIntegerToByteArray(ReaderId)) = StatusCode.OK)

    End Function

    Public Function ReadConfiguration(ByVal Address As Byte, ByVal Location As CfgLocation, ByRef CfgRec() As Byte) As Boolean

        Dim AddressLocation As Byte
        ' Keeps the low six address bits and adds bit 7 from Location, e.g. address 5 with the
        ' location bit set gives &H85. Address 70 (&H46) wraps to &H06.
        AddressLocation = (Address And CfgAddressMask)
        AddressLocation = (AddressLocation Or (Location And CfgLocationMask))

        ' SendReceive replaces CfgRec with a new array sized to the reply, so the caller's array
        ' size does not matter.
        Return (SendReceive(ControlByte.ReadConfiguraton, BuildByteArray(AddressLocation, Nothing), CfgRec) = StatusCode.OK)

    End Function

    Public Function WriteConfiguration(ByVal Address As Byte, ByVal Location As CfgLocation, ByVal CfgRec() As Byte) As Boolean

        Dim AddressLocation As Byte
        AddressLocation = (Address And CfgAddressMask)
        AddressLocation = (AddressLocation Or (Location And CfgLocationMask))

        ' Payload is the address/location byte followed by the record bytes as given. The record
        ' length is not checked here.
        Return (SendReceive(ControlByte.WriteConfiguration, BuildByteArray(AddressLocation, CfgRec)) = StatusCode.OK)

    End Function

    Public Function SaveConfigurationToEEPROM() As Boolean

        ' The payload is the mode bit for all blocks; the overload below sends the masked address
        ' instead.
        Dim DataBytes() As Byte = BuildByteArray(CfgModeMask, Nothing)

        Return (SendReceive(ControlByte.SaveConfigurationToEEPROM, DataBytes) = StatusCode.OK)

    End Function

    Public Function SaveConfigurationToEEPROM(ByVal Address As Byte) As Boolean

        Dim AddressLocation As Byte
        ' The mode bit stays clear and no location bit is added, so only the masked address (0–63)
        ' is sent.
        AddressLocation = (Address And CfgAddressMask)

        Dim DataBytes() As Byte = BuildByteArray(AddressLocation, Nothing)

        Return (SendReceive(ControlByte.SaveConfigurationToEEPROM, DataBytes) = StatusCode.OK)

    End Function

    Public Function SetDefaultConfiguration(ByVal Location As CfgLocation) As Boolean

        ' The mode bit for all blocks is always set, and the location bit from Location is added
        ' to it.
        Dim ModeLoc As Byte = CfgModeMask
        ModeLoc = ModeLoc Or (Location And CfgLocationMask)

        Dim DataBytes() As Byte = BuildByteArray(ModeLoc, Nothing)

        Return (SendReceive(ControlByte.SetDefaultConfiguration, DataBytes) = StatusCode.OK)

    End Function

    Public Function SetDefaultConfiguration(ByVal Address As Byte, ByVal Location As CfgLocation) As Boolean

        Dim AddressLocation As Byte
        AddressLocation = (Address And CfgAddressMask)
        AddressLocation = (AddressLocation Or (Location And CfgLocationMask))

        ' Unlike the single-argument overload, the mode bit stays clear here, so the address field
        ' selects the block.
        Dim DataBytes() As Byte = BuildByteArray(AddressLocation, Nothing)

        Return (SendReceive(ControlByte.SetDefaultConfiguration, DataBytes) = StatusCode.OK)

    End Function

    Public Function SetSystemTimer(ByVal Time As TimeSpan) As Boolean

        ' Hours go to the top byte, minutes to the next, and seconds*1000+milliseconds to the low
        ' 16 bits. Example: 1 h 2 min 3.5 s gives &H01020DAC. The largest low part, 59999, still
        ' fits 16 bits. Days in the TimeSpan are dropped.
        Dim SetTime As UInt32 = (CUInt(Time.Hours) << 24) Or (CUInt(Time.Minutes) << 16) Or CUInt(CUInt(Time.Seconds) * 1000 + CUInt(Time.Milliseconds))
        Return (SendReceive(ControlByte.SetSystemTimer, UIntegerToByteArray(SetTime)) = StatusCode.OK)

    End Function

    Public Function BaudRateDetection() As Boolean

        ' Sends a single zero data byte. Success means the reader answered at the current serial
        ' settings.
        Return (SendReceive(ControlByte.BaudRateDetection, BuildByteArray(0, Nothing)) = StatusCode.OK)

    End Function

    Public Function CPUReset() As Boolean

        ' Sent without data; the reply is checked like any other command.
        Return (SendReceive(ControlByte.CPUReset, Nothing) = StatusCode.OK)

    End Function

    Public Function GetSoftwareVersion(ByRef SoftwareVersionInfo() As Byte) As Boolean

        Return (SendReceive(ControlByte.GetSoftwareVerion, Nothing, SoftwareVersionInfo) = StatusCode.OK)

    End Function

    Public Function GetSoftwareVersion() As Boolean

        ' This size is only a placeholder, because SendReceive replaces the array with one the
        ' length of the reply. A reply shorter than seven bytes makes the parsing below throw
        ' IndexOutOfRangeException.
        Dim ReplyData(6) As Byte

        If Not GetSoftwareVersion(ReplyData) Then
            Return False
        End If

        ' Byte 0 holds two fields: high nibble decoder firmware, low nibble the first software
        ' revision part. Bytes 5–6 form a big-endian 16-bit transponder type mask.
        Me.mDecoderFirmware = CByte(ReplyData(0) >> 4)
        Me.mSoftwareRev(0) = CByte(ReplyData(0) And &HF)
        Me.mSoftwareRev(1) = ReplyData(1)
        Me.mDevFirmwareRev = ReplyData(2)
        Me.mHardwareType = ReplyData(3)
        Me.mReaderFirmware = ReplyData(4)
        Me.mTransponderTypes = (CUShort(ReplyData(5)) << 8) Or CUShort(ReplyData(6))

        Return True

    End Function

#End Region


#Region " 3.6 RF Interface Commands "

    Public Function RFReset() As Boolean

        Return (SendReceive(ControlByte.RFReset, Nothing) = StatusCode.OK)

    End Function

    Public Function RFOnOff(ByVal State As Boolean) As Boolean

        ' On is sent as 1, off as 0.
        Dim StateByte As Byte = 0
        If (State) Then
            StateByte = 1
        End If

        Return (SendReceive(ControlByte.RFOnOff, BuildByteArray(StateByte, Nothing)) = StatusCode.OK)

    End Function

    Public Function SetNoiseLevel(ByVal MinNL As UShort, ByVal AvgNL As UShort, ByVal MaxNL As UShort) As Boolean

        ' Three big-endian UShorts in the order min, avg, max, e.g. MinNL 300 (&H012C) becomes 01
        ' 2C at offsets 0–1.
        Dim NoiseValues(5) As Byte
        Array.Copy(UShortToByteArray(MinNL), 0, NoiseValues, 0, 2)
        Array.Copy(UShortToByteArray(AvgNL), 0, NoiseValues, 2, 2)
        Array.Copy(UShortToByteArray(MaxNL), 0, NoiseValues, 4, 2)

        Return (SendReceive(ControlByte.SetNoiseLevel, NoiseValues) = StatusCode.OK)

    End Function

    Public Function GetNoiseLevel(ByRef MinNL As UShort, ByRef AvgNL As UShort, ByRef MaxNL As UShort) As Boolean

        Dim NoiseValues(0) As Byte
        If SendReceive(ControlByte.GetNoiseLevel, Nothing, NoiseValues) <> StatusCode.OK Then
            Return False
        End If

        ' Reverses SetNoiseLevel's layout. The reply must carry at least six bytes.
        MinNL = (CUShort(NoiseValues(0)) << 8) Or CUShort(NoiseValues(1))
        AvgNL = (CUShort(NoiseValues(2)) << 8) Or CUShort(NoiseValues(3))
        MaxNL = (CUShort(NoiseValues(4)) << 8) Or CUShort(NoiseValues(5))

        Return True

    End Function


#End Region

#Region " Class Holders for ISO15693 Transponder Data "

    ''' <summary>
    ''' One inventory entry. UID is Nothing for transponder types the inventory does not decode.
    ''' </summary>
    Public Class ISOTransponderData

        Public Type As TransponderType
        Public ISO15693DSFID As Byte
        Public UID() As Byte

        Public Function UIDAsString() As String

            ' Hex digits in received byte order, e.g. {&HE0, &H04} gives "E004". UID must not be
            ' Nothing.
            Dim StrBytes As String = ""
            Dim StrByte As Byte
            For Each StrByte In Me.UID
                StrBytes = StrBytes & StrByte.ToString("X2")
            Next
            UIDAsString = StrBytes

        End Function

    End Class

    ''' <summary>
    ''' BlockSize and NumBlocks hold the transponder's count-minus-one values. The Actual properties
    ''' add one back.
    ''' </summary>
    Public Class ISOSystemInfo

        Public DSFID As Byte
        Public UID() As Byte
        Public AFI As Byte
        Public BlockSize As Byte
        Public NumBlocks As Byte
        Public ICRef As Byte

        Public ReadOnly Property ActualBlockSize() As Byte
            Get
                ActualBlockSize = CByte(Me.BlockSize + 1)
            End Get
        End Property

        Public ReadOnly Property ActualNumBlocks() As Integer
            Get
                ActualNumBlocks = Me.NumBlocks + 1
            End Get
        End Property

        Public ReadOnly Property TotalMemory() As UInt16
            Get
                ' Example: BlockSize 3 and NumBlocks 27 give 4 × 28 = 112 bytes. Because BlockSize
                ' is masked to five bits, the product stays at most 32 × 256 = 8192, which fits a
                ' UInt16.
                TotalMemory = CUShort(Me.ActualBlockSize) * Me.ActualNumBlocks
            End Get
        End Property

        Public ReadOnly Property UIDAsString() As String
            Get
                Dim StrBytes As String = ""
                Dim StrByte As Byte
                For Each StrByte In Me.UID
                    StrBytes = StrBytes & StrByte.ToString("X2")
                Next
                UIDAsString = StrBytes
            End Get
        End Property

    End Class

#End Region
#Region " 3.7 ISO 15693 Transponder Commands "

    ''' <summary>
    ''' Mode bits kept by the ISO commands; masking clears flags such as ISOMoreDataReqest
    ''' (&amp;H80) and ISOGetSecurityStatus (&amp;H8) before a mode is sent.
    ''' </summary>
    Public Const ISOAddressModeMask As Byte = &H7
    Public Const ISOMoreDataReqest As Byte = &H80
    Public Const ISOGetSecurityStatus As Byte = &H8

    Public Function ISO15693Inventory(ByRef InventoryList As List(Of ISOTransponderData)) As Boolean

        ' A new list is made on each call. Entries added before a failure stay in it even when the
        ' function returns False.
        InventoryList = New List(Of ISOTransponderData)

        Dim ISOStatus As StatusCode
        Dim SubCmd As Byte
        Dim CardData(0) As Byte
        SubCmd = 0

        Do

            ' The first pass sends mode 0; later passes send &H80 (ISOMoreDataReqest) to fetch the
            ' rest of the list while the reader reports MoreData.
            ISOStatus = SendReceiveISO15693(1, SubCmd, Nothing, CardData)

            Select Case ISOStatus

                Case StatusCode.OK, StatusCode.MoreData

                    ' Reply layout: byte 0 is the card count, then one fixed-stride record per
                    ' card starting at byte 1.
                    Dim NumCards As Integer = CardData(0)
                    If (NumCards > 0) Then
                        ' Average record length, used only for EPC UIDs. Example: 2 cards in a
                        ' 21-byte reply give (21-1)\2 = 10 bytes each.
                        Dim CardDataBytes As Integer = (CardData.Length - 1) \ NumCards
                        For CardIndex As Integer = 0 To (NumCards - 1)
                            ' The record offset uses a fixed 10-byte stride, so the second card
                            ' starts at byte 11.
                            Dim i As Integer = 1 + (CardIndex * 10)
                            Dim TransponderData As New ISOTransponderData
                            TransponderData.Type = CardData(i + 0)
                            If (TransponderData.Type = TransponderType.ISO15693) Then
                                TransponderData.ISO15693DSFID = CardData(i + 1)
                            End If
                            Select Case TransponderData.Type
                                Case TransponderType.ICODE1, _
                                     TransponderType.TagIt, _
                                     TransponderType.ISO15693
                                    ' Layout for these types: type byte, DSFID byte (read only for
                                    ' ISO15693), then an 8-byte UID at offsets 2–9.
                                    Dim UIDLen As Integer = 8
                                    ReDim TransponderData.UID(UIDLen - 1)
                                    Array.ConstrainedCopy(CardData, i + 2, TransponderData.UID, 0, UIDLen)
                                Case TransponderType.EPC
                                    ' EPC records have no DSFID. The UID fills the record after
                                    ' the type byte, e.g. 9 bytes for a 10-byte record.
                                    Dim UIDLen As Integer = CardDataBytes - 1
                                    ReDim TransponderData.UID(UIDLen - 1)
                                    Array.ConstrainedCopy(CardData, i + 1, TransponderData.UID, 0, UIDLen)
                                Case Else
                                    TransponderData.UID = Nothing
                            End Select
                            InventoryList.Add(TransponderData)
                        Next CardIndex
                    Else
                        ' A reply with zero cards is treated as failure even though its status was
                        ' OK or MoreData.
                        Return False
                    End If

                Case Else
                    Return False

            End Select

            SubCmd = &H80

        Loop Until (ISOStatus <> StatusCode.MoreData)

        Return True

    End Function

    Public Function ISO15693StayQuiet(ByVal UID() As Byte) As Boolean

        ' Always addressed: the payload is command 2, the addressed mode and the UID, so UID must
        ' not be Nothing.
        Return (SendReceiveISO15693(2, ISOMode.Addressed, UID) = StatusCode.OK)

    End Function

    Public Function ISO15693LockMultipleBlocks(ByVal Mode As ISOMode, _
                                     ByVal UID() As Byte, _
                                     ByVal DBAdrs As Byte, _
                                     ByVal DBCount As Byte) As Boolean


        ' Request data is first block address and block count. In addressed mode the UID goes in
        ' front of them.
        Dim DataBytes() As Byte = {DBAdrs, DBCount}

        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If

        Return (SendReceiveISO15693(34, Mode, DataBytes) = StatusCode.OK)

    End Function

    Public Function ISO15693ReadMultipleBlocks(ByVal Mode As ISOMode, _
                                     ByVal UID() As Byte, _
                                     ByVal DBAdrs As Byte, _
                                     ByVal DBCount As Byte, _
                                     ByRef DataBlocks()() As Byte, _
                                     Optional ByRef SecurityStatus() As Byte = Nothing) As Boolean

        Dim DataBytes() As Byte = {DBAdrs, DBCount}

        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If

        ' The masked mode becomes the subcommand. The security flag is added only when the caller
        ' passes a SecurityStatus array, whose contents are then replaced.
        Dim SubCmd As Byte = CByte(Mode)
        If (SecurityStatus IsNot Nothing) Then
            SubCmd = SubCmd Or ISOGetSecurityStatus
        End If

        Dim ReplyData(0) As Byte
        If (SendReceiveISO15693(35, SubCmd, DataBytes, ReplyData) <> StatusCode.OK) Then
            Return False
        End If

        ' Reply layout: block count, block size, then for each block one security status byte
        ' followed by its data. Example: 2 blocks of 4 bytes put status at 2 and 7 and data at 3–6
        ' and 8–11.
        Dim NumBlocks As Integer = ReplyData(0)
        Dim DataBlockSize As Integer = ReplyData(1)

        ReDim DataBlocks(NumBlocks - 1)
        If (SecurityStatus IsNot Nothing) Then
            ReDim SecurityStatus(NumBlocks - 1)
        End If

        Dim i As Integer
        For i = 0 To (NumBlocks - 1)
            ' ReDim makes a new array on each pass, so every DataBlocks entry is its own buffer
            ' even though DataBytes is reused.
            ReDim DataBytes(DataBlockSize - 1)
            DataBlocks(i) = DataBytes
            Dim SecStatusIndex As Integer = 2 + (i * (DataBlockSize + 1))
            If (SecurityStatus IsNot Nothing) Then
                SecurityStatus(i) = ReplyData(SecStatusIndex)
            End If
            Array.ConstrainedCopy(ReplyData, SecStatusIndex + 1, DataBlocks(i), 0, DataBlockSize)
        Next i

        Return True

    End Function

    Public Function ISO15693ReadMultipleBlocks(ByVal Mode As ISOMode, _
                                     ByVal UID() As Byte, _
                                     ByVal DBAdrs As Byte, _
                                     ByVal DBCount As Byte, _
                                     ByRef DataArray() As Byte, _
                                     Optional ByRef SecurityStatus() As Byte = Nothing) As Boolean

        Dim DataBlocks(0)() As Byte

        Try
            If Not (ISO15693ReadMultipleBlocks(Mode, UID, DBAdrs, DBCount, DataBlocks, SecurityStatus)) Then
                Return False
            End If

            Dim DataIndex As Integer = 0
            ' Sized from block 0, assuming every block is that size. With zero blocks,
            ' DataBlocks(0) throws and the Catch below logs it and returns False.
            ReDim DataArray(DataBlocks.Length * DataBlocks(0).Length - 1)
            For BlockIndex As Integer = 0 To (DataBlocks.Length - 1)
                For ByteIndex As Integer = 0 To (DataBlocks(BlockIndex).Length - 1)
                    DataArray(DataIndex) = DataBlocks(BlockIndex)(ByteIndex)
                    DataIndex = DataIndex + 1
                Next
            Next

            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in LR200Comm.ISO15693ReadMultipleBlocks: {0}", ex.Message)
            Return False
        End Try
    End Function

    Public Function ISO15693WriteMultipleBlocks(ByVal Mode As ISOMode, _
                                    ByVal UID() As Byte, _
                                    ByVal DBAdrs As Byte, _
                                    ByVal DataBlocks()() As Byte) As Boolean

        ' Header is address, count and block size taken from block 0. Example: two 4-byte blocks
        ' in addressed mode give 8 UID bytes + 3 + 8 data bytes = 19.
        Dim DBCount As Byte = DataBlocks.Length
        Dim DBSize As Byte = DataBlocks(0).Length
        Dim DataBytes() As Byte = {DBAdrs, DBCount, DBSize}

        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If

        For i As Integer = 0 To (DBCount - 1)
            ' A block whose length differs from block 0 ends the call with False before anything
            ' is sent.
            If (DataBlocks(i).Length <> DBSize) Then
                Return False
            End If
            DataBytes = ConcatByteArrays(DataBytes, DataBlocks(i))
        Next

        Dim ReplyData(0) As Byte

        Return (SendReceiveISO15693(36, Mode, DataBytes, ReplyData) = StatusCode.OK)

    End Function

    Public Function ISO15693WriteMultipleBlocks(ByVal Mode As ISOMode, _
                                   ByVal UID() As Byte, _
                                   ByVal DBAdrs As Byte, _
                                   ByVal DBCount As Integer, _
                                   ByVal DBSize As Integer, _
                                   ByVal DataArray() As Byte) As Boolean

        Dim DataBlocks(0)() As Byte
        Dim DataArrayIndex As Integer = 0

        ' Splits DataArray into DBCount blocks of DBSize bytes in order. DataArray must hold at
        ' least DBCount*DBSize bytes.
        ReDim DataBlocks(DBCount - 1)

        For BlockIndex As Integer = 0 To (DBCount - 1)
            Dim DataBlock(DBSize - 1) As Byte
            DataBlocks(BlockIndex) = DataBlock
            For ByteIndex As Integer = 0 To (DBSize - 1)
                DataBlocks(BlockIndex)(ByteIndex) = DataArray(DataArrayIndex)
                DataArrayIndex = DataArrayIndex + 1
            Next
        Next

        Return ISO15693WriteMultipleBlocks(Mode, UID, DBAdrs, DataBlocks)

    End Function

    Public Function ISO15693Select(ByVal UID() As Byte) As Boolean

        ' Always addressed: the UID alone follows the command code and mode byte.
        Return (SendReceiveISO15693(37, ISOMode.Addressed, UID) = StatusCode.OK)

    End Function

    Public Function ISO15693ResetToReady(ByVal Mode As ISOMode, ByVal UID() As Byte) As Boolean

        ' Non-addressed modes send no data after the command code and mode byte.
        Dim DataBytes() As Byte = Nothing
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = UID
        End If

        Return (SendReceiveISO15693(38, Mode, DataBytes) = StatusCode.OK)

    End Function

    Public Function ISO15693WriteAFI(ByVal Mode As ISOMode, ByVal UID() As Byte, ByVal AFI As Byte) As Boolean

        Dim DataBytes() As Byte = {AFI}
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If

        Return (SendReceiveISO15693(39, Mode, DataBytes) = StatusCode.OK)

    End Function

    Public Function ISO15693LockAFI(ByVal Mode As ISOMode, ByVal UID() As Byte) As Boolean


        Dim DataBytes() As Byte = Nothing
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = UID
        End If

        Return (SendReceiveISO15693(40, Mode, DataBytes) = StatusCode.OK)


    End Function

    Public Function ISO15693WriteDSFID(ByVal Mode As ISOMode, ByVal UID() As Byte, ByVal DSFID As Byte) As Boolean

        Dim DataBytes() As Byte = {DSFID}
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If

        Return (SendReceiveISO15693(41, Mode, DataBytes) = StatusCode.OK)


    End Function

    Public Function ISO15693LockDSFID(ByVal Mode As ISOMode, ByVal UID() As Byte) As Boolean

        Dim DataBytes() As Byte = Nothing
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = UID
        End If

        Return (SendReceiveISO15693(42, Mode, DataBytes) = StatusCode.OK)

    End Function

    Public Function ISO15693GetSystemInformation(ByVal Mode As ISOMode, _
                                                 ByVal UID() As Byte, _
                                                 ByRef ISOSysInfo As ISOSystemInfo) As Boolean

        Dim DataBytes() As Byte = Nothing
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = UID
        End If
        Dim ReplyData(0) As Byte
        If (SendReceiveISO15693(43, Mode, DataBytes, ReplyData) <> StatusCode.OK) Then
            Return False
        End If

        ' ISOSysInfo must already be an instance, because this fills its fields. Layout: DSFID at
        ' 0, UID at 1–8, AFI at 9, block size in the low five bits of 10, block count at 11, IC
        ' reference at 12.
        ReDim ISOSysInfo.UID(7)
        ISOSysInfo.DSFID = ReplyData(0)
        Array.Copy(ReplyData, 1, ISOSysInfo.UID, 0, 8)
        ISOSysInfo.AFI = ReplyData(9)
        ISOSysInfo.BlockSize = CByte(ReplyData(10) And &H1F)
        ISOSysInfo.NumBlocks = ReplyData(11)
        ISOSysInfo.ICRef = ReplyData(12)

        Return True

    End Function

    Public Function ISO15693GetMultipleBlockSecurityStatus(ByVal Mode As ISOMode, _
                                                           ByVal UID() As Byte, _
                                                           ByVal DBAdrs As Byte, _
                                                           ByVal DBCount As Byte, _
                                                           ByRef SecurityStatus() As Byte) As Boolean

        Dim DataBytes() As Byte = {DBAdrs, DBCount}
        Mode = Mode And ISOAddressModeMask
        If (Mode = ISOMode.Addressed) Then
            DataBytes = ConcatByteArrays(UID, DataBytes)
        End If
        Dim ReplyData(0) As Byte
        If (SendReceiveISO15693(44, Mode, DataBytes, ReplyData) <> StatusCode.OK) Then
            Return False
        End If

        ' Reply is a count byte followed by one security status byte per block.
        Dim NumBlocks As Integer = ReplyData(0)
        ReDim SecurityStatus(NumBlocks - 1)
        For i As Integer = 0 To (NumBlocks - 1)
            Dim SSIndex As Integer = 1 + i
            SecurityStatus(i) = ReplyData(SSIndex)
        Next

        Return True

    End Function

#End Region

#Region " LR200 Communications "

    Private Function TxCmdRxRsp(ByVal Cmd As OBIDCommand, ByRef Rsp As OBIDResponse) As Boolean

        ' Thrown before the Try, so callers get this exception instead of a False result.
        If Not mOBID.IsConnected Then
            Throw New InvalidOperationException("Reader is Not Connected")
        End If

        ' Stays False when transmission fails, no reply parses, the control bytes differ, or any
        ' exception occurs inside the Try. Rsp may still hold the unmatched reply.
        TxCmdRxRsp = False
        Rsp = Nothing

        Try

            DebugPrintOBIDPayload("Tx", Cmd)

            ' One-millisecond pauses separate transmit, receive and parsing.
            System.Threading.Thread.Sleep(1)

            If Me.mOBID.TxCommand(Cmd) Then

                System.Threading.Thread.Sleep(1)

                Rsp = OBIDResponse.TryCreate(Me.mOBID.RxResponse(CMD_RESPONSE_TIME_OUT))

                System.Threading.Thread.Sleep(1)

                If Not Rsp Is Nothing Then

                    DebugPrintOBIDPayload("Rx", Rsp)

                    ' A reply counts as a failed exchange if its control byte differs from the
                    ' command's; its status is the caller's to judge.
                    If CByte(Rsp.CtrlByte) = Cmd.ControlId Then

                        Return True

                    End If

                End If

            End If

        Catch Ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Prints only when the DEBUGOBID symbol is defined at build time; otherwise the body is empty.
    ''' </summary>
    Private Shared Sub DebugPrintOBIDPayload(ByVal Label As String, ByVal Frame As OBIDFrame)

#If DEBUGOBID Then
            ' Print the transmitted response 
            System.Diagnostics.Debug.Print(Label)
            System.Diagnostics.Debug.Print("Control: " + Frame.RawControl)
            System.Diagnostics.Debug.Print("Address: " + Frame.RawAddress)
            System.Diagnostics.Debug.Print("Data Length: " + Frame.RawLength)
            System.Diagnostics.Debug.Print("Command Data: " + Frame.RawData)
            System.Diagnostics.Debug.Print("CRC16: " + Frame.RawCRC16)
#End If

    End Sub

    Private Function SendReceive(ByVal CtrlByte As ControlByte, _
                                 Optional ByVal CommandData() As Byte = Nothing, _
                                 Optional ByRef ReplyData() As Byte = Nothing) As StatusCode

        ' Every command carries the address stored in mAddress, ReaderAddressAny unless changed.
        Dim Cmd As New LR200.OBIDCommand(CtrlByte) With {.COMAdrs = Me.mAddress}
        Dim Rsp As LR200.OBIDResponse = Nothing

        If Not CommandData Is Nothing Then
            Cmd.SetData(CommandData)
        End If

        If (Not Me.TxCmdRxRsp(Cmd, Rsp)) Then
            ' A failed exchange is reported as InternalClassError rather than a reader status, and
            ' ReplyData is left untouched.
            Me.mLastStatus = StatusCode.InternalClassError
            Return StatusCode.InternalClassError
        End If

        ' ReplyData always becomes a new array of exactly DataLen bytes, empty when DataLen is 0.
        ' When a caller omits the argument, the copy goes to a temporary and is dropped.
        ReDim ReplyData(Rsp.DataLen - 1)
        Array.ConstrainedCopy(Rsp.Data, 0, ReplyData, 0, Rsp.DataLen)

        Me.mLastStatus = Rsp.StatCode
        ' With ISO15693Error the first data byte is the transponder's ISO 15693 error code.
        If (Rsp.StatCode = StatusCode.ISO15693Error) Then Me.mLastISO15693Error = CType(ReplyData(0), ISOErrorCode)

        Return Rsp.StatCode

    End Function

    Private Function SendReceiveISO15693(ByVal CmdCode As Byte, ByVal Mode As Byte, _
                                         Optional ByVal RequestDataBytes() As Byte = Nothing, _
                                         Optional ByRef ResponseData() As Byte = Nothing) As StatusCode
        ' Payload is command code, mode byte, then request bytes. Example: Select with an 8-byte
        ' UID sends 37, mode, UID — 10 bytes.
        Dim CmdDataBytes As Byte() = BuildByteArray(CmdCode, BuildByteArray(Mode, RequestDataBytes))

        Return SendReceive(ControlByte.ISO15693Command, CmdDataBytes, ResponseData)

    End Function

#End Region

    Private Function UShortToByteArray(ByVal Value As UInt16) As Byte()

        Dim NewArray(1) As Byte
        ' Big-endian: high byte first, e.g. &H012C gives {&H01, &H2C}.
        NewArray(0) = CType((Value >> 8) And &HFF, Byte)
        NewArray(1) = CType((Value >> 0) And &HFF, Byte)

        Return NewArray

    End Function

    Private Function UIntegerToByteArray(ByVal Value As UInt32) As Byte()

        Dim NewArray(3) As Byte
        NewArray(0) = CType((Value >> 24) And &HFF, Byte)
        NewArray(1) = CType((Value >> 16) And &HFF, Byte)
        NewArray(2) = CType((Value >> 8) And &HFF, Byte)
        NewArray(3) = CType((Value >> 0) And &HFF, Byte)

        Return NewArray

    End Function

    Private Function ByteArrayToUShort(ByVal ByteArray() As Byte) As UInt16

        ' Reads at most the first two bytes as big-endian, e.g. {&H01, &H02, &H03} gives &H0102. A
        ' one-byte array gives that byte, and an empty one gives 0.
        Dim SZ As Integer = ByteArray.Length
        If (SZ > 2) Then
            SZ = 2
        End If

        Dim US As UInt16 = 0
        For i As Integer = 0 To (SZ - 1)
            US = US << 8
            US = US Or ByteArray(i)
        Next

        Return US

    End Function

    Private Function ByteArrayToUInteger(ByVal ByteArray() As Byte) As UInt32

        ' Same scheme over at most four bytes; extra bytes are ignored.
        Dim SZ As Integer = ByteArray.Length
        If (SZ > 4) Then
            SZ = 4
        End If

        Dim UI As UInt32 = 0
        For i As Integer = 0 To (SZ - 1)
            UI = UI << 8
            UI = UI Or ByteArray(i)
        Next

        Return UI

    End Function

    Private Function BuildByteArray(ByVal FirstByte As Byte, Optional ByVal MoreBytes() As Byte = Nothing) As Byte()

        Dim newByteArray(0) As Byte
        newByteArray(0) = FirstByte
        If (Not MoreBytes Is Nothing) Then
            ' Grows the array to 1 + MoreBytes.Length and copies MoreBytes in after FirstByte.
            ' With Nothing, the result is just FirstByte.
            ReDim Preserve newByteArray(MoreBytes.Length)
            Array.ConstrainedCopy(MoreBytes, 0, newByteArray, 1, MoreBytes.Length)
        End If

        Return newByteArray

    End Function

    Private Function ConcatByteArrays(ByVal b1() As Byte, ByVal b2() As Byte) As Byte()

        ' Result is b1 then b2. Neither may be Nothing, so addressed-mode callers need a
        ' non-Nothing UID.
        Dim newByteArray(b1.Length + b2.Length - 1) As Byte
        Array.Copy(b1, 0, newByteArray, 0, b1.Length)
        Array.Copy(b2, 0, newByteArray, b1.Length, b2.Length)

        Return newByteArray

    End Function

End Class
End Namespace
