' Stand-in for a TriQuint (WJ) WJR RFID reader, for RenleTro's WJR driver (RFID/TriQuint) and its
' bootloader link. It listens on a loopback TCP port (reach it as a serial line through a socat pty),
' answers each request packet from its content (reader information, Gen2 inventory, memory bank
' read and write, select list) about the tags the tester gives it, and after EnterBootloader keeps
' and echoes the raw bytes until the reset sequence 00 10 00.
' Packets: request SOF(01) address length command data CRC; response SOF address length command
' status data CRC; length counts the bytes after SOF; CRC = inverted CRC-16/CCITT, low byte first.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class WJRReaderStandIn

    ''' <summary>A Gen2 tag: its four memory banks (reserved, EPC, TID, user) as 16-bit words.</summary>
    Public Class Tag
        Public Banks()() As UShort

        Public Sub New(ByVal EPC As String)
            Dim Words As New List(Of UShort) From {0, CUShort((EPC.Length \ 4) << 11)}
            For i As Integer = 0 To EPC.Length - 4 Step 4
                Words.Add(Convert.ToUInt16(EPC.Substring(i, 4), 16))
            Next
            Banks = New UShort()() {New UShort(3) {}, Words.ToArray(), New UShort() {&HE200US, &H1US}, New UShort(7) {}}
        End Sub
    End Class

    Private Const Complete As Byte = 0, InProgress As Byte = 1, Failed As Byte = &HFF

    Public Model As String = "WJR7000", SerialNumber As String = "000000000001"
    Public ReadOnly Tags As New List(Of Tag)
    Public ReadOnly SelectList As Byte()() = New Byte(7)() {}
    Public ReadOnly Commands As New List(Of Byte)
    Public ReadOnly BootloaderBytes As New List(Of Byte)
    Public InBootloader As Boolean

    Private mListener As TcpListener
    Private mClients As New List(Of TcpClient)

    Public Sub Start(ByVal Port As Integer)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Dim Acceptor As New Thread(Sub()
                                       Try
                                           Do
                                               Dim Client As TcpClient = mListener.AcceptTcpClient()
                                               mClients.Add(Client)
                                               Dim Server As New Thread(Sub() Serve(Client.GetStream())) With {.IsBackground = True}
                                               Server.Start()
                                           Loop
                                       Catch ex As SocketException
                                       End Try
                                   End Sub) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
        For Each Client As TcpClient In mClients.ToArray()
            Client.Close()
        Next
    End Sub

    Private Sub Serve(ByVal Link As Stream)
        Dim Buffer As New List(Of Byte)
        Dim Chunk(1023) As Byte
        Try
            Do
                Dim Count As Integer = Link.Read(Chunk, 0, Chunk.Length)
                If Count <= 0 Then Exit Do
                SyncLock Me
                    If InBootloader Then
                        BootloaderBytes.AddRange(Chunk.Take(Count))
                        Link.Write(Chunk, 0, Count)
                        Dim Last() As Byte = BootloaderBytes.Skip(BootloaderBytes.Count - 3).ToArray()
                        If Last.SequenceEqual(New Byte() {0, 16, 0}) Then InBootloader = False
                        Continue Do
                    End If
                    Buffer.AddRange(Chunk.Take(Count))
                    Dim Packet() As Byte = TakeRequest(Buffer)
                    Do Until Packet Is Nothing OrElse InBootloader
                        Answer(Link, Packet(3), Packet.Skip(4).Take(Packet.Length - 6).ToArray())
                        Packet = TakeRequest(Buffer)
                    Loop
                End SyncLock
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>The first whole request with a good CRC, taken off Buffer; Nothing while none.</summary>
    Private Shared Function TakeRequest(ByVal Buffer As List(Of Byte)) As Byte()
        Do
            Dim Start As Integer = Buffer.IndexOf(1)
            Buffer.RemoveRange(0, If(Start < 0, Buffer.Count, Start))
            If Buffer.Count < 3 Then Return Nothing
            Dim Total As Integer = Buffer(2) + 1
            If Total < 6 Then
                Buffer.RemoveAt(0)
                Continue Do
            End If
            If Buffer.Count < Total Then Return Nothing
            Dim Packet() As Byte = Buffer.GetRange(0, Total).ToArray()
            Buffer.RemoveRange(0, Total)
            If Crc(Packet, Total - 2) = Packet(Total - 2) + Packet(Total - 1) * 256 Then Return Packet
        Loop
    End Function

    Private Shared Function Crc(ByVal Packet() As Byte, ByVal [End] As Integer) As Integer
        Dim Value As Integer = &HFFFF
        For i As Integer = 1 To [End] - 1
            Value = Value Xor (CInt(Packet(i)) << 8)
            For Bit As Integer = 1 To 8
                Value = If((Value And &H8000) <> 0, (Value << 1) Xor &H1021, Value << 1) And &HFFFF
            Next
        Next
        Return Value Xor &HFFFF
    End Function

    Private Shared Sub Reply(ByVal Link As Stream, ByVal Command As Byte, ByVal Status As Byte, ByVal Data As IEnumerable(Of Byte))
        Dim Packet As New List(Of Byte) From {1, 0, CByte(Data.Count + 6), Command, Status}
        Packet.AddRange(Data)
        Dim Value As Integer = Crc(Packet.ToArray(), Packet.Count)
        Packet.AddRange({CByte(Value And &HFF), CByte(Value >> 8)})
        Link.Write(Packet.ToArray(), 0, Packet.Count)
    End Sub

    Private Shared Function Words(ByVal ParamArray Values() As UShort) As Byte()
        Return Values.SelectMany(Function(w) {CByte(w >> 8), CByte(w And &HFF)}).ToArray()
    End Function

    Private Shared Function Text(ByVal Value As String, ByVal Width As Integer) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(Value.PadRight(Width).Substring(0, Width))
    End Function

    Private Sub Answer(ByVal Link As Stream, ByVal Command As Byte, ByVal Data() As Byte)
        Commands.Add(Command)
        Select Case Command
            Case &H1    ' reader information
                Reply(Link, Command, Complete, Text(Model, 8).Concat(Text(SerialNumber, 12)).Concat(Text("HW 1.0", 8)) _
                      .Concat(Text("20090401", 8)).Concat(Text("TriQuint", 16)).Concat(New Byte() {2, 5, 1, 3}))
            Case &H5    ' enter bootloader: no reply, the bootloader talks plain bytes
                InBootloader = True
            Case &H60
                Dim ErrorCode As Byte = Gen2(Link, Data)
                If ErrorCode <> 0 Then Reply(Link, Command, Failed, New Byte() {ErrorCode})
            Case Else
                Reply(Link, Command, Failed, New Byte() {&HF2})    ' unsupported command
        End Select
    End Sub

    ''' <summary>Answers one Gen2 subcommand; returns an error code (0 when it has replied).</summary>
    Private Function Gen2(ByVal Link As Stream, ByVal Data() As Byte) As Byte
        ' Data bytes each subcommand needs: inventory 01, read 20, write 21 (+ its words),
        ' select add 10, remove 11, read 12.
        Dim Need As Integer = New Integer() {0, 7, 15, 17, 40, 2, 1}(Array.IndexOf(New Byte() {1, &H20, &H21, &H10, &H11, &H12}, Data.FirstOrDefault()) + 1)
        If Need = 0 Then Return &HF6                                   ' unsupported subcommand
        If Data.Length < Need OrElse (Data(0) = &H21 AndAlso Data.Length < Need + Data(16) * 2) Then Return &HF1 ' insufficient data
        Dim Used As Byte = CByte(SelectList.Count(Function(r) r IsNot Nothing))
        Select Case Data(0)
            Case &H10, &H11, &H12
                ' Add and remove answer [subcommand][0][records][capacity][index] (+ free slots).
                If Data(0) = &H10 Then
                    Dim Index As Integer = Array.IndexOf(SelectList, Nothing)
                    If Index < 0 Then Return &HA1                              ' select list full
                    SelectList(Index) = Data.Skip(1).ToArray()
                    Reply(Link, &H60, Complete, New Byte() {Data(0), 0, CByte(Used + 1), 8, CByte(Index)})
                ElseIf Data(0) = &H11 Then
                    If Data(1) > 7 OrElse SelectList(Data(1)) Is Nothing Then Return &HA2 ' unknown select record
                    SelectList(Data(1)) = Nothing
                    Reply(Link, &H60, Complete, New Byte() {Data(0), 0, CByte(Used - 1), 8, Data(1), CByte(9 - Used)})
                Else
                    ' [record count][39-byte records], in packets of up to 64 data bytes
                    Dim All As New List(Of Byte) From {Used}
                    For Each Record As Byte() In SelectList.Where(Function(r) r IsNot Nothing)
                        All.AddRange(Record)
                    Next
                    For Offset As Integer = 0 To All.Count - 1 Step 64
                        Reply(Link, &H60, If(Offset + 64 >= All.Count, Complete, InProgress), All.Skip(Offset).Take(64))
                    Next
                End If
                Return 0
        End Select

        ' Inventory, read and write: one InProgress packet a tag, [EPC words][PC][EPC] and for
        ' read/write the access result, then Complete with the 12-byte summary.
        For Each Item As Tag In Tags
            Dim EPCBank() As UShort = Item.Banks(1)
            Dim Record As New List(Of Byte) From {CByte(EPCBank.Length - 2)}
            Record.AddRange(Words(EPCBank.Skip(1).ToArray()))
            If Data(0) <> 1 Then
                Dim Bank() As UShort = Item.Banks(Data(If(Data(0) = &H20, 11, 13)) And 3)
                Dim Pointer As Integer = Data(If(Data(0) = &H20, 12, 14)) * 256 + Data(If(Data(0) = &H20, 13, 15))
                Dim Count As Integer = Data(If(Data(0) = &H20, 14, 16))
                If Pointer + Count > Bank.Length Then
                    Record.AddRange(New Byte() {3, 0, 0, 3})                       ' tag error: memory overrun
                ElseIf Data(0) = &H20 Then
                    Record.Add(0)
                    Record.AddRange(Words(CUShort(Count * 2)))
                    Record.AddRange(Words(Bank.Skip(Pointer).Take(Count).ToArray()))
                Else
                    For i As Integer = 0 To Count - 1
                        Bank(Pointer + i) = CUShort(Data(17 + 2 * i) * 256 + Data(18 + 2 * i))
                    Next
                    Record.AddRange(New Byte() {0, 0, CByte(Count), 0})            ' words written, result OK
                End If
            End If
            Reply(Link, &H60, InProgress, Record)
        Next
        Reply(Link, &H60, Complete, Words(CUShort(Tags.Count), CUShort(1 << Data(6)), 0, 0, 0, 1))
        Return 0
    End Function

End Class

Module Program
    ''' <summary>WJRReader port [EPC ...]; further EPCs (hex), one a line, on standard input.</summary>
    Sub Main(ByVal Args() As String)
        Dim Reader As New WJRReaderStandIn
        For Each EPC As String In Args.Skip(1)
            Reader.Tags.Add(New WJRReaderStandIn.Tag(EPC))
        Next
        Reader.Start(CInt(Args(0)))
        Console.WriteLine("WJR reader stand-in on 127.0.0.1:{0}", Args(0))
        Dim Line As String = Console.ReadLine()
        Do Until Line Is Nothing
            SyncLock Reader
                Reader.Tags.Add(New WJRReaderStandIn.Tag(Line.Trim()))
            End SyncLock
            Line = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
