Option Strict On
Option Explicit On

Imports System.Data
Imports System.Text.RegularExpressions

Namespace Data
Public Module Misc
  ''' <summary>
  ''' Sets or updates the Connection timeout of an MS SQL Connection String.
  ''' </summary>
  ''' <param name="SqlConnectionString">MS SQL Connection String to amend.</param>
  ''' <param name="ConnectionTimeout">Connection timeout to specify in seconds.</param>
  ''' <returns>Connection string.</returns>
  Public Function SetSqlConnectTimeout(SqlConnectionString As String, ConnectionTimeout As Integer) As String
    Try
      Dim CT As String = "Connect Timeout=" & ConnectionTimeout.ToString()
      ' Matches both "Connect Timeout" and "Connection Timeout" with any spaces around "=",
      ' case-sensitively. Every match is rewritten, so "a=1;Connection Timeout = 30" with 5
      ' becomes "a=1;Connect Timeout=5".
      Dim RE As String = "(?<ct>Connect(?:ion)? Timeout *= *)(?<value>[0-9]*)"
      If Regex.Match(SqlConnectionString, RE).Success Then
        Return Regex.Replace(SqlConnectionString, RE, CT)
      Else
        ' A trailing semicolon and any spaces after it are dropped first, so "a=1;" becomes
        ' "a=1;Connect Timeout=5" with no doubled semicolon.
        Return Regex.Replace(SqlConnectionString, "; *$", "") & ";" & CT ' Trim any trailing semicolon and add connect timeout.
      End If
    Catch
      Return SqlConnectionString
    End Try
  End Function

  ''' <summary>
  ''' Copies all items from the source table into the destination table.
  ''' </summary>
  ''' <param name="Source">Connection to Database containing Source Table.</param>
  ''' <param name="Destination">Connection to Database containing Destination Table.</param>
  ''' <param name="TableName">Table name use as both source and destination.</param>
  ''' <returns>True on sucessfull copy. False otherwise.</returns>
  Public Function CopyTable(Source As IDbConnection, Destination As IDbConnection, TableName As String) As Boolean
    ' TableName goes into the SQL text as given, so it must be a valid name in both databases.
    Return CopyTable(Source, "SELECT * FROM " & TableName, Destination, TableName)
  End Function

  ''' <summary>
  ''' Copies source table into destination table.
  ''' </summary>
  ''' <param name="Source">Connection to Database containing Source Table.</param>
  ''' <param name="SourceSql">SQL to retrieve Source Table records.</param>
  ''' <param name="Destination">Connection to Database containing Destination Table.</param>
  ''' <param name="DstTableName">Table name in destination database.</param>
  ''' <returns>True on sucessfull copy. False otherwise.</returns>
  Public Function CopyTable(Source As IDbConnection, SourceSql As String, Destination As IDbConnection, DstTableName As String) As Boolean
    CopyTable = False
    Try
      ' Only closed connections are opened here, but the Finally closes both whatever state they
      ' were in on entry.
      If Source.State = ConnectionState.Closed Then Source.Open()
      If Destination.State = ConnectionState.Closed Then Destination.Open()

      ' Populate and store source data.
      Dim GetSrcDataCmd As IDbCommand = Source.CreateCommand()
      GetSrcDataCmd.CommandText = SourceSql
      Dim SourceReader As IDataReader = GetSrcDataCmd.ExecuteReader()

      ' Create parameters for destination command.
      Dim DestCmd As IDbCommand = Destination.CreateCommand()
      Dim ColumnNames As New List(Of String)
      Dim ParamNames As New List(Of String)
      ' The schema is read before any row, so the command gets one parameter per source column,
      ' named "@" plus the column name. The INSERT column list follows the same order.
      Dim dt As DataTable = SourceReader.GetSchemaTable()
      For Each dr As DataRow In dt.Rows
        ' Row contains the column information based on the SELECT * FROM TestTable.
        Dim ColumnName As String = dr("ColumnName").ToString()
        Dim ParameterName As String = "@" + ColumnName
        Dim Param As IDbDataParameter = DestCmd.CreateParameter()
        Param.SourceColumn = ColumnName
        Param.ParameterName = ParameterName
        ' Only DateTime columns get an explicit DbType; every other parameter keeps the provider's
        ' default.
        If dr("DataType") Is GetType(DateTime) Then
          Param.DbType = DbType.DateTime
        End If
        DestCmd.Parameters.Add(Param)
        ColumnNames.Add(ColumnName)
        ParamNames.Add(ParameterName)
      Next

      ' Delete destination table data.
      Dim DestTrans As IDbTransaction = CType(Destination.BeginTransaction(), IDbTransaction)
      Try
        Dim DelCmd As IDbCommand = Destination.CreateCommand()
        DelCmd.Connection = Destination
        DelCmd.Transaction = DestTrans
        DelCmd.CommandText = String.Format("DELETE FROM {0}", DstTableName)
        DelCmd.ExecuteNonQuery()

        ' Create generic insert command.
        DestCmd.Connection = Destination
        DestCmd.Transaction = DestTrans
        DestCmd.CommandText = String.Format("INSERT INTO {0} ( {1} ) VALUES ( {2} )", DstTableName, String.Join(", ", ColumnNames.ToArray()), String.Join(", ", ParamNames.ToArray()))

        ' Process each record from the source table.
        While SourceReader.Read()
          ' Generate column values for each column.
          For Each Param As IDbDataParameter In DestCmd.Parameters
            Dim v As Object = SourceReader(Param.SourceColumn)
            Select Case Param.DbType
              Case DbType.DateTime
                If Not Convert.IsDBNull(v) Then
                  Dim DateTimeVal As DateTime = Convert.ToDateTime(v)
                  If DateTimeVal.Year < 1753 Then v = DBNull.Value ' Shortes DateTime Value for ODBC (Prevents error, "Out of range value for column 'CalibrationCheckDate' at row 0")
                End If
            End Select
            Param.Value = v
          Next
          ' Runs one INSERT per source row. The source reader stays open until the loop ends.
          DestCmd.ExecuteNonQuery()
        End While

        ' Copy the data and commit all changes.
        DestTrans.Commit()
        CopyTable = True
      Catch ex As Exception
        ' Exceptions are logged and not rethrown; callers only see False.
        Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "Exception in CopyTable: {0}", ex)
        Try
          DestTrans.Rollback()
        Catch ex2 As Exception
          Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "Exception in CopyTable: {0}", ex2)
        End Try
      End Try
    Catch ex As Exception
      Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "Exception in CopyTable: {0}", ex)
    Finally
      Destination.Close()
      Source.Close()
    End Try
  End Function

End Module
End Namespace
