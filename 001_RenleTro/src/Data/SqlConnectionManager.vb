Imports System.Threading
Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports RenleTro.Logger


Namespace Data
   ''' <summary>
   ''' Base for managers holding one shared SQL Server connection, with the same locking rule:
   ''' non-query and single-value calls serialize on mLockObject, and ExecuteQuery does not.
   ''' </summary>
   Public MustInherit Class SqlConnectionManager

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
      Protected mSqlConnection As SqlConnection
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
      ''' <param name="ConnnectionTimeout">The connection timeout in seconds, 5 if unspecified</param>
      ''' <remarks></remarks>
      Public Sub OpenDatabase(ByVal ConnectionString As String, Optional ByVal ConnnectionTimeout As Integer = 5)
         ' Closing any earlier connection first keeps the instance at one connection.
         If (mSqlConnection IsNot Nothing) Then
            mSqlConnection.Close()
            mSqlConnection = Nothing
         End If
         ' The timeout is written into the connection string before the connection object is
         ' created, and defaults to 5.
         ConnectionString = Misc.SetSqlConnectTimeout(ConnectionString, ConnnectionTimeout)
         Try
            mSqlConnection = New SqlConnection(ConnectionString)
            mSqlConnection.Open()
         Catch ex As Exception
            ' Open failures are logged and swallowed. mSqlConnection stays Nothing, so IsOpen is
            ' the only sign of failure.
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
      Public Function ExecuteQuery(ByVal CmdText As String) As SqlDataReader
         ' No lock and no catch: errors throw to the caller, who also owns closing the returned
         ' reader.
         Dim SqlCmd As SqlCommand = mSqlConnection.CreateCommand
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
         ' -1 is returned whenever no attempt succeeds.
         Dim retval As Integer = -1

         ' Iterate until it works or we fail
         SyncLock mLockObject
            Dim TryAgain As Boolean = False
            Dim Attempts As Integer = 0
            ' At most two attempts. SqlException number 1205 is the deadlock-victim error, and it
            ' triggers a retry only on the first attempt; everything else is logged once.
            Do
               Try
                  Attempts += 1
                  TryAgain = False

                  ' Create a SQL Non-Query Command
                  Using SqlCmd As SqlCommand = mSqlConnection.CreateCommand
                  SqlCmd.CommandText = CmdText

                  ' Execute the command
                  retval = SqlCmd.ExecuteNonQuery()
                  End Using

               Catch SqlEx As SqlException
               ' Catch Deadlock Exceptions, Sleep briefly, and try again
                  If (SqlEx.Number = 1205) And (Attempts < 2) Then
                     ' A random pause of 200 to 499 ms spreads the retry away from the competing
                     ' transaction. The lock is held meanwhile, blocking other callers of this
                     ' instance.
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
      Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCommand, ByVal CmdText As String) As Integer
         ' Only CommandText is replaced; connection, transaction and parameters stay as the caller
         ' set them.
         Dim retval As Integer = -1

         ' Iterate until it works or we fail
         SyncLock mLockObject
            Dim TryAgain As Boolean = False
            Dim Attempts As Integer = 0
            ' Retries exactly like the text overload: once after error 1205, otherwise log and
            ' return -1.
            Do
               Try
                  Attempts += 1
                  TryAgain = False

                  ' Create a SQL Non-Query Command
                  SqlCmd.CommandText = CmdText

                  ' Execute the command
                  retval = SqlCmd.ExecuteNonQuery()

               Catch SqlEx As SqlException
               ' Catch Deadlock Exceptions, Sleep briefly, and try again
                  If (SqlEx.Number = 1205) And (Attempts < 2) Then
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
         ' Returns the first column of the first row. It gives Nothing on no rows or an error, and
         ' DBNull for a database NULL.
         Dim ReturnObj As Object = Nothing
         SyncLock mLockObject
            Try
               Using SqlCmd As SqlCommand = mSqlConnection.CreateCommand
               SqlCmd.CommandText = CmdText
               Dim SqlReader As SqlDataReader = SqlCmd.ExecuteReader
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
                  ' Closing in Finally frees the connection for the next command even when reading
                  ' fails.
                  SqlReader.Close()
               End Try
               End Using

            Catch ex As Exception
               ' Covers a failing ExecuteReader, where no reader exists to close.
               LogException(ex, CmdText)
            End Try
         End SyncLock

         Return ReturnObj
      End Function

      ''' <summary>
      ''' Execute a Database Count Query
      ''' </summary>
      ''' <param name="CmdText">The SQL Non-Query (Single Value Query) to execute</param>
      ''' <returns>The count() value (0 if unknown or error)</returns>
      ''' <remarks></remarks>
      Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
         ' Any failure, an empty result, DBNull or an unconvertible value all give 0, the same as
         ' a real zero count.
         Dim retval As Integer = 0
         Try
            Dim ReturnObj As Object = Me.ExecuteSingleItemQuery(CmdText)
            If (ReturnObj IsNot Nothing) Then
               Try
                  ' CInt rounds half to even, so 2.5 becomes 2. Values beyond Integer range
                  ' overflow and fall to 0.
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
            ' Truncating before doubling quotes makes MaxLength the stored length: "O'Brien" with
            ' 3 becomes 'O''B'. A negative MaxLength makes Substring throw.
            If (StrVal.Length > MaxLength) Then StrVal = StrVal.Substring(0, MaxLength)
            ' Doubled single quotes keep the text inside one SQL literal.
            retval = "'" & StrVal.Replace("'", "''") & "'"
         ElseIf (AllowNulls) Then
            retval = "NULL"
         Else
            ' A missing string becomes an empty literal when NULLs are not allowed.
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
         ' Code 0 counts as an absent character and takes the NULL or empty path.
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
         ' Written unquoted as 1 or 0 for bit columns.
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
      ''' Convert a Double Value to a SQL-usable String value
      ''' </summary>
      ''' <param name="DblVal">Integer Value to Convert</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function AsValueString(ByVal DblVal As Double) As String
         Return DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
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
         ' Quoted text with milliseconds and a literal T. No offset is written, so local and UTC
         ' times look the same. A custom DateFmt result is not escaped.
         Return "'" & DateTimeVal.ToString(DateFmt, System.Globalization.CultureInfo.InvariantCulture) & "'"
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

         ' DBNull alone maps to NULLValue; everything else goes through CStr.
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
            ' A value CInt cannot convert throws out of this method, unlike ExecuteCountQuery,
            ' which returns 0.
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
         ' For a SqlException, each error is logged with its State and Number, plus the command
         ' text when supplied. Other exceptions are logged whole, with the thread name, and
         ' without the command text.
         Dim ex2 As SqlException = TryCast(Ex, SqlException)
         If Not (ex2 Is Nothing) Then
            AppLogger.LogMsg(LogLevel.Error, "SqlConnectionManager: SqlException: Count={0}", ex2.Errors.Count)
            Dim idx As Integer = 0
            For Each Item As SqlError In ex2.Errors
               AppLogger.LogMsg(LogLevel.Error, "SqlConnectionManager: SqlException: {0}, State={1}, Number={2}, Message={3}", _
                                idx, Item.State, Item.Number, Item.Message)
               idx += 1
            Next
            If (CmdText IsNot Nothing) Then AppLogger.LogMsg(LogLevel.Error, "SqlConnectionManager: SqlException: SQL Command = '{0}'", CmdText)
         Else
            AppLogger.LogMsg(LogLevel.Error, "SqlConnectionManager: Exception: {0}, {1}", Thread.CurrentThread.Name, Ex)
         End If
      End Sub

#End Region

   End Class

End Namespace
