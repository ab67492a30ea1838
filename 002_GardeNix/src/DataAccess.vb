' Runs SQL text and SQL Server stored procedures against one of three providers (SqlClient, ODBC
' or SQL Server Compact) and returns a DataSet, a row count or a scalar string. Each public method
' checks the connection string, then switches on DataBaseType to a pair of Shared helpers: the
' connection-string overload opens a fresh connection, delegates to the connection overload, and
' closes it in Finally. The connection overload builds, runs and disposes the command. When the
' shared KeepConnectionOpen flag is set, UseKept makes calls run on the connection the
' four-argument constructor created, and the Close helpers leave connections open. Every layer
' wraps failures in a new Exception naming the method, so the provider's error sits at the bottom
' of the InnerException chain.
Imports System.Data.Odbc
Imports System.Data.SqlClient

''' <summary>
''' Holds per-instance settings (provider, connection string, DataSet name and an optional
''' connection of its own). The command timeout and the keep-open flag are Shared, so they affect
''' every instance in the process.
''' </summary>
Public Class DataAccess


    ''' <summary>
    ''' Chooses the branch taken by every public Execute method. The default is SqlServer, so an
    ''' instance built with the parameterless constructor only needs ConnectionString set before
    ''' use.
    ''' </summary>
    Public DataBaseType As enumDBType = enumDBType.SqlServer
    ''' <summary>
    ''' Must be non-empty before any public Execute call. VB's = "" comparison also treats Nothing
    ''' as empty, so an unset field raises the same "No Connection string supplied" error, wrapped
    ''' as "Error in &lt;method&gt;()".
    ''' </summary>
    Public ConnectionString As String
    ''' <summary>
    ''' Passed to New DataSet(name) by the query and stored procedure paths, so the returned
    ''' DataSet's DataSetName is this value ("DS" unless changed).
    ''' </summary>
    Public DSName As String = "DS"
    Public Enum enumDBType As Integer
        SqlServer = 0
        ODBC = 1
        SQLServerCE = 2
    End Enum
    ''' <summary>
    ''' These three are assigned only by the four-argument constructor, and only the one matching
    ''' DBType. Otherwise they stay Nothing, which makes UseKept return False, so calls open and
    ''' close their own connections.
    ''' </summary>
    Private _SQLConn As SqlConnection
    Private _ODBCConn As OdbcConnection
    Private _SQLCEConn As SqlServerCe.SqlCeConnection
    ''' <summary>
    ''' The value is in seconds and is shared by all instances; 0 means no limit. It is applied to
    ''' every SqlClient and ODBC command; the compact scalar command always uses 0.
    ''' </summary>
    Public Shared CommandTimeout As Integer = 30
    ''' <summary>
    ''' This is Shared, so the four-argument constructor changes it for every instance in the
    ''' process. While it is True the Close helpers do nothing, and an instance that holds its own
    ''' connection runs every call on it (UseKept).
    ''' </summary>
    Private Shared KeepConnectionOpen As Boolean = False

    ''' <summary>
    ''' Leaves DataBaseType at SqlServer and ConnectionString at Nothing; the caller must set
    ''' ConnectionString before any Execute call.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal DBType As enumDBType)
        DataBaseType = DBType
    End Sub
    Public Sub New(ByVal DBType As enumDBType, ByVal CS As String)
        DataBaseType = DBType
        ConnectionString = CS
    End Sub
    ''' <summary>
    ''' Sets the provider, the connection string and the process-wide keep-open flag, and creates
    ''' this instance's own connection for the chosen provider. The object is created whichever flag
    ''' value is passed; UseKept only uses it while the shared flag is True.
    ''' </summary>
    Public Sub New(ByVal DBType As enumDBType, ByVal CS As String, ByVal KeepConnectionOpen As Boolean)
        DataBaseType = DBType
        ConnectionString = CS
        ' Qualified with the class name because the parameter of the same name shadows the Shared
        ' field.
        DataAccess.KeepConnectionOpen = KeepConnectionOpen

        Select Case DBType
            Case enumDBType.ODBC
                _ODBCConn = New OdbcConnection(CS)

            Case enumDBType.SqlServer
                _SQLConn = New SqlConnection(CS)

            Case enumDBType.SQLServerCE
                _SQLCEConn = New SqlServerCe.SqlCeConnection(CS)
                ' The compact connection is opened here. The SqlClient and ODBC ones stay closed
                ' until UseKept opens them on the first call.
                _SQLCEConn.Open()
        End Select

    End Sub

    ''' <summary>
    ''' True while KeepConnectionOpen is set and this instance holds its own connection (the
    ''' four-argument constructor makes it), which is opened here when it is not; the call then
    ''' runs on it instead of on a connection of its own that would never be closed.
    ''' </summary>
    Private Function UseKept(ByVal Conn As Object) As Boolean
        ' Conn is typed Object so one helper serves all three connection types; State and Open are
        ' resolved at run time against whichever connection class is passed.
        If Not KeepConnectionOpen OrElse Conn Is Nothing Then Return False
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Return True
    End Function

#Region "ExecuteQuery"

    ''' <summary>
    ''' Returns the rows from SqlStatement as a DataSet named DSName. DataAdapter.Fill adds one
    ''' table per result set, named "Table", "Table1" and so on.
    ''' </summary>
    Public Function ExecuteQuery(ByVal SqlStatement As String) As DataSet
        Dim DS As New DataSet
        Try
            ' Checked here and again in the Open helpers; this check runs first, so its message is
            ' the one a caller sees on the non-kept path.
            If ConnectionString = "" Then
                Throw New Exception("Error executing data access - No Connection string supplied")
            End If

            DS = New DataSet
            Select Case DataBaseType
                Case enumDBType.ODBC
                    If UseKept(_ODBCConn) Then DS = _executeODBCQuery(_ODBCConn, SqlStatement, DSName) Else DS = _executeODBCQuery(ConnectionString, SqlStatement, DSName)
                    Exit Select
                Case enumDBType.SqlServer
                    ' Only the connection-string overload for SqlClient retries on network errors;
                    ' the kept-connection path runs once.
                    If UseKept(_SQLConn) Then DS = _executeSQLQuery(_SQLConn, SqlStatement, DSName) Else DS = _executeSQLQuery(ConnectionString, SqlStatement, DSName)
                    Exit Select
                Case enumDBType.SQLServerCE
                    If UseKept(_SQLCEConn) Then DS = _executeSQLCEQuery(_SQLCEConn, SqlStatement, DSName) Else DS = _executeSQLCEQuery(ConnectionString, SqlStatement, DSName)
                    Exit Select
            End Select
        Catch ex As Exception
            ' new StackFrame() with no arguments describes the current method, so the message
            ' reads "Error in ExecuteQuery()." with the helper's exception chained as
            ' InnerException.
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            ' Assigning the function name in Finally sets the value returned on the normal path.
            ' On an exception the Throw above still propagates and the assignment has no visible
            ' effect.
            ExecuteQuery = DS

        End Try
    End Function

#End Region


#Region "ExecuteNonQuery"

    ''' <summary>
    ''' DataAccess.ExecuteNonQuery Function Generic non-query data access function
    ''' internally checks for data type to instantiate and call the appropriate
    ''' non-query method.
    ''' </summary>
    ''' <param name="SqlStatement">
    ''' A String consisting of the requested Data Manipulation Language (DML) to be executed.
    ''' </param>
    ''' <returns>Returns number of rows affected.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function ExecuteNonQuery(ByVal SqlStatement As String) As Integer
        ' Stays 0 if no branch assigns it, which is the value returned for an unknown
        ' DataBaseType.
        Dim result As Integer
        Try
            If ConnectionString = "" Then
                Throw New Exception("Error executing data access - No Connection string supplied")
            End If

            Select Case DataBaseType
                Case enumDBType.ODBC
                    If UseKept(_ODBCConn) Then result = _ExecuteODBCNonQuery(_ODBCConn, SqlStatement) Else result = _ExecuteODBCNonQuery(ConnectionString, SqlStatement)
                    Exit Select
                Case enumDBType.SqlServer
                    ' The count comes from the provider's ExecuteNonQuery: rows affected for
                    ' INSERT, UPDATE and DELETE, and -1 for other statement kinds.
                    If UseKept(_SQLConn) Then result = _executeSQLNonQuery(_SQLConn, SqlStatement) Else result = _executeSQLNonQuery(ConnectionString, SqlStatement)
                    Exit Select
                Case enumDBType.SQLServerCE
                    If UseKept(_SQLCEConn) Then result = _executeSQLCENonQuery(_SQLCEConn, SqlStatement) Else result = _executeSQLCENonQuery(ConnectionString, SqlStatement)
                    Exit Select
            End Select
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            ExecuteNonQuery = result
        End Try
    End Function

#End Region

#Region "Execute Stored Procedure"

    ''' <summary>
    ''' DataAccess.ExecuteSP Stored procedure call
    ''' Currently only useable by data providers: SqlClient Calls an SQL stored
    ''' procedure
    ''' </summary>
    ''' <param name="SqlStatement">Not used.</param>
    ''' <param name="spName">Stored Procedure name.</param>
    ''' <param name="Args">Array of SqlClient.SqlParameter objects.</param>
    ''' <returns>Dataset built from returned values.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteSP(ByVal SqlStatement As String, ByVal spName As String, ByVal Args() As SqlParameter) As DataSet
        ' SqlStatement is not read; spName and Args alone define the call. The result is a DataSet
        ' named DSName filled from the procedure's result sets.
        Dim DS As New DataSet
        Try
            If ConnectionString = "" Then
                Throw New Exception("Error executing data access - No Connection string supplied")
            End If

            Select Case DataBaseType
                ' For ODBC and SQL Server Compact no branch runs, so the empty DataSet created
                ' above is returned without touching the database.
                Case enumDBType.ODBC
                    Exit Select
                Case enumDBType.SqlServer
                    ' Each non-Nothing entry of Args is added to the command's Parameters
                    ' collection, so output parameters can be read from the same SqlParameter
                    ' objects after the call.
                    If UseKept(_SQLConn) Then DS = _executeSQLSP(_SQLConn, spName, DSName, Args) Else DS = _executeSQLSP(ConnectionString, spName, DSName, Args)
                    Exit Select
                Case enumDBType.SQLServerCE
                    Exit Select
            End Select
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            ExecuteSP = DS

        End Try
    End Function

#End Region


#Region "Execute Stored Procedure - Non Query"

    ''' <summary>
    ''' DataAccess.executeSPNonQuery Stored procedure call
    ''' Currently only useable by data providers: SqlClient Calls an SQL stored
    ''' procedure
    ''' </summary>
    ''' <returns>Returns the number of rows affected</returns>
    ''' <remarks>Stored Procedure is passed in as a string.</remarks>
    Public Function executeSPNonQuery(ByVal spName As String, ByVal arguments() As SqlClient.SqlParameter) As Integer
        ' Returns the procedure's rows-affected count for SqlClient; for ODBC and SQL Server
        ' Compact nothing runs and 0 is returned.
        Dim result As Integer
        Try
            If ConnectionString = "" Then
                Throw New Exception("Error executing data access - No Connection string supplied")
            End If

            Select Case DataBaseType
                Case enumDBType.ODBC
                    Exit Select
                Case enumDBType.SqlServer
                    ' With SET NOCOUNT ON inside the procedure, SqlCommand.ExecuteNonQuery reports
                    ' -1 rather than a row count.
                    If UseKept(_SQLConn) Then result = _executeSQLSPNonQuery(_SQLConn, spName, arguments) Else result = _executeSQLSPNonQuery(ConnectionString, spName, arguments)
                    Exit Select
                Case enumDBType.SQLServerCE
                    Exit Select
            End Select
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            executeSPNonQuery = result
        End Try
    End Function

#End Region

#Region " Execute Scalar "

    ''' <summary>
    ''' Returns the first column of the first row as a string, for example "5" from a COUNT(*)
    ''' query. No rows or a NULL value both give "".
    ''' </summary>
    Public Function executeScalar(ByVal sqlStatement As String) As String

        ' Returned unchanged if no branch runs.
        Dim result As String = ""
        Try
            If ConnectionString = "" Then
                Throw New Exception("Error executing data access - No Connection string supplied")
            End If

            Select Case DataBaseType
                Case enumDBType.ODBC
                    If UseKept(_ODBCConn) Then result = _executeODBCScalar(_ODBCConn, sqlStatement) Else result = _executeODBCScalar(ConnectionString, sqlStatement)
                    Exit Select
                Case enumDBType.SqlServer
                    If UseKept(_SQLConn) Then result = _executeSQLScalar(_SQLConn, sqlStatement) Else result = _executeSQLScalar(ConnectionString, sqlStatement)
                    Exit Select
                Case enumDBType.SQLServerCE
                    If UseKept(_SQLCEConn) Then result = _executeSQLCEScalar(_SQLCEConn, sqlStatement) Else result = _executeSQLCEScalar(ConnectionString, sqlStatement)
                    Exit Select
            End Select
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)

        Finally
            executeScalar = result

        End Try

    End Function

#End Region

#Region "SQL Available Methods"

    ''' <summary>
    ''' Opens a connection only for this call, delegates to the connection overload, and always
    ''' tries to close it. The connection is only disposed while KeepConnectionOpen is False.
    ''' </summary>
    Private Shared Function _executeSQLSP(ByVal connString As String, ByVal spName As String, ByVal datasetName As String, ByVal arguments() As SqlClient.SqlParameter) As DataSet
        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            sqlConn = OpenSQLConnection(connString)
            Return _executeSQLSP(sqlConn, spName, datasetName, arguments)
        Catch ex As Exception
            ' Rethrows the already-wrapped exception from the inner helper; the Finally below
            ' still runs first.
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                ' Errors from closing are swallowed by the empty Catch, so a close failure never
                ' replaces the result or the exception being thrown.
                If sqlConn IsNot Nothing Then
                    CloseConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Builds a StoredProcedure command on the given connection and fills a new DataSet through a
    ''' SqlDataAdapter. The connection must already be open; both callers ensure this, through
    ''' OpenSQLConnection or UseKept.
    ''' </summary>
    Private Shared Function _executeSQLSP(ByRef sqlConn As SqlClient.SqlConnection, ByVal spName As String, ByVal datasetName As String, ByVal arguments() As SqlClient.SqlParameter) As DataSet
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter = Nothing
        Dim ds As DataSet = Nothing
        Try
            Try
                sqlCmd = New SqlClient.SqlCommand
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' Reads the Shared CommandTimeout at command build time, so a change made on any
                ' instance applies to later calls from all instances.
                sqlCmd.CommandTimeout = CommandTimeout
                sqlCmd.CommandText = spName
                sqlCmd.Connection = sqlConn
                ds = New DataSet(datasetName)
                sqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCmd)
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                ' A Nothing array means no parameters, and Nothing entries inside it are skipped,
                ' so callers may pass sparse arrays.
                If arguments IsNot Nothing Then
                    Dim arg As SqlClient.SqlParameter
                    For Each arg In arguments
                        If arg IsNot Nothing Then sqlCmd.Parameters.Add(arg)
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Error adding parameters to command object.", ex)
            End Try
            Try
                sqlDataAdapter.Fill(ds)
            Catch ex As Exception
                ' The procedure name is put into the message so the failing call can be identified
                ' from the exception chain.
                Throw New Exception("Error executing '" & spName & "'.", ex)
            End Try
            Return ds
        Catch ex As Exception
            ' A failure here ends up three levels deep: the provider exception, the step message
            ' ("Error executing '<spName>'."), then "Error in _executeSQLSP()."
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
            If sqlDataAdapter IsNot Nothing Then
                sqlDataAdapter.Dispose()
            End If
            sqlDataAdapter = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same open, delegate and close pattern as the stored procedure query overload, but it returns
    ''' the row count.
    ''' </summary>
    Private Shared Function _executeSQLSPNonQuery(ByVal connString As String, ByVal spName As String, ByVal arguments() As SqlClient.SqlParameter) As Integer
        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            sqlConn = OpenSQLConnection(connString)
            Return _executeSQLSPNonQuery(sqlConn, spName, arguments)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the procedure with ExecuteNonQuery on an already-open connection and disposes the
    ''' command whether or not it succeeds.
    ''' </summary>
    Private Shared Function _executeSQLSPNonQuery(ByRef sqlConn As SqlClient.SqlConnection, ByVal spName As String, ByVal arguments() As SqlClient.SqlParameter) As Integer
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Try
            Try
                sqlCmd = New SqlClient.SqlCommand
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandTimeout = CommandTimeout
                sqlCmd.CommandText = spName
                sqlCmd.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                If arguments IsNot Nothing Then
                    Dim arg As SqlClient.SqlParameter
                    For Each arg In arguments
                        If arg IsNot Nothing Then sqlCmd.Parameters.Add(arg)
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Error adding parameters to command object.", ex)
            End Try
            Try
                Return sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
        End Try
    End Function
    Private Shared Function _executeSQLSPScalar(ByVal connString As String, ByVal spName As String, ByVal arguments() As SqlClient.SqlParameter) As String
        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            sqlConn = OpenSQLConnection(connString)
            Return _executeSQLSPScalar(sqlConn, spName, arguments)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same command setup as the other stored procedure helpers. The scalar is converted with
    ''' ToString before it is returned.
    ''' </summary>
    Private Shared Function _executeSQLSPScalar(ByRef sqlConn As SqlClient.SqlConnection, ByVal spName As String, ByVal arguments() As SqlClient.SqlParameter) As String
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Try
            Try
                sqlCmd = New SqlClient.SqlCommand
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandTimeout = CommandTimeout
                sqlCmd.CommandText = spName
                sqlCmd.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                If arguments IsNot Nothing Then
                    Dim arg As SqlClient.SqlParameter
                    For Each arg In arguments
                        If arg IsNot Nothing Then sqlCmd.Parameters.Add(arg)
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Error adding parameters to command object.", ex)
            End Try
            Try
                Return sqlCmd.ExecuteScalar().ToString()
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
        End Try
    End Function

#End Region


#Region "ODBC - Available methods"

    ''' <summary>
    ''' ODBC counterpart of the connection-string query path; it makes a single attempt with no
    ''' retry.
    ''' </summary>
    Private Shared Function _executeODBCQuery(ByVal Connstring As String, ByVal sqlStatement As String, ByVal datasetName As String) As DataSet

        Dim sqlConn As OdbcConnection = Nothing
        Dim retry As Boolean = False
        Try

            sqlConn = OpenODBCConnection(Connstring)
            Return _executeODBCQuery(sqlConn, sqlStatement, datasetName)

        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseODBCConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills a new DataSet named DatasetName from a Text command on the open ODBC connection, using
    ''' the shared CommandTimeout.
    ''' </summary>
    Private Shared Function _executeODBCQuery(ByVal odbcConn As OdbcConnection, ByVal sqlStatement As String, ByVal DatasetName As String) As DataSet
        Dim adapterCommand As OdbcCommand = Nothing
        Dim adapterDataAdapter As OdbcDataAdapter = Nothing
        Dim adapterDataSet As DataSet = Nothing
        Try
            Try
                adapterCommand = New OdbcCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = odbcConn

                adapterDataSet = New DataSet(DatasetName)
                adapterDataAdapter = New OdbcDataAdapter(adapterCommand)
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                adapterDataAdapter.Fill(adapterDataSet)
            Catch ex As Exception
                Throw New Exception("Error executing SQL statement.", ex)
            End Try
            Return adapterDataSet
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
            If adapterDataAdapter IsNot Nothing Then
                adapterDataAdapter.Dispose()
            End If
            adapterDataAdapter = Nothing
            If adapterDataSet IsNot Nothing Then
                adapterDataSet.Dispose()
            End If
            adapterDataSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens an ODBC connection for one statement, returns its affected-row count, and closes the
    ''' connection through CloseODBCConnection.
    ''' </summary>
    Private Shared Function _ExecuteODBCNonQuery(ByVal ConnString As String, ByVal SqlStatement As String) As Integer
        Dim odbcConn As OdbcConnection = Nothing
        Try
            odbcConn = OpenODBCConnection(ConnString)
            Return _ExecuteODBCNonQuery(odbcConn, SqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If odbcConn IsNot Nothing Then
                    CloseODBCConnection(odbcConn)
                End If
            Catch
            End Try
            odbcConn = Nothing
        End Try
    End Function

    Private Shared Function _ExecuteODBCNonQuery(ByVal ODBCConn As OdbcConnection, ByVal sqlStatement As String) As Integer
        Dim adapterCommand As OdbcCommand = Nothing
        Try
            Try
                adapterCommand = New OdbcCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = ODBCConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                ' The result of ExecuteNonQuery is returned before Finally disposes the command,
                ' so disposal does not affect the count.
                Return adapterCommand.ExecuteNonQuery
            Catch ex As Exception
                Throw New Exception("Error executing ODBC Statement.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens an ODBC connection for one scalar query and closes it afterwards unless
    ''' KeepConnectionOpen is set.
    ''' </summary>
    Private Shared Function _executeODBCScalar(ByVal connString As String, ByVal sqlStatement As String) As String
        Dim sqlConn As OdbcConnection = Nothing
        Try
            sqlConn = OpenODBCConnection(connString)
            Return _executeODBCScalar(sqlConn, sqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseODBCConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function

    Private Shared Function _executeODBCScalar(ByRef sqlConn As OdbcConnection, ByVal sqlStatement As String) As String
        Dim adapterCommand As OdbcCommand = Nothing
        Try
            Dim result As Object
            Try
                adapterCommand = New OdbcCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                result = adapterCommand.ExecuteScalar
                ' ExecuteScalar gives Nothing when the query returns no rows, which maps to "". A
                ' database NULL arrives as DBNull, whose ToString is also "".
                If result Is Nothing Then
                    Return ""
                Else
                    Return result.ToString
                End If
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
        End Try
    End Function

#End Region

#Region "SQLCE - Available methods"

    ''' <summary>
    ''' SQL Server Compact counterpart of the query path. It makes one attempt; CloseCEConnection
    ''' tolerates Nothing, so no null check is needed before it.
    ''' </summary>
    Private Shared Function _executeSQLCEQuery(ByVal connString As String, ByVal sqlStatement As String, ByVal datasetName As String) As DataSet

        Dim sqlConn As SqlServerCe.SqlCeConnection = Nothing
        Dim retry As Boolean = False
        Dim waitCount As Integer = 0
        Try

            sqlConn = OPenCEConnection(connString)
            Return _executeSQLCEQuery(sqlConn, sqlStatement, datasetName)

        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                CloseCEConnection(sqlConn)
            Catch
            End Try
            sqlConn = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Unlike the SqlClient and ODBC helpers, this sets no CommandTimeout, so the provider's
    ''' default applies and the shared CommandTimeout is ignored here.
    ''' </summary>
    Private Shared Function _executeSQLCEQuery(ByRef sqlConn As SqlServerCe.SqlCeConnection, ByVal sqlStatement As String, ByVal datasetName As String) As DataSet

        Dim sqlCmd As SqlServerCe.SqlCeCommand = Nothing
        Dim sqlDataAdapter As SqlServerCe.SqlCeDataAdapter = Nothing
        Dim ds As DataSet = Nothing

        Try
            Try
                sqlCmd = New SqlServerCe.SqlCeCommand
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandText = sqlStatement
                sqlCmd.Connection = sqlConn
                ds = New DataSet(datasetName)
                sqlDataAdapter = New SqlServerCe.SqlCeDataAdapter(sqlCmd)
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                sqlDataAdapter.Fill(ds)
            Catch ex As Exception
                Throw New Exception("Error executing SQL statement.", ex)
            End Try
            Return ds
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)

        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
            If sqlDataAdapter IsNot Nothing Then
                sqlDataAdapter.Dispose()
            End If
            sqlDataAdapter = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a compact connection for one statement, returns the row count, and closes it unless
    ''' KeepConnectionOpen is set.
    ''' </summary>
    Private Shared Function _executeSQLCENonQuery(ByVal connString As String, ByVal sqlStatement As String) As Integer

        Dim sqlConn As SqlServerCe.SqlCeConnection = Nothing
        Try
            sqlConn = OPenCEConnection(connString)
            Return _executeSQLCENonQuery(sqlConn, sqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseCEConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Runs the statement as Text on the open compact connection. As with the compact query helper,
    ''' no timeout is set.
    ''' </summary>
    Private Shared Function _executeSQLCENonQuery(ByRef sqlConn As SqlServerCe.SqlCeConnection, ByVal sqlStatement As String) As Integer

        Dim sqlCmd As SqlServerCe.SqlCeCommand = Nothing
        Try
            Try
                sqlCmd = New SqlServerCe.SqlCeCommand
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandText = sqlStatement
                sqlCmd.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                Return sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error executing SQL statement.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a compact connection for one scalar query and closes it in Finally, swallowing any
    ''' error from the close.
    ''' </summary>
    Private Shared Function _executeSQLCEScalar(ByVal connString As String, ByVal sqlStatement As String) As String

        Dim sqlConn As SqlServerCe.SqlCeConnection = Nothing
        Try
            sqlConn = OPenCEConnection(connString)
            Return _executeSQLCEScalar(sqlConn, sqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseCEConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as a string; no rows and NULL both give "", as in
    ''' the other scalar helpers.
    ''' </summary>
    Private Shared Function _executeSQLCEScalar(ByRef sqlConn As SqlServerCe.SqlCeConnection, ByVal sqlStatement As String) As String

        Dim sqlCmd As SqlServerCe.SqlCeCommand = Nothing
        Try
            Dim result As Object
            Try
                sqlCmd = New SqlServerCe.SqlCeCommand
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandTimeout = 0
                sqlCmd.CommandText = sqlStatement
                sqlCmd.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                result = sqlCmd.ExecuteScalar
                If result Is Nothing Then
                    Return ""
                Else
                    Return result.ToString
                End If
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
        End Try
    End Function

#End Region

#Region "SQL - Available Methods"

    ''' <summary>
    ''' This is the only helper that retries. Each attempt opens a new connection and closes it in
    ''' Finally, and success leaves through Exit Do with the function result already assigned.
    ''' </summary>
    Private Shared Function _executeSQLQuery(ByVal connString As String, ByVal sqlStatement As String, ByVal datasetName As String) As DataSet

        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Dim retry As Boolean = False
        Dim waitCount As Integer = 0
        Do
            Try
                sqlConn = OpenSQLConnection(connString)
                _executeSQLQuery = _executeSQLQuery(sqlConn, sqlStatement, datasetName)
                Exit Do
            Catch sEx As Exception When TypeOf sEx.GetBaseException Is SqlClient.SqlException
                ' Trace: attempt 1 fails with a network error, so waitCount becomes 1; attempt 2
                ' fails, so it becomes 2; attempt 3 fails, waitCount < 2 is now False, and the
                ' exception is rethrown. That gives at most three attempts, with no delay between
                ' them.
                If sEx.GetBaseException.Message.StartsWith("General network error") AndAlso waitCount < 2 Then
                    waitCount = waitCount + 1
                Else
                    ' A bare Throw rethrows the caught exception unchanged. Any SqlException that
                    ' is not a network error, or a third network failure, leaves the loop here.
                    Throw
                End If
            Catch ex As Exception
                Throw ex
            Finally
                'make sure that the connection finally gets closed and disposed
                Try
                    ' This runs after every attempt, so a failed attempt's connection is closed
                    ' before the next one opens a new connection.
                    If sqlConn IsNot Nothing Then
                        CloseConnection(sqlConn)
                    End If
                Catch
                End Try
                sqlConn = Nothing
            End Try
        Loop Until retry Or waitCount = 3
    End Function

    ''' <summary>
    ''' Fills a DataSet named datasetName from a Text command on an open SqlConnection. Failures are
    ''' wrapped so that the SqlException stays at the base of the chain for the retry filter.
    ''' </summary>
    Private Shared Function _executeSQLQuery(ByRef sqlConn As SqlClient.SqlConnection, ByVal sqlStatement As String, ByVal datasetName As String) As DataSet
        Dim adapterCommand As SqlClient.SqlCommand = Nothing
        Dim adapterDataAdapter As SqlClient.SqlDataAdapter = Nothing
        Dim adapterDataSet As DataSet = Nothing
        Try
            Try
                adapterCommand = New SqlClient.SqlCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = sqlConn
                adapterDataSet = New DataSet(datasetName)
                adapterDataAdapter = New SqlClient.SqlDataAdapter(adapterCommand)
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                adapterDataAdapter.Fill(adapterDataSet)
            Catch ex As Exception
                Throw New Exception("Error executing SQL statement.", ex)
            End Try
            Return adapterDataSet
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
            If adapterDataAdapter IsNot Nothing Then
                adapterDataAdapter.Dispose()
            End If
            adapterDataAdapter = Nothing
            If adapterDataSet IsNot Nothing Then
                adapterDataSet.Dispose()
            End If
            adapterDataSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a SqlConnection for one statement and closes it afterwards. Unlike the query path, it
    ''' does not retry.
    ''' </summary>
    Private Shared Function _executeSQLNonQuery(ByVal connString As String, ByVal sqlStatement As String) As Integer

        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            sqlConn = OpenSQLConnection(connString)
            Return _executeSQLNonQuery(sqlConn, sqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Runs the Text command with the shared timeout and returns ExecuteNonQuery's count, which is
    ''' -1 for statements that affect no rows, such as DDL.
    ''' </summary>
    Private Shared Function _executeSQLNonQuery(ByRef sqlConn As SqlClient.SqlConnection, ByVal sqlStatement As String) As Integer

        Dim adapterCommand As SqlClient.SqlCommand = Nothing
        Try
            Try
                adapterCommand = New SqlClient.SqlCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                Return adapterCommand.ExecuteNonQuery
            Catch ex As Exception
                Throw New Exception("Error executing SQL statement.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a SqlConnection for one scalar query, delegates, and closes the connection unless
    ''' KeepConnectionOpen is set.
    ''' </summary>
    Private Shared Function _executeSQLScalar(ByVal connString As String, ByVal sqlStatement As String) As String
        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            sqlConn = OpenSQLConnection(connString)
            Return _executeSQLScalar(sqlConn, sqlStatement)
        Catch ex As Exception
            Throw ex
        Finally
            'make sure that the connection finally gets closed and disposed
            Try
                If sqlConn IsNot Nothing Then
                    CloseConnection(sqlConn)
                End If
            Catch
            End Try
            sqlConn = Nothing
        End Try
    End Function

    Private Shared Function _executeSQLScalar(ByRef sqlConn As SqlClient.SqlConnection, ByVal sqlStatement As String) As String
        Dim adapterCommand As SqlClient.SqlCommand = Nothing
        Try
            Dim result As Object
            Try
                adapterCommand = New SqlClient.SqlCommand
                adapterCommand.CommandType = CommandType.Text
                adapterCommand.CommandTimeout = CommandTimeout
                adapterCommand.CommandText = sqlStatement
                adapterCommand.Connection = sqlConn
            Catch ex As Exception
                Throw New Exception("Error configuring database objects.", ex)
            End Try
            Try
                ' ExecuteScalar reads only the first column of the first row and ignores any
                ' others.
                result = adapterCommand.ExecuteScalar
                If result Is Nothing Then
                    Return ""
                Else
                    Return result.ToString
                End If
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure.", ex)
            End Try
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            'always dispose of any references to IDisposable objects.
            If adapterCommand IsNot Nothing Then
                adapterCommand.Dispose()
            End If
            adapterCommand = Nothing
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s. A Nothing argument raises NullReferenceException, which is wrapped as "Error
    ''' in formatSQL()."
    ''' </summary>
    Public Shared Function formatSQL(ByVal strSQL As String) As String
        Try

            Return strSQL.Replace("'", "''")
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        End Try
    End Function
    ''' <summary>
    ''' Restores the same 30 seconds the Shared field starts with, undoing a change made through
    ''' CommandTimeout by any instance.
    ''' </summary>
    Public Shared Sub ResetCommandTimeout()
        CommandTimeout = 30
    End Sub


#Region "Connect and close connections"

    ''' <summary>
    ''' Creates and opens an ODBC connection that the caller owns and must pass to
    ''' CloseODBCConnection. Because of the nesting, an empty string or a construction error is
    ''' wrapped again as "Error opening connection." before the outer "Error in" wrapper.
    ''' </summary>
    Private Shared Function OpenODBCConnection(ByVal ConnectionSTring As String) As OdbcConnection
        Dim returnODBCConn As OdbcConnection
        Dim Odbc As OdbcConnection

        Try
            Try
                If ConnectionSTring = "" Then
                    Throw New Exception("No Connection String supplied.")
                End If
                Try
                    Odbc = New OdbcConnection(ConnectionSTring)
                Catch ex As Exception
                    Throw New Exception("Error Creating ODBC.OdbcConnection instance.", ex)
                End Try
                Odbc.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection.", ex)
            End Try
            returnODBCConn = Odbc
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            ' Clearing the local does not affect returnODBCConn, which still holds the opened
            ' connection.
            Odbc = Nothing
        End Try
        Return returnODBCConn
    End Function

    ''' <summary>
    ''' Creates and opens a compact connection for the caller to close. Construction and opening
    ''' failures each get their own message, then the "Error in" wrapper.
    ''' </summary>
    Private Shared Function OPenCEConnection(ByVal ConnectionString As String) As SqlServerCe.SqlCeConnection
        Dim returnCEConn As SqlServerCe.SqlCeConnection
        Dim SQLCE As SqlServerCe.SqlCeConnection

        Try
            If ConnectionString = "" Then
                Throw New Exception("No Connection String supplied.")
            End If

            Try
                SQLCE = New SqlServerCe.SqlCeConnection(ConnectionString)
            Catch ex As Exception
                Throw New Exception("Error creating SqlCEClient.SqlCEConnection instance.", ex)
            End Try
            Try
                SQLCE.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection.", ex)
            End Try
            returnCEConn = SQLCE
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            SQLCE = Nothing
        End Try
        Return returnCEConn
    End Function

    ''' <summary>
    ''' Creates and opens a SqlConnection; all three connection-string overloads for SqlClient get
    ''' their connection here.
    ''' </summary>
    Private Shared Function OpenSQLConnection(ByVal ConnectionString As String) As SqlClient.SqlConnection
        Dim returnConn As SqlClient.SqlConnection
        Dim sqlConn As SqlClient.SqlConnection

        Try
            If ConnectionString = "" Then
                Throw New Exception("No Connection String supplied.")
            End If
            Try
                sqlConn = New SqlClient.SqlConnection(ConnectionString)
            Catch ex As Exception
                Throw New Exception("Error creating SqlClient.SqlConnection instance.", ex)
            End Try
            Try
                sqlConn.Open()
            Catch ex As Exception
                Throw New Exception("Error opening connection.", ex)
            End Try
            returnConn = sqlConn
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        Finally
            sqlConn = Nothing
        End Try
        Return returnConn
    End Function

    ''' <summary>
    ''' Does nothing while KeepConnectionOpen is True. Otherwise it closes the connection if it is
    ''' not already closed, then disposes it. The parameter is ByVal, so the final assignment clears
    ''' only the local copy.
    ''' </summary>
    Private Shared Sub CloseODBCConnection(ByVal odbcConnection As OdbcConnection)
        Try
            'don't close connection if KeepConnectionOpen
            If Not KeepConnectionOpen Then
                If odbcConnection IsNot Nothing Then
                    If odbcConnection.State <> ConnectionState.Closed Then
                        odbcConnection.Close()
                    End If
                End If
                If odbcConnection IsNot Nothing Then
                    odbcConnection.Dispose()
                End If
                odbcConnection = Nothing
            End If
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as the ODBC version: it is skipped while KeepConnectionOpen is set, and otherwise
    ''' closes and disposes the connection. A Nothing argument is allowed.
    ''' </summary>
    Private Shared Sub CloseCEConnection(ByVal SqlCeConn As SqlServerCe.SqlCeConnection)
        Try
            'don't close connection if KeepConnectionOpen
            If Not KeepConnectionOpen Then
                If SqlCeConn IsNot Nothing Then
                    If SqlCeConn.State <> ConnectionState.Closed Then
                        SqlCeConn.Close()
                    End If
                End If
                If SqlCeConn IsNot Nothing Then
                    SqlCeConn.Dispose()
                End If
                SqlCeConn = Nothing
            End If
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other two Close helpers, this takes its argument ByRef, so when it runs it also
    ''' sets the caller's variable to Nothing.
    ''' </summary>
    Private Shared Sub CloseConnection(ByRef sqlConnection As SqlClient.SqlConnection)
        Try
            'don't close connection if KeepConnectionOpen
            If Not KeepConnectionOpen Then
                If sqlConnection IsNot Nothing Then
                    If sqlConnection.State <> ConnectionState.Closed Then
                        sqlConnection.Close()
                    End If
                End If
                If sqlConnection IsNot Nothing Then
                    sqlConnection.Dispose()
                End If
                sqlConnection = Nothing
            End If
        Catch ex As Exception
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod.Name & "().", ex)
        End Try
    End Sub

#End Region

End Class
