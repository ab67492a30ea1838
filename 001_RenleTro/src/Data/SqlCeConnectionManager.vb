Imports System.Threading
Imports System.Globalization
Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Data.SqlServerCe

Imports RenleTro.Logger


Namespace Data
   ''' <summary>
   ''' Base for managers holding one shared compact-database connection. Non-query and single-value
   ''' calls serialize on mLockObject; ExecuteQuery does not take the lock.
   ''' </summary>
   Public MustInherit Class SqlCeConnectionManager

      ''' <summary>
      ''' The parsable full date time format to use when sending a Datetime value to the database
      ''' </summary>
      ''' <remarks></remarks>
      Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

#Region " Protected Member Variables "

      Protected mLockObject As New Object()

      ''' <summary>
      ''' Holds the Current Database Connection
      ''' </summary>
      ''' <remarks></remarks>
      Protected mSqlConnection As SqlCeConnection
#End Region


      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Checks to see if the SQL Connection Object is Open
      ''' </summary>
      ''' <value></value>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public ReadOnly Property IsOpen() As Boolean
         Get
            If (mSqlConnection Is Nothing) OrElse (mSqlConnection.State <> ConnectionState.Open) Then Return False
            Return True
         End Get
      End Property

      ''' <summary>
      ''' Open the Database
      ''' </summary>
      ''' <param name="ConnectionString">The connection string to open</param>
      ''' <remarks></remarks>
      Public Sub OpenDatabase(ByVal ConnectionString As String)
         ' Any earlier connection is closed first, so one instance never holds two connections.
         If (mSqlConnection IsNot Nothing) Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
         End If
         Try
            mSqlConnection = New SqlCeConnection(ConnectionString)
            mSqlConnection.Open()
         Catch ex As Exception
            ' A failed open is logged, not thrown. The connection stays Nothing and IsOpen reports
            ' False, so callers must check it.
            mSqlConnection = Nothing
            LogException(ex, Nothing)
         End Try
      End Sub

      ''' <summary>
      ''' Close the SQL data for access.
      ''' </summary>
      ''' <remarks></remarks>
      Public Sub CloseDatabase()
         If Not (mSqlConnection Is Nothing) Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
         End If
      End Sub

      ''' <summary>
      ''' Execute a Database Query
      ''' </summary>
      ''' <param name="CmdText">The SQL Query to execute</param>
      ''' <returns>A SQL Reader if the execution succeeded, otherwise null</returns>
      ''' <remarks></remarks>
      Public Function ExecuteQuery(ByVal CmdText As String) As SqlCeDataReader
         ' Neither locked nor guarded. A missing connection or a failing command throws to the
         ' caller, and the caller must close the returned reader before the connection is reused.
         Dim SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
         SqlCmd.CommandText = CmdText
         Return SqlCmd.ExecuteReader()
      End Function

      ''' <summary>
      ''' Execute a Database NON-Query (ie. INSERT SQL)
      ''' </summary>
      ''' <param name="CmdText">The SQL Non-Query to execute</param>
      ''' <returns>The Number of records affected (-1 if unknown or error)</returns>
      ''' <remarks></remarks>
      Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
         ' Stays -1 when no attempt succeeds, since errors are logged here and not rethrown.
         Dim retval As Integer = -1

         ' Iterate until it works or we fail
         SyncLock mLockObject
            Dim TryAgain As Boolean = False
            Dim Attempts As Integer = 0
            ' Runs at most twice. Native error 1205, treated as a deadlock, retries once on the
            ' first attempt; any other error, or 1205 again, is logged and ends the loop.
            Do
               Try
                  Attempts += 1
                  TryAgain = False

                  ' Create a SQL Non-Query Command
                  Using SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
                  SqlCmd.CommandText = CmdText

                  ' Execute the command
                  retval = SqlCmd.ExecuteNonQuery()
                  End Using

               Catch SqlEx As SqlCeException
                  ' Catch Deadlock Exceptions, Sleep briefly, and try again
                  If (SqlEx.NativeError = 1205) And (Attempts < 2) Then
                     ' A random pause of 200 to 499 ms (the upper bound is exclusive) keeps
                     ' colliding callers from retrying in step. The lock is held while sleeping,
                     ' so other callers of this instance wait too.
                     Thread.Sleep(New Random().Next(200, 500))
                     TryAgain = True
                  Else
                     LogException(SqlEx, CmdText)
                  End If

               Catch ex As Exception
                  LogException(ex, CmdText)
               End Try
            Loop While TryAgain
         End SyncLock

         Return retval
      End Function

      ''' <summary>
      ''' Execute a Database NON-Query (ie. INSERT SQL)
      ''' </summary>
      ''' <param name="SqlCmd">The SQL Command (ie. with Parameterss) to execute</param>
      ''' <param name="CmdText">The SQL Non-Query to execute</param>
      ''' <returns>The Number of records affected (-1 if unknown or error)</returns>
      ''' <remarks></remarks>
      Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCeCommand, ByVal CmdText As String) As Integer
         ' Connection, parameters and any transaction stay as the caller set them; only
         ' CommandText is overwritten.
         Dim retval As Integer = -1

         ' Iterate until it works or we fail
         SyncLock mLockObject
            Dim TryAgain As Boolean = False
            Dim Attempts As Integer = 0
            ' Same retry rule as the text overload: one extra attempt after native error 1205,
            ' otherwise log and return -1.
            Do
               Try
                  Attempts += 1
                  TryAgain = False

                  ' Create a SQL Non-Query Command
                  SqlCmd.CommandText = CmdText

                  ' Execute the command
                  retval = SqlCmd.ExecuteNonQuery()

               Catch SqlEx As SqlCeException
               ' Catch Deadlock Exceptions, Sleep briefly, and try again
                  If (SqlEx.NativeError = 1205) And (Attempts < 2) Then
                     Thread.Sleep(New Random().Next(200, 500))
                     TryAgain = True
                  Else
                     LogException(SqlEx, CmdText)
                  End If

               Catch ex As Exception
                  LogException(ex, CmdText)
               End Try
            Loop While TryAgain
         End SyncLock

         Return retval
      End Function

      ''' <summary>
      ''' Execute a Database Single Row, Single Value Query
      ''' </summary>
      ''' <param name="CmdText">The SQL Query to execute</param>
      ''' <returns>The Single Item Result if succeeded, otherwise NULL</returns>
      ''' <remarks></remarks>
      Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
         ' Returns the first column of the first row. Nothing means no rows or an error; a
         ' database NULL comes back as DBNull, not Nothing.
         Dim ReturnObj As Object = Nothing
         SyncLock mLockObject
            Try
               Using SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
               SqlCmd.CommandText = CmdText

               Dim SqlReader As SqlCeDataReader = SqlCmd.ExecuteReader

               Try
                  If SqlReader.Read Then
                     Try
                        ReturnObj = SqlReader.Item(0)
                     Catch ex As Exception
                        ReturnObj = Nothing
                        LogException(ex, CmdText)
                     End Try
                  End If
               Catch ex As Exception
                  LogException(ex, CmdText)
               Finally
                  ' Runs even when reading throws, so the reader never stays open on the shared
                  ' connection.
                  SqlReader.Close()
               End Try
               End Using

            Catch ex As Exception
               ' Also catches a failing ExecuteReader, in which case no reader was created and the
               ' inner Finally never ran.
               LogException(ex, CmdText)
            End Try
         End SyncLock

         Return ReturnObj
      End Function

      ''' <summary>
      ''' Execute a Database Count Query 
      ''' </summary>
      ''' <param name="CmdText">The SQL Non-Query to execute</param>
      ''' <returns>The count( expression ) value (0 if unknown or error)</returns>
      ''' <remarks></remarks>
      Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
         Return ExecuteSingleIntegerQuery(CmdText)
      End Function

      ''' <summary>
      ''' Execute a Database Single Row, Single Value Count Query
      ''' </summary>
      ''' <param name="CmdText">The SQL Non-Query (Single Value Query) to execute</param>
      ''' <returns>The single item result if valid, otherwise 0</returns>
      ''' <remarks></remarks>
      Public Function ExecuteSingleIntegerQuery(ByVal CmdText As String) As Integer
         ' Returns 0 for no row, DBNull, a value CInt cannot convert or that overflows Integer,
         ' and any error. A 0 result therefore cannot be told apart from a real zero count.
         Dim retval As Integer = 0
         Try
            Dim ReturnObj As Object = Me.ExecuteSingleItemQuery(CmdText)
            If (ReturnObj IsNot Nothing) Then
               Try
                  ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                  retval = CInt(ReturnObj)
               Catch ex As Exception
                  retval = 0
               End Try
            Else
               retval = 0
            End If
         Catch ex As Exception
            LogException(ex, CmdText)
         End Try

         Return retval
      End Function


      ''' <summary>
      ''' Convert a String Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="StrVal">String Value to Convert</param>
      ''' <param name="MaxLength">Maximum Length of Data Field (to ensure no SQL error if too long)</param>
      ''' <param name="AllowNulls">True to Allow Insertion of NULL Values</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, _
                                           ByVal AllowNulls As Boolean) As String
         Dim retval As String = "''"
         If (StrVal IsNot Nothing) Then
            ' Truncation happens before quotes are doubled, so MaxLength counts stored characters:
            ' "O'Brien" with MaxLength 3 becomes 'O''B'. A negative MaxLength makes Substring
            ' throw.
            If (StrVal.Length > MaxLength) Then StrVal = StrVal.Substring(0, MaxLength)
            ' Doubling single quotes keeps the value inside one SQL string literal.
            retval = "'" & StrVal.Replace("'", "''") & "'"
         ElseIf (AllowNulls) Then
            retval = "NULL"
         Else
            ' Without AllowNulls a missing string is stored as an empty string, never as NULL.
            retval = "''"
         End If

         Return retval
      End Function

      ''' <summary>
      ''' Convert a Character Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="CharVal">The Character to Convert</param>
      ''' <param name="AllowNulls">True to Allow Insertion of NULL Values</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
         Dim retval As String = "''"
         ' The character with code 0 stands for no value and follows the same NULL or empty rules
         ' as a missing string.
         If (AscW(CharVal) <> 0) Then
            retval = "'" & CStr(CharVal).Replace("'", "''") & "'"
         ElseIf (AllowNulls) Then
            retval = "NULL"
         Else
            retval = "''"
         End If

         Return retval
      End Function

      ''' <summary>
      ''' Convert a Boolean Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="BoolVal">Boolean Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
         ' Written unquoted as 1 or 0 so it can be used directly as a bit value.
         Return CStr(IIf(BoolVal, 1, 0)) ' Sql is 1 or 0
      End Function

      ''' <summary>
      ''' Convert an Integer Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="IntVal">Integer Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal IntVal As Integer) As String
         Return IntVal.ToString()
      End Function

      ''' <summary>
      ''' Convert a Long Integer Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="LongVal">Integer Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal LongVal As Long) As String
         Return LongVal.ToString()
      End Function

      ''' <summary>
      ''' Convert a Unsigned Integer Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="UIntVal">Integer Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
         Return UIntVal.ToString()
      End Function

      ''' <summary>
      ''' Convert a Unsigned Long Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="ULongVal">Integer Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
         Return ULongVal.ToString()
      End Function

      ''' <summary>
      ''' Convert a DateTime Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="DateTimeVal">DateTime Value to Convert</param>
      ''' <param name="DateFmt">Use this if specialized formatting is needed, uses full date/time if unspecified.</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal DateTimeVal As System.DateTime, _
                                           Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT) As String
         ' Output is quoted, uses a 24-hour clock with milliseconds and a literal T separator, and
         ' writes no time zone or offset, so the value's Kind is lost. A custom DateFmt result is
         ' placed between the quotes without escaping.
         Return "'" & DateTimeVal.ToString(DateFmt, CultureInfo.InvariantCulture) & "'"
      End Function

      ''' <summary>
      ''' Convert a SQL DBNull Item to the NULL Value provided
      ''' </summary>
      ''' <param name="Item">The SQL Data to Test to see if it's DBNull</param>
      ''' <param name="NULLValue">The value to return if the Item is DBNull</param>
      ''' <returns>The String value if the Item isn't DBNull, the NULLValue if the Item IS DBNull</returns>
      ''' <remarks></remarks>
      Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
         Dim retval As String

         ' Only DBNull maps to NULLValue; every other value, numbers included, goes through CStr.
         If Convert.IsDBNull(Item) Then
            retval = NULLValue
         Else
            retval = CStr(Item)
         End If

         Return retval
      End Function

      ''' <summary>
      ''' Convert a SQL DBNull Item to the NULL Value provided
      ''' </summary>
      ''' <param name="Item">The SQL Data to Test to see if it's DBNull</param>
      ''' <param name="NULLValue">The value to return if the Item is DBNull</param>
      ''' <returns>The Integer if the Item isn't DBNull, the NULLValue if the Item IS DBNull</returns>
      ''' <remarks></remarks>
      Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
         Dim retval As Integer

         If Convert.IsDBNull(Item) Then
            retval = NULLValue
         Else
            ' Unlike ExecuteSingleIntegerQuery, a value CInt cannot convert throws to the caller
            ' here.
            retval = CInt(Item)
         End If

         Return retval
      End Function

#Region " Logging Utilities "

      ''' <summary>
      ''' Log Exception
      ''' </summary>
      ''' <param name="Ex">Exception that caused this error</param>
      ''' <param name="CmdText">Command text, if applicable</param>
      ''' <remarks></remarks>
      Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
         ' Database errors log each entry in the error collection with its index, plus the command
         ' text when given. Other exceptions log only the thread name, which is Nothing for
         ' unnamed threads, and the message.
         Dim ex2 As SqlCeException = TryCast(Ex, SqlCeException)
         If Not (ex2 Is Nothing) Then
            AppLogger.LogMsg(LogLevel.Error, "SqlCeConnectionManager: SqlCeException: Count={0}", ex2.Errors.Count)
            Dim idx As Integer = 0
            For Each Item As SqlCeError In ex2.Errors
               AppLogger.LogMsg(LogLevel.Error, "SqlCeConnectionManager: SqlCeException: {0}, HResult={1}, NativeError={2}, Message={3}", _
                                idx, Item.HResult, Item.NativeError, Item.Message)
               idx += 1
            Next
            If (CmdText IsNot Nothing) Then AppLogger.LogMsg(LogLevel.Error, "SqlCeConnectionManager: SqlCeException: SQL Command = '{0}'", CmdText)
         Else
            AppLogger.LogMsg(LogLevel.Error, "SqlCeConnectionManager: Exception: {0}, {1}", Thread.CurrentThread.Name, Ex.Message)
         End If
      End Sub

#End Region

   End Class

End Namespace
