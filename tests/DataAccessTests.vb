Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlServerCe
Imports System.IO
Imports GardeNix
Imports Mono.Data.Sqlite
Imports RenleTro.Data

''' <summary>GardeNix DataAccess and the RenleTro.Data managers on ODBC (unixODBC and odbc-postgresql's
''' driver, on the database that .ci/run makes for them) and on SQL Server Compact (the stubs/SqlServerCe
''' stand-in, on a SQLite file).</summary>
Public Class DataAccessTests

    ''' <summary>
    ''' Friend, so other test classes can reach the same PostgreSQL database through the ODBC
    ''' driver.
    ''' </summary>
    Friend Const OdbcConnectionString As String = "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=odbc_jobs;Uid=odbc_jobs;Pwd=odbc-dev"

    Private Shared Function CeConnectionString() As String
        ' A new GUID file name on each call gives every test its own empty database file in the
        ' temp directory.
        Return "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
    End Function

    ''' <summary>The managers are MustInherit: a library caller subclasses them.</summary>
    Private Class OdbcDb
        Inherits ODBCConnectionManager
        ''' <summary>
        ''' Exposes the manager's protected connection, so the copy test can hand it to CopyTable as
        ''' the source.
        ''' </summary>
        Public ReadOnly Property Connection As OdbcConnection
            Get
                Return mOdbcConnection
            End Get
        End Property
    End Class

    Private Class CeDb
        Inherits SqlCeConnectionManager
    End Class

    <Theory>
    <InlineData(DataAccess.enumDBType.ODBC)>
    <InlineData(DataAccess.enumDBType.SQLServerCE)>
    Public Sub DataAccessRunsQueriesNonQueriesAndScalars(ByVal DBType As DataAccess.enumDBType)
        ' The theory runs the same statements on both providers, and the ODBC database outlives
        ' each run. That is why tables are dropped before they are created.
        Dim Db As New DataAccess(DBType, If(DBType = DataAccess.enumDBType.ODBC, OdbcConnectionString, CeConnectionString()))
        Db.ExecuteNonQuery("DROP TABLE IF EXISTS da_tools")
        Db.ExecuteNonQuery("CREATE TABLE da_tools (id int, name varchar(20))")
        ' A single multi-row INSERT reports two affected rows on both providers.
        Assert.Equal(2, Db.ExecuteNonQuery("INSERT INTO da_tools VALUES (1, 'drill'), (2, 'saw')"))
        Dim Table As DataTable = Db.ExecuteQuery("SELECT * FROM da_tools ORDER BY id DESC").Tables(0)
        Assert.Equal({"saw", "drill"}, Table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
        ' executeScalar returns its value as a string, so the count comes back as "2" and not as a
        ' number.
        Assert.Equal("2", Db.executeScalar("SELECT count(*) FROM da_tools"))
        ' A query that finds no row gives an empty string, not Nothing.
        Assert.Equal("", Db.executeScalar("SELECT name FROM da_tools WHERE id = 3"))
        ' A failing statement surfaces as a plain Exception with a fixed message. The provider's
        ' own exception is reached through GetBaseException: OdbcException on ODBC and
        ' SqliteException on the SQL CE path.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Function() Db.ExecuteNonQuery("UPDATE nowhere SET id = 1"))
        Assert.Equal("Error in ExecuteNonQuery().", Ex.Message)
        Assert.IsType(If(DBType = DataAccess.enumDBType.ODBC, GetType(OdbcException), GetType(SqliteException)), Ex.GetBaseException())
    End Sub

    <Fact>
    Public Sub DataAccessKeepingItsConnectionOpenRunsEveryCallOnIt()
        ' The third argument True keeps one connection open for every call.
        Dim Db As New DataAccess(DataAccess.enumDBType.ODBC, OdbcConnectionString, True)
        Try
            ' pg_backend_pid names the server process of the current session, so a single distinct
            ' value over three calls proves they shared one connection. ToArray forces the lazy
            ' Select to run all three.
            Assert.Single(Enumerable.Range(0, 3).Select(Function(i) Db.executeScalar("SELECT pg_backend_pid()")).Distinct().ToArray())
        Finally
            ' The flag is shared by every instance: it is set back for the other tests.
            Dim Reset As New DataAccess(DataAccess.enumDBType.ODBC, OdbcConnectionString, False)
        End Try
    End Sub

    <Fact>
    Public Sub OdbcManagerRunsEscapedStatements()
        Dim Db As New OdbcDb()
        Db.OpenDatabase(OdbcConnectionString)
        Assert.True(Db.IsOpen)
        Db.ExecuteNonQuery("DROP TABLE IF EXISTS mgr_tools")
        Db.ExecuteNonQuery("CREATE TABLE mgr_tools (id int, name varchar(20), remark varchar(20))")
        ' The width 9 cuts "O'Neil's saw" to "O'Neil's " with its trailing space, and the
        ' apostrophes must be escaped for the INSERT to parse. The remark is written from Nothing
        ' with the third argument True.
        Assert.Equal(1, Db.ExecuteNonQuery("INSERT INTO mgr_tools VALUES (1, " & ODBCConnectionManager.AsValueString("O'Neil's saw", 9, False) &
                                           ", " & ODBCConnectionManager.AsValueString(Nothing, 9, True) & ")"))
        Assert.Equal("O'Neil's ", Db.ExecuteSingleItemQuery("SELECT name FROM mgr_tools WHERE id = 1"))
        ' The remark written from Nothing reads back as a value that GetStringValue replaces with
        ' the default "none".
        Assert.Equal("none", ODBCConnectionManager.GetStringValue(Db.ExecuteSingleItemQuery("SELECT remark FROM mgr_tools"), "none"))
        Assert.Equal(1, Db.ExecuteCountQuery("SELECT count(*) FROM mgr_tools"))
        ' Putting 'one' into the int column fails, and the manager reports that as -1 instead of
        ' throwing.
        Assert.Equal(-1, Db.ExecuteNonQuery("INSERT INTO mgr_tools VALUES ('one')"))
        Db.CloseDatabase()
        Assert.False(Db.IsOpen)
    End Sub

    <Fact>
    Public Sub SqlCeManagerRunsEscapedStatements()
        Dim Db As New CeDb()
        Db.OpenDatabase(CeConnectionString())
        Assert.True(Db.IsOpen)
        Db.ExecuteNonQuery("CREATE TABLE mgr_tools (id int, name varchar(20))")
        ' With width 20 the whole text fits, so it reads back untruncated with both apostrophes.
        Assert.Equal(1, Db.ExecuteNonQuery("INSERT INTO mgr_tools VALUES (1, " & SqlCeConnectionManager.AsValueString("O'Neil's saw", 20, False) & ")"))
        Dim Reader As SqlCeDataReader = Db.ExecuteQuery("SELECT name FROM mgr_tools")
        Assert.True(Reader.Read())
        Assert.Equal("O'Neil's saw", Reader(0))
        ' The reader is closed before the next statement runs on the same connection.
        Reader.Close()
        Assert.Equal(1, Db.ExecuteCountQuery("SELECT count(*) FROM mgr_tools"))
        ' A missing table also gives -1 here, as in the ODBC manager.
        Assert.Equal(-1, Db.ExecuteNonQuery("INSERT INTO nowhere VALUES (1)"))
        Db.CloseDatabase()
    End Sub

    ''' <summary>From the ODBC manager's connection into a SQLite file (the engine under the SQL CE
    ''' stand-in), replacing what the destination held; dates before 1753 go over as NULL.</summary>
    <Fact>
    Public Sub CopyTableCopiesRowsBetweenConnections()
        Dim Src As New OdbcDb()
        Src.OpenDatabase(OdbcConnectionString)
        Src.ExecuteNonQuery("DROP TABLE IF EXISTS copy_tools")
        Src.ExecuteNonQuery("CREATE TABLE copy_tools (id int, name varchar(20), checked timestamp)")
        Src.ExecuteNonQuery("INSERT INTO copy_tools VALUES (1, 'drill', '2024-03-04 13:05:07'), (2, 'saw', '1700-01-01')")
        Dim Dst As New SqliteConnection(CeConnectionString())
        Dst.Open()
        ' The row with id 9 is put there first, so the id check afterwards shows that CopyTable
        ' replaced the destination's rows rather than appending to them.
        Using Cmd As New SqliteCommand("CREATE TABLE copy_tools (id int, name varchar(20), checked datetime); INSERT INTO copy_tools VALUES (9, 'old', NULL)", Dst)
            Cmd.ExecuteNonQuery()
        End Using
        Assert.True(RenleTro.Data.Misc.CopyTable(Src.Connection, Dst, "copy_tools"))
        Dim Rows As New DataTable()
        Dst.Open()
        Call New SqliteDataAdapter("SELECT * FROM copy_tools ORDER BY id", Dst).Fill(Rows)
        ' Only ids 1 and 2 remain, so the old row is gone.
        Assert.Equal({1L, 2L}, Rows.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("id"))))
        Assert.Equal(New Date(2024, 3, 4, 13, 5, 7), Rows.Rows(0)("checked"))
        Assert.Equal(DBNull.Value, Rows.Rows(1)("checked"))
        ' A source table that does not exist makes CopyTable return False instead of throwing.
        Assert.False(RenleTro.Data.Misc.CopyTable(Src.Connection, Dst, "no_such_table"))
    End Sub

End Class
