' Wraps a single ODBC connection for derived classes and runs SQL text against it. OpenDatabase
' creates the shared connection and CloseDatabase discards it, so it must succeed before any
' Execute method is called: those methods SyncLock on the connection, which throws at run time
' when it is Nothing. Failures are logged through LogException rather than thrown, and the Execute
' methods return -1, Nothing or 0 instead. The shared AsValueString overloads turn values into SQL
' literals for building command text, and GetStringValue and GetIntegerValue map DBNull read back
' from results to caller defaults.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.Odbc

Namespace Data
Public MustInherit Class ODBCConnectionManager
  ''' <summary>
  ''' Formatting with this under the invariant culture gives year-month-day, a literal T, then a
  ''' 24-hour time with milliseconds.
  ''' </summary>
  Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

  ''' <summary>
  ''' Nothing whenever no connection is open, including after OpenDatabase fails.
  ''' </summary>
  Protected mOdbcConnection As OdbcConnection

  Public ReadOnly Property IsOpen As Boolean
    Get
      If mOdbcConnection Is Nothing OrElse mOdbcConnection.State <> ConnectionState.Open Then Return False
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Any previous connection is closed first, so each call leaves at most one connection. On
  ''' failure the field stays Nothing and IsOpen reports False.
  ''' </summary>
  Public Sub OpenDatabase(ConnectionString As String)
    If mOdbcConnection IsNot Nothing Then
      mOdbcConnection.Close()
      mOdbcConnection = Nothing
    End If
    Try
      mOdbcConnection = New OdbcConnection(ConnectionString)
      mOdbcConnection.Open()
    Catch ex As Exception
      mOdbcConnection = Nothing
      LogException(ex, Nothing)
    End Try
  End Sub

  Public Sub CloseDatabase()
    If mOdbcConnection IsNot Nothing Then
      mOdbcConnection.Close()
      mOdbcConnection = Nothing
    End If
  End Sub

  Public Function ExecuteNonQuery(CmdText As String) As Integer
    Dim Res As Integer = -1
    ' Locking on the connection object serializes commands issued on it from different threads.
    SyncLock mOdbcConnection
      Dim Retry As Boolean = False
      Dim RetryCount As Integer = 0
      Do
        Retry = False
        Try
          RetryCount += 1
          Using OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand()
            OdbcCmd.CommandText = CmdText
            Res = OdbcCmd.ExecuteNonQuery()
          End Using
        Catch ex As OdbcException
          ' RetryCount is 1 on the first attempt, so a matching error sleeps and retries once; if
          ' the retry fails the same way, RetryCount is 2 and the error is logged.
          If ex.Errors.Count > 0 AndAlso ex.Errors(0).NativeError = 1205 AndAlso RetryCount < 2 Then
            ' Deadlock victim, 1st retry, wait 200-500 ms and retry.
            System.Threading.Thread.Sleep(New System.Random().Next(200, 500))
            Retry = True
          Else
            LogException(ex, CmdText)
          End If
        Catch ex As Exception
          LogException(ex, CmdText)
        End Try
      Loop While Retry
    End SyncLock
    ' Still -1 when every attempt failed; otherwise the affected row count from the driver.
    Return Res
  End Function

  ''' <summary>
  ''' The caller builds and keeps the command, so parameters it has already added are reused on the
  ''' retry; only CommandText is set here, on each attempt.
  ''' </summary>
  Public Function ExecuteNonQuery(OdbcCmd As OdbcCommand, CmdText As String) As Integer
    Dim Res As Integer = -1
    SyncLock mOdbcConnection
      Dim Retry As Boolean = False
      Dim RetryCount As Integer = 0
      Do
        Retry = False
        Try
          RetryCount += 1
          OdbcCmd.CommandText = CmdText
          Res = OdbcCmd.ExecuteNonQuery()
        Catch ex As OdbcException
          If ex.Errors.Count > 0 AndAlso ex.Errors(0).NativeError = 1205 AndAlso RetryCount < 2 Then
            ' Deadlock victim, 1st retry, wait 200-500 ms and retry.
            System.Threading.Thread.Sleep(New System.Random().Next(200, 500))
            Retry = True
          Else
            LogException(ex, CmdText)
          End If
        Catch ex As Exception
          LogException(ex, CmdText)
        End Try
      Loop While Retry
    End SyncLock
    Return Res
  End Function

  Public Function ExecuteSingleItemQuery(CmdText As String) As Object
    Dim Res As Object = Nothing
    SyncLock mOdbcConnection
      Try
        Using CountCmd As OdbcCommand = mOdbcConnection.CreateCommand()
        CountCmd.CommandText = CmdText
        ' The Finally below closes the reader on every path once it has been created.
        Dim Reader As OdbcDataReader = CType(CountCmd.ExecuteReader(), OdbcDataReader)
        Try
          If Reader.Read() Then
            Try
              ' Only the first column of the first row is returned; an empty result leaves
              ' Nothing.
              Res = Reader(0)
            Catch ex As Exception
              Res = Nothing ' Shouldn't throw exception but if it does return nothing.
              LogException(ex, CmdText)
            End Try
          End If
        Catch ex As Exception
          LogException(ex, CmdText)
        Finally
          Reader.Close()
        End Try
        End Using
      Catch ex As Exception
        LogException(ex, CmdText)
      End Try
    End SyncLock
    Return Res
  End Function

  ''' <summary>
  ''' Nothing (an error or no row) and values CInt cannot convert, such as DBNull, all give 0.
  ''' </summary>
  Public Function ExecuteCountQuery(CmdText As String) As Integer
    Dim Res As Integer = 0
    Try
      Dim CountObj As Object = ExecuteSingleItemQuery(CmdText)
      If CountObj IsNot Nothing Then
        Try
          Res = CInt(CountObj)
        Catch ex As Exception
          Res = 0
        End Try
      Else
        Res = 0
      End If
    Catch ex As Exception
      LogException(ex, CmdText)
    End Try
    Return Res
  End Function


  ' Escape quotes in string and restrict it's size.
  Public Shared Function AsValueString(StrVal As String, MaxLength As Integer, AllowNulls As Boolean) As String
    ' Truncation happens before escaping, so the literal can be longer than MaxLength. For
    ' example, O'Neil with MaxLength 3 becomes O'N, then 'O''N'.
    Dim Res As String = "''"
    If StrVal IsNot Nothing Then
      If StrVal.Length > MaxLength Then
        StrVal = StrVal.Substring(0, MaxLength)
      End If
      Res = "'" & StrVal.Replace("'", "''") & "'"
    ElseIf AllowNulls Then
      Res = "NULL"
    Else
      Res = "''"
    End If
    Return Res
  End Function

  Public Shared Function AsValueString(CharVal As Char, AllowNulls As Boolean) As String
    Dim Res As String = "''"
    ' Chr(0) stands for no value and becomes NULL or an empty literal.
    If CharVal <> Chr(0) Then
      Res = "'" & CStr(CharVal).Replace("'", "''") & "'"
    ElseIf AllowNulls Then
      Res = "NULL"
    Else
      Res = "''"
    End If
    Return Res
  End Function


  Public Shared Function AsValueString(BoolVal As Boolean) As String
    ' Booleans become 1 or 0 rather than a quoted word.
    Return CStr(IIf(BoolVal, 1, 0))
  End Function

  Public Shared Function AsValueString(IntVal As Integer) As String
    Return IntVal.ToString()
  End Function

  Public Shared Function AsValueString(LongVal As Long) As String
    Return LongVal.ToString()
  End Function

  Public Shared Function AsValueString(UIntVal As UInteger) As String
    Return UIntVal.ToString()
  End Function

  Public Shared Function AsValueString(ULongVal As ULong) As String
    Return ULongVal.ToString()
  End Function

  Public Shared Function AsValueString(DateTimeVal As DateTime, Optional DateFmt As String = FULL_DATETIME_FORMAT) As String
    ' The quoted result can be placed directly in SQL text.
    Return "'" & DateTimeVal.ToString(DateFmt, System.Globalization.CultureInfo.InvariantCulture) & "'"
  End Function


  Public Shared Function GetStringValue(Item As Object, NULLValue As String) As String
    If Convert.IsDBNull(Item) Then Return NULLValue
    Return CStr(Item)
  End Function

  Public Shared Function GetIntegerValue(Item As Object, NULLValue As Integer) As Integer
    If Convert.IsDBNull(Item) Then Return NULLValue
    Return CInt(Item)
  End Function

  ''' <summary>
  ''' For ODBC errors this logs the error count, then each error with its zero-based index, then the
  ''' command text when one is given. Other exceptions log only their message.
  ''' </summary>
  Public Sub LogException(Ex As Exception, CmdText As String)
    Dim OdbcExp As OdbcException = TryCast(Ex, OdbcException)
    If OdbcExp IsNot Nothing Then
      Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "ODBCConnectionManager ({0}): OdbcException: Count={1}", System.Threading.Thread.CurrentThread.Name, OdbcExp.Errors.Count)
      Dim Ofs As Integer = 0
      For Each oe As OdbcError In OdbcExp.Errors
        Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "ODBCConnectionManager ({0}): OdbcException: {1}, SQLState={2}, NativeError={3}, Message={4}", System.Threading.Thread.CurrentThread.Name, Ofs, oe.SQLState, oe.NativeError, oe.Message)
        Ofs += 1
      Next
      If CmdText IsNot Nothing Then
        Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "ODBCConnectionManager ({0}): OdbcException: ODBC Command = '{1}'", System.Threading.Thread.CurrentThread.Name, CmdText)
      End If
    Else
      ' Log none Odbc exceptions.
      Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "ODBCConnectionManager ({0}): Exception: {1}", System.Threading.Thread.CurrentThread.Name, Ex.Message)
    End If
  End Sub
End Class
End Namespace
