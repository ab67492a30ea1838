' Stand-in for an ISO 15693 vicinity tag in a reader stand-in's field (shared by the StxE2 and L400
' reader stand-ins): UID, DSFID, AFI, 64 blocks of 4 bytes with their lock state, and the custom
' commands of NXP (IC manufacturer 04h), Infineon (05h) and KSW (17h) tags, as the UID's
' manufacturer byte says. Execute takes a raw ISO 15693 request (flags, command, [maker code],
' [UID], parameters) and gives the tag's raw reply (flags, then data or error code), or Nothing
' when the tag stays silent. The Select and Option flags are not checked.
Public Class Iso15693Tag
    Public ReadOnly UID As ULong
    Public DSFID, AFI As Byte
    Public DSFIDLocked, AFILocked As Boolean
    Public ReadOnly Memory(255) As Byte
    Public ReadOnly Locked(63) As Boolean
    ' NXP: EAS, random number, passwords and page protection.
    Public EAS, EASLocked As Boolean
    Private mRandom As UShort
    Private ReadOnly mPasswords As New Dictionary(Of Byte, UInteger), mVerified As New HashSet(Of Byte), mPasswordLocked As New HashSet(Of Byte)
    Public ReadOnly Protection(63) As Byte
    ' KSW: the logger's sensor reading (ticks), battery level and start time.
    Public SensorTicks As Integer = 450, BatteryLevel As Byte = 40
    Private mLogStart As Date

    Public Sub New(ByVal UID As ULong)
        Me.UID = UID
        If Maker = &H17 Then
            ' Calibration: -20.0 C at 100 ticks, 50.0 C at 800 ticks; 1.1 V at level 10, 1.5 V at 50.
            Word(5) = 200UI Or (1UI << 10) Or (500UI << 11) Or (100UI << 22)
            Word(6) = (800UI << 20) Or (50UI << 14) Or (20UI << 8) Or 10UI
        End If
    End Sub

    Public ReadOnly Property Maker As Byte
        Get
            Return CByte((UID >> 48) And &HFF)
        End Get
    End Property

    Public Property Word(ByVal Block As Integer) As UInteger
        Get
            Return BitConverter.ToUInt32(Memory, Block * 4)
        End Get
        Set(ByVal Value As UInteger)
            BitConverter.GetBytes(Value).CopyTo(Memory, Block * 4)
        End Set
    End Property

    Public Function Execute(ByVal Request As Byte()) As Byte()
        Dim Flags As Byte = Request(0), Cmd As Byte = Request(1), P As Integer = 2
        If Cmd >= &HA0 Then
            If Request(P) <> Maker Then Return Nothing
            P += 1
        End If
        If (Flags And &H24) = &H20 Then
            If BitConverter.ToUInt64(Request, P) <> UID Then Return Nothing
            P += 8
        End If
        Dim D As Byte() = Request.Skip(P).ToArray()
        Try
            Select Case Cmd
                Case &H1
                    If (Flags And &H10) <> 0 AndAlso D(0) <> 0 AndAlso D(0) <> AFI Then Return Nothing
                    Return Ok({DSFID}.Concat(BitConverter.GetBytes(UID)).ToArray())
                Case &H20, &H23
                    Dim Count As Integer = If(Cmd = &H20, 1, D(1) + 1)
                    If D(0) + Count > 64 Then Return Fail(&H10)
                    Return Ok(Memory.Skip(D(0) * 4).Take(Count * 4).ToArray())
                Case &H21, &H24
                    Dim Count As Integer = If(Cmd = &H21, 1, D(1) + 1), Data As Integer = If(Cmd = &H21, 1, 2)
                    If D(0) + Count > 64 Then Return Fail(&H10)
                    If Enumerable.Range(D(0), Count).Any(Function(b) Locked(b)) Then Return Fail(&H12)
                    Array.Copy(D, Data, Memory, D(0) * 4, Count * 4)
                    Return Ok()
                Case &H22
                    If D(0) >= 64 Then Return Fail(&H10)
                    If Locked(D(0)) Then Return Fail(&H11)
                    Locked(D(0)) = True
                    Return Ok()
                Case &H27, &H29
                    If If(Cmd = &H27, AFILocked, DSFIDLocked) Then Return Fail(&H12)
                    If Cmd = &H27 Then AFI = D(0) Else DSFID = D(0)
                    Return Ok()
                Case &H28, &H2A
                    If If(Cmd = &H28, AFILocked, DSFIDLocked) Then Return Fail(&H11)
                    If Cmd = &H28 Then AFILocked = True Else DSFIDLocked = True
                    Return Ok()
                Case &H2B
                    Return Ok({CByte(&HF)}.Concat(BitConverter.GetBytes(UID)).Concat({DSFID, AFI, CByte(63), CByte(3), CByte(1)}).ToArray())
                Case &H2C
                    ' In the TagSys drivers' form: six leading bytes (zero here), then a status a block.
                    Return Ok(New Byte(5) {}.Concat(Locked.Skip(D(0)).Take(D(1) + 1).Select(Function(l) CByte(If(l, 1, 0)))).ToArray())
                Case Is >= &HA0
                    Select Case Maker
                        Case &H4 : Return NXP(Cmd, D)
                        Case &H5 : If Cmd = &HA0 Then Return Infineon(D)
                        Case &H17 : Return KSW(Cmd, D)
                    End Select
            End Select
        Catch ex As Exception
            ' A request too short for its command.
            Return Fail(&HF)
        End Try
        Return Fail(&H1)
    End Function

    Private Function NXP(ByVal Cmd As Byte, ByVal D As Byte()) As Byte()
        Select Case Cmd
            Case &HA2, &HA3
                If EASLocked Then Return Fail(&H12)
                EAS = (Cmd = &HA2)
            Case &HA4
                EASLocked = True
            Case &HB2
                mRandom = CUShort(New Random().Next(&H10000))
                Return Ok(BitConverter.GetBytes(mRandom))
            Case &HB3
                ' The password arrives XORed with the last random number, twice over.
                Dim Password As UInteger = 0
                mPasswords.TryGetValue(D(0), Password)
                If (BitConverter.ToUInt32(D, 1) Xor (mRandom * &H10001UI)) <> Password Then Return Fail(&HF)
                mVerified.Add(D(0))
            Case &HB4, &HB5
                If Not mVerified.Contains(D(0)) OrElse mPasswordLocked.Contains(D(0)) Then Return Fail(&HF)
                If Cmd = &HB4 Then mPasswords(D(0)) = BitConverter.ToUInt32(D, 1) Else mPasswordLocked.Add(D(0))
            Case &HB6
                Protection(D(0)) = D(1)
            Case &HB7
                Protection(D(0)) = CByte(Protection(D(0)) Or &H10)
            Case &HB8
                Return Ok(Protection.Skip(D(0)).Take(D(1) + 1).ToArray())
            Case &HBB
            Case &HB0, &HB1
                ' Inventory page read: the last two bytes are the first page and the page count less one.
                Return Ok(Memory.Skip(D(D.Length - 2) * 4).Take((D(D.Length - 1) + 1) * 4).ToArray())
            Case Else
                Return Fail(&H1)
        End Select
        Return Ok()
    End Function

    Private Function Infineon(ByVal D As Byte()) As Byte()
        ' D: Infineon command, page (8 bytes), 0, then the data.
        Dim Page As Integer = D(1) * 8
        Select Case D(0)
            Case &H10
            Case &H90
                Memory(Page + D(3)) = D(4)
            Case &H30, &HB0, &H0, &H80
                Array.Copy(D, 3, Memory, Page, D.Length - 3)
                If D(0) < &H80 Then Return Ok()
            Case Else
                Return Fail(&H1)
        End Select
        Return If(D(0) = &H90, Ok(), Ok(Memory.Skip(Page).Take(8).ToArray()))
    End Function

    Private Function KSW(ByVal Cmd As Byte, ByVal D As Byte()) As Byte()
        ' Blocks 04h-0Fh are the logger's system blocks; log records start at block 10h.
        Select Case Cmd
            Case &HB0
                Word(4) = D(0)
                Word(11) = 1UI << 17
            Case &HB1 : Word(10) = BitConverter.ToUInt32(D, 0)
            Case &HB2 : Word(9) = BitConverter.ToUInt32(D, 0)
            Case &HB4
                ' Starts logging and takes the first record: three readings and the log mode.
                Word(8) = BitConverter.ToUInt32(D, 0)
                mLogStart = Now
                Dim Ticks As UInteger = CUInt(SensorTicks)
                Word(16) = Ticks Or (Ticks << 10) Or (Ticks << 20) Or ((Word(10) And 3UI) << 30)
                Word(11) = (1UI << 18) Or (Word(11) And (1UI << 17)) Or 17UI
            Case &HB5 : Return Ok(Memory.Skip(20).Take(32).ToArray())
            Case &HB6 : Word(11) = Word(11) Or (1UI << 15)
            Case &HB7
                Dim Running As Boolean = mLogStart <> Nothing AndAlso (Word(11) And (1UI << 15)) = 0
                Dim Seconds As UInteger = If(Running, CUInt(Now.Subtract(mLogStart).TotalSeconds), 0UI)
                Return Ok(BitConverter.GetBytes(Seconds Or (CUInt(BatteryLevel) << 25) Or (If(Running, 1UI, 0UI) << 31)))
            Case &HB8 : Return Ok(BitConverter.GetBytes(1UL Or (CULng(Word(4) And &HFF) << 32)))
            Case &HB9 : Return Ok(Memory.Skip(D(0) * 4).Take(4).ToArray())
            Case &HBA
            Case &HBB : Return Ok({BatteryLevel})
            Case &HBD
                If Word(12 + D(0)) <> BitConverter.ToUInt32(D, 1) Then Return Fail(&HA0)
            Case &HBE : Word(12 + D(0)) = BitConverter.ToUInt32(D, 1)
            Case Else : Return Fail(&H1)
        End Select
        Return Ok()
    End Function

    Private Shared Function Ok(ByVal ParamArray Data As Byte()) As Byte()
        Return {CByte(0)}.Concat(Data).ToArray()
    End Function

    Private Shared Function Fail(ByVal ErrorCode As Byte) As Byte()
        Return {CByte(1), ErrorCode}
    End Function
End Class
