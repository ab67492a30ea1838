' Stand-in for a FEIG LR200 RFID reader (OBID protocol) and the ISO 15693 tags in its field. It
' listens on a loopback TCP port that socat joins to a pty, the reader's serial line. Each command
' frame gets a reply built from the request and from the reader's state: configuration blocks in
' RAM and EEPROM, RF field, noise levels, system timer, and each tag's state and memory.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ReaderServer
    Private Const NoTransponder As Byte = &H1, DataFalse As Byte = &H2, LoginError As Byte = &H14
    Private Const UnknownCommand As Byte = &H80, LengthError As Byte = &H81
    Private Const MoreData As Byte = &H94, ISOError As Byte = &H95, BlockIsLocked As Byte = &H12
    Private Const BlockSize As Integer = 4, BlockCount As Integer = 28, MaxRecords As Integer = 24

    Public Class Tag
        Public Uid() As Byte, Dsfid, Afi As Byte, DsfidLocked, AfiLocked, Quiet, Selected As Boolean
        Public Memory(BlockSize * BlockCount - 1) As Byte, Locked(BlockCount - 1) As Boolean
    End Class

    ''' <summary>Bus address (COM-ADR); frames to FFh reach every reader.</summary>
    Public Address As Byte = 0
    Public ReaderId As UInteger = 0
    Public SoftwareVersion() As Byte = {&H2, &H10, &H5, &H0, &H48, &H0, &H8}
    Public RFOn As Boolean = True
    Public SystemTimer As UInteger
    Public NoiseLevel(5) As Byte
    Public ReadOnly Tags As New List(Of Tag)
    Private ReadOnly Cfg As Byte()()() = {NewCfg(), NewCfg()}     ' RAM, EEPROM: 64 blocks of 14 bytes
    Private Pending As New List(Of Tag)
    Private Listener As TcpListener

    Public Sub Start(ByVal Port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Acceptor As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Public Sub AddTag(ByVal Uid() As Byte)
        SyncLock Tags
            Tags.Add(New Tag With {.Uid = Uid})
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Serve(Listener.AcceptTcpClient())
            Loop
        Catch ex As Exception
            ' stopped
        End Try
    End Sub

    ' Frames: length byte (the whole frame), COM-ADR, control byte, data, CRC16 low byte first.
    Private Sub Serve(ByVal Client As TcpClient)
        Dim Buffer As New List(Of Byte), Chunk(255) As Byte
        Try
            Using Stream As NetworkStream = Client.GetStream()
                Dim Count As Integer = Stream.Read(Chunk, 0, Chunk.Length)
                Do While Count > 0
                    Buffer.AddRange(Chunk.Take(Count))
                    Do While Buffer.Count >= 5 AndAlso Buffer.Count >= Buffer(0)
                        Dim Frame() As Byte = Buffer.Take(Math.Max(5, CInt(Buffer(0)))).ToArray()
                        Buffer.RemoveRange(0, Frame.Length)
                        Dim Reply() As Byte = Answer(Frame)
                        If Reply IsNot Nothing Then Stream.Write(Reply, 0, Reply.Length)
                    Loop
                    Count = Stream.Read(Chunk, 0, Chunk.Length)
                Loop
            End Using
        Catch ex As Exception
            ' the line went down
        End Try
    End Sub

    ''' <summary>The reply frame: length, own address, control byte, status, data, CRC16.</summary>
    Public Function Answer(ByVal Frame() As Byte) As Byte()
        If Frame(1) <> Address AndAlso Frame(1) <> &HFF Then Return Nothing
        Dim Status As Byte = 0, Data() As Byte = {}
        If Crc(Frame, Frame.Length - 2) <> BitConverter.ToUInt16(Frame, Frame.Length - 2) Then
            Status = DataFalse
        Else
            Try
                SyncLock Tags
                    Data = Execute(Frame(2), Frame.Skip(3).Take(Frame.Length - 5).ToArray(), Status)
                End SyncLock
            Catch ex As Exception
                Status = LengthError
            End Try
        End If
        Dim Reply As New List(Of Byte) From {CByte(6 + Data.Length), Address, Frame(2), Status}
        Reply.AddRange(Data)
        Dim Check As UShort = Crc(Reply.ToArray(), Reply.Count)
        Reply.AddRange({CByte(Check And &HFF), CByte(Check >> 8)})
        Return Reply.ToArray()
    End Function

    ' CRC16: preset FFFFh, polynomial 8408h, shifted right.
    Private Shared Function Crc(ByVal Bytes() As Byte, ByVal Count As Integer) As UShort
        Dim Value As UShort = &HFFFF
        For I As Integer = 0 To Count - 1
            Value = Value Xor Bytes(I)
            For Bit As Integer = 1 To 8
                Value = If((Value And 1) <> 0, (Value >> 1) Xor &H8408US, Value >> 1)
            Next
        Next
        Return Value
    End Function

    Private Function Execute(ByVal Control As Byte, ByVal Req() As Byte, ByRef Status As Byte) As Byte()
        Select Case Control
            Case &HA0 ' reader login
                If Req.Aggregate(0UI, Function(V, B) (V << 8) Or B) <> ReaderId Then Status = LoginError
            Case &H80 ' read configuration; CFG-ADR: bit 7 EEPROM, bits 0-5 block
                Return Cfg(Req(0) >> 7)(Req(0) And &H3F).Clone()
            Case &H81 ' write configuration
                Array.Copy(Req, 1, Cfg(Req(0) >> 7)(Req(0) And &H3F), 0, 14)
            Case &H82 ' save configuration from RAM to EEPROM
                For Each B In Blocks(Req(0)) : Cfg(1)(B) = Cfg(0)(B).Clone() : Next
            Case &H83 ' set default configuration in RAM, bit 7: in EEPROM too
                For Each B In Blocks(Req(0))
                    Cfg(0)(B) = New Byte(13) {}
                    If Req(0) >= &H80 Then Cfg(1)(B) = New Byte(13) {}
                Next
            Case &H85 ' set system timer
                SystemTimer = Req.Aggregate(0UI, Function(V, B) (V << 8) Or B)
            Case &H52 ' baud rate detection: a reply is all it takes
            Case &H63 ' CPU reset: the RAM configuration reloads from EEPROM
                For B As Integer = 0 To 63 : Cfg(0)(B) = Cfg(1)(B).Clone() : Next
            Case &H65 ' software version
                Return SoftwareVersion
            Case &H69 ' RF reset: the field drops and comes back, so tags leave quiet and selected
                RFOn = True
                For Each T In Tags : T.Quiet = False : T.Selected = False : Next
            Case &H6A ' RF on/off
                RFOn = Req(0) <> 0
            Case &H6C ' set noise level
                NoiseLevel = Req.Take(6).ToArray()
            Case &H6D ' get noise level
                Return NoiseLevel
            Case &HB0
                Return ISO15693(Req, Status)
            Case Else
                Status = UnknownCommand
        End Select
        Return New Byte() {}
    End Function

    Private Shared Function NewCfg() As Byte()()
        Return Enumerable.Range(0, 64).Select(Function(B) New Byte(13) {}).ToArray()
    End Function

    ' A CFG-ADR with bit 6 set means every block, else the block in bits 0-5.
    Private Shared Function Blocks(ByVal CfgAdr As Byte) As IEnumerable(Of Integer)
        If (CfgAdr And &H40) <> 0 Then Return Enumerable.Range(0, 64)
        Return {CfgAdr And &H3F}
    End Function

    ' Request: ISO command, mode (bits 0-2: 0 non-addressed, 1 addressed with the UID next,
    ' 2 selected), then the command's own bytes.
    Private Function ISO15693(ByVal Req() As Byte, ByRef Status As Byte) As Byte()
        Dim Command As Byte = Req(0), Mode As Integer = Req(1) And 7, P As Integer = 2, Tag As Tag
        If Not RFOn Then Status = NoTransponder : Return New Byte() {}
        If Command = 1 Then Return Inventory(Req(1), Status)
        If Mode = 1 Then
            Tag = Tags.Find(Function(T) T.Uid.SequenceEqual(Req.Skip(2).Take(8)))
            P = 10
        Else
            Tag = Tags.Find(Function(T) If(Mode = 2, T.Selected, Not T.Quiet))
        End If
        If Tag Is Nothing Then Status = NoTransponder : Return New Byte() {}
        Dim Range = Function() Enumerable.Range(Req(P), Req(P + 1))
        Select Case Command
            Case 2 ' stay quiet
                Tag.Quiet = True : Tag.Selected = False
            Case &H22 ' lock multiple blocks: first block, count
                For Each B In Range() : Tag.Locked(B) = True : Next
            Case &H23 ' read multiple blocks: count, size, then each block's security byte and data
                Dim Reply As New List(Of Byte) From {Req(P + 1), BlockSize}
                For Each B In Range()
                    Reply.Add(If(Tag.Locked(B), 1, 0))
                    Reply.AddRange(Tag.Memory.Skip(B * BlockSize).Take(BlockSize))
                Next
                Return Reply.ToArray()
            Case &H24 ' write multiple blocks: first block, count, size, data
                If Range().Any(Function(B) Tag.Locked(B)) Then
                    Status = ISOError
                    Return New Byte() {BlockIsLocked}
                End If
                Array.Copy(Req, P + 3, Tag.Memory, Req(P) * BlockSize, Req(P + 1) * BlockSize)
            Case &H25 ' select
                Tags.ForEach(Sub(T) T.Selected = False)
                Tag.Selected = True : Tag.Quiet = False
            Case &H26 ' reset to ready
                Tag.Selected = False : Tag.Quiet = False
            Case &H27 ' write AFI
                If Tag.AfiLocked Then Status = ISOError : Return New Byte() {BlockIsLocked}
                Tag.Afi = Req(P)
            Case &H28 ' lock AFI
                Tag.AfiLocked = True
            Case &H29 ' write DSFID
                If Tag.DsfidLocked Then Status = ISOError : Return New Byte() {BlockIsLocked}
                Tag.Dsfid = Req(P)
            Case &H2A ' lock DSFID
                Tag.DsfidLocked = True
            Case &H2B ' system information: DSFID, UID, AFI, block size - 1, block count - 1, IC ref.
                Dim Sizes() As Byte = {Tag.Afi, BlockSize - 1, BlockCount - 1, 0}
                Return {Tag.Dsfid}.Concat(Tag.Uid).Concat(Sizes).ToArray()
            Case &H2C ' block security status: count, then one byte a block (1 = locked)
                Dim Security = Range().Select(Function(B) CByte(If(Tag.Locked(B), 1, 0)))
                Return {Req(P + 1)}.Concat(Security).ToArray()
            Case Else
                Status = UnknownCommand
        End Select
        Return New Byte() {}
    End Function

    ' The tags that are not quiet, each as type 03h (ISO 15693), DSFID and UID. A frame holds 24
    ' records; the rest follow when the host asks again with the more bit (80h) in the mode.
    Private Function Inventory(ByVal Mode As Byte, ByRef Status As Byte) As Byte()
        If (Mode And &H80) = 0 Then Pending = Tags.Where(Function(T) Not T.Quiet).ToList()
        If Pending.Count = 0 Then Status = NoTransponder : Return New Byte() {}
        Dim Records As List(Of Tag) = Pending.Take(MaxRecords).ToList()
        Pending.RemoveRange(0, Records.Count)
        If Pending.Count > 0 Then Status = MoreData
        Dim Bytes = Records.SelectMany(Function(T) New Byte() {3, T.Dsfid}.Concat(T.Uid))
        Return {CByte(Records.Count)}.Concat(Bytes).ToArray()
    End Function
End Class

Module Program
    ' LR200Reader PORT [UID ...]: tags' UIDs in hex; each line on standard input adds one more tag.
    Sub Main(ByVal Args() As String)
        Dim Reader As New ReaderServer()
        For Each Uid As String In Args.Skip(1) : Reader.AddTag(FromHex(Uid)) : Next
        Reader.Start(CInt(Args(0)))
        Console.WriteLine("LR200 stand-in on 127.0.0.1:{0}, bus address {1}", Reader.Port, Reader.Address)
        Dim Line As String = Console.ReadLine()
        Do While Line IsNot Nothing
            If Line.Trim() <> "" Then Reader.AddTag(FromHex(Line.Trim()))
            Line = Console.ReadLine()
        Loop
    End Sub

    Private Function FromHex(ByVal Text As String) As Byte()
        Return Enumerable.Range(0, Text.Length \ 2).
            Select(Function(I) Convert.ToByte(Text.Substring(I * 2, 2), 16)).ToArray()
    End Function
End Module
