' Wraps a reader's firmware command set in one typed method per command. Each method builds an
' L400Command, sends it through the private TxCmdRxRsp round trip over the mStxNG link, then
' checks the reply's data length before decoding it. TxCmdRxRsp sets mError on every call, and a
' method may then overwrite it with a length error, so LastStatusCode and LastStatusMessage
' describe only the most recent command. A link must be opened with ConnectEthernet or
' ConnectSerial first; until then, command methods throw InvalidOperationException. The ISO15693
' block methods add a second step: they poll the event queue for the tag's result and record its
' error code in mISOError.
Imports RenleTro.Logger
Namespace RFID.TagSys.L400
Public Class L400Comm
    ' This is a wrapper class to make it simple to send commands to the reader's firmware
    ' and read the responses back.  It handles all the parsing and marshalling of parameters
    Public Const DEFAULT_TCP_IP_PORT As Integer = 4000 ' Standard Port Used on the STX-NG Reader
    Public Const DEFAULT_BAUD_RATE As Integer = 115200 ' Default Baud Rate for the STX-NG Reader
    Private Const CLASSVERSION As String = "1.0.0.0"
    Private Const SOCKET_CONNECT_TIMEOUT As Integer = 1000
    ''' <summary>
    ''' Reply wait passed to RxResponse on every round trip. It starts equal to
    ''' SOCKET_CONNECT_TIMEOUT (1000) and is not reassigned anywhere in this class.
    ''' </summary>
    Private CMD_RESPONSE_TIME_OUT As Integer = SOCKET_CONNECT_TIMEOUT
    Private MAX_TAGS_IN_QUEUE As Integer = 250
    ''' <summary>
    ''' Sent as the first data byte of every command from RadioGetInfo onward, to select the radio
    ''' subsystem. RadioGetCount and the system-level commands above it do not send it.
    ''' </summary>
    Private L400_RADIO_SUBSYSTEM_ID As Byte = 0  ' Always 0 for now until multi radio stxng appears

    ' Internal class variables
    Private mStxNG As New StxNG
    Private mReaderVersion As String = "0.0.0" ' Start with a low reader version
    ''' <summary>
    ''' Cache filled only when SystemGetInformation succeeds, and exposed through
    ''' ReaderSystemInformation.
    ''' </summary>
    Private mSystemInfo As SystemInformation
    ''' <summary>
    ''' Written by TxCmdRxRsp on every round trip and possibly overwritten afterwards by the calling
    ''' method's reply check, so it always reflects the last command issued.
    ''' </summary>
    Private mError As StatusCodes
    ''' <summary>
    ''' Written only in the category-0 branch of the ISO15693 block methods; any other outcome
    ''' leaves the value from an earlier call in place. ErrorMsg reads it to build the ISO15693Error
    ''' message.
    ''' </summary>
    Private mISOError As ISO15693.ErrorId
    ''' <summary>
    ''' Milliseconds of the last round trip as measured by TxCmdRxRsp; ISO15693WriteTagBuffer
    ''' replaces it with the total time of all its block writes.
    ''' </summary>
    Private mLastCommandTiming As Long

#Region "Properties"
    ReadOnly Property IsConnected As Boolean
        Get
            Return mStxNG.IsConnected
        End Get
    End Property

    ReadOnly Property LastStatusMessage As String
        Get
            ' Text is derived from mError on each read, so it changes as soon as another command
            ' runs.
            Return ErrorMsg(mError)
        End Get
    End Property

    ReadOnly Property LastStatusCode As StatusCodes
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property LastISO15693ErrorCode As ISO15693.ErrorId
        Get
            Return mISOError
        End Get
    End Property

    ReadOnly Property LastISO15693ErrorMessage As String
        Get
            Return ISO15693.Functions.ErrorIdToString(mISOError)
        End Get
    End Property

    ReadOnly Property LastCommandTiming As Long
        Get
            ' Stopwatch elapsed milliseconds; it is not updated when TxCmdRxRsp catches an
            ' exception, so it can then still hold an earlier command's time.
            Return mLastCommandTiming
        End Get
    End Property

    ReadOnly Property DLLVersion As String
        Get
            Return CLASSVERSION
        End Get
    End Property

    ReadOnly Property ReaderSystemInformation As SystemInformation
        Get
            ' Nothing until SystemGetInformation has succeeded at least once; a later failed call
            ' leaves the earlier cached value in place.
            Return mSystemInfo
        End Get
    End Property

#End Region

#Region "Methods"
    Public Sub ConnectEthernet(ByVal IPAddress As String, Optional Port As Integer = L400Comm.DEFAULT_TCP_IP_PORT)
        mStxNG.ConnectEthernet(IPAddress, Port)
    End Sub

    Public Sub ConnectSerial(ByVal ComPort As String, Optional BaudRate As Integer = L400Comm.DEFAULT_BAUD_RATE)
        ' Only the baud rate is selectable; framing is fixed at no parity, 8 data bits and one
        ' stop bit.
        mStxNG.ConnectSerial(ComPort, BaudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
    End Sub

    Public Sub Disconnect()
        mStxNG.Disconnect()
    End Sub

    Public Function SystemGetInformation(Optional ByRef SysInfo As SystemInformation = Nothing) As Boolean
        ' The ByRef output is cleared first, so a caller sees Nothing whenever the method returns
        ' False.
        SysInfo = Nothing
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.SystemGetInfo)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reply is only required to be longer than 9 bytes, since the information block is
            ' parsed by SystemInformation.TryParse rather than by fixed offsets here.
            If Rsp.DataLength > 9 Then
                SysInfo = SystemInformation.TryParse(Rsp)
                ' The parsed result is cached so that ReaderSystemInformation can return it
                ' without another round trip.
                mSystemInfo = SysInfo
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function SystemSetInformation(ByVal Description As String, ByVal Location As String, ByVal eMail As String) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.SystemSetInfo)
        ' The three strings are appended in this order, and the firmware reads them positionally
        ' in the same order; the encoding of each string is decided by AppendData.
        Cmd.AppendData(Description)
        Cmd.AppendData(Location)
        Cmd.AppendData(eMail)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Set commands are acknowledged with an empty data block; any payload is treated as a
            ' malformed reply.
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function SerialGetConfig(ByRef BaudRate As BaudRates) As Boolean
        Dim Result As Boolean = False
        ' Preset so that a failed call still leaves a defined value, 115200, in the caller's
        ' variable.
        BaudRate = BaudRates.BAUD_115200
        Dim Cmd As New L400Command(CommandId.SerialGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' A wrong length here reports UnexpectedReply, whereas the sibling methods report
            ' InvalidReplyLength for the same condition.
            If Rsp.DataLength = 1 Then
                ' The single reply byte is converted implicitly to the BaudRates enum, so the byte
                ' must match one of its members to be meaningful.
                BaudRate = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.UnexpectedReply
            End If
        End If
        Return Result
    End Function

    Public Function SerialSetConfig(ByVal BaudRate As BaudRates) As Boolean
        Dim Result As Boolean = False
        ' The enum value travels as the command's data through the constructor overload rather
        ' than through AppendData.
        Dim Cmd As New L400Command(CommandId.SerialSetConfig, BaudRate)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function SerialGetStatus(ByRef Status As SerialStatus) As Boolean
        Dim Result As Boolean = False
        Status = Nothing
        Dim Cmd As New L400Command(CommandId.SerialGetStatus)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Only an exact 17-byte block is accepted before SerialStatus.TryParse decodes it.
            If Rsp.DataLength = 17 Then
                Status = SerialStatus.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function USBGetStatus(ByRef Status As USBStatus) As Boolean
        Dim Result As Boolean = False
        Status = Nothing
        Dim Cmd As New L400Command(CommandId.UsbGetStatus)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Two reply sizes are accepted, 17 bytes or a single byte, and USBStatus.TryParse is
            ' left to handle the short form.
            If Rsp.DataLength = 17 OrElse Rsp.DataLength = 1 Then
                Status = USBStatus.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EthernetGetConfig(ByRef Config As EthernetConfig) As Boolean
        Dim Result As Boolean = False
        Config = Nothing
        Dim Cmd As New L400Command(CommandId.EthGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 17 Then
                Config = EthernetConfig.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EthernetSetConfig(ByVal Config As EthernetConfig) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.EthSetConfig)
        ' Field order is DHCP flag, IP address, mask, gateway, DNS. The address values go out as
        ' BitConverter bytes, so their byte order is the host's.
        Cmd.AppendData(Config.DHCPEnabled)
        Cmd.AppendData(BitConverter.GetBytes(Config.IPAddress))
        Cmd.AppendData(BitConverter.GetBytes(Config.NetworkMask))
        Cmd.AppendData(BitConverter.GetBytes(Config.Gateway))
        Cmd.AppendData(BitConverter.GetBytes(Config.DNS))
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EthernetGetStatus(ByRef Status As EthernetStatus) As Boolean
        Dim Result As Boolean = False
        Status = Nothing
        Dim Cmd As New L400Command(CommandId.EthGetStatus)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Three reply sizes are valid (39, 7 or 1 bytes), and EthernetStatus.TryParse decodes
            ' whichever form arrives.
            If Rsp.DataLength = 39 OrElse Rsp.DataLength = 7 OrElse Rsp.DataLength = 1 Then
                Status = EthernetStatus.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function HeartbeatGetConfig(ByRef Config As Byte) As Boolean
        Dim Result As Boolean = False
        Config = 0
        Dim Cmd As New L400Command(CommandId.HeartbeatGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' The raw byte is passed through unchanged; its meaning is left to the caller.
                Config = Rsp.Data(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function HeartbeatSetConfig(ByVal Config As Byte) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.HeartbeatSetConfig, Config)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function StxNGGetConfig(ByRef PrimaryTCPPort As UInt16, ByRef SecondaryTCPPort As UInt16) As Boolean
        Dim Result As Boolean = False
        ' Both ports are zeroed first so that a failed call never returns stale values.
        PrimaryTCPPort = 0
        SecondaryTCPPort = 0
        Dim Cmd As New L400Command(CommandId.StxNGGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 4 Then
                ' The two 16-bit ports sit back to back, primary at offset 0 and secondary at
                ' offset 2, in a 4-byte reply.
                PrimaryTCPPort = Rsp.GetUInt16(0)
                SecondaryTCPPort = Rsp.GetUInt16(2)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function StxNGSetConfig(ByVal PrimaryTCPPort As UInt16, ByVal SecondaryTCPPort As UInt16) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.StxNGSetConfig)
        ' Sent in the same primary-then-secondary order that StxNGGetConfig reads back.
        Cmd.AppendData(PrimaryTCPPort)
        Cmd.AppendData(SecondaryTCPPort)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function StxNGGetStatus(ByRef PrimaryTCPPort As UInt16, ByRef SecondaryTCPPort As UInt16) As Boolean
        Dim Result As Boolean = False
        PrimaryTCPPort = 0
        SecondaryTCPPort = 0
        Dim Cmd As New L400Command(CommandId.StxNGGetStatus)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Same 4-byte, two-port layout as StxNGGetConfig, but it reports the status rather
            ' than the stored configuration.
            If Rsp.DataLength = 4 Then
                PrimaryTCPPort = Rsp.GetUInt16(0)
                SecondaryTCPPort = Rsp.GetUInt16(2)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LCDGetBacklight(ByRef Status As Boolean) As Boolean
        Dim Result As Boolean = False
        Status = False
        Dim Cmd As New L400Command(CommandId.LcdGetBacklight)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' One byte decoded by GetBoolean; False is also what the caller sees on failure.
                Status = Rsp.GetBoolean(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LCDSetBacklight(ByVal Status As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.LcdSetBacklight, Status)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LCDGetMode(ByRef Mode As LCDMode) As Boolean
        Dim Result As Boolean = False
        ' OFF is the value left in Mode when the command fails.
        Mode = LCDMode.OFF
        Dim Cmd As New L400Command(CommandId.LcdGetMode)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' The reply byte is converted implicitly to LCDMode.
                Mode = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LCDSetMode(ByVal Mode As LCDMode) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.LcdSetMode, Mode)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LCDDisplayMessage(ByVal Line As LCDLine, ByVal Message As String) As Boolean
        Dim Result As Boolean = False
        ' The limit counts characters, checked before anything is sent; a longer message throws
        ' instead of being truncated.
        If Message.Length > 16 Then Throw New ArgumentException("Max Message Length = 16", "Message")
        Dim Cmd As New L400Command(CommandId.LcdDisplayMessage)
        ' The line selector precedes the text in the payload.
        Cmd.AppendData(Line)
        Cmd.AppendData(Message)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function KeypadRead(ByRef Keystate As Byte) As Boolean
        Dim Result As Boolean = False
        Keystate = 0
        Dim Cmd As New L400Command(CommandId.KeypadRead)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' The key state is returned as one raw byte.
                Keystate = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RTCGetConfig(ByRef Config As RTCConfig) As Boolean
        Dim Result As Boolean = False
        Config = Nothing
        Dim Cmd As New L400Command(CommandId.RTCGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Exactly 6 bytes are required, which RTCConfig.TryParse decodes.
            If Rsp.DataLength = 6 Then
                Config = RTCConfig.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RTCSetConfig(ByVal Config As RTCConfig) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.RTCSetConfig)
        ' Fields are appended from Year down to Seconds. Each field's width is set by the
        ' AppendData overload matching its type.
        Cmd.AppendData(Config.Year)
        Cmd.AppendData(Config.Month)
        Cmd.AppendData(Config.Day)
        Cmd.AppendData(Config.Hours)
        Cmd.AppendData(Config.Minutes)
        Cmd.AppendData(Config.Seconds)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdCheckGetConfig(ByRef Config As Boolean) As Boolean
        Dim Result As Boolean = False
        ' False is returned in Config whenever the call fails.
        Config = False
        Dim Cmd As New L400Command(CommandId.PwdCheckGetConfig)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                Config = Rsp.GetBoolean(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdCheckSetConfig(ByVal Config As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.PwdCheckSetConfig, Config)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdCheckGetStatus(ByRef Status As Boolean) As Boolean
        Dim Result As Boolean = False
        Status = False
        Dim Cmd As New L400Command(CommandId.PwdCheckGetStatus)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                Status = Rsp.GetBoolean(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdSet(ByVal Type As AccessLevel, ByVal Password As String) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.PwdSet)
        ' The access level goes first, followed by the password string.
        Cmd.AppendData(Type)
        Cmd.AppendData(Password)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdLogin(ByVal Password As String, ByRef GrantedAccessLevel As AccessLevel) As Boolean
        Dim Result As Boolean = False
        ' Anonymous is the fallback reported when the login round trip fails or the reply is
        ' malformed.
        GrantedAccessLevel = AccessLevel.Anonymous
        Dim Cmd As New L400Command(CommandId.PwdLogin)
        Cmd.AppendData(Password)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' The firmware answers with the level actually granted, one byte, which may differ
                ' from the level the password was set for.
                GrantedAccessLevel = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function PwdLogout() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.PwdLogout)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function SpeedBench(ByVal BytesToSend As UInt16) As Boolean
        Dim Result As Boolean = False
        ' The upper bound is enforced locally before sending. For example, 2040 is allowed and
        ' 2041 throws ArgumentOutOfRangeException.
        If BytesToSend > 2040 Then Throw New ArgumentOutOfRangeException("BytesToSend", "BytesToSend Max = 2040d")
        Dim Cmd As New L400Command(CommandId.SpeedBench, BytesToSend)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reader must return exactly the requested count. A request for 100 succeeds only
            ' on a 100-byte reply, and only the length is compared, not the content.
            If Rsp.DataLength = BytesToSend Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function LoopBack(ByVal ByteSequence() As Byte) As Boolean
        Dim Result As Boolean = False
        ' Arrays over 128 bytes are rejected before sending; a Nothing array fails on the Length
        ' read.
        If ByteSequence.Length > 128 Then Throw New ArgumentOutOfRangeException("ByteSequence", "ByteSequence Max Length = 128d")
        Dim Cmd As New L400Command(CommandId.Loopback, ByteSequence)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Only the echoed length is compared with what was sent, not the byte values. A 5-byte
            ' sequence passes on any 5-byte reply.
            If Rsp.DataLength = ByteSequence.Length Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function Reboot() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.Reboot)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' An empty acknowledgement is all that is checked; the method does not wait for the
            ' reboot itself.
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RadioGetCount(ByRef RadioCount As Byte) As Boolean
        Dim Result As Boolean = False
        RadioCount = 0
        ' Unlike the other radio commands, this one carries no subsystem byte, since it asks how
        ' many radios exist.
        Dim Cmd As New L400Command(CommandId.RadioGetCount)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                RadioCount = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RadioGetInfo(ByRef Info As RadioInfo) As Boolean
        Dim Result As Boolean = False
        Info = Nothing
        Dim Cmd As New L400Command(CommandId.RadioGetInfo, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' Any non-empty reply is accepted and its layout left to RadioInfo.TryParse.
            If Rsp.DataLength > 0 Then
                Info = RadioInfo.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RadioSaveConfig() As Boolean
        Dim Result As Boolean = False
        ' Save, load and factory restore all address radio subsystem 0 and expect an empty
        ' acknowledgement.
        Dim Cmd As New L400Command(CommandId.RadioSaveConfig, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RadioLoadConfig() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.RadioLoadConfig, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RadioLoadFactoryConfig() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.RadioRestoreFactoryConfig, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ChannelGetStatus(ByVal ChannelNum As Byte, ByRef Status As ChannelStatus) As Boolean
        Dim Result As Boolean = False
        ' Status is not reset here, so on failure the caller's variable keeps whatever it held
        ' before.
        Dim Cmd As New L400Command(CommandId.ChannelGetStatus)
        ' Subsystem byte, then the channel number.
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(ChannelNum)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reply must be at least 3 bytes before ChannelStatus.TryParse is trusted with it.
            If Rsp.DataLength > 2 Then
                Status = ChannelStatus.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RFGetConfig(ByRef RFConfig As RFConfiguration) As Boolean
        Dim Result As Boolean = False
        RFConfig = Nothing
        Dim Cmd As New L400Command(CommandId.RFGetConfig, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The RF configuration reply is a fixed 15 bytes.
            If Rsp.DataLength = 15 Then
                RFConfig = RFConfiguration.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RFSetConfig(ByVal RFConfig As RFConfiguration) As Boolean
        Dim Result As Boolean = False
        ' Checked first because every field below is read from RFConfig.
        If RFConfig Is Nothing Then Throw New ArgumentNullException("RFConfig", "RFConfig cannot be Null")
        Dim Cmd As New L400Command(CommandId.RFSetConfig)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' Order is subsystem, tag type, emit mask, receive mask, a zero UInteger placeholder, then
        ' output power; the firmware reads these positionally.
        Cmd.AppendData(RFConfig.RFTagType)
        Cmd.AppendData(RFConfig.EmitChannelMask)
        Cmd.AppendData(RFConfig.RcvChannelMask)
        Cmd.AppendData(0UI) 'EdgeStart, reserved for future use
        Cmd.AppendData(RFConfig.OutPutPower_mW)

        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function TurnRFOn() As Boolean
        Dim Result As Boolean = False
        ' RFOn, RFOff and RFIsOn each carry only the subsystem byte.
        Dim Cmd As New L400Command(CommandId.RFOn, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function TurnRFOff() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.RFOff, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function RFIsOn(ByRef Value As Boolean) As Boolean
        Dim Result As Boolean = False
        Value = False
        Dim Cmd As New L400Command(CommandId.RFIsOn, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' A single byte decoded as a Boolean; Value stays False on failure.
                Value = Rsp.GetBoolean(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function MuxClearPatterns() As Boolean
        Dim Result As Boolean = False
        ' Removes every stored pattern on subsystem 0; an empty reply acknowledges it.
        Dim Cmd As New L400Command(CommandId.MuxClearPatterns, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function MuxGetNumPatterns(ByRef NumberOfPatterns As Byte) As Boolean
        Dim Result As Boolean = False
        NumberOfPatterns = 0
        Dim Cmd As New L400Command(CommandId.MuxGetNbPatterns, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                ' One byte, so the count is limited to 0 through 255.
                NumberOfPatterns = Rsp.GetUInt8(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function MuxGetPattern(ByVal PatternNumber As Byte, ByRef Pattern As MuxPattern) As Boolean
        Dim Result As Boolean = False
        ' Pattern is not reset here, so a failed call leaves the caller's value untouched.
        Dim Cmd As New L400Command(CommandId.MuxGetPattern)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' The pattern index follows the subsystem byte; the reply must be exactly 19 bytes for
        ' MuxPattern.TryParse.
        Cmd.AppendData(PatternNumber)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 19 Then
                Pattern = MuxPattern.TryParse(Rsp)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function MuxAddPattern(ByVal Pattern As MuxPattern) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.MuxAddPattern)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' Field order is tag type, emit mask, receive mask, phase shift mask, power, maximum time
        ' and maximum rounds, as the firmware expects them positionally.
        Cmd.AppendData(Pattern.RFTagType)
        Cmd.AppendData(Pattern.EmitChannelMask)
        Cmd.AppendData(Pattern.RcvChannelMask)
        Cmd.AppendData(Pattern.PhaseShiftMask)
        Cmd.AppendData(Pattern.OutPutPower_mW)
        Cmd.AppendData(Pattern.MaxTime_ms)
        Cmd.AppendData(Pattern.MaxRounds)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function TagGetParam(ByVal RFTagType As TagType, ByVal ParamId As Byte, ByRef ParamValue As UInt16) As Boolean
        Dim Result As Boolean = False
        ParamValue = 0
        ' Get and set share CommandId.TagGetParam. In the data sent, they differ only by the
        ' trailing ParamValue that TagSetParam appends.
        Dim Cmd As New L400Command(CommandId.TagGetParam)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(RFTagType)
        Cmd.AppendData(ParamId)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The parameter value comes back as a single 16-bit word at offset 0.
            If Rsp.DataLength = 2 Then
                ParamValue = Rsp.GetUInt16(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function TagSetParam(ByVal RFTagType As TagType, ByVal ParamId As Byte, ByVal ParamValue As UInt16) As Boolean
        Dim Result As Boolean = False
        ' The shared command id means that only the trailing ParamValue distinguishes a set from a
        ' get in what is sent.
        Dim Cmd As New L400Command(CommandId.TagGetParam)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(RFTagType)
        Cmd.AppendData(ParamId)
        Cmd.AppendData(ParamValue)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' An empty reply acknowledges the set, while a 2-byte reply would mean the value was
            ' read rather than written.
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function


    Public Function EventGetSupportedMask(ByRef EventSupportedMask As TagEventMask, ByRef MultiEventCapable As Boolean) As Boolean
        Dim Result As Boolean = False
        EventSupportedMask = TagEventMask.None
        MultiEventCapable = False
        Dim Cmd As New L400Command(CommandId.EventGetSupportedMask, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The 5-byte reply holds a 32-bit mask at offset 0 and a capability flag byte at
            ' offset 4.
            If Rsp.DataLength = 5 Then
                ' The UInt32 is converted implicitly to TagEventMask.
                EventSupportedMask = Rsp.GetUInt32(0)
                MultiEventCapable = Rsp.GetBoolean(4)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EventGetMask(ByRef EventMask As TagEventMask) As Boolean
        Dim Result As Boolean = False
        EventMask = TagEventMask.None
        Dim Cmd As New L400Command(CommandId.EventGetMask, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' A 4-byte reply containing only the current mask.
            If Rsp.DataLength = 4 Then
                EventMask = Rsp.GetUInt32(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EventSetMask(ByVal EventMask As TagEventMask) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.EventSetMask)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' The mask is appended with the overload matching TagEventMask's underlying type, after
        ' the subsystem byte.
        Cmd.AppendData(EventMask)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function EventsPoll(ByRef TagEvents As List(Of TagEvent), ByRef BufferEmpty As Boolean) As Boolean
        Dim Result As Boolean = False
        ' Outputs are reset first, and TagEvents is always a new list, so a failed poll returns an
        ' empty list and never Nothing.
        BufferEmpty = False
        TagEvents = New List(Of TagEvent)
        Dim Cmd As New L400Command(CommandId.EventsPoll, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reply opens with a buffer-empty flag and a 16-bit event count; CurrentOffset is
            ' passed to each Parse call so that fields are read back to back.
            If Rsp.DataLength >= 2 Then
                Dim CurrentOffset As Integer = 0
                BufferEmpty = Rsp.ParseBoolean(CurrentOffset)
                ' A count of 0 gives an empty list and still returns True.
                Dim nTags As Integer = Rsp.ParseUInt16(CurrentOffset)
                For Idx As Integer = 0 To nTags - 1
                    Dim NewTag As New TagEvent
                    Dim EventNum As UInt16
                    Dim Channel As Byte
                    Dim SignalStrength As Byte
                    Dim MemLen As UInt16
                    ' Every record starts with a 10-byte header: 2-byte event number, 1-byte
                    ' channel, 1-byte event type and a 48-bit (6-byte) timestamp.
                    EventNum = Rsp.ParseUInt16(CurrentOffset)
                    Channel = Rsp.ParseUInt8(CurrentOffset)
                    NewTag.EventType = Rsp.ParseUInt8(CurrentOffset)
                    NewTag.TimeStamp = Rsp.ParseUInt48(CurrentOffset)
                    Select Case NewTag.EventType

                        ' A no-read event carries nothing after its header, so the next record
                        ' starts right after the timestamp.
                        Case TagEventType.TagNoRead
                            ' Do Nothing

                        Case TagEventType.TagRead, TagEventType.TagNew, TagEventType.TagIn, _
                             TagEventType.TagOut
                            ' Read-type events add channel, tag type, two signal bytes, a 16-bit
                            ' info word and a 16-bit memory length, then that many data bytes. A
                            ' TagRead with 8 data bytes therefore spans 10 + 8 + 8 = 26 bytes.
                            NewTag.Channel = Rsp.ParseUInt8(CurrentOffset)
                            NewTag.TagType = Rsp.ParseUInt8(CurrentOffset)
                            SignalStrength = Rsp.ParseUInt8(CurrentOffset)
                            NewTag.TagSignal = Rsp.ParseUInt8(CurrentOffset)
                            ' TagInfo is what the ISO15693 methods later split into a high-byte
                            ' category and a low-byte error id.
                            NewTag.TagInfo = Rsp.ParseUInt16(CurrentOffset)
                            MemLen = Rsp.ParseUInt16(CurrentOffset)
                            NewTag.SetTagData(Rsp.ParseBytes(CurrentOffset, MemLen))

                        ' Event types not listed are treated as header-only records, with no
                        ' further bytes consumed.
                        Case Else

                    End Select
                    ' Every record is added, including no-read events, in the order the reader
                    ' sent them.
                    TagEvents.Add(NewTag)
                Next
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadGetSupportedModeMask(ByRef ReadSupportedMask As ReadModeMask) As Boolean
        Dim Result As Boolean = False
        ReadSupportedMask = ReadModeMask.None
        Dim Cmd As New L400Command(CommandId.ReadGetSupportedModeMask, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The supported read modes arrive as a 2-byte mask at offset 0.
            If Rsp.DataLength = 2 Then
                ReadSupportedMask = Rsp.GetUInt16(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadGetModeMask(ByRef ReadMode As ReadModeMask) As Boolean
        Dim Result As Boolean = False
        ReadMode = ReadModeMask.None
        Dim Cmd As New L400Command(CommandId.ReadGetModeMask, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 2 Then
                ReadMode = Rsp.GetUInt16(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadSetModeMask(ByVal ReadMode As ReadModeMask) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.ReadSetModeMask)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' CUShort narrows the mask to the 16 bits the firmware uses; a value above 65535 throws
        ' OverflowException before anything is sent.
        Cmd.AppendData(CUShort(ReadMode))
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadGetModeParam(ByVal ReadMode As ReadModeMask, ByVal ParamId As Byte, ByRef ParamValue As UInt16) As Boolean
        Dim Result As Boolean = False
        ParamValue = 0
        Dim Cmd As New L400Command(CommandId.ReadGetModeParam)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' Payload order is subsystem, 16-bit mode, parameter id; the 2-byte reply is the parameter
        ' value.
        Cmd.AppendData(CUShort(ReadMode))
        Cmd.AppendData(ParamId)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 2 Then
                ParamValue = Rsp.GetUInt16(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadSetModeParam(ByVal ReadMode As ReadModeMask, ByVal ParamId As Byte, ByVal ParamValue As UInt16) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.ReadSetModeParam)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' Same prefix as ReadGetModeParam, with the 16-bit value appended last.
        Cmd.AppendData(CUShort(ReadMode))
        Cmd.AppendData(ParamId)
        Cmd.AppendData(ParamValue)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadStart() As Boolean
        Dim Result As Boolean = False
        ' Start and stop only expect an empty acknowledgement; tags read meanwhile are fetched
        ' with EventsPoll.
        Dim Cmd As New L400Command(CommandId.ReadStart, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadStop() As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.ReadStop, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ReadIsReading(ByRef Value As Boolean) As Boolean
        Dim Result As Boolean = False
        ' Value is not preset, so on failure the caller's variable keeps its previous content.
        Dim Cmd As New L400Command(CommandId.ReadIsReading, L400_RADIO_SUBSYSTEM_ID)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 1 Then
                Value = Rsp.GetBoolean(0)
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ISO15693CmdExec(ByVal WriteCommand As Boolean, ByVal RawCommand() As Byte, ByVal RxLength As UInt16) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.ISO15693CmdExec)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' Payload order is subsystem, write flag, the raw command bytes as given, then the
        ' expected reply length. Only the empty acknowledgement is checked, and no event poll
        ' follows, unlike the block methods.
        Cmd.AppendData(WriteCommand)
        Cmd.AppendData(RawCommand)
        Cmd.AppendData(RxLength)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ISO15693WriteTagBuffer(ByVal FirstBlock As Byte, ByVal NumBlocks As Integer, ByVal BlockData() As Byte, Optional ByVal TagUID() As Byte = Nothing) As Boolean
        ' Checked here as well as in TxCmdRxRsp so that a disconnected reader fails before any
        ' block is touched.
        If IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")
        ' Blocks are 4 bytes each here. ReDim Preserve gives the local copy exactly NumBlocks*4
        ' bytes, zero-padding short input and dropping extra bytes; the caller's array is not
        ' resized because it was passed ByVal. NumBlocks must be at least 1, or the first
        ' Array.Copy finds no 4 bytes to take and throws.
        Dim NumBytes As Integer = NumBlocks * 4
        ReDim Preserve BlockData(NumBytes - 1)
        Dim DataIndex As Integer = 0
        Dim BlockBuffer(3) As Byte

        ' Times the whole multi-block write, replacing the per-block timings that TxCmdRxRsp
        ' records along the way.
        Dim sw = Stopwatch.StartNew()
        ' Block 63 is the highest block number this loop will write to. A request that runs past
        ' it returns False with COMMINVPAR.
        For BlockNumber As Byte = FirstBlock To 63
            ' Separate Out the Current Block Buffer
            Array.Copy(BlockData, DataIndex, BlockBuffer, 0, 4)
            ' DataIndex both slices the data and counts how many bytes have been written.
            DataIndex += 4
            ' Write the buffer to the block
            If Not ISO15693WriteSingleBlock(BlockNumber, BlockBuffer, TagUID) Then
                ' Writing stops at the first failed block. Earlier blocks stay written, and
                ' mError/mISOError describe the failed block.
                Return False
            End If
            ' Ends the loop once all requested bytes are out. With FirstBlock 10 and NumBlocks 2,
            ' blocks 10 and 11 are written and DataIndex reaches 8.
            If DataIndex >= NumBytes Then
                Exit For
            End If
        Next
        ' Reached when block 63 was passed first. With FirstBlock 60 and NumBlocks 5, blocks 60 to
        ' 63 are written (16 of 20 bytes), then COMMINVPAR is returned; a FirstBlock above 63
        ' writes nothing.
        If DataIndex < NumBytes Then
            mError = StatusCodes.COMMINVPAR
            Return False
        End If
        sw.Stop()
        mLastCommandTiming = sw.ElapsedMilliseconds
        Return True
    End Function

    Public Function ISO15693WriteSingleBlock(ByVal BlockToWrite As Byte, ByVal Data() As Byte, Optional ByVal TagUID() As Byte = Nothing) As Boolean
        Dim Result As Boolean = False
        ' An 8-byte UID switches the command to addressed mode; Nothing sends it unaddressed to
        ' whichever tag answers.
        If TagUID IsNot Nothing AndAlso TagUID.Length <> 8 Then Throw New ArgumentNullException("TagUID", "TagUID Length Must be 8")
        Dim Cmd As New L400Command(CommandId.ISO15693WriteSingleBlock)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(BlockToWrite)
        ' The address-mode byte tells the firmware whether a UID follows; the UID, when present,
        ' sits between it and the block data.
        Cmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
        If TagUID IsNot Nothing Then Cmd.AppendData(TagUID)
        Cmd.AppendData(Data)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The empty reply only confirms the command was accepted; the tag's actual answer
            ' arrives as an event.
            If Rsp.DataLength = 0 Then
                ' Once completed, poll the EventQueue for the tag read result
                Dim TagEvents As New List(Of TagEvent)
                Dim BufferEmpty As Boolean
                ' Only the first event is examined. With no event or a failed poll, False is
                ' returned and mError stays as EventsPoll left it.
                If EventsPoll(TagEvents, BufferEmpty) AndAlso TagEvents.Count > 0 Then
                    Dim ISOTagReadResult As TagEvent
                    ISOTagReadResult = TagEvents(0)
                    If ISOTagReadResult.EventType = TagEventType.TagRead Then
                        ' Preset so that every outcome except a clean tag response reports
                        ' ISO15693Error.
                        mError = StatusCodes.ISO15693Error
                        ' TagInfo's high byte is the outcome category and its low byte the tag
                        ' error id. For TagInfo &H0203, the category is 2 and the method returns
                        ' False without touching mISOError.
                        Select Case ISOTagReadResult.TagInfo >> 8
                            Case 0 ' Tag Response  (All is okay)
                                ' Only category 0 records a tag error id. A nonzero id there still
                                ' returns False with mError left as ISO15693Error.
                                mISOError = ISOTagReadResult.TagInfo And &HFF
                                If mISOError = ISO15693.ErrorId.NoError Then
                                    mError = StatusCodes.OKAY
                                    Result = True
                                End If
                            Case 1 ' Slix Tag Response  ???
                                Result = False
                            Case 2 ' Timeout (ISO or Slix)
                                Result = False
                            Case 3 ' Anticollision Errors (Slix)
                                Result = False
                            Case Else
                                Result = False
                        End Select
                    Else
                        ' A first event that is not a TagRead is reported as UnexpectedReply, and
                        ' mISOError is not changed.
                        mError = StatusCodes.UnexpectedReply
                    End If
                End If
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Same request-then-poll scheme as the single block write. The tag's error code lands in
    ''' mISOError, and a tag-level failure leaves mError set to ISO15693Error.
    ''' </summary>
    Public Function ISO15693WriteMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumberOfBlocks As Byte, ByVal Data() As Byte, Optional ByVal TagUID() As Byte = Nothing) As Boolean
        Dim Result As Boolean = False
        If TagUID IsNot Nothing AndAlso TagUID.Length <> 8 Then Throw New ArgumentNullException("TagUID", "TagUID Length Must be 8")
        Dim Cmd As New L400Command(CommandId.ISO15693WriteMultipleBlocks)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(FirstBlock)
        Cmd.AppendData(NumberOfBlocks)
        ' Payload order is subsystem, first block, block count, address mode, optional 8-byte UID,
        ' then the data bytes unchanged; their length is not checked against NumberOfBlocks here.
        Cmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
        If TagUID IsNot Nothing Then Cmd.AppendData(TagUID)
        Cmd.AppendData(Data)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                ' Once completed, poll the EventQueue for the tag read result
                Dim TagEvents As New List(Of TagEvent)
                Dim BufferEmpty As Boolean
                If EventsPoll(TagEvents, BufferEmpty) AndAlso TagEvents.Count > 0 Then
                    Dim ISOTagReadResult As TagEvent
                    ISOTagReadResult = TagEvents(0)
                    If ISOTagReadResult.EventType = TagEventType.TagRead Then
                        mError = StatusCodes.ISO15693Error
                        ' Same category split as the single-block write: high byte outcome, low
                        ' byte tag error id.
                        Select Case ISOTagReadResult.TagInfo >> 8
                            Case 0 ' Tag Response  (All is okay)
                                mISOError = ISOTagReadResult.TagInfo And &HFF
                                If mISOError = ISO15693.ErrorId.NoError Then
                                    mError = StatusCodes.OKAY
                                    Result = True
                                Else
                                    Result = False
                                End If
                            Case 1 ' Slix Tag Response  ???
                                Result = False
                            Case 2 ' Timeout (ISO or Slix)
                                Result = False
                            Case 3 ' Anticollision Errors (Slix)
                                Result = False
                            Case Else
                                Result = False
                        End Select
                    Else
                        mError = StatusCodes.UnexpectedReply
                    End If
                End If
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function ISO15693ReadMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumberOfBlocks As Byte, ByRef Data() As Byte, Optional ByVal TagUID() As Byte = Nothing) As Boolean
        Dim Result As Boolean = False
        If TagUID IsNot Nothing AndAlso TagUID.Length <> 8 Then Throw New ArgumentNullException("TagUID", "TagUID Length Must be 8")
        Dim Cmd As New L400Command(CommandId.ISO15693ReadMultipleBlocks)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        Cmd.AppendData(FirstBlock)
        Cmd.AppendData(NumberOfBlocks)
        Cmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
        If TagUID IsNot Nothing Then Cmd.AppendData(TagUID)
        ' A trailing False byte closes the payload where the write methods place their data.
        Cmd.AppendData(False)
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                ' Once completed, poll the EventQueue for the tag read result
                Dim TagEvents As New List(Of TagEvent)
                Dim BufferEmpty As Boolean
                ' As with the writes, the accepted command is followed by one poll, and only its
                ' first event is read.
                If EventsPoll(TagEvents, BufferEmpty) AndAlso TagEvents.Count > 0 Then
                    Dim ISOTagReadResult As TagEvent
                    ISOTagReadResult = TagEvents(0)
                    If ISOTagReadResult.EventType = TagEventType.TagRead Then
                        mError = StatusCodes.ISO15693Error
                        Select Case ISOTagReadResult.TagInfo >> 8
                            Case 0 ' Tag Response  (All is okay)
                                mISOError = ISOTagReadResult.TagInfo And &HFF
                                If mISOError = ISO15693.ErrorId.NoError Then
                                    mError = StatusCodes.OKAY
                                    ' The block data is copied out of the event only on success;
                                    ' on any failure Data is left as the caller passed it.
                                    ISOTagReadResult.GetTagData(Data)
                                    Result = True
                                Else
                                    Result = False
                                End If
                            Case 1 ' Slix Tag Response  ???
                                Result = False
                            Case 2 ' Timeout (ISO or Slix)
                                Result = False
                            Case 3 ' Anticollision Errors (Slix)
                                Result = False
                            Case Else
                                Result = False
                        End Select
                    Else
                        mError = StatusCodes.UnexpectedReply
                    End If
                End If
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Public Function SLIWriteEAS(ByVal UID As UInt64, ByVal EASState As Boolean) As Boolean
        ' Public addressed form: routes to the private overload with WithUID True so that the UID
        ' is sent.
        Return SLIWriteEAS(UID, EASState, True)
    End Function

    Public Function SLIWriteEAS(ByVal EASState As Boolean) As Boolean
        ' Unaddressed form: the zero UID is ignored because WithUID is False.
        Return SLIWriteEAS(0, EASState, False)
    End Function

    Private Function SLIWriteEAS(ByVal UID As UInt64, ByVal EASState As Boolean, ByVal WithUID As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New L400Command(CommandId.SLIWriteEAS)
        Cmd.AppendData(L400_RADIO_SUBSYSTEM_ID)
        ' The requested EAS state follows the subsystem byte.
        Cmd.AppendData(EASState)
        If WithUID Then
            ' Mode byte &H2 is followed by the UID; mode &H0 is sent alone without one.
            Cmd.AppendData(CByte(&H2))
            Cmd.AppendData(UID)
        Else
            Cmd.AppendData(CByte(&H0))
        End If
        Dim Rsp As L400Response = Nothing
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp.DataLength = 0 Then
                Result = True
            Else
                mError = StatusCodes.InvalidReplyLength
            End If
        End If
        Return Result
    End Function

    Private Function ErrorMsg(ByVal ErrorNum As StatusCodes) As String
        ' Named codes are matched before the numeric range, so a named code is never passed to
        ' Misc.ErrorIdToString.
        Select Case ErrorNum
            Case StatusCodes.OKAY : Return "Success"
            Case StatusCodes.COMMNOTACTIVE : Return "Timed Out. No Response From Reader."
            Case StatusCodes.COMMBUFFEREMPTY : Return "Unable To Communicate with the Reader. Check Power as Well as all Cables."
            Case StatusCodes.COMMFAILEDCRC : Return "Unexpected or Invalid Response"
            Case StatusCodes.COMMREADERERROR : Return "General Reader System Error"
            Case StatusCodes.COMMPORTERROR : Return "Cannot Execute Command... COM Port Error"
            Case StatusCodes.COMMINVPAR : Return "Invalid Command Parameter!"
            Case StatusCodes.ISO15693Error
                ' The text for the generic ISO15693Error code is completed with the last tag error
                ' id stored in mISOError.
                Return "ISO15693 Error : " & ISO15693.Functions.ErrorIdToString(mISOError)
            ' Codes from 32768 to 65535 that are not named above are translated by
            ' Misc.ErrorIdToString; anything else gets a generic message with the number.
            Case 32768 To 65535
                Return Misc.ErrorIdToString(CUShort(ErrorNum))
            Case Else : Return "Unknown Error Code: " & ErrorNum
        End Select
    End Function

    Private Function TxCmdRxRsp(ByVal Cmd As L400Command, ByRef Rsp As L400Response) As Boolean
        ' Thrown outside the Try block, so it reaches the caller instead of being turned into a
        ' status code.
        If mStxNG.IsConnected = False Then Throw New InvalidOperationException("Reader is Not Connected")
        Dim PassFail As Boolean = False
        ' Rsp is cleared first. It stays non-Nothing on error or id-mismatch replies, yet callers
        ' read it only when True is returned.
        Rsp = Nothing
        Try
            Dim sw = Stopwatch.StartNew()
            DebugPrintL400Payload("Tx", Cmd)
            ' A send that reports failure is recorded as COMMBUFFEREMPTY and logged, and no
            ' receive is attempted.
            If mStxNG.TxCommand(Cmd) Then
                ' RxResponse waits up to CMD_RESPONSE_TIME_OUT. A Nothing result from TryCreate is
                ' treated as a timeout (COMMNOTACTIVE).
                Rsp = L400Response.TryCreate(mStxNG.RxResponse(Me.CMD_RESPONSE_TIME_OUT))
                If Rsp IsNot Nothing Then
                    DebugPrintL400Payload("Rx", Rsp)
                    ' An error reply carries its status in ErrId, which goes straight into mError;
                    ' ErrorMsg can then translate it.
                    If Not Rsp.IsError Then
                        ' A normal reply must echo the command's payload id; any other id is a
                        ' reply to something else and is rejected as UnexpectedReply.
                        If Rsp.ErrId = Cmd.PayloadId Then
                            mError = StatusCodes.OKAY
                            PassFail = True
                        Else
                            mError = StatusCodes.UnexpectedReply
                        End If
                    Else
                        mError = Rsp.ErrId
                    End If
                Else
                    mError = StatusCodes.COMMNOTACTIVE
                    AppLogger.LogMsg(Logger.LogLevel.Warning, "L400Comm.TxCmdRxRsp: Command {0} Timed Out", Misc.CommandIdToString(Cmd.CmdId))
                End If
            Else
                mError = StatusCodes.COMMBUFFEREMPTY
                AppLogger.LogMsg(Logger.LogLevel.Warning, "L400Comm.TxCmdRxRsp: Command {0} Failed Tx", Misc.CommandIdToString(Cmd.CmdId))
            End If
            sw.Stop()
            ' Timing covers send, wait and decode, and is recorded for every path that does not
            ' throw.
            mLastCommandTiming = sw.ElapsedMilliseconds
        Catch ex As Exception
            ' Any exception from the transport or the decoding is absorbed into COMMBUFFEREMPTY
            ' and logged, so callers just see False.
            mError = StatusCodes.COMMBUFFEREMPTY
            AppLogger.LogMsg(Logger.LogLevel.Error, "Exception in L400Comm.TxCmdRxRsp: {0}", ex.Message)
        End Try
        Return PassFail
    End Function

    Private Shared Sub DebugPrintL400Payload(ByVal Label As String, ByVal Payload As StxNGPayload)
    End Sub
#End Region

End Class
End Namespace
