Imports RenleTro.Logger
Imports RenleTro.Communications
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports System.Text

Namespace RENTAVIK

    ''' <summary>
    ''' Runs one framed, multiplexed conversation over a single TCP socket. A background thread
    ''' parses incoming bytes into frames and hands each frame to its channel. Channel zero carries
    ''' the XML control messages that greet the peer and start or close the numbered channels.
    ''' </summary>
    <CLSCompliant(True)>
    Public Class Session
        ''' <summary>
        ''' Used when a factory method is called without a port.
        ''' </summary>
        Public Const DefaultPort As Integer = 14220
        ''' <summary>
        ''' Channel numbers are stored as Byte, so no channel can be numbered above this.
        ''' </summary>
        Public Const MaxChannelNumber As Byte = 255

        Public Delegate Sub ChannelClosedDelegate(Channel As Channel)
        Public Delegate Sub ChannelStartedDelegate(Channel As Channel)
        Public Delegate Sub ClosedDelegate(Session As Session)

        Public Event Closed As ClosedDelegate
        Public Event ChannelStarted As ChannelStartedDelegate
        Public Event ChannelClosed As ChannelClosedDelegate


        ''' <summary>
        ''' Host must be a literal IP address, because IPAddress.Parse does no name lookup and a
        ''' host name throws into the Catch. The result is Nothing when the connection fails. A
        ''' Session made here is the initiator, so the channels it opens get odd numbers.
        ''' </summary>
        Public Shared Function CreateInitiator(ByVal Host As String, Optional Port As Integer = DefaultPort) As Session
            Dim s As Socket = Nothing
            Try
                Dim IPAddr As IPAddress = IPAddress.Parse(Host)
                Dim RemoteEP As New IPEndPoint(IPAddr, Port)
                s = New Socket(RemoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                Dim Connected = SocketConnect(s, RemoteEP, 1000)
                If Connected Then Return New Session(s, True)
            Catch ex As Exception
                ' Closes the half-built socket so it is not left open after a parse, connect or
                ' constructor failure.
                If s IsNot Nothing Then s.Close()
                LogMsg(Nothing, Nothing, LogLevel.Error,
                   "Exception in RENTAVIK.Session.CreateInitiator: {0}", ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Listens on every IPv4 interface and blocks until exactly one peer connects, then stops
        ''' listening. Use ListenerCreate and ListenerWait instead when more than one connection
        ''' must be accepted on the same port.
        ''' </summary>
        Public Shared Function CreateListener(Optional Port As Integer = DefaultPort) As Session
            Dim l As Socket = Nothing
            Try
                l = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                l.Bind(New IPEndPoint(IPAddress.Any, Port))
                l.Listen(10)
                Dim IAsyncRes = l.BeginAccept(Nothing, Nothing)
                Dim s As Socket = Nothing
                ' The wait is infinite, so the only way out before a connection arrives is an
                ' exception, such as a thread interrupt, which the first Catch swallows so that
                ' Nothing is returned quietly.
                If IAsyncRes IsNot Nothing AndAlso IAsyncRes.AsyncWaitHandle.WaitOne(Timeout.Infinite, False) Then
                    s = l.EndAccept(IAsyncRes)
                End If
                l.Close()
                If s IsNot Nothing AndAlso s.Connected Then
                    ' Sets keep-alive to 30000 ms of idle time and 5000 ms between probes, so a
                    ' dead peer is eventually noticed by the blocking Receive in the reader
                    ' thread.
                    SetKeepAlive(s, 30000, 5000)
                    ' False makes this side the listener, so its own channels are numbered from 2.
                    Return New Session(s, False)
                End If
            Catch ex As ThreadInterruptedException
            Catch ex As Exception
                LogMsg(Nothing, Nothing, LogLevel.Error,
                   "Exception in RENTAVIK.Session.CreateListener: {0}", ex.Message)
            Finally
                If l IsNot Nothing Then l.Close()
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' First half of a reusable listener. It returns a bound, listening socket that the caller
        ''' owns and must close, or Nothing if binding failed, for example because the port is in
        ''' use.
        ''' </summary>
        Public Shared Function ListenerCreate(Optional Port As Integer = DefaultPort) As Socket
            Dim l As Socket = Nothing
            Try
                l = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                l.Bind(New IPEndPoint(IPAddress.Any, Port))
                l.Listen(10)
                Return l
            Catch ex As ThreadInterruptedException
            Catch ex As Exception
                LogMsg(Nothing, Nothing, LogLevel.Error,
                   "Exception in RENTAVIK.Session.CreateListener: {0}", ex.Message)
            End Try
            If l IsNot Nothing Then l.Close()
            Return Nothing
        End Function

        ''' <summary>
        ''' Timeout is in milliseconds, and any negative value waits forever. Returns the accepted
        ''' socket, or Nothing on timeout or error. The listener stays open for further calls.
        ''' </summary>
        Public Shared Function ListenerWait(Listener As Socket, Optional Timeout As Integer = System.Threading.Timeout.Infinite) As Socket
            Try
                Dim s As Socket = Nothing
                ' Socket.Poll takes microseconds, so the milliseconds are scaled by 1000 in Long
                ' and clamped. For example, 5000 ms becomes 5,000,000 µs, and 3,000,000 ms would
                ' overflow Integer, so it is capped at Integer.MaxValue.
                If Listener.Poll(If(Timeout < 0, -1, CInt(Math.Min(Timeout * 1000L, Integer.MaxValue))), SelectMode.SelectRead) Then
                    s = Listener.Accept()
                End If
                Return s
            Catch ex As ThreadInterruptedException
            Catch ex As Exception
                LogMsg(Nothing, Nothing, LogLevel.Error,
                   "Exception in RENTAVIK.Session.CreateListener: {0}", ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Wraps an accepted socket as a listener-side Session. A Nothing or disconnected socket
        ''' gives Nothing, so the result of ListenerWait can be passed straight in.
        ''' </summary>
        Public Shared Function ListenerConnect(LSocket As Socket) As Session
            If LSocket Is Nothing Then Return Nothing
            If Not LSocket.Connected Then Return Nothing
            SetKeepAlive(LSocket, 30000, 5000)
            Return New Session(LSocket, False)
        End Function

        ''' <summary>
        ''' Combines waiting and wrapping. A timeout gives Nothing from ListenerWait, which
        ''' ListenerConnect passes through as Nothing.
        ''' </summary>
        Public Shared Function ListenerWaitAndConnect(Listener As Socket, Optional Timeout As Integer = System.Threading.Timeout.Infinite) As Session
            Return ListenerConnect(ListenerWait(Listener, Timeout))
        End Function

        Public ReadOnly Property IsConnected As Boolean
            Get
                ' Socket.Connected reflects the last socket operation, and mSocket is set to
                ' Nothing by Terminate, so this is false after either kind of shutdown.
                If mSocket Is Nothing OrElse Not mSocket.Connected Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint As IPEndPoint
            Get
                ' The endpoint is captured in the constructor, so it can still be read after
                ' Terminate has released the socket.
                If mRemoteEndPoint IsNot Nothing Then
                    Return mRemoteEndPoint
                End If
                ' Fallback when the socket reported no IP endpoint: address None and port 0.
                Return New IPEndPoint(IPAddress.None, 0)
            End Get
        End Property

        Public ReadOnly Property RemoteIPAddress As IPAddress
            Get
                Dim EP = RemoteEndPoint()
                If EP IsNot Nothing Then
                    Return EP.Address
                End If
                Return IPAddress.None
            End Get
        End Property

        Public ReadOnly Property RemotePort As Integer
            Get
                If RemoteEndPoint IsNot Nothing Then
                    Return RemoteEndPoint.Port
                End If
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Orderly shutdown, and a no-op if the reader thread is not running. The steps run in
        ''' order: close every channel, then channel zero, then the socket, then raise Closed.
        ''' </summary>
        Public Sub Close()
            If Not mRunning Then Return
            ' Set first so that when the peer answers by closing its end, the reader thread's
            ' zero-byte Receive is not reported as a Terminate.
            mClosing = True
            ' Iterates a snapshot because closing a channel can remove it from mChannels while the
            ' loop is running.
            For Each c As Channel In ChannelsSnapshot()
                If Not c.IsClosed Then
                    c.Close()
                End If
            Next
            mChannels.Clear()
            ' ReceiveCloseChannelZero clears this field before calling Close, so on that path
            ' channel zero is not closed a second time.
            If mZeroChannel IsNot Nothing Then
                mZeroChannel.Close()
                mZeroChannel = Nothing
            End If
            mRunning = False
            If IsConnected Then
                Try
                    mSocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
                Try
                    mSocket.Close()
                Catch ex As Exception
                End Try
            End If
            RaiseEvent Closed(Me)
        End Sub

        ''' <summary>
        ''' Asks the peer to open a new channel. Returns Nothing if the peer refuses or does not
        ''' answer within 10 seconds.
        ''' </summary>
        Public Function StartChannel() As Channel
            Return StartChannelRequest()
        End Function

        '--------------------------------------------------------------------------------------------------


        Private mSocket As Socket = Nothing
        ''' <summary>
        ''' Kept separately from mSocket so it survives Terminate setting mSocket to Nothing.
        ''' </summary>
        Private mRemoteEndPoint As IPEndPoint
        Private mThread As Thread
        Private mZeroChannel As Channel
        ''' <summary>
        ''' Maps channel numbers to open channels other than zero. It is wrapped with
        ''' Hashtable.Synchronized because both the reader thread and callers change it.
        ''' </summary>
        Private mChannels As Hashtable
        ''' <summary>
        ''' The next number this side will offer. It keeps one parity: odd for the initiator and
        ''' even for the listener, so the two peers never pick the same number.
        ''' </summary>
        Private mNextChanNum As Byte
        ''' <summary>
        ''' Set to True by the reader thread itself once it starts, and set to False by Close or
        ''' Terminate, which ends the receive loop.
        ''' </summary>
        Private mRunning As Boolean
        Private mClosing As Boolean
        ''' <summary>
        ''' Parser state kept across Receive calls, so a frame split over several reads is resumed
        ''' where it stopped. Only the reader thread touches it.
        ''' </summary>
        Private mPktState As New RxPacketState

        Private Shared LockObj As New Object

        ''' <summary>
        ''' Holds the header fields and data parsed so far for the frame being received.
        ''' </summary>
        Public Class RxPacketState
            ''' <summary>
            ''' Parser states: 0 idle, 1 type, 2 channel number, 3 message number, 4 size, 5 line
            ''' end, 6 data.
            ''' </summary>
            Public State As Integer = 0
            Public DataBuf As New StringBuilder
            Public [Type] As String
            Public ChanNum As Byte
            Public MsgNum As Byte
            Public Size As Integer
            ''' <summary>
            ''' Size is left as it is, because state 4 always sets it again before it is read.
            ''' </summary>
            Public Sub Reset()
                State = 0
                DataBuf.Length = 0
                [Type] = Nothing
                ChanNum = 0
                MsgNum = 0
            End Sub
            ''' <summary>
            ''' Frames for a channel number that is not open are dropped without a message.
            ''' </summary>
            Public Sub PostFrame(s As Session)
                Dim c = s.FindChannelByNumber(ChanNum)
                ' Each received byte was widened to one Char by ChrW. Encoding 28591 (Latin-1)
                ' maps those chars back to the same bytes, and the bytes are then decoded as
                ' UTF-8, so multi-byte characters survive.
                If c IsNot Nothing Then s.PostFrame(
                    New Frame(c, Frame.GetMessageType([Type]), MsgNum, Encoding.UTF8.GetString(Encoding.GetEncoding(28591).GetBytes(DataBuf.ToString))))
            End Sub
        End Class

        ''' <summary>
        ''' Does not start any I/O; Start must be called before the session can carry frames.
        ''' IsInitiator picks the parity of the channel numbers, 1 for odd and 2 for even.
        ''' </summary>
        Friend Sub New(ByVal s As Socket, IsInitiator As Boolean)
            mSocket = s
            mRemoteEndPoint = TryCast(mSocket.RemoteEndPoint, IPEndPoint)
            mZeroChannel = Nothing
            mChannels = Hashtable.Synchronized(New Hashtable)
            mNextChanNum = IIf(IsInitiator, 1, 2)
        End Sub

        ''' <summary>
        ''' Sends a close request on channel zero and waits up to 10 seconds for the reply. A
        ''' timeout is only logged, and the channel is removed and ChannelClosed is raised anyway.
        ''' Channel 0 is not in mChannels, so it gets no event.
        ''' </summary>
        Protected Friend Sub CloseChannel(Channel As Channel, Code As Integer)
            ' The code travels in the close element. For channel 3 with code 200 the payload is
            ' <close number='3' code='200' />.
            Dim payload As String = BuildCloseMessagePayload(Channel.Number, Code)
            Dim reply As New Reply
            mZeroChannel.SendMSG(payload, reply)
            If Not reply.WaitForReply(10000) Then
                LogMsg(Me, Channel, LogLevel.Error, "Timeout waiting for reply to 'close' message")
            End If
            If Channel.Number <> 0 Then
                mChannels.Remove(Channel.Number)
                RaiseEvent ChannelClosed(Channel)
            End If
        End Sub

        ''' <summary>
        ''' True only when the socket accepted the whole encoded frame in one Send. A disconnected
        ''' socket or any exception gives False.
        ''' </summary>
        Protected Friend Function SendFrame(f As Frame) As Boolean
            If IsConnected Then
                Try
                    Dim buf() As Byte = f.GetBytes
                    Return (mSocket.Send(buf, 0, buf.Length, SocketFlags.None) = buf.Length)
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' Abrupt shutdown after a socket failure, with no close messages exchanged. The guard on
        ''' mRunning makes a second call, such as one from the Catch blocks in the reader, do
        ''' nothing.
        ''' </summary>
        Protected Sub Terminate(Reason As String)
            If Not mRunning Then Return
            LogMsg(Me, Nothing, LogLevel.Error, "Session Terminating: {0}", Reason)
            For Each c As Channel In ChannelsSnapshot()
                ' Releases any caller blocked waiting for a reply on this channel before the
                ' channel is reported closed.
                c.AbortPendingReply()
                RaiseEvent ChannelClosed(c)
            Next
            mChannels.Clear()
            mZeroChannel = Nothing
            mRunning = False
            If mSocket IsNot Nothing Then
                Try
                    mSocket.Close()
                Catch ex As Exception
                End Try
                ' Cleared so that IsConnected turns false and later SendFrame calls fail without
                ' touching a closed socket.
                mSocket = Nothing
            End If
            RaiseEvent Closed(Me)
        End Sub

        ''' <summary>
        ''' Must be called once after construction. It blocks the caller for up to 10 seconds while
        ''' the greeting exchange completes.
        ''' </summary>
        Public Sub Start()
            InitSession()
        End Sub

        Private Sub InitSession()
            Dim reply As New Reply
            ' Channel zero is created before the reader thread starts, so frames for channel 0
            ' that arrive at once can be routed. The reply object given to it is the one awaited
            ' below.
            mZeroChannel = Channel.CreateChannelZero(Me, reply)
            AddHandler mZeroChannel.MSGReceived, AddressOf mZeroChannel_MSGReceived
            ' The thread must be running before the greeting goes out, or the peer's answer would
            ' never be read.
            StartProcessRxDataThread()
            SendGreeting() 'connection greeting message
            ' A missing greeting is only logged; the session stays up.
            If Not reply.WaitForReply(10000) Then
                LogMsg(Me, mZeroChannel, LogLevel.Error, "Greeting Reply NOT received")
            End If
        End Sub

        Private Sub StartProcessRxDataThread()
            mThread = New Thread(AddressOf ProcessRxDataThread)
            mThread.IsBackground = True
            ' Reads mSocket.RemoteEndPoint, so the socket must still be connected when Start is
            ' called.
            mThread.Name = "RENTAVIK Session " & mSocket.RemoteEndPoint.ToString
            mThread.Start()
        End Sub

        ''' <summary>
        ''' The receive loop. Each read of up to 8192 bytes goes to the parser, and every failure
        ''' ends the session through Terminate.
        ''' </summary>
        Private Sub ProcessRxDataThread()
            Try
                Dim RxData(8192 - 1) As Byte
                mRunning = True
                Do While mRunning
                    If mSocket.Connected Then
                        Try
                            ' Blocks until data arrives or the socket closes. Close and Terminate
                            ' close the socket, which wakes this call with an exception or zero
                            ' bytes.
                            Dim NumRd As Integer = mSocket.Receive(RxData, 0, RxData.Length, SocketFlags.None) 'blocks
                            If NumRd > 0 Then
                                ProcessRxData(RxData, NumRd)
                            ElseIf mRunning And Not mClosing Then
                                Terminate("Socket.Receive returned zero bytes")
                            End If
                        Catch ex As SocketException
                            If mRunning Then Terminate(String.Format("Socket Exception: {0} - {1}", ex.ErrorCode, ex.Message))
                        Catch ex As Exception
                            If mRunning Then Terminate(String.Format("Socket Exception: {0}", ex.Message))
                        End Try
                    Else
                        ' After Terminate, mRunning is False, so the loop ends rather than calling
                        ' Terminate again.
                        Terminate("Socket Not Connected")
                    End If
                Loop
            Catch ex As Exception
                LogMsg(Me, Nothing, LogLevel.Error,
                   "Exception in RENTAVIK.Session.ProcessRxDataThread: {0}", ex.Message)
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Handles control messages on channel zero. The payload must be an XML document whose root
        ''' is greeting, start or close, in any letter case. Any other root is ignored without a
        ''' reply, and any exception, such as malformed XML, is only logged.
        ''' </summary>
        Private Sub mZeroChannel_MSGReceived(Channel As Channel, msg As Message)
            Try
                Dim d As New XmlDocument
                d.LoadXml(msg.Payload)
                Dim e As XmlElement = d.DocumentElement
                If e IsNot Nothing Then
                    Select Case e.Name.ToLower
                        Case "greeting"
                        Case "start" 'request to start a new channel
                            Dim num As Byte = 0
                            Try
                                ' CByte throws for a missing, empty or non-numeric attribute, or a
                                ' value above 255, and all of these become 0, which is refused
                                ' below.
                                num = CByte(e.GetAttribute("number"))
                            Catch ex As Exception
                                num = 0
                            End Try
                            If num > 0 Then
                                ' The peer may only claim numbers of the other parity from ours.
                                ' For example, a listener (next number 2) accepts 5 but refuses 4
                                ' with error 501.
                                If (num And &H1) <> (mNextChanNum And &H1) Then 'if lsb different between sessions
                                    ProcessStartChannel(msg, num)
                                Else
                                    Dim numtype As String = IIf((num And &H1) = 0, "Even", "Odd").ToString
                                    msg.SendRPY(BuildErrorMessagePayload(501, "start 'number' attribute cannot be " & numtype))
                                End If
                            Else
                                msg.SendRPY(BuildErrorMessagePayload(501, "start 'number' attribute cannot be zero"))
                            End If
                        Case "close" 'request to close a channel
                            Dim num As Byte = 0
                            Try
                                ' A close for channel 0 is built without a number attribute, so
                                ' the empty string makes CByte throw and num becomes 0.
                                ' FindChannelByNumber(0) then finds channel zero, and the whole
                                ' session is closed.
                                num = CByte(e.GetAttribute("number"))
                            Catch ex As Exception
                                num = 0
                            End Try
                            Dim code As Integer = 0
                            Try
                                code = CInt(e.GetAttribute("code"))
                            Catch ex As Exception
                                code = 0
                            End Try
                            If FindChannelByNumber(num) IsNot Nothing Then
                                ReceiveCloseChannel(msg, num, code)
                            Else
                                msg.SendRPY(BuildErrorMessagePayload(553, "close requested for nonexistent channel"))
                            End If
                    End Select
                End If
            Catch ex As Exception
                LogMsg(Me, mZeroChannel, LogLevel.Error,
                   "Exception in RENTAVIK.Session.mZeroChannel_MSGReceived: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Greets the peer by sending an RPY to message number 0 on channel zero through a
        ''' placeholder MSG, without waiting for anything.
        ''' </summary>
        Private Function SendGreeting() As Boolean
            Dim tmpMsg As New Message(mZeroChannel, MessageType.MSG, 0, Nothing)
            tmpMsg.SendRPY(BuildGreetingMessagePayload)
        End Function

        Private Function StartChannelRequest() As Channel
            ' The number is not reserved until the peer agrees, and it is only added to mChannels
            ' after a positive reply.
            Dim ChanNum As Byte = GetNextChannelNumber()
            Dim reply As Reply
            Dim payload As String = BuildStartMessagePayload(ChanNum)
            reply = New Reply
            mZeroChannel.SendMSG(payload, reply)
            If Not reply.WaitForReply(10000) Then
                LogMsg(Me, mZeroChannel, LogLevel.Error, "Timeout waiting for reply to 'start' message")
                Return Nothing
            End If
            ' The peer refuses the start with an ERR or an <error> reply; no channel is made then.
            If reply.Type = MessageType.ERR OrElse reply.Payload.StartsWith("<error") Then Return Nothing
            ' Registered before ChannelStarted is raised, so event handlers can already send on
            ' it.
            Dim chan As New Channel(Me, ChanNum)
            mChannels.Add(chan.Number, chan)
            RaiseEvent ChannelStarted(chan)
            Return chan
        End Function

        ''' <summary>
        ''' Registers the channel before sending ok, so frames the peer sends right after reading
        ''' the ok find the channel. Hashtable.Add throws for a number that is already open. The
        ''' handler's Catch then logs it, and no reply is sent.
        ''' </summary>
        Private Sub ProcessStartChannel(msg As Message, ChanNum As Byte)
            Dim chan As New Channel(Me, ChanNum)
            mChannels.Add(chan.Number, chan)
            msg.SendRPY("<ok/>")
            RaiseEvent ChannelStarted(chan)
        End Sub

        Private Sub ReceiveCloseChannel(msg As Message, ChanNum As Byte, code As Integer)
            If ChanNum = 0 Then
                ReceiveCloseChannelZero(msg)
            Else
                ' Looked up again because the channel may have gone between the caller's check and
                ' this line; if so, the request gets no reply.
                Dim c As Channel = TryCast(mChannels(ChanNum), Channel)
                If c IsNot Nothing Then
                    msg.SendRPY("<ok/>")
                    mChannels.Remove(ChanNum)
                    RaiseEvent ChannelClosed(c)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The peer has closed the whole session. Handlers get ChannelClosed for every channel, ok
        ''' is sent while channel zero still exists, and only then does the local shutdown run.
        ''' </summary>
        Private Sub ReceiveCloseChannelZero(msg As Message)
            For Each c As Channel In ChannelsSnapshot()
                RaiseEvent ChannelClosed(c)
            Next
            ' Emptying the table here means the loop in Close finds no channels and sends no
            ' further close requests.
            mChannels.Clear()
            msg.SendRPY("<ok/>")
            ' Cleared so that Close does not close channel zero again after the peer has already
            ' ended it.
            mZeroChannel = Nothing
            Close()
        End Sub

        ''' <summary>
        ''' Returns the next free number of this side's parity. Up to 128 candidates are tried, one
        ''' for each odd number from 1 to 255. If every try is taken, the counter's current value is
        ''' returned without a check.
        ''' </summary>
        Private Function GetNextChannelNumber() As Byte
            For i As Integer = 1 To 128
                Dim retVal As Byte = mNextChanNum
                ' Steps by 2 and wraps while keeping parity: odd 253 goes to 255, and 255 goes
                ' back to 1; even 252 goes to 254, and 254 goes back to 2.
                If mNextChanNum <= 253 Then mNextChanNum += 2 Else mNextChanNum = 2 - (mNextChanNum And &H1)
                If Not mChannels.ContainsKey(retVal) Then Return retVal
            Next
            Return mNextChanNum
        End Function

        Private Function BuildGreetingMessagePayload() As String
            Return "<greeting/>"
        End Function

        Private Function BuildStartMessagePayload(ChanNum As Byte) As String
            ' For channel 7 this gives <start number='7'/>, which the peer reads back through
            ' CByte.
            Return "<start number='" & CStr(ChanNum) & "'/>"
        End Function

        Private Function BuildCloseMessagePayload(ChanNum As Byte, Code As Integer) As String
            Dim retVal As String = "<close "
            If ChanNum <> 0 Then
                retVal &= "number='" & CStr(ChanNum) & "' "
            End If
            retVal &= "code='" & CStr(Code) & "' "
            retVal &= "/>"
            Return retVal
        End Function

        Private Function BuildErrorMessagePayload(Code As Integer, [Message] As String) As String
            'escape XML special characters
            [Message] = [Message].Replace("&", "&amp;")
            [Message] = [Message].Replace(">", "&gt")
            [Message] = [Message].Replace("<", "&lt;")
            [Message] = [Message].Replace("""", "&quot;")
            [Message] = [Message].Replace("'", "&apos;")
            ' For code 553 this gives <error code='553'>…</error>, which StartChannelRequest on
            ' the peer treats as a refusal.
            Return "<error code='" & CStr(Code) & "'>" & [Message] & "</error>"
        End Function

        ''' <summary>
        ''' Parses frames of the form [TYPE:chan:msg:size], followed by CR LF and exactly size bytes
        ''' of data. For example, [MSG:1:3:5] then CR LF and hello yields type MSG, channel 1,
        ''' message 3, size 5 and data hello. Any unexpected byte logs a warning and returns to
        ''' idle, so the parser waits for the next [.
        ''' </summary>
        Private Sub ProcessRxData(RxData As Byte(), Count As Integer)
            Try
                For IX As Integer = 0 To Count - 1
                    ' Each byte becomes exactly one Char, so the size counts bytes and
                    ' RxPacketState.PostFrame can recover them.
                    Dim ch As Char = ChrW(RxData(IX))
                    Select Case mPktState.State
                        Case 0 'IDLE
                            If ch = "[" Then
                                mPktState.DataBuf.Length = 0
                                mPktState.State = 1 'Type
                            Else
                                ' Bytes between frames are skipped without a warning.
                                mPktState.Reset()
                            End If
                        Case 1 'Type
                            If Char.IsLetter(ch) Then
                                mPktState.DataBuf.Append(ch)
                            ElseIf ch = ":" Then
                                mPktState.Type = mPktState.DataBuf.ToString
                                mPktState.DataBuf.Length = 0
                                mPktState.State = 2
                            Else
                                LogProcessRxDataError(mPktState.State, ch)
                                mPktState.Reset()
                            End If
                        Case 2 'ChanNum
                            If Char.IsDigit(ch) Then
                                mPktState.DataBuf.Append(ch)
                            ElseIf ch = ":" Then
                                ' The digits are assigned to the Byte field by implicit
                                ' conversion, so a value above 255 throws. The Catch below then
                                ' logs a warning, and the rest of this read is not parsed.
                                mPktState.ChanNum = mPktState.DataBuf.ToString
                                mPktState.DataBuf.Length = 0
                                mPktState.State = 3
                            Else
                                LogProcessRxDataError(mPktState.State, ch)
                                mPktState.Reset()
                            End If
                        Case 3 'MsgNum
                            If Char.IsDigit(ch) Then
                                mPktState.DataBuf.Append(ch)
                            ElseIf ch = ":" Then
                                mPktState.MsgNum = mPktState.DataBuf.ToString
                                mPktState.DataBuf.Length = 0
                                mPktState.State = 4
                            Else
                                LogProcessRxDataError(mPktState.State, ch)
                                mPktState.Reset()
                            End If
                        Case 4 'Size
                            If Char.IsDigit(ch) Then
                                mPktState.DataBuf.Append(ch)
                            ElseIf ch = "]" Then
                                mPktState.Size = mPktState.DataBuf.ToString
                                mPktState.DataBuf.Length = 0
                                mPktState.State = 5
                            Else
                                LogProcessRxDataError(mPktState.State, ch)
                                mPktState.Reset()
                            End If
                        Case 5 'CRLF
                            ' The CR is optional, but at most one is allowed: it is remembered in
                            ' DataBuf, and a second CR is an error.
                            If ch = vbCr Then
                                If mPktState.DataBuf.Length = 0 Then
                                    mPktState.DataBuf.Append(ch)
                                Else
                                    LogProcessRxDataError(mPktState.State, ch)
                                    mPktState.Reset()
                                End If
                            ElseIf ch = vbLf Then
                                ' A frame with size 0 has no data state and is delivered as soon
                                ' as the LF arrives.
                                If mPktState.Size > 0 Then
                                    mPktState.DataBuf.Length = 0
                                    mPktState.State = 6
                                Else
                                    mPktState.DataBuf.Length = 0
                                    mPktState.PostFrame(Me)
                                    mPktState.Reset()
                                End If
                            Else
                                LogProcessRxDataError(mPktState.State, ch)
                                mPktState.Reset()
                            End If
                        Case 6 'Data
                            ' Fills up to Size and posts the frame as soon as the count is
                            ' reached, so bytes that follow in the same read start the next frame.
                            If mPktState.DataBuf.Length < mPktState.Size Then mPktState.DataBuf.Append(ch)
                            If mPktState.DataBuf.Length = mPktState.Size Then
                                mPktState.PostFrame(Me)
                                mPktState.Reset()
                            End If
                        Case Else
                            LogProcessRxDataError(mPktState.State, ch)
                            mPktState.Reset()
                    End Select
                Next
            Catch ex As Exception
                LogMsg(Me, Nothing, LogLevel.Warning,
                   "Exception in RENTAVIK.Session.ProcessRxData: {0}", ex.Message)
            End Try
        End Sub

        Private Sub LogProcessRxDataError(State As Integer, Ch As Char)
            LogMsg(Me, Nothing, LogLevel.Warning,
                   "RENTAVIK.Session.ProcessRxData: Packet Parsing Error, State = {0}, Char = {1:X2}",
                   State, Asc(Ch))
        End Sub

        ''' <summary>
        ''' Routes a parsed frame to its channel on the reader thread. Frames of unknown type are
        ''' logged and dropped.
        ''' </summary>
        Private Sub PostFrame(f As Frame)
            If f Is Nothing Then Exit Sub
            Try
                If f.Type = RENTAVIK.MessageType.UNK Then
                    LogMsg(Me, Nothing, LogLevel.Warning,
                           "RENTAVIK.Session.ProcessRxPacket: Unknown Packet Type: {0}", f.BuildHeader)
                ElseIf f.Channel.Number = 0 Then
                    mZeroChannel.PostFrame(f)
                Else
                    f.Channel.PostFrame(f)
                End If
            Catch ex As Exception
                LogMsg(Me, f.Channel, LogLevel.Error,
                       "Exception in RENTAVIK.Session.ProcessRxPacket: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' A copy of the channel table taken under its lock, for loops that other threads could
        ''' otherwise break by adding or removing channels.
        ''' </summary>
        Private Function ChannelsSnapshot() As ArrayList
            SyncLock mChannels.SyncRoot
                Return New ArrayList(mChannels.Values)
            End SyncLock
        End Function

        Private Function FindChannelByNumber(ChanNum As Byte) As Channel
            ' Channel zero is not kept in mChannels, so it is returned directly. For other
            ' numbers, a missing key makes the Hashtable indexer give Nothing.
            If ChanNum = 0 Then Return mZeroChannel
            Return TryCast(mChannels(ChanNum), Channel)
        End Function

        Private Sub DebugPrintFrame(Direction As Char, f As Frame)
        End Sub

        ''' <summary>
        ''' Fills the 12-byte structure that Windows takes for keep-alive values: three
        ''' little-endian UInt32 values for on/off, idle time and probe interval, both times in
        ''' milliseconds. Keep-alive is turned on only when both times are nonzero.
        ''' </summary>
        Private Shared Sub SetKeepAlive(Sock As Socket, Timeout As UInteger, Interval As UInteger)
            Dim inBuf(11) As Byte
            Dim enable As UInteger
            If Not (Timeout = 0) And Not (Interval = 0) Then
                enable = 1
            Else
                enable = 0
            End If
            Array.Copy(BitConverter.GetBytes(enable), 0, inBuf, 0, 4)
            Array.Copy(BitConverter.GetBytes(Timeout), 0, inBuf, 4, 4)
            Array.Copy(BitConverter.GetBytes(Interval), 0, inBuf, 8, 4)
            Dim outBuf(3) As Byte
            Sock.IOControl(IOControlCode.KeepAliveValues, inBuf, outBuf)
        End Sub

    End Class

End Namespace
