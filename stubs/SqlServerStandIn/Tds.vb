' TDS 7.4 wire format (MS-TDS) for the SQL Server stand-in: request reading and the response
' tokens that SqlClient reads (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE*, RETURNSTATUS, ERROR).
Imports System.IO
Imports System.Text

Friend Enum ColumnKind
    Bit
    Int
    Float
    DateTime
    NVarChar
    VarBinary
End Enum

''' <summary>A result column as SqlClient sees it; Size is bytes for Int/Float, characters for
''' NVarChar (-1 = max) and -1 for VarBinary (max).</summary>
Friend Class ColumnOut
    Public Name As String
    Public Kind As ColumnKind
    Public Size As Integer
End Class

''' <summary>Builds one response message and sends it as packets of the agreed size.</summary>
Friend Class TdsWriter
    Public Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Public Const TOKEN_DONE As Byte = &HFD, TOKEN_DONEPROC As Byte = &HFE, TOKEN_DONEINPROC As Byte = &HFF
    ''' <summary>SQL_Latin1_General_CP1_CI_AS</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)

    Private ReadOnly mBuf As New MemoryStream()
    Private ReadOnly mOut As New BinaryWriter(mBuf, Encoding.Unicode)
    ''' <summary>Every error message written, for callers without a client (the schema loader).</summary>
    Public ReadOnly Errors As New List(Of String)

    ''' <summary>Bytes written so far; setting it drops what came after.</summary>
    Public Property Length As Long
        Get
            Return mBuf.Length
        End Get
        Set(ByVal value As Long)
            mBuf.SetLength(value)
            mBuf.Position = value
        End Set
    End Property

    Public Sub B(ByVal v As Integer)
        mOut.Write(CByte(v And &HFF))
    End Sub
    Public Sub U16(ByVal v As Integer)
        mOut.Write(CUShort(v And &HFFFF))
    End Sub
    Public Sub I32(ByVal v As Integer)
        mOut.Write(v)
    End Sub
    Public Sub Bytes(ByVal v As Byte())
        mOut.Write(v)
    End Sub
    Public Sub BVarChar(ByVal s As String)
        B(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(ByVal s As String)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Writes a token whose USHORT length follows the token byte.</summary>
    Private Sub Sized(ByVal token As Byte, ByVal body As Action(Of TdsWriter))
        Dim inner As New TdsWriter()
        body(inner)
        B(token)
        U16(CInt(inner.mBuf.Length))
        Bytes(inner.mBuf.ToArray())
    End Sub

    Public Sub EnvChange(ByVal type As Integer, ByVal newValue As String, ByVal oldValue As String)
        Sized(&HE3, Sub(w)
                        w.B(type)
                        w.BVarChar(newValue)
                        w.BVarChar(oldValue)
                    End Sub)
    End Sub

    ''' <summary>Begin (8), commit (9) or rollback (10) of a transaction: its 8-byte descriptor is
    ''' the new value on begin, the old one on commit and rollback.</summary>
    Public Sub TransactionChange(ByVal type As Integer, ByVal descriptor As Long)
        Dim value = BitConverter.GetBytes(descriptor)
        Sized(&HE3, Sub(w)
                        w.B(type)
                        If type = 8 Then w.B(8) : w.Bytes(value) : w.B(0) Else w.B(0) : w.B(8) : w.Bytes(value)
                    End Sub)
    End Sub

    Public Sub CollationChange()
        Sized(&HE3, Sub(w)
                        w.B(7)
                        w.B(5)
                        w.Bytes(Collation)
                        w.B(0)
                    End Sub)
    End Sub

    Public Sub LoginAck()
        Sized(&HAD, Sub(w)
                        w.B(1)
                        ' LOGINACK always reports TDS 7.4 and server version 11.0, whatever TDS
                        ' version LOGIN7 asked for; SQL Server answers with the version both sides
                        ' can use.
                        w.Bytes({&H74, 0, 0, 4})
                        w.BVarChar("Microsoft SQL Server")
                        w.Bytes({11, 0, 0, 0})
                    End Sub)
    End Sub

    Public Sub [Error](ByVal number As Integer, ByVal severity As Integer, ByVal message As String)
        Errors.Add(message)
        Sized(&HAA, Sub(w)
                        w.I32(number)
                        ' State, procedure name and the error's line field are fixed (1, empty,
                        ' 1), where SQL Server reports where in the batch or procedure the error
                        ' arose.
                        w.B(1)
                        w.B(severity)
                        w.UsVarChar(message)
                        w.BVarChar("SqlServerStandIn")
                        w.BVarChar("")
                        w.I32(1)
                    End Sub)
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal rows As Long)
        B(token)
        U16(status)
        U16(curCmd)
        mOut.Write(rows)
    End Sub

    Public Sub ReturnStatus(ByVal value As Integer)
        B(&H79)
        I32(value)
    End Sub

    Public Sub ColMetadata(ByVal cols As List(Of ColumnOut))
        B(&H81)
        U16(cols.Count)
        For Each c In cols
            I32(0)
            U16(1) ' nullable
            Select Case c.Kind
                Case ColumnKind.Bit
                    B(&H68) : B(1)
                Case ColumnKind.Int
                    B(&H26) : B(c.Size)
                Case ColumnKind.Float
                    B(&H6D) : B(c.Size)
                Case ColumnKind.DateTime
                    B(&H6F) : B(8)
                Case ColumnKind.NVarChar
                    B(&HE7) : U16(If(c.Size < 0, &HFFFF, c.Size * 2)) : Bytes(Collation)
                Case ColumnKind.VarBinary
                    B(&HA5) : U16(&HFFFF)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(ByVal cols As List(Of ColumnOut), ByVal values As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Dim c = cols(i), v = values(i)
            Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case c.Kind
                Case ColumnKind.Bit
                    If isNull Then B(0) Else B(1) : B(If(Convert.ToInt64(v) <> 0, 1, 0))
                Case ColumnKind.Int
                    If isNull Then
                        B(0)
                    Else
                        B(c.Size)
                        Dim n = Convert.ToInt64(v)
                        Bytes(BitConverter.GetBytes(n).Take(c.Size).ToArray())
                    End If
                Case ColumnKind.Float
                    If isNull Then
                        B(0)
                    ElseIf c.Size = 4 Then
                        B(4) : mOut.Write(Convert.ToSingle(v))
                    Else
                        B(8) : mOut.Write(Convert.ToDouble(v))
                    End If
                Case ColumnKind.DateTime
                    If isNull Then
                        B(0)
                    Else
                        Dim d = CDate(v)
                        ' Every date and time goes out as datetime, rounded to 1/300 second, so
                        ' values lose the finer precision that SQL Server's datetime2 would keep.
                        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0)))
                        Dim days = CInt((d.Date - Epoch).TotalDays)
                        If ticks >= 300L * 86400 Then
                            days += 1
                            ticks = 0
                        End If
                        B(8) : I32(days) : I32(CInt(ticks))
                    End If
                Case ColumnKind.NVarChar
                    Dim data = If(isNull, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                    If c.Size >= 0 Then
                        If isNull Then U16(&HFFFF) Else U16(data.Length) : Bytes(data)
                    Else
                        Plp(data)
                    End If
                Case ColumnKind.VarBinary
                    Plp(If(isNull, Nothing, DirectCast(v, Byte())))
            End Select
        Next
    End Sub

    ''' <summary>Partially length-prefixed value: total length, one chunk, terminator.</summary>
    Private Sub Plp(ByVal data As Byte())
        If data Is Nothing Then
            mOut.Write(ULong.MaxValue)
            Return
        End If
        mOut.Write(CLng(data.Length))
        If data.Length > 0 Then I32(data.Length) : Bytes(data)
        I32(0)
    End Sub

    ''' <summary>Sends what was written as one message (packet type 4) and starts a new one.</summary>
    Public Sub Send(ByVal stream As Stream, ByVal packetSize As Integer)
        Dim data = mBuf.ToArray()
        mBuf.SetLength(0)
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + n >= data.Length
            ' The SPID bytes give 51 on every packet of every connection, where SQL Server puts
            ' each session's own ID.
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 51, CByte(id And &HFF), 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class

''' <summary>Reads the little-endian fields of one request message.</summary>
Friend Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(ByVal data As Byte())
        Me.Data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function B() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function Bytes(ByVal n As Integer) As Byte()
        Pos += n
        Return Data.Skip(Pos - n).Take(n).ToArray()
    End Function
    Public Function Ucs2(ByVal chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    ''' <summary>Skips ALL_HEADERS, which opens SQL batch and RPC requests.</summary>
    Public Sub SkipAllHeaders()
        Pos += BitConverter.ToInt32(Data, Pos)
    End Sub
    ''' <summary>A partially length-prefixed value's bytes, or Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Data, Pos)
        Pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Reads one RPC parameter value with its TYPE_INFO (MS-TDS 2.2.5.4-2.2.5.6) as the
    ''' .NET value it carries: DBNull, Long, Boolean, Double, Decimal, Date, Guid, Byte() or String.</summary>
    Public Function TypedValue() As Object
        Dim type = B()
        Select Case type
            Case &H30, &H32, &H34, &H38, &H7F ' INT1, BIT, INT2, INT4, INT8
                Dim size = If(type = &H30 OrElse type = &H32, 1, If(type = &H34, 2, If(type = &H38, 4, 8)))
                Return FixedValue(If(type = &H32, &H68, &H26), size)
            Case &H3B, &H3E : Return FixedValue(&H6D, If(type = &H3B, 4, 8))
            Case &H3D : Return FixedValue(&H6F, 8)
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 ' INTN, BITN, FLTN, DATETIMN, MONEYN, GUID
                B()
                Dim size = B()
                Return If(size = 0, DBNull.Value, FixedValue(type, size))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                B()
                B()
                Dim scale = B()
                Dim size = B()
                If size = 0 Then Return DBNull.Value
                Dim sign = B()
                Dim magnitude As New Numerics.BigInteger(Bytes(size - 1).Concat({CByte(0)}).ToArray())
                Dim d = CDec(magnitude) / CDec(Math.Pow(10, scale))
                Return If(sign = 1, d, -d)
            Case &H28 ' DATE
                Dim size = B()
                Return If(size = 0, DBNull.Value, CObj(New Date(1, 1, 1).AddDays(Bytes(3).Select(Function(x, i) CInt(x) << (8 * i)).Sum())))
            Case &H2A ' DATETIME2
                Dim scale = B()
                Dim size = B()
                If size = 0 Then Return DBNull.Value
                Dim timeBytes = Bytes(size - 3)
                Dim units = timeBytes.Select(Function(x, i) CLng(x) << (8 * i)).Sum()
                Dim days = Bytes(3).Select(Function(x, i) CInt(x) << (8 * i)).Sum()
                Return New Date(1, 1, 1).AddDays(days).AddTicks(units * CLng(Math.Pow(10, 7 - scale)))
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' (N)(VAR)CHAR, (VAR)BINARY
                Dim maxLen = U16()
                Dim isText = type <> &HA5 AndAlso type <> &HAD
                If isText Then Bytes(5)
                Dim raw As Byte()
                If maxLen = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    raw = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If raw Is Nothing Then Return DBNull.Value
                If Not isText Then Return raw
                ' Single-byte text is decoded as Latin-1 whatever the five collation bytes said.
                ' SQL Server uses the collation's code page, 1252 for SQL_Latin1_General_CP1,
                ' which differs from Latin-1 in bytes 0x80 to 0x9F.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case &H63, &H23 ' NTEXT, TEXT
                I32()
                Bytes(5)
                Dim n = I32()
                If n < 0 Then Return DBNull.Value
                Dim raw = Bytes(n)
                Return If(type = &H63, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
        End Select
        ' Types not listed, among them time, datetimeoffset, xml and table-valued parameters, are
        ' refused here, where SQL Server takes them.
        Throw New NotSupportedException(String.Format("Parameter type 0x{0:X2} is not supported by the stand-in.", type))
    End Function

    Private Function FixedValue(ByVal type As Integer, ByVal size As Integer) As Object
        Dim raw = Bytes(size)
        Select Case type
            Case &H68 : Return raw(0) <> 0
            Case &H26 : Return If(size = 1, CLng(raw(0)), If(size = 2, CLng(BitConverter.ToInt16(raw, 0)), If(size = 4, CLng(BitConverter.ToInt32(raw, 0)), BitConverter.ToInt64(raw, 0))))
            Case &H6D : Return If(size = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
            Case &H6F
                If size = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) * 10 / 3.0))
            Case &H6E
                If size = 4 Then Return BitConverter.ToInt32(raw, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4)) / 10000D
            Case Else : Return New Guid(raw)
        End Select
    End Function
End Class
