' One client connection of the SQL Server stand-in: PRELOGIN (no encryption), LOGIN7 (the user,
' password and database open a PostgreSQL connection of its own, unpooled, so that none that
' PostgreSQL ended (a database dropped and made again) is handed on; a refused one fails the
' login with SQL Server's error 18456 or 4060), SQL batches, RPC requests (sp_executesql with parameters, or
' a stored procedure by name, which runs the PostgreSQL function of that name with the parameters
' passed by name) and transaction manager requests that begin, commit or roll back a transaction
' on the PostgreSQL connection, in which the batches and RPCs between them run. Rows, row counts
' and errors come back as TDS tokens.
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql
Imports NpgsqlTypes

Friend Class Session
    Private ReadOnly mStream As Stream
    Private ReadOnly mServer As NpgsqlConnectionStringBuilder
    Private mPacketSize As Integer = 4096
    Private mDb As Backend
    ''' <summary>The last transaction descriptor handed out.</summary>
    Private mTransaction As Long

    Public Sub New(ByVal client As TcpClient, ByVal server As NpgsqlConnectionStringBuilder)
        mStream = client.GetStream()
        mServer = server
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim w As New TdsWriter()
                Select Case type
                    Case &H12 : PreLogin(w)
                    Case &H10
                        If Not Login(New TdsReader(message), w) Then
                            w.Send(mStream, mPacketSize)
                            Exit Do
                        End If
                    Case &H1
                        Dim r As New TdsReader(message)
                        r.SkipAllHeaders()
                        mDb.Run(w, r.Ucs2((message.Length - r.Pos) \ 2), New List(Of (String, Object)), False)
                    Case &H3 : Rpc(New TdsReader(message), w)
                    Case &HE : TransMgr(New TdsReader(message), w)
                    ' SQL Server cancels the running request on attention. Requests here run one
                    ' at a time, so the one before has already finished and only the acknowledging
                    ' DONE goes back.
                    Case &H6 : w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ATTN, 0, 0)
                    Case Else
                        w.Error(40000, 16, "The stand-in does not take TDS message type " & type & ".")
                        w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
                End Select
                w.Send(mStream, mPacketSize)
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine("Session ended: {0}", ex)
        Finally
            mStream.Dispose()
            mDb?.Dispose()
        End Try
    End Sub

    ''' <summary>Reads packets up to the one marked end of message; Nothing when the client left.</summary>
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim payload = ReadExact(header(2) * 256 + header(3) - 8)
            If payload Is Nothing Then Return Nothing
            body.Write(payload, 0, payload.Length)
            ' Only the end-of-message bit of the status byte counts. The reset-connection bit that
            ' SqlClient sets on a reused pooled connection is ignored, so session state carries
            ' over where SQL Server would reset it.
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = mStream.Read(buf, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return buf
    End Function

    ''' <summary>Answers version 11.0, encryption not supported, no instance, no MARS.</summary>
    Private Sub PreLogin(ByVal w As TdsWriter)
        Dim options = {(0, New Byte() {11, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (4, New Byte() {0})}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.B(o.Item1)
            w.Bytes({CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Item2.Length)})
            offset += o.Item2.Length
        Next
        w.B(&HFF)
        For Each o In options
            w.Bytes(o.Item2)
        Next
    End Sub

    Private Function Login(ByVal r As TdsReader, ByVal w As TdsWriter) As Boolean
        r.Pos = 8
        Dim packetSize = r.I32()
        If packetSize < 512 Then packetSize = 4096
        Dim field = Function(index As Integer) As Byte()
                        r.Pos = 36 + index * 4
                        Dim offset = r.U16(), length = r.U16()
                        r.Pos = offset
                        Return r.Bytes(length * 2)
                    End Function
        Dim user = Text.Encoding.Unicode.GetString(field(1))
        ' Each password byte is nibble-swapped and XORed with 0xA5.
        Dim password = Text.Encoding.Unicode.GetString(field(2).Select(Function(x) CByte((((x Xor &HA5) << 4) And &HF0) Or ((x Xor &HA5) >> 4))).ToArray())
        Dim database = Text.Encoding.Unicode.GetString(field(8))
        Dim cs As New NpgsqlConnectionStringBuilder(mServer.ConnectionString) With {
            .Username = user, .Password = password, .Database = If(database = "", user, database), .Options = "-c DateStyle=ISO,MDY", .Pooling = False}
        Try
            mDb = New Backend(New NpgsqlConnection(cs.ConnectionString))
        Catch ex As PostgresException When ex.SqlState = "3D000"
            w.Error(4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database))
            w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
            Return False
        Catch ex As Exception
            Console.Error.WriteLine("Login of {0} refused: {1}", user, ex.Message)
            w.Error(18456, 14, String.Format("Login failed for user '{0}'.", user))
            w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
            Return False
        End Try
        w.EnvChange(1, cs.Database, "master")
        w.CollationChange()
        w.EnvChange(2, "us_english", "")
        w.LoginAck()
        w.EnvChange(4, packetSize.ToString(), mPacketSize.ToString())
        w.Done(TdsWriter.TOKEN_DONE, 0, 0, 0)
        mPacketSize = packetSize
        Return True
    End Function

    Private Sub Rpc(ByVal r As TdsReader, ByVal w As TdsWriter)
        r.SkipAllHeaders()
        While Not r.AtEnd
            Dim nameLength = r.U16()
            Dim procId = If(nameLength = &HFFFF, r.U16(), 0)
            Dim name = If(nameLength = &HFFFF, "", r.Ucs2(nameLength))
            r.U16() ' option flags
            Dim params As New List(Of (String, Object))
            Try
                While Not r.AtEnd AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80
                    Dim paramName = r.Ucs2(r.B()).TrimStart("@"c)
                    ' The status byte, which marks output parameters, is passed over: no
                    ' RETURNVALUE token ever comes back, unlike SQL Server.
                    r.B() ' status flags
                    params.Add((paramName, r.TypedValue()))
                End While
            Catch ex As NotSupportedException
                w.Error(40000, 16, ex.Message)
                w.Done(TdsWriter.TOKEN_DONEPROC, TdsWriter.DONE_ERROR, 0, 0)
                Return
            End Try
            If Not r.AtEnd Then r.B()
            Dim ok As Boolean
            ' Of the system procedure IDs only 10, sp_executesql, runs. SQL Server also runs the
            ' others, such as sp_prepexec, which get an error here.
            If procId = 10 OrElse name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                ' The second argument, the parameter declarations, is dropped. Values go in with
                ' the types they arrived with, not converted to the declared ones as SQL Server
                ' does.
                ok = mDb.Run(w, CStr(params(0).Item2), params.Skip(2).ToList(), True)
            ElseIf name <> "" Then
                ok = mDb.CallFunction(w, name, params)
            Else
                w.Error(40000, 16, "The stand-in runs no system procedure " & procId & ".")
            End If
            ' The return status is always 0, where SQL Server sends the procedure's RETURN value.
            If ok Then w.ReturnStatus(0)
            w.Done(TdsWriter.TOKEN_DONEPROC, If(ok, 0, TdsWriter.DONE_ERROR) Or If(r.AtEnd, 0, TdsWriter.DONE_MORE), 0, 0)
        End While
    End Sub

    ''' <summary>TM_BEGIN_XACT (5, with the isolation level) answered with a new transaction
    ''' descriptor, TM_COMMIT_XACT (7) and TM_ROLLBACK_XACT (8) with the one that ended.</summary>
    Private Sub TransMgr(ByVal r As TdsReader, ByVal w As TdsWriter)
        r.SkipAllHeaders()
        Dim request = r.U16()
        Try
            Select Case request
                Case 5
                    mDb.Begin({Data.IsolationLevel.Unspecified, Data.IsolationLevel.ReadUncommitted, Data.IsolationLevel.ReadCommitted,
                               Data.IsolationLevel.RepeatableRead, Data.IsolationLevel.Serializable, Data.IsolationLevel.Snapshot}(r.B()))
                    mTransaction += 1
                    w.TransactionChange(8, mTransaction)
                Case 7, 8
                    mDb.End(request = 7)
                    w.TransactionChange(If(request = 7, 9, 10), mTransaction)
                ' Other requests, such as TM_SAVE_XACT for a savepoint, get an error here, while
                ' SQL Server takes them.
                Case Else
                    Throw New NotSupportedException("The stand-in does not take transaction manager request " & request & ".")
            End Select
            w.Done(TdsWriter.TOKEN_DONE, 0, 0, 0)
        Catch ex As Exception
            w.Error(50000, 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
        End Try
    End Sub
End Class

''' <summary>A client's PostgreSQL connection, with the declared names and types of the columns
''' (kept as column comments by the translated CREATE TABLE).</summary>
Friend Class Backend
    Implements IDisposable

    Private ReadOnly mConn As NpgsqlConnection
    ''' <summary>The client's open transaction, or Nothing.</summary>
    Private mTx As NpgsqlTransaction
    Private mDeclared As New Dictionary(Of (UInteger, Short), String())
    Private mDateTimeColumns As New HashSet(Of String)
    Private mByName As New Dictionary(Of String, String)

    Public Sub New(ByVal conn As NpgsqlConnection)
        mConn = conn
        mConn.Open()
        LoadDeclared()
    End Sub

    Private Sub LoadDeclared()
        mDeclared.Clear()
        mDateTimeColumns.Clear()
        mByName.Clear()
        Using cmd As New NpgsqlCommand("SELECT objoid, objsubid, description FROM pg_description " &
                                       "WHERE classoid = 'pg_class'::regclass AND objsubid > 0", mConn)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim parts = rd.GetString(2).Split(" "c)
                    mDeclared((CUInt(rd.GetValue(0)), CShort(rd.GetInt32(1)))) = parts
                    mByName(parts(0).ToLowerInvariant()) = parts(0)
                    If parts.Length > 1 AndAlso parts(1) = "datetime" Then mDateTimeColumns.Add(parts(0).ToLowerInvariant())
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Runs one batch; params are (name, value) pairs for @name. In an RPC, statement
    ''' counts go out as DONEINPROC and the caller ends the message.</summary>
    Public Function Run(ByVal w As TdsWriter, ByVal sql As String, ByVal params As List(Of (String, Object)), ByVal inProc As Boolean) As Boolean
        Dim statements = Dialect.Translate(sql, mDateTimeColumns)
        Dim spellings = Dialect.Spellings(sql)
        Dim token = If(inProc, TdsWriter.TOKEN_DONEINPROC, TdsWriter.TOKEN_DONE)
        Dim last = statements.FindLastIndex(Function(s) Not s.Internal)
        If last < 0 AndAlso Not inProc Then w.Done(token, 0, 0, 0)
        For i = 0 To statements.Count - 1
            Dim s = statements(i)
            Dim more = If(i < last OrElse inProc, TdsWriter.DONE_MORE, 0)
            Dim mark = w.Length
            Try
                Using batch As New NpgsqlBatch(mConn)
                    Dim cmd As New NpgsqlBatchCommand(s.Text)
                    For Each p In params
                        cmd.Parameters.Add(ToParameter(p.Item1, p.Item2))
                    Next
                    batch.BatchCommands.Add(cmd)
                    Using rd = batch.ExecuteReader()
                        If Not s.Internal Then SendRows(w, rd, spellings)
                    End Using
                    If s.Internal Then Continue For
                    Dim curCmd = 0, status = more
                    Select Case cmd.StatementType
                        Case StatementType.Select : curCmd = &HC1
                        Case StatementType.Insert, StatementType.CreateTableAs : curCmd = &HC3
                        Case StatementType.Delete : curCmd = &HC4
                        Case StatementType.Update : curCmd = &HC5
                    End Select
                    If curCmd <> 0 Then status = status Or TdsWriter.DONE_COUNT
                    w.Done(token, status, curCmd, CLng(cmd.Rows))
                End Using
            Catch ex As Exception
                w.Length = mark
                ' Every error carries severity 16, where SQL Server gives some of the mapped
                ' numbers other severities, such as 14 for duplicate key 2627 and 13 for deadlock
                ' victim 1205.
                w.Error(ErrorNumber(ex), 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
                w.Done(token, TdsWriter.DONE_ERROR Or If(inProc, TdsWriter.DONE_MORE, 0), 0, 0)
                ' The first failing statement ends the batch, where SQL Server goes on with the
                ' next statement after statement-level errors such as a duplicate key or a NULL
                ' into NOT NULL.
                Return False
            End Try
        Next
        If statements.Any(Function(s) s.Text.StartsWith("COMMENT ON COLUMN")) Then LoadDeclared()
        Return True
    End Function

    ''' <summary>Begins the client's transaction, in which what the client sends runs until End.</summary>
    Public Sub Begin(ByVal level As Data.IsolationLevel)
        mTx = mConn.BeginTransaction(level)
    End Sub

    ''' <summary>Commits or rolls back the client's transaction.</summary>
    Public Sub [End](ByVal commit As Boolean)
        Using tx = mTx
            mTx = Nothing
            If commit Then tx.Commit() Else tx.Rollback()
        End Using
    End Sub

    ''' <summary>Runs the function named like the procedure, arguments by name, in a transaction
    ''' (the client's, when one is open) whose table statistics before and after give the rows it
    ''' inserted, updated or deleted.</summary>
    Public Function CallFunction(ByVal w As TdsWriter, ByVal name As String, ByVal params As List(Of (String, Object))) As Boolean
        Const Touched = "SELECT coalesce(sum(n_tup_ins + n_tup_upd + n_tup_del), 0)::bigint FROM pg_stat_xact_user_tables"
        Dim args = String.Join(", ", params.Select(Function(p) p.Item1 & " => @" & p.Item1))
        Dim mark = w.Length
        Try
            Using tx = If(mTx Is Nothing, mConn.BeginTransaction(), Nothing)
                Dim before = CLng(New NpgsqlCommand(Touched, mConn).ExecuteScalar())
                Using cmd As New NpgsqlCommand("SELECT * FROM " & name & "(" & args & ")", mConn)
                    For Each p In params
                        cmd.Parameters.Add(ToParameter(p.Item1, p.Item2))
                    Next
                    Using rd = cmd.ExecuteReader()
                        If rd.FieldCount = 1 AndAlso rd.GetDataTypeName(0) = "void" Then
                            While rd.Read()
                            End While
                        Else
                            Dim n = SendRows(w, rd, Dialect.Spellings(name))
                            w.Done(TdsWriter.TOKEN_DONEINPROC, TdsWriter.DONE_MORE Or TdsWriter.DONE_COUNT, &HC1, n)
                        End If
                    End Using
                End Using
                Dim after = CLng(New NpgsqlCommand(Touched, mConn).ExecuteScalar())
                tx?.Commit()
                ' SQL Server sends a count for each statement of a procedure. Here one DONEINPROC
                ' carries the sum of rows inserted, updated and deleted, marked as an update.
                If after > before Then w.Done(TdsWriter.TOKEN_DONEINPROC, TdsWriter.DONE_MORE Or TdsWriter.DONE_COUNT, &HC5, after - before)
            End Using
            Return True
        Catch ex As Exception
            w.Length = mark
            ' 2812: could not find stored procedure
            w.Error(If(TryCast(ex, PostgresException)?.SqlState = "42883", 2812, ErrorNumber(ex)), 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            Return False
        End Try
    End Function

    Private Shared Function ToParameter(ByVal name As String, ByVal value As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter(name, If(TypeOf value Is Boolean, If(CBool(value), "1", "0"), value))
        ' Text (and bit) goes untyped, so PostgreSQL converts it to what it meets, as SQL Server does.
        If TypeOf value Is String OrElse TypeOf value Is Boolean OrElse TypeOf value Is DBNull Then p.NpgsqlDbType = NpgsqlDbType.Unknown
        Return p
    End Function

    ''' <summary>SQL Server's numbers for the errors that callers tell apart.</summary>
    Private Shared Function ErrorNumber(ByVal ex As Exception) As Integer
        Select Case TryCast(ex, PostgresException)?.SqlState
            Case "42601" : Return 102   ' syntax error
            Case "42P01" : Return 208   ' invalid object name
            Case "42703" : Return 207   ' invalid column name
            Case "23505" : Return 2627  ' duplicate key
            Case "23502" : Return 515   ' NULL into NOT NULL
            Case "22001" : Return 8152  ' string would be truncated
            Case "22007", "22008" : Return 242 ' datetime out of range
            Case "40P01" : Return 1205  ' deadlock victim
            Case Else : Return 50000
        End Select
    End Function

    ''' <summary>Sends COLMETADATA and the rows when the statement returned any; the row count.</summary>
    Private Function SendRows(ByVal w As TdsWriter, ByVal rd As NpgsqlDataReader, ByVal spellings As Dictionary(Of String, String)) As Long
        If rd.FieldCount = 0 Then Return 0
        Dim cols As New List(Of ColumnOut)
        Dim schema = rd.GetColumnSchema()
        For i = 0 To rd.FieldCount - 1
            Dim c As New ColumnOut With {.Name = rd.GetName(i), .Kind = ColumnKind.NVarChar, .Size = -1}
            Dim declared As String() = Nothing
            If schema(i).TableOID <> 0 AndAlso mDeclared.TryGetValue((schema(i).TableOID, CShort(If(schema(i).ColumnAttributeNumber, 0))), declared) Then
                c.Name = declared(0)
            ElseIf c.Name = "?column?" Then
                c.Name = ""
            ElseIf spellings.ContainsKey(c.Name) Then
                c.Name = spellings(c.Name)
            ElseIf mByName.ContainsKey(c.Name) Then
                c.Name = mByName(c.Name)
            End If
            Dim t = rd.GetFieldType(i)
            If t Is GetType(Boolean) OrElse (declared IsNot Nothing AndAlso declared.Length > 1 AndAlso declared(1) = "bit") Then
                c.Kind = ColumnKind.Bit
            ElseIf t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Byte) Then
                c.Kind = ColumnKind.Int
                c.Size = Runtime.InteropServices.Marshal.SizeOf(t)
            ElseIf t Is GetType(Single) OrElse t Is GetType(Double) OrElse t Is GetType(Decimal) Then
                c.Kind = ColumnKind.Float
                c.Size = If(t Is GetType(Single), 4, 8)
            ElseIf t Is GetType(Date) Then
                c.Kind = ColumnKind.DateTime
            ElseIf t Is GetType(Byte()) Then
                c.Kind = ColumnKind.VarBinary
            ElseIf If(schema(i).ColumnSize, 0) > 0 AndAlso schema(i).ColumnSize <= 4000 Then
                c.Size = CInt(schema(i).ColumnSize)
            End If
            cols.Add(c)
        Next
        w.ColMetadata(cols)
        Dim n As Long = 0
        While rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            w.Row(cols, values)
            n += 1
        End While
        Return n
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mConn.Dispose()
    End Sub
End Class
