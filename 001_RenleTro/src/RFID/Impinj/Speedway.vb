' Drives an RFID reader over a single TCP socket. It sends framed commands and routes each frame
' the reader sends back either to the caller waiting for it or to a public event. Command methods
' build parameters with Mach1ParamWriter, wrap them in a Mach1Frame and hand it to TxCmdRxRsp,
' which sends it and blocks up to 500 ms for the matching response. An asynchronous receive loop
' started by Connect feeds ProcessRxData, which rebuilds frames split across reads and passes
' notifications to ProcessNtf. Commands whose outcome arrives later first create a fresh NtfEvent,
' so their wait or Get methods must run after them. mCmdStatus is overwritten by each command and
' exposed as the last return code and message.
#Region "Imports"

Imports RenleTro.Logger
Imports RenleTro.Utility.ArrayEx
Imports RenleTro.Communications

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

#End Region

Namespace RFID.Impinj

    ''' <summary>
    ''' Each instance owns one socket, one response wait handle and one NtfEvent per notification
    ''' kind. Command methods block the calling thread, while incoming frames are handled on the
    ''' socket's receive callback thread and reach the caller only through those wait handles and
    ''' the public events.
    ''' </summary>
    <CLSCompliant(False)> Public Class Speedway

#Region "Public"

#Region "Speedway Interface"

#Region "Definitions"

        ''' <summary>
        ''' Holds an inventory filter that the inventory methods send as optional parameters &amp;H1
        ''' to &amp;H6, in the order Operation, Membank, BitOffset, Length, Pattern, Compare.
        ''' BitOffset and Length count bits and Pattern counts bytes, so the limits come from
        ''' MaxFilterLengthInBits and MaxFilterLengthInBytes respectively.
        ''' </summary>
        Public Class InventoryFilter
            Public Operation As Byte
            Public Membank As Byte
            Public BitOffset As UShort
            Public Length As UShort
            Public Pattern() As Byte
            Public Compare As Byte

            ''' <summary>
            ''' Leaves Membank at 0 and Pattern at Nothing, so CheckValidity throws on Membank until
            ''' the fields are filled in, and Pattern must be assigned before validation reaches its
            ''' length check.
            ''' </summary>
            Public Sub New()

            End Sub

            Public Sub New(ByVal Operation As Byte, _
                           ByVal Membank As Byte, _
                           ByVal BitOffset As UShort, _
                           ByVal Length As UShort, _
                           ByVal Pattern() As Byte, _
                           ByVal Compare As Byte)
                Me.Operation = Operation
                Me.Membank = Membank
                Me.BitOffset = BitOffset
                Me.Length = Length
                Me.Pattern = Clone(Pattern)
                Me.Compare = Compare
            End Sub

            ''' <summary>
            ''' Throws on the first rule broken, in the order membank, offset, length, sum, pattern
            ''' size. Because BitOffset below 256 and Length up to 256 are checked before the
            ''' addition, the UShort sum is at most 511 when it is computed. Example: BitOffset 240
            ''' and Length 32 each pass alone, but 240 + 32 = 272 exceeds 256 and an
            ''' ArgumentException is thrown.
            ''' </summary>
            Public Sub CheckValidity()
                Select Case Membank
                    Case 1, 2, 3
                    Case Else
                        Throw New System.ArgumentOutOfRangeException("Membank", Membank, "Membank must be 1, 2 or 3")
                End Select

                ' The offset must be strictly below 256: offset 255 with Length 1 passes, while
                ' offset 256 fails even with Length 0.
                If BitOffset >= MaxFilterLengthInBits Then
                    Throw New System.ArgumentOutOfRangeException("BitOffset", BitOffset, String.Format("BitOffset must be < {0}", MaxFilterLengthInBits))
                End If

                If Length > MaxFilterLengthInBits Then
                    Throw New System.ArgumentOutOfRangeException("Length", BitOffset, String.Format("Length must be <= {0}", MaxFilterLengthInBits))
                End If

                ' Bounds the window end, so the filter cannot reach past bit 256 even when offset
                ' and length are each in range.
                If (BitOffset + Length) > MaxFilterLengthInBits Then
                    Throw New System.ArgumentException(String.Format("BitOffset + Length must be <= {0}", MaxFilterLengthInBits))
                End If

                ' Pattern is limited in bytes and independently of Length; a 4-byte pattern with
                ' Length 8 passes this method.
                If Pattern.Length > MaxFilterLengthInBytes Then
                    Throw New System.ArgumentException(String.Format("Pattern Length must be <= {0}", MaxFilterLengthInBytes))
                End If
            End Sub

            ''' <summary>
            ''' Applies the same rules as CheckValidity but evaluates every rule and returns False
            ''' instead of throwing; use CheckValidity when the failing rule is needed. A Pattern of
            ''' Nothing still raises NullReferenceException at its length check.
            ''' </summary>
            Public ReadOnly Property IsValid() As Boolean
                Get
                    Dim Valid As Boolean = True
                    Select Case Membank
                        Case 1, 2, 3
                        Case Else
                            Valid = False
                    End Select

                    If BitOffset >= MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If Length > MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If (BitOffset + Length) > MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If Pattern.Length > MaxFilterLengthInBytes Then
                        Valid = False
                    End If

                    Return Valid
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Holds a halt filter that is sent as optional parameters &amp;HF to &amp;H15, in the
        ''' order Operation, Membank, BitOffset, Length, Mask, Value, Compare. Mask and Value are
        ''' parallel byte arrays, each at most 32 bytes long.
        ''' </summary>
        Public Class HaltFilter
            Public Operation As Byte
            Public Membank As Byte
            Public BitOffset As UShort
            Public Length As UShort
            Public Mask() As Byte
            Public Value() As Byte
            Public Compare As Byte

            ''' <summary>
            ''' Leaves Membank at 0 and Mask and Value at Nothing, so both arrays must be assigned
            ''' before CheckValidity or IsValid reaches the size checks.
            ''' </summary>
            Public Sub New()

            End Sub

            Public Sub New(ByVal Operation As Byte, _
                           ByVal Membank As Byte, _
                           ByVal BitOffset As UShort, _
                           ByVal Length As UShort, _
                           ByVal Mask() As Byte, _
                           ByVal Value() As Byte, _
                           ByVal Compare As Byte)
                Me.Operation = Operation
                Me.Membank = Membank
                Me.BitOffset = BitOffset
                Me.Length = Length
                Me.Mask = Clone(Mask)
                Me.Value = Clone(Value)
                Me.Compare = Compare
            End Sub

            ''' <summary>
            ''' Uses the same membank, offset and length rules as InventoryFilter.CheckValidity,
            ''' with each array size checked before they are compared. Example: a 2-byte Mask with a
            ''' 3-byte Value passes both size checks and then fails the equal-length check.
            ''' </summary>
            Public Sub CheckValidity()
                Select Case Membank
                    Case 1, 2, 3
                    Case Else
                        Throw New System.ArgumentOutOfRangeException("Membank", Membank, "Membank must be 1, 2 or 3")
                End Select

                If BitOffset >= MaxFilterLengthInBits Then
                    Throw New System.ArgumentOutOfRangeException("BitOffset", BitOffset, String.Format("BitOffset must be < {0}", MaxFilterLengthInBits))
                End If

                If Length > MaxFilterLengthInBits Then
                    Throw New System.ArgumentOutOfRangeException("Length", BitOffset, String.Format("Length must be <= {0}", MaxFilterLengthInBits))
                End If

                If (BitOffset + Length) > MaxFilterLengthInBits Then
                    Throw New System.ArgumentException(String.Format("BitOffset + Length must be <= {0}", MaxFilterLengthInBits))
                End If

                If Mask.Length > MaxFilterLengthInBytes Then
                    Throw New System.ArgumentException(String.Format("Mask Length must be <= {0}", MaxFilterLengthInBytes))
                End If

                If Value.Length > MaxFilterLengthInBytes Then
                    Throw New System.ArgumentException(String.Format("Mask Length must be <= {0}", MaxFilterLengthInBytes))
                End If

                ' Comes last, so a pair of 33-byte arrays is reported for size rather than for
                ' mismatch.
                If Mask.Length <> Value.Length Then
                    Throw New System.ArgumentException("Mask and Value must have the same Length")
                End If
            End Sub

            ''' <summary>
            ''' Applies the same checks as CheckValidity, collected into one Boolean with no
            ''' exception for range failures.
            ''' </summary>
            Public ReadOnly Property IsValid() As Boolean
                Get
                    Dim Valid As Boolean = True
                    Select Case Membank
                        Case 1, 2, 3
                        Case Else
                            Valid = False
                    End Select

                    If BitOffset >= MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If Length > MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If (BitOffset + Length) > MaxFilterLengthInBits Then
                        Valid = False
                    End If

                    If Mask.Length > MaxFilterLengthInBytes Then
                        Valid = False
                    End If

                    If Value.Length > MaxFilterLengthInBytes Then
                        Valid = False
                    End If

                    If Mask.Length <> Value.Length Then
                        Valid = False
                    End If

                    Return Valid
                End Get
            End Property
        End Class

#End Region

#Region "Constants"

        ''' <summary>
        ''' Used until Connect or the IPAddress setter replaces it; Connect and ConnectAndWait with
        ''' only an address pair it with DefaultPort.
        ''' </summary>
        Public Const DefaultIPAddress As String = "192.168.127.254" 'Default IP Address
        Public Const DefaultPort As Integer = 49380 'Default Port Number

        ''' <summary>
        ''' Also applied in Connect as the socket's send and receive timeout, so a blocking Send in
        ''' TxCommand gives up after the same second.
        ''' </summary>
        Private Const SocketConnectTimeout As Integer = 1000 '(1s) Timeout when attempting to connect the socket
        ''' <summary>
        ''' Bounds each TxCmdRxRsp wait for a response frame; NotificationTimeout bounds the wait in
        ''' CheckAntennaWithWait.
        ''' </summary>
        Private Const CommandResponseTimeout As Integer = 500 '(500ms) Command response timeout
        Private Const NotificationTimeout As Integer = 500 '(500ms) Notification timeout
        ''' <summary>
        ''' Bounds each call to WaitForSocketConnectionStatus, and so also ConnectAndWait.
        ''' </summary>
        Private Const SocketConnectionStatusTimeout As Integer = 3000 '(3s) Timeout for a the socket to have the connection status notified
        ''' <summary>
        ''' Applies to each wait in the BootModemAndWait loop, so every BootInProgress notification
        ''' starts a new 8 s window and the total wait can be longer.
        ''' </summary>
        Private Const BootModemNtfTimeout As Integer = 8000 '(8s) Timout for the boot modem notification
        Private Const SetRegulatoryNtfTimeout As Integer = 8000 '(8s) Timout for the set regulatory region notification
        ''' <summary>
        ''' Used per wait in the ModemStopAndWait loop, the same way as the boot timeout.
        ''' </summary>
        Private Const ModemStopNtfTimeout As Integer = 2000 '(2s) Timout for the modem stopped notification

        ''' <summary>
        ''' Both filter checks and InventoryWithHaltFilterA compare against this value and its byte
        ''' equivalent.
        ''' </summary>
        Public Const MaxFilterLengthInBits As Integer = 256 'Maximum filter length
        Public Const MaxFilterLengthInBytes As Integer = 32 '(256 bits = 32 bytes)

#End Region

#Region "Events"

        ''' <summary>
        ''' Each delegate passes the raising Speedway instance as sender, so one handler can serve
        ''' several readers.
        ''' </summary>
        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Speedway, _
                                                            ByVal IsConnected As Boolean)

        Public Delegate Sub EvAccumulationStatusNtfDelegate(ByVal sender As Speedway, _
                                                            ByVal Ntf As AccumulationStatusNtf)

        Public Delegate Sub EvAntennaAlertNtfDelegate(ByVal sender As Speedway, _
                                                      ByVal Ntf As AntennaAlertNtf)

        Public Delegate Sub EvInventoryNtfDelegate(ByVal sender As Speedway, _
                                                   ByVal Ntf As InventoryNtf)

        ''' <summary>
        ''' Raised by ProcessNtf for each socket status notification (True only for
        ''' SuccessfulConnection). It is also raised with False from Read_Callback or TxCmdRxRsp
        ''' once a previously successful connection is found lost. In the first two cases it runs on
        ''' the receive thread.
        ''' </summary>
        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

        Public Event EvAccumulationNtfStatus As EvAccumulationStatusNtfDelegate

        Public Event EvAntennaAlertNtf As EvAntennaAlertNtfDelegate

        ''' <summary>
        ''' Raised for each operating-set notification &amp;H1 with no null check on the parsed
        ''' value, so a handler can receive Nothing when parsing fails.
        ''' </summary>
        Public Event EvInventoryNtf As EvInventoryNtfDelegate

#End Region

#Region "Properties"

        ''' <summary>
        ''' The setter ignores a new value while connected or when IPAddress.TryParse rejects it, so
        ''' only numeric address literals are stored and a host name is dropped without an error.
        ''' </summary>
        Public Property IPAddress() As String
            Get
                Return mIPAddress
            End Get
            Set(ByVal value As String)
                If Me.IsConnected Then Return

                Dim Ip As String = value
                Dim ipaddr As System.Net.IPAddress = Nothing
                If Not System.Net.IPAddress.TryParse(Ip, ipaddr) Then Return

                mIPAddress = value
            End Set
        End Property

        ''' <summary>
        ''' Needs all three of these: a socket exists, it reports Connected, and the reader's last
        ''' status notification was SuccessfulConnection. A socket that has finished TCP connect but
        ''' has not yet received that notification still counts as not connected.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                If (mSocket Is Nothing) OrElse (mSocket.Connected = False) OrElse (mConnectionStatus <> SocketConnectionStatusNtf.StatusCode.SuccessfulConnection) Then
                    Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Reads mCmdStatus, which every command overwrites, so read it right after the call it
        ''' should describe.
        ''' </summary>
        Public ReadOnly Property LastCommandReturnMessage() As String
            Get
                Return CommandResponseErrorMsg(mCmdStatus)
            End Get
        End Property

        Public ReadOnly Property LastCommandReturnCode() As Integer
            Get
                ' Returns the numeric value of the CommandStatusCodes member stored by the last
                ' command.
                Return CInt(mCmdStatus)
            End Get
        End Property

#End Region

#Region "Management Interface"

        Public Sub Connect(ByVal IPAddress As String)
            Me.Connect(IPAddress, DefaultPort)
        End Sub

        ''' <summary>
        ''' Does nothing when already connected. Otherwise it stores the address and port without
        ''' the TryParse check the property applies, and opens a new socket. It returns before the
        ''' reader's status notification, so callers that need a confirmed link use ConnectAndWait
        ''' or WaitForSocketConnectionStatus.
        ''' </summary>
        Public Sub Connect(ByVal IPAddress As String, _
                           ByVal Port As Integer)
            If Me.IsConnected Then Return

            mIPAddress = IPAddress
            mPort = Port
            Me.Connect()
        End Sub

        Public Function ConnectAndWait(ByVal IPAddress As String) As Boolean
            Return Me.ConnectAndWait(IPAddress, DefaultPort)
        End Function

        ''' <summary>
        ''' Returns True only when the reader reports a successful connection within
        ''' SocketConnectionStatusTimeout. Exceptions are logged and return False.
        ''' </summary>
        Public Function ConnectAndWait(ByVal IPAddress As String, _
                                       ByVal Port As Integer) As Boolean
            ' Any exception from connecting or waiting is caught. A status notification with any
            ' code other than SuccessfulConnection, or none within the timeout, falls through to
            ' the final False.
            Try
                Me.Connect(IPAddress, Port)

                Dim ConnectionStatus As SocketConnectionStatusNtf.StatusCode
                If Me.WaitForSocketConnectionStatus(ConnectionStatus) = True Then
                    If ConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection Then
                        Return True
                    End If
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Exception, "Speedway.ConnectAndWait: Exception: {0}", ex)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Sends ModemStop first, inside its own Try, so a failed or rejected stop still lets the
        ''' socket be shut down. Because it goes through TxCmdRxRsp it can block up to 500 ms. The
        ''' outer Catch absorbs errors from a socket that is Nothing or already closed.
        ''' </summary>
        Public Sub Disconnect()
            Try
                Try
                    Me.ModemStop()
                Catch
                End Try

                mSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                mSocket.Close()
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Waits up to 3 s on the event created by Connect and then resets it, so a later call
        ''' waits for a new notification instead of returning the same one again. It returns False
        ''' on timeout or when the stored notification is not a SocketConnectionStatusNtf.
        ''' </summary>
        Public Function WaitForSocketConnectionStatus(ByRef Status As SocketConnectionStatusNtf.StatusCode) As Boolean
            If (mSocketConnectionStatusNtfEvent.Wait(SocketConnectionStatusTimeout) = True) Then
                mSocketConnectionStatusNtfEvent.Reset()

                Dim SocketConnectionStatus As SocketConnectionStatusNtf = TryCast(mSocketConnectionStatusNtfEvent.Ntf, SocketConnectionStatusNtf)
                If SocketConnectionStatus IsNot Nothing Then
                    Status = SocketConnectionStatus.Status
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Sends management command &amp;H0 and formats the first mandatory UInt32 of the response
        ''' with Mach1Misc.UInt32ToVersionStr. On any failure the output stays "?". A parsing
        ''' exception sets InvalidResponse, while a transport failure keeps the status TxCmdRxRsp
        ''' set.
        ''' </summary>
        Public Function GetMCSVersion(ByRef MCSVersion As String) As Boolean
            Dim Success As Boolean = False

            MCSVersion = "?"

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, &H0)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim Reader As New Mach1ParamReader(RspFrame.Data)
                    MCSVersion = Mach1Misc.UInt32ToVersionStr(Reader.ReadManFixUInt32(), False)
                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Reads four mandatory UInt32 values in the fixed order software, firmware, FPGA, uptime.
        ''' A response too short for all four throws inside the reader and is reported as
        ''' InvalidResponse with False.
        ''' </summary>
        Public Function GetReaderInfo(ByRef ReaderInfo As ReaderInformation) As Boolean
            Dim Success As Boolean = False

            ReaderInfo = Nothing

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, &H1)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim Reader As New Mach1ParamReader(RspFrame.Data)

                    ReaderInfo.SoftwareVersion = Reader.ReadManFixUInt32()
                    ReaderInfo.FirmwareVersion = Reader.ReadManFixUInt32()
                    ReaderInfo.FPGAVersion = Reader.ReadManFixUInt32()
                    ReaderInfo.Uptime = Reader.ReadManFixUInt32()

                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Casts the first response byte to ModemStates. Off is also the value left on failure, so
        ''' callers must check the return value to tell a failure from a modem that really is off.
        ''' </summary>
        Public Function GetState(ByRef State As ModemStates) As Boolean
            Dim Success As Boolean = False

            State = ModemStates.Off

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, &H2)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    ' An empty response throws IndexOutOfRangeException here, which the Catch
                    ' turns into InvalidResponse.
                    State = CType(RspFrame.Data(0), ModemStates)
                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' The new NtfEvent is created before sending so that a boot notification arriving right
        ''' after the response lands in it. The return value reflects only the response, not the
        ''' boot outcome. Passing Nothing for the ByRef frame discards the response.
        ''' </summary>
        Public Function BootModem() As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, &H4)
            mBootModemNtfEvent = New NtfEvent

            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        Public Function BootModemAndWait() As Boolean
            Dim Success As Boolean = False

            If Me.BootModem = True Then
                Do
                    ' Each wake resets the event so the next pass blocks for the next
                    ' notification. A stored value that is not a BootModemNtf loops again without
                    ' changing status. Any 8 s gap with no notification ends with
                    ' CommandNtfNotReceived.
                    If mBootModemNtfEvent.Wait(BootModemNtfTimeout) = True Then
                        mBootModemNtfEvent.Reset()

                        Dim BootModemNtf As BootModemNtf = TryCast(mBootModemNtfEvent.Ntf, BootModemNtf)
                        If BootModemNtf IsNot Nothing Then
                            Select Case BootModemNtf.BootReason
                                Case BootModemNtf.BootReasonCode.BootInProgress
                                    'Continue to wait for next boot modem response
                                Case BootModemNtf.BootReasonCode.BootSuccessful
                                    mCmdStatus = CommandStatusCodes.Success
                                    Success = True
                                    Exit Do
                                ' These reasons keep mCmdStatus at Success because the reader
                                ' answered properly. A False return together with a Success code
                                ' therefore means the reader itself reported that boot failed.
                                Case BootModemNtf.BootReasonCode.BootFailedDueToInvalidFirmware, _
                                     BootModemNtf.BootReasonCode.BootFailedDueToHardwareComTimeout, _
                                     BootModemNtf.BootReasonCode.BootFailedDueToUnknownHardware
                                    mCmdStatus = CommandStatusCodes.Success
                                    Success = False
                                    Exit Do
                                Case Else
                                    mCmdStatus = CommandStatusCodes.InvalidResponse
                                    Success = False
                                    Exit Do
                            End Select
                        End If
                    Else
                        mCmdStatus = CommandStatusCodes.CommandNtfNotReceived
                        Exit Do
                    End If
                Loop
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Returns only whether a matching response arrived; no notification is awaited.
        ''' </summary>
        Public Function ShutdownModem() As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, &H5)

            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

#End Region

#Region "System Interface"

        ''' <summary>
        ''' Sends optional parameter &amp;H1 holding 1 or 0. The response content is not inspected,
        ''' so True means only that a response with the matching message id came back.
        ''' </summary>
        Public Function SetStatusReport(ByVal Enable As Boolean) As Boolean
            Dim StatusReporting As Byte = CByte(IIf(Enable = True, &H1, &H0))

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteOptFix(&H1, StatusReporting)

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                           &HC, ParamWriter.Data)

            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        ''' <summary>
        ''' Response byte 0 means accepted. Byte 1 gives False while mCmdStatus stays Success,
        ''' marking a rejection by the reader. Any other byte, or an empty response, gives
        ''' InvalidResponse.
        ''' </summary>
        Public Function SetTCPConnectionOptions(ByVal MessageFlushBehavior As Byte) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteOptFix(&H1, MessageFlushBehavior)

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                           &HD, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Select Case RspFrame.Data(0)
                        Case &H0
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case &H1
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Walks the optional parameters and stops at the first id other than &amp;H1, so later
        ''' parameters are ignored. When &amp;H1 is absent, the output stays 0 and the method still
        ''' returns True.
        ''' </summary>
        Public Function GetTCPConnectionOptions(ByRef MessageFlushBehavior As Byte) As Boolean
            Dim Success As Boolean = False

            MessageFlushBehavior = 0

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                           &HE)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim Reader As New Mach1ParamReader(RspFrame.Data)
                    Do Until Reader.EndOfData = True
                        Select Case Reader.PeekOptParamId
                            Case &H1
                                MessageFlushBehavior = Reader.ReadOptFixUInt8()
                            Case Else
                                Exit Do
                        End Select
                    Loop

                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Works like GetMCSVersion but sends command &amp;H0 of the operating command set.
        ''' </summary>
        Public Function GetOCSVersion(ByRef OCSVersion As String) As Boolean
            Dim Success As Boolean = False

            OCSVersion = "?"

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H0)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim Reader As New Mach1ParamReader(RspFrame.Data)
                    OCSVersion = Mach1Misc.UInt32ToVersionStr(Reader.ReadManFixUInt32(), False)
                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

#End Region

#Region "Antenna / RF Interface"

        ''' <summary>
        ''' Writes the power byte as a mandatory parameter and appends optional parameter &amp;H1
        ''' only when a per-antenna array is supplied. Response byte 0 gives True. Bytes 1 and 2 are
        ''' reader rejections that return False with a Success code, and any other byte gives
        ''' InvalidResponse.
        ''' </summary>
        Public Function SetTxPower(ByVal TxPower As Byte, _
                                   ByVal TxPowerPerAntenna() As Byte) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(TxPower)

            If TxPowerPerAntenna IsNot Nothing Then
                ParamWriter.WriteOptVar(&H1, TxPowerPerAntenna)
            End If

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H5, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 2
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Sends only the single power value, with no per-antenna list.
        ''' </summary>
        Public Function SetTxPower(ByVal TxPower As Byte) As Boolean
            Return Me.SetTxPower(TxPower, Nothing)
        End Function

        Public Function SetTxPower(ByVal Antenna1 As Byte, _
                                   ByVal Antenna2 As Byte, _
                                   ByVal Antenna3 As Byte, _
                                   ByVal Antenna4 As Byte) As Boolean
            ' Antenna1 also fills the mandatory single value. Example: 30, 25, 25, 20 sends 30
            ' followed by the list {30, 25, 25, 20}.
            Return Me.SetTxPower(Antenna1, New Byte() {Antenna1, Antenna2, Antenna3, Antenna4})
        End Function

        ''' <summary>
        ''' Both outputs are reset first, to 0 and an empty array. The array is replaced only when
        ''' optional parameter &amp;H1 is present, and parsing stops at the first unknown id.
        ''' </summary>
        Public Function GetTxPower(ByRef ConfiguredTxPower As Byte, _
                                   ByRef TxPowerPerAntenna() As Byte) As Boolean
            Dim Success As Boolean = False

            ConfiguredTxPower = 0
            TxPowerPerAntenna = New Byte() {}

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H6)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim Reader As New Mach1ParamReader(RspFrame.Data)

                    ConfiguredTxPower = Reader.ReadManFixUInt8()

                    Do Until Reader.EndOfData = True
                        Select Case Reader.PeekOptParamId
                            Case &H1 'Tx Power per Antenna
                                TxPowerPerAntenna = Reader.ReadOptVarUInt8()
                            Case Else
                                Exit Do
                        End Select
                    Loop

                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        Public Function GetTxPower(ByRef TxPower As Byte) As Boolean
            ' Passing Nothing to the ByRef array discards the per-antenna list and keeps only the
            ' configured value.
            Return Me.GetTxPower(TxPower, Nothing)
        End Function

        ''' <summary>
        ''' Uses the per-antenna list only when it has exactly four entries; otherwise the
        ''' configured value is copied to all four outputs. Example: a response with power 30 and no
        ''' list yields 30, 30, 30, 30. On failure all four stay 0.
        ''' </summary>
        Public Function GetTxPower(ByRef Antenna1 As Byte, _
                                   ByRef Antenna2 As Byte, _
                                   ByRef Antenna3 As Byte, _
                                   ByRef Antenna4 As Byte) As Boolean
            Dim Success As Boolean = False

            Antenna1 = 0
            Antenna2 = 0
            Antenna3 = 0
            Antenna4 = 0

            Dim ConfiguredTxPower As Byte = 0
            Dim TxPowerPerAntenna() As Byte = Nothing
            Success = Me.GetTxPower(ConfiguredTxPower, TxPowerPerAntenna)

            If Success = True Then
                If (TxPowerPerAntenna IsNot Nothing) AndAlso TxPowerPerAntenna.Length = 4 Then
                    Antenna1 = TxPowerPerAntenna(0)
                    Antenna2 = TxPowerPerAntenna(1)
                    Antenna3 = TxPowerPerAntenna(2)
                    Antenna4 = TxPowerPerAntenna(3)
                Else
                    Antenna1 = ConfiguredTxPower
                    Antenna2 = ConfiguredTxPower
                    Antenna3 = ConfiguredTxPower
                    Antenna4 = ConfiguredTxPower
                End If
            End If

            Return Success
        End Function

        ''' <summary>
        ''' The byte is an antenna bitmap. Response byte 0 gives True, while byte 1 (one or more
        ''' antennas inoperative) gives False with a Success code.
        ''' </summary>
        Public Function SetAntenna(ByVal Antennas As Byte) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(Antennas)

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H7, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1 '1 or more antennas are inop
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Element i sets bit i, and only the first four elements count. Example: {True, False,
        ''' True} gives 1 Or 4 = 5. An empty array sends 0, and a Nothing array throws before
        ''' anything is sent.
        ''' </summary>
        Public Function SetAntenna(ByVal AntennaStates() As Boolean) As Boolean
            Dim Count As Integer = AntennaStates.Length
            If Count > 4 Then Count = 4

            Dim Antennas As Byte = 0
            For i As Integer = 0 To Count - 1
                If AntennaStates(i) = True Then
                    Antennas = Antennas Or CByte(1 << i)
                End If
            Next

            Return Me.SetAntenna(Antennas)
        End Function

        ''' <summary>
        ''' The first response byte is returned as the bitmap; it is left at 0 when the call fails.
        ''' </summary>
        Public Function GetAntenna(ByRef Antennas As Byte) As Boolean
            Dim Success As Boolean = False

            Antennas = 0

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H8)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Antennas = RspFrame.Data(0)
                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Turns the bitmap into a new four-element array, with bit i mapped to element i. Example:
        ''' bitmap 5 gives True, False, True, False. On failure the caller's array is left untouched
        ''' and False is returned.
        ''' </summary>
        Public Function GetAntenna(ByRef Antennas() As Boolean) As Boolean
            Dim Bitmap As Byte = 0
            If Me.GetAntenna(Bitmap) = True Then
                ReDim Antennas(3)
                For i As Integer = 0 To 3
                    Antennas(i) = CBool(Bitmap And CByte(1 << i))
                Next

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Sends the region as a mandatory UShort. The new mSetRegionNtfEvent is created before
        ''' sending so that SetRegulatoryRegionAndWait can wait for the notification that follows.
        ''' Response bytes 1 and 2 return False with a Success code.
        ''' </summary>
        Public Function SetRegulatoryRegion(ByVal Region As RegulatoryRegion) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(CUShort(Region))

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H9, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing
            mSetRegionNtfEvent = New NtfEvent
            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0 'Done
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 2
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Waits only when the immediate response was byte 0, and waits once for up to 8 s with no
        ''' Reset. The final outcome comes from the notification's Result. A stored value that is
        ''' not a SetRegulatoryRegionNtf gives InvalidResponse.
        ''' </summary>
        Public Function SetRegulatoryRegionAndWait(ByVal Region As RegulatoryRegion) As Boolean
            Dim Success As Boolean = False

            If Me.SetRegulatoryRegion(Region) = True Then
                If mSetRegionNtfEvent.Wait(SetRegulatoryNtfTimeout) Then
                    Dim SetRegulatoryRegionNtf As SetRegulatoryRegionNtf = TryCast(mSetRegionNtfEvent.Ntf, SetRegulatoryRegionNtf)
                    If SetRegulatoryRegionNtf IsNot Nothing Then
                        Select Case SetRegulatoryRegionNtf.Result
                            Case SetRegulatoryRegionNtf.ResultCode.Successful 'Done
                                mCmdStatus = CommandStatusCodes.Success
                                Success = True
                            Case SetRegulatoryRegionNtf.ResultCode.NotValidRegulatoryCalibration
                                mCmdStatus = CommandStatusCodes.Success
                                Success = False
                            Case SetRegulatoryRegionNtf.ResultCode.ErrorSettingRegulatoryRegion
                                mCmdStatus = CommandStatusCodes.Success
                                Success = False
                            Case Else
                                mCmdStatus = CommandStatusCodes.InvalidResponse
                                Success = False
                        End Select
                    Else
                        mCmdStatus = CommandStatusCodes.InvalidResponse
                    End If
                Else
                    mCmdStatus = CommandStatusCodes.CommandNtfNotReceived
                End If
            End If

            Return Success
        End Function

#End Region

#Region "Protocol / LLRP Interface"

        ''' <summary>
        ''' Builds only the two mandatory bytes, session then auto-set; the private overload sends
        ''' them and reads the response.
        ''' </summary>
        Public Function SetGen2Params(ByVal Session As SessionCode, _
                                      ByVal AutoSet As AutoSetCode) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter()
            ParamWriter.WriteManFix(CByte(Session))
            ParamWriter.WriteManFix(CByte(AutoSet))

            Return Me.SetGen2Params(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Adds optional parameter &amp;H9 holding the mode id as a UShort and optional parameter
        ''' &amp;HA holding the search mode as a byte, after the same two mandatory bytes.
        ''' </summary>
        Public Function SetGen2Params(ByVal Session As SessionCode, _
                                      ByVal AutoSet As AutoSetCode, _
                                      ByVal ModeID As ModeIdCode, _
                                      ByVal InventorySearchMode As InventorySearchModeCode) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter()
            ParamWriter.WriteManFix(CByte(Session))
            ParamWriter.WriteManFix(CByte(AutoSet))
            ParamWriter.WriteOptFix(&H9, CUShort(ModeID))
            ParamWriter.WriteOptFix(&HA, CByte(InventorySearchMode))

            Return Me.SetGen2Params(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Creates a fresh notification event before sending, so the antenna result that follows is
        ''' captured for CheckAntennaWithWait.
        ''' </summary>
        Public Function CheckAntenna() As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H1D)
            mCheckAntennaNtfEvent = New NtfEvent
            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        ''' <summary>
        ''' Waits up to 500 ms for the notification and copies its status array into a new array. On
        ''' any failure the output stays an empty array.
        ''' </summary>
        Public Function CheckAntennaWithWait(ByRef AntennaStatus() As Byte) As Boolean
            Dim Success As Boolean = False
            AntennaStatus = New Byte() {}
            If Me.CheckAntenna() = True Then
                If mCheckAntennaNtfEvent.Wait(NotificationTimeout) = True Then
                    Dim CheckAntennaNtf As CheckAntennaNtf = TryCast(mCheckAntennaNtfEvent.Ntf, CheckAntennaNtf)
                    If CheckAntennaNtf IsNot Nothing Then
                        ReDim AntennaStatus((CheckAntennaNtf.AntennaStatus.Length() - 1))
                        Array.Copy(CheckAntennaNtf.AntennaStatus, 0, AntennaStatus, 0, CheckAntennaNtf.AntennaStatus.Length)

                        mCmdStatus = CommandStatusCodes.Success
                        Success = True
                    Else
                        mCmdStatus = CommandStatusCodes.InvalidResponse
                    End If
                Else
                    mCmdStatus = CommandStatusCodes.CommandNtfNotReceived
                End If
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Each status entry equal to 1 sets the bit for its position, and any other value leaves
        ''' that bit clear. Example: {1, 0, 1, 1} gives 1 + 4 + 8 = 13. On failure Antennas keeps
        ''' the caller's value.
        ''' </summary>
        Public Function CheckAntennaWithWait(ByRef Antennas As Byte) As Boolean
            Dim AntennaStatus() As Byte = Nothing
            Dim Success As Boolean = False
            If CheckAntennaWithWait(AntennaStatus) Then
                Dim AntennaSelect As Byte = &H1
                Antennas = 0
                For Each Status As Byte In AntennaStatus
                    If Status = 1 Then
                        Antennas = Antennas Or AntennaSelect
                    End If
                    AntennaSelect = AntennaSelect << 1
                Next
                Success = True
            End If
            Return Success
        End Function

        ''' <summary>
        ''' &amp;HFF is a marker meaning omit: any argument equal to &amp;HFF leaves its optional
        ''' parameter out, so &amp;HFF itself can never be sent as a value. The mandatory
        ''' status-reporting byte is always written, and optional ids &amp;H1 to &amp;H6 follow the
        ''' argument order.
        ''' </summary>
        Public Function SetInventoryReport(ByVal InventoryStatusReporting As Byte, _
                                           ByVal InventoryReportingMode As Byte, _
                                           ByVal AddBehavior As Byte, _
                                           ByVal InventoryAttemptCountReporting As Byte, _
                                           ByVal DropBehavior As Byte, _
                                           ByVal BufferFullBehavior As Byte, _
                                           ByVal InventoryAttemptCountNtfReporting As Byte) As Boolean

            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter()
            ParamWriter.WriteManFix(InventoryStatusReporting)

            If InventoryReportingMode <> &HFF Then
                ParamWriter.WriteOptFix(&H1, InventoryReportingMode)
            End If

            If AddBehavior <> &HFF Then
                ParamWriter.WriteOptFix(&H2, AddBehavior)
            End If

            If InventoryAttemptCountReporting <> &HFF Then
                ParamWriter.WriteOptFix(&H3, InventoryAttemptCountReporting)
            End If

            If DropBehavior <> &HFF Then
                ParamWriter.WriteOptFix(&H4, DropBehavior)
            End If

            If BufferFullBehavior <> &HFF Then
                ParamWriter.WriteOptFix(&H5, BufferFullBehavior)
            End If

            If InventoryAttemptCountNtfReporting <> &HFF Then
                ParamWriter.WriteOptFix(&H6, InventoryAttemptCountNtfReporting)
            End If

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                           &H1E, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing
            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    ' Byte 0 gives True. Byte 1 (a parameter rejected) gives False with a Success
                    ' code, and any other byte gives InvalidResponse.
                    Dim StatusCode As Byte = RspFrame.Data(0)
                    Select Case StatusCode
                        Case 0 'Success
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1  'One or More Parameters invalid
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        Public Function SetInventoryReport(ByVal StatusNotifications As Boolean) As Boolean
            ' True sends 0 and False sends 1, and every optional parameter is omitted through the
            ' &HFF marker.
            Dim InventoryStatusReporting As Byte = CByte(IIf(StatusNotifications = True, &H0, &H1))
            Return Me.SetInventoryReport(InventoryStatusReporting, _
                                         &HFF, &HFF, &HFF, &HFF, &HFF, &HFF)
        End Function

        ''' <summary>
        ''' Status reporting uses the same mapping: True sends 0 and False sends 1. Accumulated
        ''' reporting sets mode 1 and add, drop and buffer-full behaviour to 0, while both
        ''' attempt-count parameters are always omitted. Example: (True, True) sends 0, then
        ''' &amp;H1=1, &amp;H2=0, &amp;H4=0 and &amp;H5=0.
        ''' </summary>
        Public Function SetInventoryReport(ByVal StatusNotifications As Boolean, _
                                           ByVal AccumulatedReporting As Boolean) As Boolean
            Dim InventoryStatusReporting As Byte = 0
            Dim InventoryReportingMode As Byte = &HFF
            Dim AddBehavior As Byte = &HFF
            Dim InventoryAttemptCountReporting As Byte = &HFF
            Dim DropBehavior As Byte = &HFF
            Dim BufferFullBehavior As Byte = &HFF
            Dim InventoryAttemptCountNtfReporting As Byte = &HFF

            If StatusNotifications = False Then
                InventoryStatusReporting = 1
            End If

            If AccumulatedReporting = True Then
                InventoryReportingMode = 1
                AddBehavior = 0
                DropBehavior = 0
                BufferFullBehavior = 0
            End If

            Return Me.SetInventoryReport(InventoryStatusReporting, _
                                         InventoryReportingMode, _
                                         AddBehavior, _
                                         InventoryAttemptCountReporting, _
                                         DropBehavior, _
                                         BufferFullBehavior, _
                                         InventoryAttemptCountNtfReporting)
        End Function

        ''' <summary>
        ''' Sensitivities are sent as optional parameter &amp;H1 only when the mode byte is 1; for
        ''' any other mode they are ignored.
        ''' </summary>
        Public Function SetRxConfig(ByVal RxSensitivityMode As Byte, _
                                    Optional ByVal Sensitivities As SByte() = Nothing) As Boolean
            Dim Success As Boolean = False

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(RxSensitivityMode)
            If RxSensitivityMode = &H1 Then 'User Specified Sensitivity
                ParamWriter.WriteOptVar(&H1, Sensitivities)
            End If

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H22, ParamWriter.Data)
            Dim RspFrame As Mach1Frame = Nothing
            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Dim StatusCode As Byte = RspFrame.Data(0)
                    Select Case StatusCode
                        Case 0 'Success
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1  'One or More Parameters invalid
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

#End Region

#Region "Selection Specifiers"

#Region "Singluation Responses"

        ''' <summary>
        ''' Sends the inventory command with no filter parameters.
        ''' </summary>
        Public Function Inventory() As Boolean
            Return Me.Inventory(Nothing)
        End Function

        ''' <summary>
        ''' Sends three optional parameters, all zero: &amp;HF and &amp;H15 as single bytes and
        ''' &amp;H12 as a two-byte value. The full InventoryWithHaltFilterA overload uses these ids
        ''' for Operation, Length and Compare, whatever the local variable names here say.
        ''' </summary>
        Public Function InventoryWithHaltOnAny() As Boolean
            Dim ParamWriter As New Mach1ParamWriter()

            Dim Operation As Byte = &H0
            Dim Membank As UInt16 = &H0
            Dim BitOffset As Byte = &H0

            ParamWriter.WriteOptFix(&HF, Operation)
            ParamWriter.WriteOptFix(&H12, Membank)
            ParamWriter.WriteOptFix(&H15, BitOffset)

            Return Me.Inventory(ParamWriter.Data)
        End Function

        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal WordOffset As Integer, _
                                                 ByVal Mask As UInt16, _
                                                 ByVal Value As UInt16, _
                                                 ByVal Compare As Byte) As Boolean
            ' Converts words to bits. Example: WordOffset 2 gives BitOffset 32 and a one-word
            ' Length of 16. A WordOffset of 16 or more gives at least 256 bits and is rejected by
            ' the range check.
            Dim BitOffset As UInt16 = WordOffset * 16
            Dim Length As UInt16 = 16
            Return Me.InventoryWithHaltFilterA(Membank, BitOffset, Length, Mask, Value, Compare)
        End Function

        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal BitOffset As UInt16, _
                                                 ByVal Length As UInt16, _
                                                 ByVal Mask As UInt16, _
                                                 ByVal Value As UInt16, _
                                                 ByVal Compare As Byte) As Boolean

            ' BitConverter writes bytes in machine order. On a little-endian machine Mask &H00FF
            ' becomes {&HFF, &H00}, and the reversal turns it into {&H00, &HFF}, most significant
            ' byte first.
            Dim MaskBytes() As Byte = BitConverter.GetBytes(Mask)
            Array.Reverse(MaskBytes)
            Dim ValueBytes() As Byte = BitConverter.GetBytes(Value)
            Array.Reverse(ValueBytes)
            Return Me.InventoryWithHaltFilterA(Membank, BitOffset, Length, MaskBytes, ValueBytes, Compare)
        End Function

        ''' <summary>
        ''' Repeats the HaltFilter.CheckValidity rules inline and throws before anything is sent.
        ''' Operation is fixed at 0, and BitOffset and Length go out as UInt16 under ids &amp;H11
        ''' and &amp;H12.
        ''' </summary>
        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal BitOffset As UInt16, _
                                                 ByVal Length As UInt16, _
                                                 ByVal Mask() As Byte, _
                                                 ByVal Value() As Byte, _
                                                 ByVal Compare As Byte) As Boolean

            Select Case Membank
                Case 1, 2, 3 'Valid Memory Bank
                Case Else
                    Throw New ArgumentOutOfRangeException("Membank", Membank, "Membank must be 1, 2 or 3")
            End Select

            If BitOffset >= MaxFilterLengthInBits Then
                Throw New ArgumentOutOfRangeException("BitOffset", BitOffset, String.Format("BitOffset must be < {0}", MaxFilterLengthInBits))
            End If

            If Length > MaxFilterLengthInBits Then
                Throw New ArgumentOutOfRangeException("Length", BitOffset, String.Format("Length must be <= {0}", MaxFilterLengthInBits))
            End If

            If (BitOffset + Length) > MaxFilterLengthInBits Then
                Throw New ArgumentException(String.Format("BitOffset + Length must be <= {0}", MaxFilterLengthInBits))
            End If

            If Mask.Length > MaxFilterLengthInBytes Then
                Throw New ArgumentException(String.Format("Mask Length must be <= {0}", MaxFilterLengthInBytes))
            End If

            If Value.Length > MaxFilterLengthInBytes Then
                Throw New ArgumentException(String.Format("Mask Length must be <= {0}", MaxFilterLengthInBytes))
            End If

            If Mask.Length <> Value.Length Then
                Throw New ArgumentException("Mask and Value must have the same Length")
            End If

            Dim ParamWriter As New Mach1ParamWriter()
            Dim Operation As Byte = &H0

            ParamWriter.WriteOptFix(&HF, Operation)
            ParamWriter.WriteOptFix(&H10, Membank)
            ParamWriter.WriteOptFix(&H11, BitOffset)
            ParamWriter.WriteOptFix(&H12, Length)
            ParamWriter.WriteOptVar(&H13, Mask)
            ParamWriter.WriteOptVar(&H14, Value)
            ParamWriter.WriteOptFix(&H15, Compare)


            Return Me.Inventory(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Both filters are required and validated before any parameter is written, so a bad filter
        ''' throws and nothing is sent. Inventory filter ids &amp;H1 to &amp;H6 come first, followed
        ''' by halt filter ids &amp;HF to &amp;H15.
        ''' </summary>
        Public Function InventoryWithInventoryFilterAHaltFilterA(ByVal InvFilter As InventoryFilter, _
                                                                 ByVal HaltFilterA As HaltFilter) As Boolean
            If InvFilter Is Nothing Then
                Throw New System.ArgumentNullException("InvFilter", "Inventory Filter Cannot be Null")
            Else
                InvFilter.CheckValidity()
            End If

            If HaltFilterA Is Nothing Then
                Throw New System.ArgumentNullException("HaltFilterA", "Halt Filter Cannot be Null")
            Else
                HaltFilterA.CheckValidity()
            End If

            Dim ParamWriter As New Mach1ParamWriter()

            ParamWriter.WriteOptFix(&H1, InvFilter.Operation)
            ParamWriter.WriteOptFix(&H2, InvFilter.Membank)
            ParamWriter.WriteOptFix(&H3, InvFilter.BitOffset)
            ParamWriter.WriteOptFix(&H4, InvFilter.Length)
            ParamWriter.WriteOptVar(&H5, InvFilter.Pattern)
            ParamWriter.WriteOptFix(&H6, InvFilter.Compare)

            ParamWriter.WriteOptFix(&HF, HaltFilterA.Operation)
            ParamWriter.WriteOptFix(&H10, HaltFilterA.Membank)
            ParamWriter.WriteOptFix(&H11, HaltFilterA.BitOffset)
            ParamWriter.WriteOptFix(&H12, HaltFilterA.Length)
            ParamWriter.WriteOptVar(&H13, HaltFilterA.Mask)
            ParamWriter.WriteOptVar(&H14, HaltFilterA.Value)
            ParamWriter.WriteOptFix(&H15, HaltFilterA.Compare)

            Return Me.Inventory(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Sends the same &amp;H1 to &amp;H6 inventory filter block as the combined overload, with
        ''' no halt filter.
        ''' </summary>
        Public Function InventoryWithInventoryFilterA(ByVal InvFilter As InventoryFilter) As Boolean
            If InvFilter Is Nothing Then
                Throw New System.ArgumentNullException("InvFilter", "Inventory Filter Cannot be Null")
            Else
                InvFilter.CheckValidity()
            End If

            Dim ParamWriter As New Mach1ParamWriter()

            ParamWriter.WriteOptFix(&H1, InvFilter.Operation)
            ParamWriter.WriteOptFix(&H2, InvFilter.Membank)
            ParamWriter.WriteOptFix(&H3, InvFilter.BitOffset)
            ParamWriter.WriteOptFix(&H4, InvFilter.Length)
            ParamWriter.WriteOptVar(&H5, InvFilter.Pattern)
            ParamWriter.WriteOptFix(&H6, InvFilter.Compare)

            Return Me.Inventory(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Response byte 0 (command in progress) counts as True, while byte 1 (another command
        ''' already running) gives False with a Success code.
        ''' </summary>
        Public Function InventoryContinue() As Boolean
            Dim Success As Boolean = False

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H15)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) = True Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0 'Command In Progress
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1 'A Command is Already in Progress
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Replaces the stop event before sending so ModemStopAndWait sees only this stop's
        ''' notification; Disconnect also calls this.
        ''' </summary>
        Public Function ModemStop() As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H16)
            mModemStoppedNtfEvent = New NtfEvent

            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        Public Function ModemStopAndWait() As Boolean
            Dim Success As Boolean = False

            If Me.ModemStop = True Then
                Do
                    ' Each pass waits up to 2 s and resets on wake. ResultOfCommand and
                    ' ToMeetRegulation both count as success, and HardwareError returns False with
                    ' a Success code. A stored value that is not a ModemStoppedNtf loops again.
                    If mModemStoppedNtfEvent.Wait(ModemStopNtfTimeout) = True Then
                        mModemStoppedNtfEvent.Reset()

                        Dim ModemStoppedNtf As ModemStoppedNtf = TryCast(mModemStoppedNtfEvent.Ntf, ModemStoppedNtf)
                        If ModemStoppedNtf IsNot Nothing Then
                            Select Case ModemStoppedNtf.ModemStopReason
                                Case ModemStoppedNtf.ModemStopReasonCode.ResultOfCommand
                                    mCmdStatus = CommandStatusCodes.Success
                                    Success = True
                                    Exit Do
                                Case ModemStoppedNtf.ModemStopReasonCode.ToMeetRegulation
                                    mCmdStatus = CommandStatusCodes.Success
                                    Success = True
                                    Exit Do
                                Case ModemStoppedNtf.ModemStopReasonCode.HardwareError
                                    mCmdStatus = CommandStatusCodes.Success
                                    Success = False
                                    Exit Do
                                Case Else
                                    mCmdStatus = CommandStatusCodes.InvalidResponse
                                    Success = False
                                    Exit Do
                            End Select
                        End If
                    Else
                        mCmdStatus = CommandStatusCodes.CommandNtfNotReceived
                        Exit Do
                    End If
                Loop
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Casts the first response byte to ReportInventoryResult. Unlike GetState, Status is not
        ''' given a default, so on failure it keeps the caller's value.
        ''' </summary>
        Public Function ReportInventory(ByRef Status As ReportInventoryResult) As Boolean
            Dim Success As Boolean = False

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                           &H21)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Status = CType(RspFrame.Data(0), ReportInventoryResult)
                    mCmdStatus = CommandStatusCodes.Success
                    Success = True
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Writes membank, word address and word count as mandatory parameters. The password is
        ''' added as optional &amp;H1 only when it is non-zero, so 0 means no password is sent. The
        ''' tag data arrives later through GetTagReadNtf.
        ''' </summary>
        Public Function TagRead(ByVal Membank As Byte, _
                                ByVal WordAddress As UShort, _
                                ByVal Length As Byte, _
                                ByVal Gen2AccessPassword As UInt32) As Boolean
            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(Membank)
            ParamWriter.WriteManFix(WordAddress)
            ParamWriter.WriteManFix(Length)
            If Gen2AccessPassword <> 0 Then
                ParamWriter.WriteOptFix(&H1, Gen2AccessPassword)
            End If

            Return TagRead(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Waits on the event created by the latest TagRead and never resets it, so repeated calls
        ''' return the same notification at once until the next TagRead replaces the event. It
        ''' returns Nothing on timeout or for a notification of another type. It needs a prior
        ''' TagRead, since the field is Nothing until then.
        ''' </summary>
        Public Function GetTagReadNtf(ByVal Timeout_ms As Integer) As TagReadNtf
            If mTagReadNtfEvent.Wait(Timeout_ms) Then
                Return TryCast(mTagReadNtfEvent.Ntf, TagReadNtf)
            End If

            Return Nothing
        End Function

        Public Function TagWrite(ByVal Membank As Byte, _
                                 ByVal WordAddress As UShort, _
                                 ByVal Data As UShort) As Boolean

            ' Uses cover coding 1 and no password, writing a single word.
            Return TagWrite(Membank, WordAddress, New UShort() {Data}, 1, 0)
        End Function

        Public Function TagWrite(ByVal Membank As Byte, _
                                 ByVal WordAddress As UShort, _
                                 ByVal Data As UShort, _
                                 ByVal CoverCoding As Byte, _
                                 ByVal Gen2AccessPassword As UInt32) As Boolean

            Return TagWrite(Membank, WordAddress, New UShort() {Data}, CoverCoding, Gen2AccessPassword)
        End Function

        Public Function TagWrite(ByVal Membank As Byte, _
                                 ByVal WordAddress As UShort, _
                                 ByVal Data() As UShort) As Boolean

            Return TagWrite(Membank, WordAddress, Data, 1, 0)
        End Function

        ''' <summary>
        ''' Writes membank, word address, the word array as a mandatory variable-length parameter
        ''' and the cover-coding byte. The password is appended as optional &amp;H1 only when it is
        ''' non-zero.
        ''' </summary>
        Public Function TagWrite(ByVal Membank As Byte, _
                                 ByVal WordAddress As UShort, _
                                 ByVal Data() As UShort, _
                                 ByVal CoverCoding As Byte, _
                                 ByVal Gen2AccessPassword As UInt32) As Boolean

            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(Membank)
            ParamWriter.WriteManFix(WordAddress)
            ParamWriter.WriteManVar(Data)
            ParamWriter.WriteManFix(CoverCoding)
            If Gen2AccessPassword <> 0 Then
                ParamWriter.WriteOptFix(&H1, Gen2AccessPassword)
            End If

            Return TagWrite(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Works like GetTagReadNtf, reading the event that the latest TagWrite created.
        ''' </summary>
        Public Function GetTagWriteNtf(ByVal Timeout_ms As Integer) As TagWriteNtf
            If mTagWriteNtfEvent.Wait(Timeout_ms) Then
                Return TryCast(mTagWriteNtfEvent.Ntf, TagWriteNtf)
            End If

            Return Nothing
        End Function


        ''' <summary>
        ''' Sends the 32-bit lock payload as the only mandatory parameter; the password follows the
        ''' same rule as TagRead.
        ''' </summary>
        Public Function TagLock(ByVal Payload As UInt32, _
                                ByVal Gen2AccessPassword As UInt32) As Boolean
            Dim ParamWriter As New Mach1ParamWriter
            ParamWriter.WriteManFix(Payload)
            If Gen2AccessPassword <> 0 Then
                ParamWriter.WriteOptFix(&H1, Gen2AccessPassword)
            End If

            Return TagLock(ParamWriter.Data)
        End Function

        ''' <summary>
        ''' Works like GetTagReadNtf, reading the event that the latest TagLock created.
        ''' </summary>
        Public Function GetTagLockNtf(ByVal Timeout_ms As Integer) As TagLockNtf
            If mTagLockNtfEvent.Wait(Timeout_ms) Then
                Return TryCast(mTagLockNtfEvent.Ntf, TagLockNtf)
            End If

            Return Nothing
        End Function

#End Region

#End Region

#End Region

#End Region

#Region "Private"

#Region "Types"

        ''' <summary>
        ''' Carries the receive buffer through each BeginReceive call to Read_Callback.
        ''' </summary>
        Private Class StateObject
            Public Const BUFFER_SIZE As Integer = 8192
            Public Buffer(BUFFER_SIZE - 1) As Byte
            Public WorkSocket As Socket = Nothing
        End Class

        ''' <summary>
        ''' The single hand-off point for response frames between the receive thread and the command
        ''' thread. Being a ManualResetEvent, it stays signalled until TxCommand resets it before
        ''' the next send.
        ''' </summary>
        Private Class RxFrameEvent
            Public [Event] As ManualResetEvent
            Public RxFrame As Mach1Frame

            Public Sub New()
                [Event] = New ManualResetEvent(False)
                RxFrame = Nothing
            End Sub

            ''' <summary>
            ''' The frame is stored before the signal so that a thread woken by the event reads the
            ''' new frame.
            ''' </summary>
            Public Sub [Set](ByVal RxFrame As Mach1Frame)
                Me.RxFrame = RxFrame
                [Event].Set()
            End Sub

            Public ReadOnly Property Data() As Byte()
                Get
                    Return RxFrame.Data
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A manual-reset event paired with the last notification received for one kind. It stays
        ''' signalled until Reset, so a notification arriving before Wait is called is not lost.
        ''' </summary>
        Private Class NtfEvent
            Public mEvent As ManualResetEvent
            Public mNtf As Mach1Ntf

            Public Sub New()
                mEvent = New ManualResetEvent(False)
                mNtf = Nothing
            End Sub

            Public ReadOnly Property Ntf() As Mach1Ntf
                Get
                    Return Me.mNtf
                End Get
            End Property

            Public Function Reset() As Boolean
                Return Me.mEvent.Reset()
            End Function

            ''' <summary>
            ''' The notification is stored before signalling for the same reason as in
            ''' RxFrameEvent.Set.
            ''' </summary>
            Public Sub [Set](ByVal Ntf As Mach1Ntf)
                Me.mNtf = Ntf
                Me.mEvent.Set()
            End Sub

            ''' <summary>
            ''' Returns True when signalled within the timeout; a timeout of -1 waits indefinitely.
            ''' </summary>
            Public Function Wait(ByVal millisecondsTimeout As Integer) As Boolean
                Return Me.mEvent.WaitOne(millisecondsTimeout, False)
            End Function
        End Class

#End Region

#Region "Variables"

        Private mIPAddress As String = DefaultIPAddress
        Private mPort As Integer = DefaultPort

        Private mSocket As System.Net.Sockets.Socket
        ''' <summary>
        ''' Starts as ConnectionFailed. It is updated from socket status notifications and set back
        ''' to ConnectionFailed when loss is detected, and IsConnected and both loss checks depend
        ''' on it.
        ''' </summary>
        Private mConnectionStatus As SocketConnectionStatusNtf.StatusCode = SocketConnectionStatusNtf.StatusCode.ConnectionFailed

        ''' <summary>
        ''' Keeps the bytes left after the last complete frame so the next receive can finish that
        ''' frame.
        ''' </summary>
        Private mRxDataHoldBuffer() As Byte = New Byte() {}

        Private mCmdStatus As CommandStatusCodes
        ''' <summary>
        ''' Recreated by TxCmdRxRsp for each command, so only a rejection of the current command can
        ''' be found.
        ''' </summary>
        Private mInvalidCommandNtfEvent As NtfEvent

        Private mSocketConnectionStatusNtfEvent As NtfEvent
        Private mBootModemNtfEvent As NtfEvent
        Private mCheckAntennaNtfEvent As NtfEvent
        Private mSetRegionNtfEvent As NtfEvent
        Private mModemStoppedNtfEvent As NtfEvent
        Private mTagReadNtfEvent As NtfEvent
        Private mTagWriteNtfEvent As NtfEvent
        Private mTagLockNtfEvent As NtfEvent
        Private mTagKillNtfEvent As NtfEvent
        Private mTagCustomNtfEvent As NtfEvent
        ''' <summary>
        ''' Created once and reused for every command; TxCommand resets it before each send.
        ''' </summary>
        Private mRxRspEvent As New RxFrameEvent

#End Region

#Region "Comms"

        ''' <summary>
        ''' The status event is created before connecting because the reader's status notification
        ''' can arrive as soon as receiving starts. Each call builds a new socket, and NoDelay sends
        ''' small command frames without Nagle batching. Receiving starts only when
        ''' Misc.SocketConnect returns True; otherwise the method returns quietly and IsConnected
        ''' stays False.
        ''' </summary>
        Private Sub Connect()
            Try
                mSocketConnectionStatusNtfEvent = New NtfEvent

                mSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                mSocket.ReceiveTimeout = SocketConnectTimeout
                mSocket.SendTimeout = SocketConnectTimeout
                mSocket.NoDelay = True

                If Misc.SocketConnect(mSocket, mIPAddress, mPort, SocketConnectTimeout) = True Then
                    Dim State As New StateObject

                    Misc.SetKeepAlive(mSocket, 10000, 2000)
                    ' Starts the receive loop, which Read_Callback re-arms after each successful
                    ' read.
                    mSocket.BeginReceive(State.Buffer, _
                                         0, _
                                         StateObject.BUFFER_SIZE, _
                                         System.Net.Sockets.SocketFlags.None, _
                                         AddressOf Me.Read_Callback, State)
                End If
            Catch ex As SocketException
                ' A SocketException is only logged, while any other exception also closes the new
                ' socket.
                AppLogger.LogMsg(LogLevel.Exception, "Speedway.Connect: SocketException: {0}", ex)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Exception, "Speedway.Connect: Exception: {0}", ex)
                mSocket.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Sends operating command &amp;HD. Every non-zero status byte from 1 to 4 returns False
        ''' with a Success code, so LastCommandReturnCode alone cannot tell these cases apart.
        ''' </summary>
        Private Function SetGen2Params(ByVal Data() As Byte) As Boolean
            Dim Success As Boolean = False

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &HD, Data)
            Dim RspFrame As Mach1Frame = Nothing

            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1 'Incomplete set (some values set to defaults)
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 2 'One or more parameters invalid
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 3 'Invalid Session. No values set to controller
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 4 'Only Dense Reader / Server should perform the configuration but the Client issued a command which is not allowed in this mode
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Shared by every inventory overload and sends operating command &amp;H13. Status bytes 1
        ''' to 4 are reader refusals that return False with a Success code, and byte 0 is the only
        ''' success.
        ''' </summary>
        Private Function Inventory(ByVal Data() As Byte) As Boolean
            Dim Success As Boolean = False

            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                           &H13, Data)
            Dim RspFrame As Mach1Frame = Nothing
            If Me.TxCmdRxRsp(CmdFrame, RspFrame) Then
                Try
                    Select Case RspFrame.Data(0)
                        Case 0 'Success
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Case 1 'Modem not initialized
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 2 'Tx Power, Antennas and Regulatory configurations are not performed
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 3 'One or more parameters handled
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case 4 'Another command is in progress
                            mCmdStatus = CommandStatusCodes.Success
                            Success = False
                        Case Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                            Success = False
                    End Select
                Catch
                    mCmdStatus = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return Success
        End Function

        ''' <summary>
        ''' Like BootModem, it creates the event before sending so a fast notification is not
        ''' missed. The same holds for TagWrite and TagLock below.
        ''' </summary>
        Private Function TagRead(ByVal Data() As Byte) As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H17, Data)
            mTagReadNtfEvent = New NtfEvent
            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        Private Function TagWrite(ByVal Data() As Byte) As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H18, Data)
            mTagWriteNtfEvent = New NtfEvent
            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        Private Function TagLock(ByVal Data() As Byte) As Boolean
            Dim CmdFrame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, &H19, Data)
            mTagLockNtfEvent = New NtfEvent
            Return Me.TxCmdRxRsp(CmdFrame, Nothing)
        End Function

        Private Function TxCmdRxRsp(ByVal CmdFrame As Mach1Frame, ByRef RspFrame As Mach1Frame) As Boolean
            ' If a connection last reported successful no longer counts as connected, it is marked
            ' failed and ConnectionStatusChanged is raised once, on the caller's thread. The
            ' command is still attempted afterwards.
            If (Me.IsConnected = False) AndAlso (mConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection) Then
                'Socket has lost connection
                mConnectionStatus = SocketConnectionStatusNtf.StatusCode.ConnectionFailed
                RaiseEvent ConnectionStatusChanged(Me, False)
            End If

            Dim Success As Boolean = False

            RspFrame = Nothing

            Try
                ' A fresh event per command keeps a rejection left over from an earlier command
                ' from being matched here.
                mInvalidCommandNtfEvent = New NtfEvent

                If Me.TxCommand(CmdFrame) = True Then
                    RspFrame = Me.RxResponse(CommandResponseTimeout)
                    If RspFrame IsNot Nothing Then
                        ' A late response to an earlier command that timed out can satisfy this
                        ' wait; comparing the message id turns that case into InvalidResponse
                        ' instead of accepting the wrong frame.
                        If RspFrame.MessageId = CmdFrame.MessageId Then
                            mCmdStatus = CommandStatusCodes.Success
                            Success = True
                        Else
                            mCmdStatus = CommandStatusCodes.InvalidResponse
                        End If
                    Else
                        Dim InvalidCommandNtf As InvalidCommandNtf = Nothing
                        ' Only polls the event: the reader reports a rejected command as a
                        ' protocol-error notification instead of a response, and after the 500 ms
                        ' wait that notification has had time to arrive.
                        If mInvalidCommandNtfEvent.Wait(0) Then
                            InvalidCommandNtf = TryCast(mInvalidCommandNtfEvent.Ntf, InvalidCommandNtf)
                        End If

                        ' Matching the rejected header to this command's header ensures the
                        ' rejection concerns this command.
                        If (InvalidCommandNtf IsNot Nothing) AndAlso (InvalidCommandNtf.RxHeader = CmdFrame.Header) Then
                            mCmdStatus = CommandStatusCodes.InvalidCommand

                            Dim ModemStopHeader As UInt16 = Mach1Misc.BuildFrameHeader(CommandSetCodes.OperatingCmdSet, &H16)
                            ' No error is logged when the rejected command is ModemStop and the
                            ' modem is Idle, so Disconnect on an idle modem stays quiet in the
                            ' log.
                            If Not ((InvalidCommandNtf.RxHeader = ModemStopHeader) And (InvalidCommandNtf.State = ModemStates.Idle)) Then
                                AppLogger.LogMsg(LogLevel.Error, _
                                       "Speedway.TxCmdRxRsp: Invalid Command {0:X4}h: {1}", _
                                       CmdFrame.MessageId, _
                                       InvalidCommandNtf)
                            End If

                        Else
                            ' With neither a response nor a matching rejection, the result is a
                            ' timeout.
                            mCmdStatus = CommandStatusCodes.ResponseTimeout
                            AppLogger.LogMsg(LogLevel.Error, _
                                   "Speedway.TxCmdRxRsp: Rx Timeout {0:X4}h", _
                                   CmdFrame.MessageId)
                        End If
                    End If
                Else
                    mCmdStatus = CommandStatusCodes.CommandFailed
                    AppLogger.LogMsg(LogLevel.Error, _
                           "Speedway.TxCmdRxRsp: Tx Failed {0:X4}h", _
                           CmdFrame.MessageId)
                End If
            Catch ex As Exception
                ' After an exception mCmdStatus keeps whatever value it had, and the method
                ' returns False.
                AppLogger.LogMsg(LogLevel.Exception, _
                       "Exception in Speedway.TxCmdRxRsp: {0}", ex)
            End Try

            Return Success
        End Function

        ''' <summary>
        ''' The response event is reset before Send, so only a frame arriving after this send can
        ''' wake RxResponse. A partial send count, a missing or closed socket, or a send timeout all
        ''' return False.
        ''' </summary>
        Private Function TxCommand(ByVal TxFrame As Mach1Frame) As Boolean
            Try
                mRxRspEvent.Event.Reset()
                Dim FrameBytes() As Byte = TxFrame.GetFrameBytes

                Dim TxCount As Integer = mSocket.Send(FrameBytes)

                If TxCount = FrameBytes.Length Then
                    Return True
                End If

            Catch ex As Exception

            End Try

            Return False
        End Function

        ''' <summary>
        ''' TxCmdRxRsp passes 500 ms, and the default of -1 waits indefinitely. The frame returned
        ''' is the one ProcessRxData last stored.
        ''' </summary>
        Private Function RxResponse(Optional ByVal Timeout As Integer = -1) As Mach1Frame
            If mRxRspEvent.Event.WaitOne(Timeout, False) Then
                Return mRxRspEvent.RxFrame
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Runs on an I/O thread for each completed read. A read of zero bytes or an error other
        ''' than abort or reset does not re-arm BeginReceive, so receiving stops until Connect is
        ''' called again.
        ''' </summary>
        Private Sub Read_Callback(ByVal ar As System.IAsyncResult)
            Try
                If mSocket.Connected = True Then
                    Dim State As StateObject = TryCast(ar.AsyncState, StateObject)
                    If State IsNot Nothing Then
                        Dim RxError As SocketError
                        Dim RxCount As Integer = mSocket.EndReceive(ar, RxError)
                        Select Case RxError
                            Case SocketError.Success
                                If RxCount > 0 Then
                                    ProcessRxData(State.Buffer, RxCount)

                                    'Continue Rx
                                    ReDim State.Buffer(StateObject.BUFFER_SIZE)
                                    ' Re-arming happens only after ProcessRxData returns, so
                                    ' frames are handled in arrival order with no overlapping
                                    ' callbacks.
                                    mSocket.BeginReceive(State.Buffer, _
                                                         0, _
                                                         StateObject.BUFFER_SIZE, _
                                                         System.Net.Sockets.SocketFlags.None, _
                                                         AddressOf Me.Read_Callback, State)
                                End If
                            ' The event fires only when the status was SuccessfulConnection, so a
                            ' connection lost through several paths is reported once.
                            Case SocketError.ConnectionAborted, SocketError.ConnectionReset
                                If mConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection Then
                                    'Socket has lost connection
                                    mConnectionStatus = SocketConnectionStatusNtf.StatusCode.ConnectionFailed
                                    RaiseEvent ConnectionStatusChanged(Me, False)
                                End If
                        End Select
                    End If
                ElseIf mConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection Then
                    'Socket has lost connection
                    mConnectionStatus = SocketConnectionStatusNtf.StatusCode.ConnectionFailed
                    RaiseEvent ConnectionStatusChanged(Me, False)
                End If
            Catch ex As Exception
                ' After an exception the receive loop is not re-armed, which is why ProcessNtf
                ' swallows its own errors.
                AppLogger.LogMsg(LogLevel.Exception, "Speedway.Read_Callback: Exception: {0}", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Held bytes are placed in front of the new read. Example: a read ending with the first
        ''' five bytes of a frame keeps them, and the next read completes the frame. Parsing repeats
        ''' until the buffer is empty or TryParse returns Nothing for an incomplete frame, and what
        ''' DataBuffer then holds is kept.
        ''' </summary>
        Private Sub ProcessRxData(ByVal Data() As Byte, _
                                  ByVal Count As Integer)
            Dim DataBuffer() As Byte = Concat(mRxDataHoldBuffer, mRxDataHoldBuffer.Length, Data, Count)

            Do Until DataBuffer.Length <= 0
                Dim RxFrame As Mach1Frame = Mach1Frame.TryParse(DataBuffer)
                If RxFrame Is Nothing Then Exit Do

                ' Responses go to the single response event for the waiting command; everything
                ' else is a notification.
                If RxFrame.IsResponse Then
                    mRxRspEvent.Set(RxFrame)
                Else
                    ProcessNtf(RxFrame)
                End If
            Loop

            mRxDataHoldBuffer = DataBuffer
        End Sub

        ''' <summary>
        ''' Dispatches by category and message id. Notifications tied to a pending command go to
        ''' that command's NtfEvent; if that command never ran, the field is Nothing, the Set
        ''' throws, and the notification is dropped. All exceptions stop here so one bad
        ''' notification cannot end the receive loop in Read_Callback.
        ''' </summary>
        Private Sub ProcessNtf(ByVal NtfFrame As Mach1Frame)
            Try
                Select Case NtfFrame.Category
                    Case CommandSetCodes.OperatingCmdSet
                        Select Case NtfFrame.MID
                            Case &HC
                                Dim AccumulationStatusNtf As AccumulationStatusNtf = AccumulationStatusNtf.TryParse(NtfFrame.Data)
                                If AccumulationStatusNtf IsNot Nothing Then
                                    RaiseEvent EvAccumulationNtfStatus(Me, AccumulationStatusNtf)
                                End If
                            Case &H0
                                Dim AntennaAlertNtf As AntennaAlertNtf = AntennaAlertNtf.TryParse(NtfFrame.Data)
                                If AntennaAlertNtf IsNot Nothing Then
                                    RaiseEvent EvAntennaAlertNtf(Me, AntennaAlertNtf)
                                End If
                            Case &HB
                                Dim CheckAntennaNtf As CheckAntennaNtf = CheckAntennaNtf.TryParse(NtfFrame.Data)
                                ' Parsed values are stored without a null check; the waiting
                                ' method rejects a Nothing value through TryCast.
                                mCheckAntennaNtfEvent.Set(CheckAntennaNtf)
                            Case &H1
                                Dim InventoryNtf As InventoryNtf = InventoryNtf.TryParse(NtfFrame.Data)
                                RaiseEvent EvInventoryNtf(Me, InventoryNtf)
                            Case &H2
                                Dim InventoryStatusNtf As InventoryStatusNtf = InventoryStatusNtf.TryParse(NtfFrame.Data)
                            Case &H4
                                Dim ModemStoppedNtf As ModemStoppedNtf = ModemStoppedNtf.TryParse(NtfFrame.Data)
                                mModemStoppedNtfEvent.Set(ModemStoppedNtf)
                            Case &H3
                                Dim RfSurveyNtf As RFSurveyNtf = RFSurveyNtf.TryParse(NtfFrame.Data)
                            Case &HA
                                Dim SetRegulatoryRegionNtf As SetRegulatoryRegionNtf = SetRegulatoryRegionNtf.TryParse(NtfFrame.Data)
                                mSetRegionNtfEvent.Set(SetRegulatoryRegionNtf)
                            Case &H5
                                Dim TagReadNtf As TagReadNtf = TagReadNtf.TryParse(NtfFrame.Data)
                                mTagReadNtfEvent.Set(TagReadNtf)
                            Case &H6
                                Dim TagWriteNtf As TagWriteNtf = TagWriteNtf.TryParse(NtfFrame.Data)
                                mTagWriteNtfEvent.Set(TagWriteNtf)
                            Case &H7
                                Dim TagLockNtf As TagLockNtf = TagLockNtf.TryParse(NtfFrame.Data)
                                mTagLockNtfEvent.Set(TagLockNtf)
                            Case &H8
                                Dim TagKillNtf As TagKillNtf = TagKillNtf.TryParse(NtfFrame.Data)
                                mTagKillNtfEvent.Set(TagKillNtf)
                            Case &H9
                                Dim TagCustomNtf As TagCustomNtf = TagCustomNtf.TryParse(NtfFrame.Data)
                                mTagCustomNtfEvent.Set(TagCustomNtf)
                        End Select
                    Case CommandSetCodes.ManagementCmdSet
                        Select Case NtfFrame.MID
                            Case &H0
                                Dim SocketConnectionStatusNtf As SocketConnectionStatusNtf = SocketConnectionStatusNtf.TryParse(NtfFrame.Data)
                                ' The status is stored before the event is raised and the wait
                                ' handle set, so handlers and ConnectAndWait see IsConnected
                                ' already reflecting it.
                                mConnectionStatus = SocketConnectionStatusNtf.Status
                                RaiseEvent ConnectionStatusChanged(Me, (mConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection))
                                mSocketConnectionStatusNtfEvent.Set(SocketConnectionStatusNtf)
                            Case &H1
                                Dim SystemErrorNtf As SystemErrorNtf = SystemErrorNtf.TryParse(NtfFrame.Data)
                            Case &H2
                                Dim BootModemNtf As BootModemNtf = BootModemNtf.TryParse(NtfFrame.Data)
                                mBootModemNtfEvent.Set(BootModemNtf)
                            Case &H4
                                Dim TemperatureAlertNtf As TemperatureAlertNtf = TemperatureAlertNtf.TryParse(NtfFrame.Data)
                            Case &H5
                                Dim GpiAlertNtf As GPIAlertNtf = GPIAlertNtf.TryParse(NtfFrame.Data)
                            Case &H6
                                Dim StatusReportNtf As StatusReportNtf = StatusReportNtf.TryParse(NtfFrame.Data)
                        End Select
                    Case CommandSetCodes.Mach1ProtocolError
                        ' The rejection is stored for TxCmdRxRsp to poll after its response wait
                        ' times out.
                        Dim InvalidCommandNtf As InvalidCommandNtf = InvalidCommandNtf.TryParse(NtfFrame.Data)
                        If InvalidCommandNtf IsNot Nothing Then
                            mInvalidCommandNtfEvent.Set(InvalidCommandNtf)
                        End If
                End Select
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' CommandNtfNotReceived is reported as "Command Failed". InvalidCommand and CommandFailed
        ''' fall to the last branch and are formatted with their enum value.
        ''' </summary>
        Private Function CommandResponseErrorMsg(ByVal Err As CommandStatusCodes) As String
            Select Case Err
                Case CommandStatusCodes.Success
                    Return "Success"
                Case CommandStatusCodes.InvalidResponse
                    Return "Command Response Not Recognized"
                Case CommandStatusCodes.ResponseTimeout
                    Return "Command Response Time Out"
                Case CommandStatusCodes.CommandNtfNotReceived
                    Return "Command Failed"
                Case Else
                    Return String.Format("Unknown Command Response Error Code: {0}", Err)
            End Select
        End Function

#End Region

#End Region

    End Class

End Namespace
