' Stand-in for a TagSys StxE2 reader (S002, S004 or P101/Px, as Family says) on a loopback TCP port;
' a serial reader is reached through a socat pty joined to the port. It reads StxE2 frames
' (header 0Eh, 1Eh or 02h+address, id, length, data, CRC-16) and answers each with a frame of the
' same header and id computed from the request, or an error id (80h and up) with no data: reader
' identity, RF on/off, reset, IO, standalone settings, chip type, C210/C240/C270 chip reads and
' writes, and ISO 15693 requests passed through to the tags in the field. The C2xx chip commands
' see the tag's UID and the same memory as the ISO 15693 commands.
Public Class StxE2Device
    Inherits ReaderDevice

    Public Enum Families
        S002
        S004
        Px
    End Enum

    Public ReadOnly Family As Families
    Public RFOn As Boolean
    Public SupplyLevel As Byte = 12
    Public ReadOnly Settings As New Dictionary(Of Byte, Byte()) From {{1, Text.Encoding.ASCII.GetBytes("ID:")}}
    Private mIO As Byte() = {0, 0}
    Private mTimings As Byte() = {0, 0}

    Public Sub New(ByVal Family As Families, Optional ByVal Address As String = "127.0.0.1", Optional ByVal Port As Integer = 0)
        MyBase.New(Address, Port)
        Me.Family = Family
    End Sub

    Public Shared Sub Main(ByVal Args As String())
        ' Arguments: S002, S004 or Px, then address, port and tag ids (see Runner.Run).
        Dim A As String() = Args.Skip(1).ToArray()
        Run(New StxE2Device(CType([Enum].Parse(GetType(Families), Args(0), True), Families), Arg(A, 0, "127.0.0.1"), CInt(Arg(A, 1, "0"))), A)
    End Sub

    Protected Overrides Function Answer(ByVal Held As List(Of Byte)) As Byte()
        Dim Reply As New List(Of Byte)
        Do While Held.Count > 0
            Dim IdAt As Integer = If(Held(0) = &H2, 2, 1)
            If Held(0) <> &H2 AndAlso Held(0) <> &HE AndAlso Held(0) <> &H1E Then
                Held.RemoveAt(0)
                Continue Do
            End If
            If Held.Count < IdAt + 2 OrElse Held.Count < IdAt + 4 + Held(IdAt + 1) Then Exit Do
            Dim Frame As Byte() = Held.Take(IdAt + 4 + Held(IdAt + 1)).ToArray()
            Held.RemoveRange(0, Frame.Length)
            If Crc(Frame.Take(Frame.Length - 2).ToList()) <> Frame(Frame.Length - 2) * 256 + Frame(Frame.Length - 1) Then Continue Do
            Dim Id As Byte = Frame(IdAt)
            Dim Result As Object = &HA4
            Try
                Result = Handle(Id, Frame.Skip(IdAt + 2).Take(Frame(IdAt + 1)).ToArray())
            Catch ex As Exception
                ' Too few or wrong parameters: "incorrect number of data".
            End Try
            Dim Body As New List(Of Byte)(Frame.Take(IdAt))
            If TypeOf Result Is Integer Then
                Body.AddRange({CByte(Result), CByte(0)})
            ElseIf TypeOf Result Is Byte() Then
                Body.AddRange({Id, CByte(Result.Length)})
                Body.AddRange(Result)
            Else
                ' Variable length: each part after its byte count, then FFh.
                Body.AddRange({Id, CByte(&HFF)})
                For Each Part As Byte() In Result
                    Body.Add(CByte(Part.Length))
                    Body.AddRange(Part)
                Next
                Body.Add(&HFF)
            End If
            Dim C As Integer = Crc(Body)
            Body.AddRange({CByte(C >> 8), CByte(C And &HFF)})
            Reply.AddRange(Body)
        Loop
        Return Reply.ToArray()
    End Function

    ''' <summary>The reply data (Byte()), the parts of a variable-length reply, or an error id (Integer).</summary>
    Private Function Handle(ByVal Id As Byte, ByVal D As Byte()) As Object
        Dim Tag As Iso15693Tag = Field.FirstOrDefault()
        Select Case Id
            Case &H60
                Return {CByte(1), CByte(0)}.Concat(Text.Encoding.ASCII.GetBytes("STANDIN")).ToArray()
            Case &HB
                Return New Byte() {1, 0, 0, 2}
            Case &HC, &HD
                RFOn = (Id = &HC)
                Return New Byte() {}
            Case &HF, &H6
                RFOn = False
                Return New Byte() {}
            Case &H76
                Return {SupplyLevel}
            Case &H7
                If D.Length > 0 Then
                    mIO = D
                    Return New Byte() {}
                End If
                ' S002: signal detection and VIO1-4, DIO1-4, then the (unused) SIO and SVIO/SDIO bytes.
                If Family <> Families.S002 Then Return {mIO(0)}
                Return New Byte() {CByte(If((mIO(0) And 2) <> 0, &H80, 0) Or (mIO(1) And &HF)), CByte(mIO(1) >> 4), 0, 0}
            Case &HE
                If D.Length > 1 Then Settings(D(0)) = D.Skip(1).ToArray()
                Return If(D.Length > 1 OrElse Not Settings.ContainsKey(D(0)), New Byte() {}, Settings(D(0)))
            Case &H2A
                If D.Length = 0 Then Return mTimings
                mTimings = D
                Return New Byte() {}
        End Select
        If Not RFOn Then Return &H88
        Select Case Id
            Case &H0
                ' Chip type present; S004 with "read id" (1) adds the UID.
                If Tag Is Nothing Then Return New Byte() {0}
                Dim Type As Byte = If(Family = Families.S002, &HC0, &HE)
                Return If(D.Length > 0 AndAlso D(0) = 1, {Type}.Concat(BitConverter.GetBytes(Tag.UID)).ToArray(), {Type})
            Case &H21, &H28
                Dim Request As Byte() = D.Skip(1).ToArray()
                If Request(1) = &H1 Then
                    ' Inventory: one part per tag, a status byte before the tag's reply.
                    Return Field.Select(Function(t) t.Execute(Request)).Where(Function(r) r IsNot Nothing).Select(Function(r) {CByte(0)}.Concat(r).ToArray()).ToList()
                End If
                Dim Reply As Byte() = Execute(Request)
                If Family = Families.Px Then Return If(Reply, CObj(&HC1))
                Return If(Reply Is Nothing, New Byte() {1}, {CByte(0)}.Concat(Reply).ToArray())
            Case &H30
                ' Px C270 anticollision select: each chip's UID.
                Return Field.Select(Function(t) BitConverter.GetBytes(t.UID)).ToList()
        End Select
        If Tag Is Nothing Then Return &HC1
        Select Case Id
            Case &H1
                If D.Length = 1 Then Return BitConverter.GetBytes(Tag.UID)
                ' C240: pages of 8 bytes, address = block << 4 + page; page 0 holds the UID.
                Dim Page As Integer = (D(0) >> 4) * 4 + (D(0) And 3)
                Return Enumerable.Range(Page, D(1)).SelectMany(Function(p) If(p = 0, BitConverter.GetBytes(Tag.UID).Reverse(), Tag.Memory.Skip(p * 8).Take(8))).ToArray()
            Case &H2
                If Not D.Skip(1).SequenceEqual(Tag.Memory.Skip((D(0) - 6) * 8).Take(8)) Then Return &HC7
                Return New Byte() {}
            Case &H3
                Array.Copy(D, 1, Tag.Memory, ((D(0) >> 4) * 4 + (D(0) And 3)) * 8, 8)
                Return New Byte() {}
            Case &H1F
                ' C270: blocks of 4 bytes; blocks 0 and 1 are the UID's low and high words, high byte first.
                Return Enumerable.Range(D(0), D(1)).SelectMany(Function(b) If(b < 2, BitConverter.GetBytes(CUInt((Tag.UID >> (32 * b)) And &HFFFFFFFFUL)).Reverse(), Tag.Memory.Skip(b * 4).Take(4))).ToArray()
        End Select
        Return &HA0
    End Function

    ''' <summary>CRC-16 (polynomial 8408h reflected, start 0) over all but the header byte, high byte first on the wire.</summary>
    Private Shared Function Crc(ByVal Bytes As List(Of Byte)) As Integer
        Dim C As Integer = 0
        For Each B As Byte In Bytes.Skip(1)
            C = C Xor B
            For Bit As Integer = 0 To 7
                C = If((C And 1) <> 0, (C >> 1) Xor &H8408, C >> 1)
            Next
        Next
        Return C
    End Function
End Class
