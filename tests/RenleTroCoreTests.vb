Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.Communications
Imports RenleTro.Logger
Imports RenleTro.RENTAVIK

Public Class LoggerTests

    <Fact>
    Public Sub FileLoggerWritesTheDaysFileAtOrUnderItsLevel()
        ' A new GUID directory keeps this run's log file apart from any other.
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' With a Warning threshold, the ERR message is written and the Information message is
        ' dropped, so the file holds exactly one line.
        Dim Log As New FileLogger(LogLevel.Warning, Dir, "tool")
        AppLogger.Add(Log)
        Try
            ' The arguments are formatted as with String.Format, giving "disk full". The ERR level
            ' appears in the line as "Error".
            AppLogger.LogMsg(LogLevel.ERR, "disk {0}", "full")
            AppLogger.LogMsg(LogLevel.Information, "dropped")
        Finally
            ' Removing the logger in Finally keeps it off the shared AppLogger even when a call
            ' throws, so later tests do not write to it.
            AppLogger.Remove(Log)
        End Try
        ' The file name is the prefix, " - ", today's date as yyyy-MM-dd and ".log".
        Dim Lines() As String = File.ReadAllLines(Path.Combine(Dir, "tool - " & Now.ToString("yyyy-MM-dd") & ".log"))
        Assert.Single(Lines)
        Assert.EndsWith(": Error: disk full", Lines(0))
    End Sub

    <Fact>
    Public Sub DebugLoggerWritesToTheDebugOutput()
        Dim Output As New StringWriter()
        Dim Listener As New TextWriterTraceListener(Output)
        Debug.Listeners.Add(Listener)
        Try
            Call New DebugLogger(LogLevel.Error).LogMsg(LogLevel.Error, "reader {0} lost", 2)
            ' The listener is flushed before it is removed, so buffered text reaches the
            ' StringWriter that the assertion reads.
            Listener.Flush()
        Finally
            Debug.Listeners.Remove(Listener)
        End Try
        Assert.Contains("reader 2 lost", Output.ToString())
    End Sub

    <Fact>
    Public Sub EventLogLoggerEntriesLandInTheLocalEventLog()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' Mono reads MONO_EVENTLOG_TYPE to pick its event-log store. "local:" plus a directory
        ' keeps entries as files there, so it must be set before the logger writes.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Dir)
        Dim Log As New WindowsEventLogLogger(LogLevel.Information, "ToolTests")
        Log.LogMsg(LogLevel.Warning, "antenna {0} open", 1)
        Dim Entries As New EventLog("Application")
        Assert.Contains(Entries.Entries.Cast(Of EventLogEntry)(), Function(e) e.Message = "antenna 1 open" AndAlso e.EntryType = EventLogEntryType.Warning)
    End Sub

End Class

Public Class CommunicationsTests

    Private Shared Function Received(ByVal Link As ByteStreamIO, ByVal Send As Action) As String
        Dim Got As New Text.StringBuilder
        Dim Done As New ManualResetEvent(False)
        ' A handler is added on each call and never removed. The builder keeps every line that
        ' arrives before the wait ends.
        AddHandler Link.LineRx, Sub(s, Line)
                                    Got.Append(Line)
                                    Done.Set()
                                End Sub
        ' The delimiter is set before Send, so the reply "pong\n" arrives as the line "pong",
        ' without the delimiter.
        Link.LineDelimiter = vbLf
        Send()
        ' If no line comes within 5 s, the result is whatever has been gathered so far, possibly
        ' "".
        Done.WaitOne(5000)
        Return Got.ToString()
    End Function

    <Fact>
    Public Sub EthernetConnectionSendsAndReceivesOverLoopback()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
        Dim Server As New TcpListener(IPAddress.Loopback, 0)
        Server.Start()
        Dim Link As New EthernetConnection()
        Assert.True(Link.Connect("127.0.0.1", CType(Server.LocalEndpoint, IPEndPoint).Port))
        Using Peer As TcpClient = Server.AcceptTcpClient()
            ' The nine bytes "ping\njunk" are passed with a size of 5.
            Assert.True(Link.Send(Text.Encoding.ASCII.GetBytes("ping" & vbLf & "junk"), 5))
            ' VB's upper bound 4 makes a five-byte buffer.
            Dim Buffer(4) As Byte
            Peer.GetStream().Read(Buffer, 0, 5)
            Assert.Equal("ping" & vbLf, Text.Encoding.ASCII.GetString(Buffer))
            Assert.Equal("pong", Received(Link, Sub() Peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("pong" & vbLf), 0, 5)))
            Link.Disconnect()
            ' Only Size bytes went out: the peer meets the end of the stream next.
            Assert.Equal(0, Peer.GetStream().Read(Buffer, 0, 5))
        End Using
        Server.Stop()
    End Sub

    <Fact>
    Public Sub EthernetConnectionThatThePeerClosesIsNoLongerConnected()
        Dim Server As New TcpListener(IPAddress.Loopback, 0), Lost As New ManualResetEvent(False)
        Server.Start()
        Dim Link As New EthernetConnection()
        ' Only a change to "not connected" sets the event, so the connect itself does not.
        AddHandler Link.ConnectionStatusChanged, Sub(s, IsConnected) If Not IsConnected Then Lost.Set()
        Assert.True(Link.Connect("127.0.0.1", CType(Server.LocalEndpoint, IPEndPoint).Port))
        ' The server accepts and closes at once, so the link meets the end of the stream.
        Server.AcceptTcpClient().Close()
        Assert.True(Lost.WaitOne(5000))
        Assert.False(Link.IsConnected)
        Server.Stop()
    End Sub

    <Fact>
    Public Sub SerialConnectionSendsAndReceivesOnAPty()
        Using Pty As New SocatPty()
            Dim Link As New SerialConnection()
            ' The pty is opened at 115200 baud with no parity, 8 data bits and 1 stop bit.
            Assert.True(Link.Connect(Pty.PortName, 115200, Ports.Parity.None, 8, Ports.StopBits.One))
            Assert.True(Link.Send(Text.Encoding.ASCII.GetBytes("ping" & vbLf)))
            ' Whatever the link writes to the pty comes out of socat's standard output.
            Assert.Equal("ping", Pty.Socat.StandardOutput.ReadLine())
            Assert.Equal("pong", Received(Link, Sub()
                                                    Pty.Socat.StandardInput.Write("pong" & vbLf)
                                                    ' Without Flush, "pong" could stay in socat's input
                                                    ' buffer and the wait would time out.
                                                    Pty.Socat.StandardInput.Flush()
                                                End Sub))
            Link.Disconnect()
        End Using
    End Sub

End Class

Public Class RentavikTests

    <Fact>
    Public Sub ListenerAndInitiatorExchangeMessagesOnAChannel()
        Dim Port As Integer = FreePort()
        Dim Server As New Listener(IPAddress.Loopback, Port)
        Dim Accepted As Session = Nothing
        Dim Ready As New ManualResetEvent(False)
        Server.Start()
        ' The reply handler is attached through ChannelStarted before Start, so no channel the
        ' client opens is missed.
        Server.BeginAcceptSession(Sub(ar)
                                      Accepted = Server.EndAcceptSession(ar)
                                      ' Each MSG gets an RPY carrying "re: " and the payload, so
                                      ' "x" is answered with "re: x".
                                      AddHandler Accepted.ChannelStarted, Sub(c) AddHandler c.MSGReceived, Sub(ch, m) m.SendRPY("re: " & m.Payload)
                                      Accepted.Start()
                                      Ready.Set()
                                  End Sub, Nothing)
        Dim Client As Session = Session.CreateInitiator("127.0.0.1", Port)
        Client.Start()
        Assert.True(Ready.WaitOne(5000))
        Dim Chan As Channel = Client.StartChannel()
        Assert.NotNull(Chan)
        Dim Answer As New Reply()
        ' The non-ASCII payload has to survive the round trip in both directions.
        Assert.True(Chan.SendMSG("café ☕", Answer))
        Assert.True(Answer.WaitForReply(5000))
        Assert.Equal(MessageType.RPY, Answer.Type)
        Assert.Equal("re: café ☕", Answer.Payload)
        Chan.Close()
        Assert.True(Chan.IsClosed)
        ' The numbers of closed channels are handed out again.
        For i As Integer = 1 To 128
            Dim More As Channel = Client.StartChannel()
            Assert.NotNull(More)
            More.Close()
        Next
        Dim Closed As New ManualResetEvent(False)
        ' The Closed handler is attached before Client.Close, so the event cannot fire unseen.
        AddHandler Accepted.Closed, Sub(s) Closed.Set()
        Client.Close()
        Assert.True(Closed.WaitOne(5000))
        Server.Stop()
    End Sub

    <Fact>
    Public Sub AStartThatThePeerRefusesMakesNoChannel()
        Dim Port As Integer = FreePort()
        Dim Peer As New TcpListener(IPAddress.Loopback, Port)
        Peer.Start()
        Dim Refuse As Tasks.Task = Tasks.Task.Run(Sub()
                                          Using Link As TcpClient = Peer.AcceptTcpClient(), Stream As NetworkStream = Link.GetStream()
                                              ' Frame.Length serves as the byte count, which holds
                                              ' because every frame sent here is ASCII.
                                              Dim Send = Sub(Frame As String) Stream.Write(Text.Encoding.ASCII.GetBytes(Frame), 0, Frame.Length)
                                              ' The greeting frame goes out on channel 0 with
                                              ' message number 0. Its payload "<greeting/>" is 11
                                              ' characters long.
                                              Send("[RPY:0:0:11]" & vbCrLf & "<greeting/>")
                                              Dim Got As String = "", Buffer(255) As Byte
                                              Do Until Got.Contains("<start")
                                                  Got &= Text.Encoding.ASCII.GetString(Buffer, 0, Stream.Read(Buffer, 0, Buffer.Length))
                                              Loop
                                              Dim Refusal As String = "<error code='501'>busy</error>"
                                              ' The refusal reuses the message number from the
                                              ' client's "[MSG:0:n:" header. "<error
                                              ' code='501'>busy</error>" is 30 characters, so n =
                                              ' 1 gives "[RPY:0:1:30]".
                                              Send("[RPY:0:" & Text.RegularExpressions.Regex.Match(Got, "\[MSG:0:(\d+):").Groups(1).Value & ":" & Refusal.Length & "]" & vbCrLf & Refusal)
                                              ' The half-second pause keeps the socket open while
                                              ' the client reads the refusal.
                                              Thread.Sleep(500)
                                          End Using
                                      End Sub)
        Dim Client As Session = Session.CreateInitiator("127.0.0.1", Port)
        Client.Start()
        Assert.Null(Client.StartChannel())
        Refuse.Wait()
        Peer.Stop()
    End Sub

    ''' <summary>
    ''' FreePort binds port 0, reads the port the system gave and releases it, so Listener and
    ''' TcpListener can bind that port by number.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

End Class

Public Class ThreadManagerTests

    Private Class Worker
        Inherits RenleTro.Threading.ThreadManager
        ''' <summary>
        ''' Ran is set from inside ThreadMain, which proves the thread actually started.
        ''' </summary>
        Public Ran As New ManualResetEvent(False)
        Public Overrides ReadOnly Property Name As String
            Get
                Return "worker"
            End Get
        End Property
        Protected Overrides Sub ThreadMain()
            Ran.Set()
            ' ThreadMain stays in place until ShutdownEvent is set, so IsRunning stays true until
            ' the shutdown.
            ShutdownEvent.WaitOne()
        End Sub
    End Class

    <Fact>
    Public Sub WorkerRunsAndStopsOnShutdown()
        Dim W As New Worker()
        W.Start()
        Assert.True(W.Ran.WaitOne(5000))
        Assert.True(W.IsRunning)
        ' ShutdownWithWait returns True when the thread has ended within 5000 ms.
        Assert.True(W.ShutdownWithWait(5000))
        Assert.False(W.IsRunning)
    End Sub

End Class
