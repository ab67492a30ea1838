' Stand-in for a TagSys L400 reader on a loopback TCP port; the serial reader is reached through a
' socat pty joined to the port. It reads StxNG frames (01h, address, 16-bit id, 16-bit length,
' data, 8-bit sum) and answers each with a frame of the same id computed from the request, or an
' error id (8000h and up) with no data: system and radio information, the get/set configuration
' pairs (told apart by request length), passwords, RF, multiplexer patterns, reading with tag
' events, and ISO 15693 commands passed to the tags in the field, whose results come back as the
' first event of the next poll. Tags given while reading are reported as events with their UID.
Public Class L400Device
    Inherits ReaderDevice

    Public RFOn, Reading As Boolean
    Private ReadOnly mStarted As Date = Now
    Private ReadOnly mConfig As New Dictionary(Of String, Byte())
    Private ReadOnly mEvents As New List(Of Byte())
    Private ReadOnly mPending As New List(Of Iso15693Tag)
    Private ReadOnly mPatterns As New List(Of Byte())
    Private ReadOnly mPasswords As New Dictionary(Of Byte, String)
    Private mInfo As String() = {"", "", ""}
    Private mAccess As Byte, mEventNumber As Integer, mReads, mWrites As UInteger

    ' Get/set pairs: id -> length of the get request (radio and parameter ids) and of a value never set.
    Private Shared ReadOnly Pairs As New Dictionary(Of Integer, Integer()) From {
        {&H10, {0, 1}}, {&H30, {0, 17}}, {&H50, {0, 1}}, {&H60, {0, 4}}, {&H80, {0, 1}}, {&H81, {0, 1}},
        {&HA0, {0, 6}}, {&HB0, {0, 1}}, {&H4032, {1, 15}}, {&H4050, {3, 2}}, {&H4061, {1, 4}},
        {&H4104, {1, 2}}, {&H4105, {4, 2}}}

    Public Sub New(Optional ByVal Address As String = "127.0.0.1", Optional ByVal Port As Integer = 0)
        MyBase.New(Address, Port)
    End Sub

    Public Shared Sub Main(ByVal Args As String())
        ' Arguments: address, port and tag ids (see Runner.Run).
        Run(New L400Device(Arg(Args, 0, "127.0.0.1"), CInt(Arg(Args, 1, "0"))), Args)
    End Sub

    Public Overrides Function GiveTag(ByVal Id As String) As Iso15693Tag
        SyncLock Field
            GiveTag = MyBase.GiveTag(Id)
            mPending.Add(GiveTag)
        End SyncLock
    End Function

    Protected Overrides Function Answer(ByVal Held As List(Of Byte)) As Byte()
        Dim Reply As New List(Of Byte)
        Do While Held.Count > 0
            If Held(0) <> 1 Then
                Held.RemoveAt(0)
                Continue Do
            End If
            If Held.Count < 7 OrElse Held.Count < 7 + Held(4) * 256 + Held(5) Then Exit Do
            Dim Frame As Byte() = Held.Take(7 + Held(4) * 256 + Held(5)).ToArray()
            Held.RemoveRange(0, Frame.Length)
            If (Frame.Take(Frame.Length - 1).Sum(Function(b) CInt(b)) And &HFF) <> Frame.Last() Then Continue Do
            Dim Id As Integer = Frame(2) * 256 + Frame(3)
            Dim Result As Object = &H8001
            Try
                Result = Handle(Id, Frame.Skip(6).Take(Frame.Length - 7).ToArray())
            Catch ex As Exception
                ' Too few or wrong parameters.
            End Try
            Dim Data As Byte() = If(TypeOf Result Is Integer, New Byte() {}, Result)
            Dim Body As New List(Of Byte) From {1, Frame(1)}
            Body.AddRange(BE(If(TypeOf Result Is Integer, Result, Id), 2).Concat(BE(Data.Length, 2)).Concat(Data))
            Body.Add(CByte(Body.Sum(Function(b) CInt(b)) And &HFF))
            Reply.AddRange(Body)
        Loop
        Return Reply.ToArray()
    End Function

    ''' <summary>The reply data (Byte()) or an error id (Integer).</summary>
    Private Function Handle(ByVal Id As Integer, ByVal D As Byte()) As Object
        If Pairs.ContainsKey(Id) Then
            Dim Key As String = Id & ":" & String.Join(",", D.Take(Pairs(Id)(0)))
            If D.Length > Pairs(Id)(0) Then
                mConfig(Key) = D.Skip(Pairs(Id)(0)).ToArray()
                Return New Byte() {}
            End If
            Return If(mConfig.ContainsKey(Key), mConfig(Key), New Byte(Pairs(Id)(1) - 1) {})
        End If
        Select Case Id
            Case &H0
                If D.Length > 0 Then
                    mInfo = Text.Encoding.ASCII.GetString(D).Split(ChrW(0))
                    Return New Byte() {}
                End If
                Return Str("L400").Concat({CByte(1), CByte(0)}).Concat(Str("STANDIN")).Concat({CByte(1), CByte(0), CByte(0)}) _
                    .Concat(Str("L400 stand-in")).Concat(mInfo.Take(3).SelectMany(Function(s) Str(s))).Concat(BE(CULng(Now.Subtract(mStarted).TotalSeconds), 4)).ToArray()
            Case &H11
                Return Handle(&H10, New Byte() {}).Concat(New Byte(15) {}).ToArray()
            Case &H20
                Return New Byte() {0}
            Case &H31
                Return New Byte() {2, 0, 0, 0, 0, 1, 1}
            Case &H61
                Return BE(Port, 2).Concat({CByte(0), CByte(0)}).ToArray()
            Case &H82, &HD0, &H4010, &H4011, &H4012
                Return New Byte() {}
            Case &H90
                Return New Byte() {0}
            Case &HB1
                Return {CByte(If(mAccess > 0, 1, 0))}
            Case &HB2
                mPasswords(D(0)) = Text.Encoding.ASCII.GetString(D, 1, D.Length - 2)
                Return New Byte() {}
            Case &HB3
                Dim Password As String = Text.Encoding.ASCII.GetString(D, 0, D.Length - 1)
                For Each Level As Byte In {2, 1}
                    If mPasswords.ContainsKey(Level) AndAlso mPasswords(Level) = Password Then
                        mAccess = Level
                        Return {Level}
                    End If
                Next
                Return &H8005
            Case &HB4
                mAccess = 0
                Return New Byte() {}
            Case &HC0
                Return Enumerable.Range(0, D(0) * 256 + D(1)).Select(Function(i) CByte(i And &HFF)).ToArray()
            Case &HC1
                Return D
            Case &H3FFD
                Return New Byte() {1}
            Case &H3FFF
                If Reading Then mPending.ForEach(Sub(t) Report(If((Handle(&H4061, New Byte() {0})(3) And 4) <> 0, 2, 1), 0, BE(t.UID, 8), False))
                If Reading Then mPending.Clear()
                Dim Poll As Byte() = {CByte(1)}.Concat(BE(mEvents.Count, 2)).Concat(mEvents.SelectMany(Function(e) e)).ToArray()
                mEvents.Clear()
                Return Poll
            Case &H4000
                Return Str("L400 radio").Concat({CByte(1), CByte(0), CByte(0)}).Concat(Str("STANDIN")).Concat({CByte(1), CByte(0), CByte(1), CByte(1)}).ToArray()
            Case &H4031
                Return New Byte() {0, &H10}.Concat(BE(mReads, 4)).Concat(BE(mWrites, 4)).ToArray()
            Case &H4033, &H4034
                RFOn = (Id = &H4033)
                Return New Byte() {}
            Case &H4035
                Return {CByte(If(RFOn, 1, 0))}
            Case &H4040
                mPatterns.Clear()
                Return New Byte() {}
            Case &H4041
                mPatterns.Add(D.Skip(1).ToArray())
                Return New Byte() {}
            Case &H4042
                If D(1) >= mPatterns.Count Then Return &H8002
                Return mPatterns(D(1))
            Case &H4043
                Return {CByte(mPatterns.Count)}
            Case &H4060
                Return BE(&H1F, 4).Concat({CByte(1)}).ToArray()
            Case &H4100
                If Not RFOn Then Return &HC300
                Reading = True
                Return New Byte() {}
            Case &H4101
                Reading = False
                Return New Byte() {}
            Case &H4102
                Return {CByte(If(Reading, 1, 0))}
            Case &H4103
                Return BE(&HF, 2)
            Case &H5302, &H5304, &H5305, &H530E, &H5400
                If Not RFOn Then Return &HC300
                ' Radio, then (block | first block, count), address mode, UID (high byte first), the rest.
                Dim At As Integer = If(Id = &H5302 OrElse Id = &H5400, 2, 3)
                Dim Addressed As Boolean = Id <> &H530E AndAlso D(At) = 2
                Dim UID As Byte() = If(Addressed, D.Skip(At + 1).Take(8).Reverse().ToArray(), New Byte() {})
                Dim Rest As Byte() = D.Skip(At + 1 + UID.Length).ToArray()
                Dim Head As Byte() = {CByte(If(Addressed, &H22, &H2))}
                Dim Request As Byte()
                Select Case Id
                    Case &H5302 : Request = Head.Concat({CByte(&H21)}).Concat(UID).Concat({D(1)}).Concat(Rest).ToArray()
                    Case &H5304 : Request = Head.Concat({CByte(&H23)}).Concat(UID).Concat({D(1), CByte(D(2) - 1)}).ToArray()
                    Case &H5305 : Request = Head.Concat({CByte(&H24)}).Concat(UID).Concat({D(1), CByte(D(2) - 1)}).Concat(Rest).ToArray()
                    Case &H5400 : Request = Head.Concat({CByte(If(D(1) <> 0, &HA2, &HA3)), CByte(4)}).Concat(UID).ToArray()
                    Case Else : Request = D.Skip(2).Take(D.Length - 4).ToArray()
                End Select
                If Request(1) = &H23 Then mReads += 1UI Else mWrites += 1UI
                ' The result: class 0 (tag replied) or 2 (timeout) in the high byte, the ISO error in the low one.
                Dim R As Byte() = Execute(Request)
                If R Is Nothing Then
                    Report(1, &H200, New Byte() {}, True)
                Else
                    Report(1, If((R(0) And 1) <> 0, R(1), 0), If((R(0) And 1) <> 0, New Byte() {}, R.Skip(1).ToArray()), True)
                End If
                Return New Byte() {}
        End Select
        Return &H8000
    End Function

    Private Sub Report(ByVal Type As Byte, ByVal Info As Integer, ByVal Data As Byte(), ByVal First As Boolean)
        mEventNumber += 1
        Dim E As Byte() = BE(mEventNumber And &HFFFF, 2).Concat({CByte(0), Type}).Concat(BE(CULng(Now.Subtract(#1/1/1980#).TotalMilliseconds), 6)) _
            .Concat({CByte(0), CByte(7), CByte(200), CByte(100)}).Concat(BE(Info, 2)).Concat(BE(Data.Length, 2)).Concat(Data).ToArray()
        mEvents.Insert(If(First, 0, mEvents.Count), E)
    End Sub

    Private Shared Function Str(ByVal Text As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(Text & ChrW(0))
    End Function

    Private Shared Function BE(ByVal Value As ULong, ByVal Count As Integer) As Byte()
        Return Enumerable.Range(0, Count).Select(Function(i) CByte((Value >> (8 * (Count - 1 - i))) And &HFFUL)).ToArray()
    End Function
End Class
