' Stand-in for an Impinj Speedway reader, which speaks Mach1 frames over TCP. It listens on a
' loopback port that the caller picks (0: any free one) and serves one client at a time: it sends
' the connection status on accept, answers each command with a response computed from the
' request and from the state a reader keeps (modem state, Tx power, antennas, region, TCP
' options), follows it with the notifications a reader sends (boot, region, antenna check, modem
' stop, tag read/write/lock) and reports the tags that it is given as inventory notifications.
' Antennas 1 and 2 are cabled, 3 and 4 are not. A command that the modem state does not allow,
' or that it does not know, gets the Mach1 invalid-command notification instead of a response.
' As a program: mono SpeedwayReader.exe [port] [EPC in hex ...], then more EPCs one a line on
' standard input.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SpeedwayReader

    Private Const StateOff As Byte = 0, StateIdle As Byte = 3, StateActive As Byte = 4, StateHalt As Byte = 5
    Private Const Cabled As Integer = &H3
    Private Const Version As UInteger = &H2010300UI

    Private ReadOnly Listener As TcpListener
    Private ReadOnly Started As DateTime = DateTime.Now
    Private ReadOnly Tags As New List(Of Byte()())
    Private Client As TcpClient
    Private State As Byte = StateOff
    Private TxPower As Byte = &H80, TxPowerPerAntenna() As Byte, Antennas As Byte = 1, FlushBehavior As Byte
    ' The running inventory's optional parameters (filter and halt filter), the next tag to
    ' report and the tag it halted on.
    Private Filter As Dictionary(Of Integer, Byte())
    Private NextTag As Integer
    Private Halted()() As Byte

    Public Shared Sub Main(ByVal Args() As String)
        Dim Reader As New SpeedwayReader(If(Args.Length > 0, CInt(Args(0)), 0))
        Reader.Start()
        For Each Epc As String In Args.Skip(1)
            Reader.AddTag(Epc)
        Next
        Console.WriteLine("Speedway stand-in on 127.0.0.1:{0}; EPCs in hex, one a line", Reader.Port)
        Dim Line As String = Console.ReadLine()
        Do While Line IsNot Nothing
            If Line.Trim() <> "" Then Reader.AddTag(Line.Trim())
            Line = Console.ReadLine()
        Loop
        Reader.Stop()
    End Sub

    Public Sub New(Optional ByVal Port As Integer = 0)
        Listener = New TcpListener(IPAddress.Loopback, Port)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        Listener.Start()
        Dim Acceptor As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
        SyncLock Me
            If Client IsNot Nothing Then Client.Close()
        End SyncLock
    End Sub

    ''' <summary>A tag in the field: its memory banks (reserved, EPC with CRC and PC, TID, user).</summary>
    Public Sub AddTag(ByVal EpcHex As String)
        Dim Epc() As Byte = Enumerable.Range(0, EpcHex.Length \ 2).Select(Function(i) Convert.ToByte(EpcHex.Substring(2 * i, 2), 16)).ToArray()
        Dim PcEpc() As Byte = Bytes(CUShort((Epc.Length \ 2) << 11), Epc)
        SyncLock Me
            Tags.Add(New Byte()() {New Byte(7) {}, Bytes(Crc16(PcEpc), PcEpc), Bytes(&HE2003412UI, CUInt(Tags.Count)), New Byte(15) {}})
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Conn As TcpClient = Listener.AcceptTcpClient()
                Dim Address() As Byte = CType(Conn.Client.RemoteEndPoint, IPEndPoint).Address.GetAddressBytes()
                SyncLock Me
                    If Client IsNot Nothing Then
                        ' One client at a time: a second one is told that its connection failed.
                        Send(Conn.GetStream(), &H2200, Bytes(CByte(1), CByte(1), Address))
                        Conn.Close()
                        Continue Do
                    End If
                    Client = Conn
                    Send(Conn.GetStream(), &H2200, Bytes(CByte(0), CByte(1), Address))
                End SyncLock
                Dim Server As New Thread(Sub() Serve(Conn)) With {.IsBackground = True}
                Server.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Conn As TcpClient)
        Dim Stream As NetworkStream = Conn.GetStream()
        Try
            Do
                Dim Start As Integer = Stream.ReadByte()
                If Start < 0 Then Exit Do
                If (Start And &HFE) <> &HEE Then Continue Do
                Dim Head() As Byte = ReadFull(Stream, 4)
                Dim Header As Integer = CInt(Head(0)) << 8 Or Head(1)
                Dim Skip As Integer = If((Header And &H4000) <> 0, 8, 0)
                Dim Rest() As Byte = ReadFull(Stream, Skip + ((CInt(Head(2)) << 8 Or Head(3)) And &H3FF) + 1)
                Dim Frame() As Byte = Bytes(CByte(Start), Head, Rest)
                Dim Data() As Byte = Rest.Skip(Skip).Take(Rest.Length - Skip - 1).ToArray()
                SyncLock Me
                    If Crc8(Frame, Frame.Length - 1) <> Frame(Frame.Length - 1) Then
                        Refuse(Stream, 1, Header, Data)
                    Else
                        Handle(Stream, Header And &HFFF, Data)
                    End If
                End SyncLock
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        SyncLock Me
            Client = Nothing
        End SyncLock
        Conn.Close()
    End Sub

    ''' <summary>Answers one command: a response, then the notifications that follow it.</summary>
    Private Sub Handle(ByVal Stream As Stream, ByVal Header As Integer, ByVal Data() As Byte)
        Dim P As New Params(Data)
        Dim Later As New List(Of Action)
        Dim Reply() As Byte = Nothing
        ' Operating commands need a booted modem, ModemStop a running one, tag access a halted one.
        If ((Header >> 8) = 1 AndAlso State = StateOff) OrElse (Header = &H116 AndAlso State < StateActive) OrElse _
           (Header >= &H117 AndAlso Header <= &H119 AndAlso State <> StateHalt) Then
            Refuse(Stream, 4, Header, Data)
            Return
        End If
        Try
            Select Case Header
                Case &H200, &H100 ' MCS and OCS version
                    Reply = Bytes(Version)
                Case &H201 ' software, firmware and FPGA versions, uptime in seconds
                    Reply = Bytes(Version, Version, Version, CUInt((DateTime.Now - Started).TotalSeconds))
                Case &H202
                    Reply = Bytes(State)
                Case &H204 ' boot: in progress at 50 %, then booted
                    If State = StateOff Then State = StateIdle
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H2202, Bytes(CByte(1), CByte(1), CByte(50))))
                    Later.Add(Sub() Send(Stream, &H2202, Bytes(CByte(0))))
                Case &H205
                    State = StateOff
                    Reply = {}
                Case &H20C
                    P.Opts("1:1")
                    Reply = Bytes(CByte(0))
                Case &H20D
                    Dim Flush = P.Opts("1:1")
                    If Flush.ContainsKey(1) Then FlushBehavior = Flush(1)(0)
                    Reply = Bytes(CByte(0))
                Case &H20E
                    Reply = Bytes(CByte(1), FlushBehavior)
                Case &H105 ' Tx power: 44h (0 dBm) to C6h (32.5 dBm), also per antenna
                    Dim Power As Byte = P.U8()
                    Dim PerAntenna = P.Opts("1:0")
                    Dim Powers() As Byte = If(PerAntenna.ContainsKey(1), PerAntenna(1), {})
                    Dim InRange As Boolean = Powers.Concat({Power}).All(Function(b) b >= &H44 AndAlso b <= &HC6)
                    If InRange Then
                        TxPower = Power
                        TxPowerPerAntenna = If(PerAntenna.ContainsKey(1), Powers, Nothing)
                    End If
                    Reply = Bytes(CByte(If(InRange, 0, 1)))
                Case &H106
                    Reply = If(TxPowerPerAntenna Is Nothing, Bytes(TxPower), Bytes(TxPower, CByte(1), Var(TxPowerPerAntenna)))
                Case &H107 ' antennas that are not cabled do not work
                    Dim Wanted As Byte = P.U8()
                    If (Wanted And Not Cabled) = 0 Then Antennas = Wanted
                    Reply = Bytes(CByte(If((Wanted And Not Cabled) = 0, 0, 1)))
                Case &H108
                    Reply = Bytes(Antennas)
                Case &H109
                    P.U16()
                    Reply = Bytes(CByte(0))
                    Later.Add(Sub() Send(Stream, &H210A, Bytes(CByte(0))))
                Case &H10D ' session 0 to 3, auto-set, optional mode id and search mode
                    Dim Session As Byte = P.U8()
                    P.U8()
                    P.Opts("9:2,A:1")
                    Reply = Bytes(CByte(If(Session > 3, 3, 0)))
                Case &H11D ' per antenna: 1 ready, 3 disconnected
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H210B, Var(Enumerable.Range(0, 4).Select(Function(i) CByte(If(((Cabled >> i) And 1) = 1, 1, 3))).ToArray())))
                Case &H11E
                    P.U8()
                    P.Opts("1:1,2:1,3:1,4:1,5:1,6:1")
                    Reply = Bytes(CByte(0))
                Case &H122
                    P.U8()
                    P.Opts("1:0")
                    Reply = Bytes(CByte(0))
                Case &H113 ' inventory with filter A (ids 1-6) and halt filter A (ids F-15)
                    If State >= StateActive Then
                        Reply = Bytes(CByte(4))
                    Else
                        Filter = P.Opts("1:1,2:1,3:2,4:2,5:0,6:1,F:1,10:1,11:2,12:2,13:0,14:0,15:1")
                        NextTag = 0
                        State = StateActive
                        Reply = Bytes(CByte(0))
                        Later.Add(Sub() RunInventory(Stream))
                    End If
                Case &H115
                    Reply = Bytes(CByte(If(State = StateHalt, 0, 1)))
                    If State = StateHalt Then
                        State = StateActive
                        Later.Add(Sub() RunInventory(Stream))
                    End If
                Case &H116
                    State = StateIdle
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H2104, Bytes(CByte(0))))
                Case &H117 ' read words; past the bank's end: memory overrun
                    Dim Bank As Byte = P.U8(), Address As Integer = 2 * P.U16(), Count As Integer = 2 * P.U8()
                    P.Opts("1:4")
                    Dim Memory() As Byte = Halted(Bank)
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H2105, If(Address + Count > Memory.Length, Bytes(CByte(4)), _
                        Bytes(CByte(0), CByte(1), Var(Memory.Skip(Address).Take(Count).ToArray())))))
                Case &H118 ' write words; past the bank's end: memory overrun
                    Dim Bank As Byte = P.U8(), Address As Integer = 2 * P.U16(), Words() As Byte = P.Var()
                    P.U8()
                    P.Opts("1:4")
                    Dim Fits As Boolean = Address + Words.Length <= Halted(Bank).Length
                    If Fits Then Array.Copy(Words, 0, Halted(Bank), Address, Words.Length)
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H2106, Bytes(CByte(If(Fits, 0, 3)))))
                Case &H119
                    P.U32()
                    P.Opts("1:4")
                    Reply = {}
                    Later.Add(Sub() Send(Stream, &H2107, Bytes(CByte(0))))
            End Select
        Catch ex As InvalidDataException
            Refuse(Stream, 7, Header, Data)
            Return
        Catch ex As IndexOutOfRangeException
            Refuse(Stream, 6, Header, Data)
            Return
        End Try
        If Reply Is Nothing Then
            Refuse(Stream, 2, Header, Data)
        Else
            Send(Stream, Header, Reply)
            Later.ForEach(Sub(Action) Action())
        End If
    End Sub

    ''' <summary>
    ''' Reports the tags from NextTag on that the filter selects, on the first enabled antenna; a
    ''' tag that the halt filter matches is reported as halted, and the inventory stops there.
    ''' </summary>
    Private Sub RunInventory(ByVal Stream As Stream)
        Do While NextTag < Tags.Count
            Dim Tag()() As Byte = Tags(NextTag)
            NextTag += 1
            If Filter.ContainsKey(5) AndAlso Not Matches(Tag(Number(2)), Number(3), Number(4), Filter(5), Nothing) Then Continue Do
            Dim Halt As Boolean = Filter.ContainsKey(&HF) AndAlso _
                Matches(Tag(Number(&H10)), Number(&H11), Number(&H12), Value(&H14), Value(&H13))
            Send(Stream, &H2101, Bytes(Var(Tag(1).Skip(4).ToArray()), CByte(If(Halt, 1, 0)), CByte(&HC4), _
                                       Tag(1).Skip(2).Take(2).ToArray(), Tag(1).Take(2).ToArray(), CByte(4), CByte(Antennas And -Antennas)))
            If Halt Then
                Halted = Tag
                State = StateHalt
                Return
            End If
        Loop
    End Sub

    Private Function Number(ByVal Id As Integer) As Integer
        Return Value(Id).Aggregate(0, Function(n, b) n << 8 Or b)
    End Function

    Private Function Value(ByVal Id As Integer) As Byte()
        Return If(Filter.ContainsKey(Id), Filter(Id), New Byte() {})
    End Function

    ''' <summary>Whether Length bits of Memory from Offset equal Pattern's, only those set in Mask if given.</summary>
    Private Shared Function Matches(ByVal Memory() As Byte, ByVal Offset As Integer, ByVal Length As Integer, ByVal Pattern() As Byte, ByVal Mask() As Byte) As Boolean
        For I As Integer = 0 To Length - 1
            If (Mask Is Nothing OrElse Bit(Mask, I) = 1) AndAlso Bit(Memory, Offset + I) <> Bit(Pattern, I) Then Return False
        Next
        Return True
    End Function

    Private Shared Function Bit(ByVal Bytes() As Byte, ByVal Index As Integer) As Integer
        Return If(Index \ 8 < Bytes.Length, (Bytes(Index \ 8) >> (7 - Index Mod 8)) And 1, -1)
    End Function

    ''' <summary>The invalid-command notification: reason, modem state, header and length received.</summary>
    Private Sub Refuse(ByVal Stream As Stream, ByVal Reason As Byte, ByVal Header As Integer, ByVal Data() As Byte)
        Send(Stream, &H2000, Bytes(Reason, State, CUShort(Header), CUShort(Data.Length)))
    End Sub

    ''' <summary>A frame from the reader: EFh, header, length, data, CRC-8 over all before it.</summary>
    Private Shared Sub Send(ByVal Stream As Stream, ByVal Header As Integer, ByVal Data() As Byte)
        Dim Frame() As Byte = Bytes(CByte(&HEF), CUShort(Header), CUShort(Data.Length), Data, CByte(0))
        Frame(Frame.Length - 1) = Crc8(Frame, Frame.Length - 1)
        Stream.Write(Frame, 0, Frame.Length)
    End Sub

    Private Shared Function ReadFull(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte, Got As Integer
        Do While Got < Count
            Dim Read As Integer = Stream.Read(Buffer, Got, Count - Got)
            If Read = 0 Then Throw New EndOfStreamException()
            Got += Read
        Loop
        Return Buffer
    End Function

    ''' <summary>Big-endian bytes of each value in turn: Byte, UShort, UInteger or a byte array.</summary>
    Private Shared Function Bytes(ParamArray Values() As Object) As Byte()
        Dim Out As New List(Of Byte)
        For Each Item As Object In Values
            If TypeOf Item Is Byte() Then
                Out.AddRange(DirectCast(Item, Byte()))
            Else
                Dim Size As Integer = If(TypeOf Item Is UInteger, 4, If(TypeOf Item Is UShort, 2, 1))
                For Shift As Integer = 8 * (Size - 1) To 0 Step -8
                    Out.Add(CByte((CLng(Item) >> Shift) And &HFF))
                Next
            End If
        Next
        Return Out.ToArray()
    End Function

    ''' <summary>A variable parameter: its byte length, then the bytes.</summary>
    Private Shared Function Var(ByVal Data() As Byte) As Byte()
        Return Bytes(CUShort(Data.Length), Data)
    End Function

    ''' <summary>Mach1 frame CRC: CRC-8, polynomial x^8 + x^5 + x^4 + 1, preset 0.</summary>
    Private Shared Function Crc8(ByVal Data() As Byte, ByVal Length As Integer) As Byte
        Dim Crc As Integer = 0
        For I As Integer = 0 To Length - 1
            Crc = Crc Xor Data(I)
            For B As Integer = 1 To 8
                Crc = If((Crc And &H80) <> 0, (Crc << 1) Xor &H31, Crc << 1) And &HFF
            Next
        Next
        Return CByte(Crc)
    End Function

    ''' <summary>Gen2 CRC-16 of a tag's PC and EPC: polynomial 1021h, preset FFFFh, complemented.</summary>
    Private Shared Function Crc16(ByVal Data() As Byte) As UShort
        Dim Crc As Integer = &HFFFF
        For Each Value As Byte In Data
            Crc = Crc Xor (CInt(Value) << 8)
            For B As Integer = 1 To 8
                Crc = If((Crc And &H8000) <> 0, (Crc << 1) Xor &H1021, Crc << 1) And &HFFFF
            Next
        Next
        Return CUShort(Crc Xor &HFFFF)
    End Function

    ''' <summary>A command's parameters: mandatory ones by position, then optional ones by id.</summary>
    Private Class Params
        Private ReadOnly Data() As Byte
        Private Pos As Integer

        Public Sub New(ByVal Data() As Byte)
            Me.Data = Data
        End Sub

        Public Function U8() As Byte
            Pos += 1
            Return Data(Pos - 1)
        End Function

        Public Function U16() As UShort
            Return CUShort(CInt(U8()) << 8 Or U8())
        End Function

        Public Function U32() As UInteger
            Return CUInt(U16()) << 16 Or U16()
        End Function

        Public Function Var() As Byte()
            Dim Length As Integer = U16()
            Return Enumerable.Range(0, Length).Select(Function(i) U8()).ToArray()
        End Function

        ''' <summary>
        ''' The optional parameters left; Layout lists the command's ids (hex) with each value's
        ''' size, 0 for a variable one. Another id is an error.
        ''' </summary>
        Public Function Opts(ByVal Layout As String) As Dictionary(Of Integer, Byte())
            Dim Sizes As New Dictionary(Of Integer, Integer)
            For Each Entry As String In Layout.Split(","c)
                Sizes(Convert.ToInt32(Entry.Split(":"c)(0), 16)) = CInt(Entry.Split(":"c)(1))
            Next
            Dim Found As New Dictionary(Of Integer, Byte())
            Do While Pos < Data.Length
                Dim Id As Integer = U8()
                If Not Sizes.ContainsKey(Id) Then Throw New InvalidDataException()
                Found(Id) = If(Sizes(Id) = 0, Var(), Enumerable.Range(0, Sizes(Id)).Select(Function(i) U8()).ToArray())
            Loop
            Return Found
        End Function
    End Class

End Class
