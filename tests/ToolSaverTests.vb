Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports GardeNix
Imports Mono.Data.Sqlite
Imports RenleTro.Data

''' <summary>The ToolSaver database through the SQL Server stand-in that .ci/run starts, reached with
''' the program's SQLConnectionString (003's app.config, which is this project's config too).</summary>
Public Class ToolSaverTests

    ''' <summary>
    ''' Eight lowercase hex characters from a new GUID. xUnit builds a new instance for each test,
    ''' so each test's rows and tables get their own suffix and do not collide with earlier runs
    ''' against the same database.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' Reads the key from the test project's appSettings. Every other helper and test in this class
    ''' connects through it.
    ''' </summary>
    Private Shared Function ConnectionString() As String
        Return ConfigurationManager.AppSettings("SQLConnectionString")
    End Function

    ''' <summary>
    ''' Builds a new DataAccess on each call, so tests share nothing in memory but the database
    ''' itself.
    ''' </summary>
    Private Shared Function Db() As DataAccess
        Return New DataAccess(DataAccess.enumDBType.SqlServer, ConnectionString(), False)
    End Function

    <Fact>
    Public Sub ExecuteQueryReturnsTheRowsInTheTypesTheProgramReads()
        ' As the program writes them: 12-hour and time-only date strings, 0/1 bits, quoted numbers.
        Db().ExecuteNonQuery("Insert Into FENROZA_Activity (ActionCode, Zone, Disposition, Inspected, Lanyard, Quantity, DateIN, DateOut) " &
                             "Values ('I', 'Q" & Tag & "', 3, 1, 0, 2, '3/4/2024 1:05:07 PM', '12:00:00 AM')")
        ' The insert stored Zone as 'Q' plus the lowercase tag, while this query asks for 'q' plus
        ' the uppercase tag and compares Disposition with the quoted '3'. The row is found only if
        ' the server compares text without regard to case and converts the quoted number. For
        ' example, 'Qa1b2c3d4' is matched by 'qA1B2C3D4'.
        Dim table = Db().ExecuteQuery("Select * from FENROZA_Activity Where Disposition = '3' And Zone = 'q" & Tag.ToUpper() & "'").Tables(0)
        Assert.Equal(1, table.Rows.Count)
        ' EntryID is not in the insert's column list, so the database fills it, and Select * must
        ' return it first.
        Assert.Equal("EntryID", table.Columns(0).ColumnName)
        Dim row = table.Rows(0)
        Assert.True(CInt(row("EntryID")) > 0)
        ' The 0/1 bit value comes back as a Boolean.
        Assert.Equal(True, row("Inspected"))
        ' '3/4/2024 1:05:07 PM' is read month first, with PM moving 1 o'clock to 13:05:07.
        Assert.Equal(New Date(2024, 3, 4, 13, 5, 7), row("DateIN"))
        ' A time with no date lands on 1 January 1900, and '12:00:00 AM' is midnight.
        Assert.Equal(New Date(1900, 1, 1), row("DateOut"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryReturnsTheRowsTouched()
        ' Each insert reports one row touched, and the delete reports both. The two deletes
        ' together leave Zones as it was.
        Assert.Equal(1, Db().ExecuteNonQuery("INSERT INTO Zones ( Zone ) VALUES ( 'N1" & Tag & "' )"))
        Assert.Equal(1, Db().ExecuteNonQuery("INSERT INTO Zones ( Zone ) VALUES ( 'N2" & Tag & "' )"))
        Assert.Equal(2, Db().ExecuteNonQuery("DELETE FROM Zones WHERE Zone IN ('N1" & Tag & "', 'N2" & Tag & "')"))
    End Sub

    <Fact>
    Public Sub ExecuteScalarReturnsTheFirstValue()
        Db().ExecuteNonQuery("Insert into Remarks (RemarkText) Values ('Scalar " & Tag & "')")
        ' The query uses 'SCALAR' but the stored 'Scalar' casing is what comes back. Matching
        ' ignores case, but the value returned is the one stored.
        Assert.Equal("Scalar " & Tag, Db().executeScalar("Select RemarkText from Remarks Where RemarkText = 'SCALAR " & Tag & "'"))
    End Sub

    ''' <summary>PostgreSQL functions stand for the stored procedures.</summary>
    Private Shared Sub CreateProcedures()
        ' CREATE OR REPLACE lets every test that needs these run it again without failing on an
        ' existing definition.
        Db().ExecuteNonQuery("CREATE OR REPLACE FUNCTION test_add_remark(remark varchar) RETURNS void LANGUAGE sql AS " &
                             "$$ INSERT INTO Remarks (RemarkText) VALUES (remark) $$;" &
                             "CREATE OR REPLACE FUNCTION test_remarks(remark varchar) RETURNS SETOF remarks LANGUAGE sql AS " &
                             "$$ SELECT * FROM Remarks WHERE RemarkText = remark $$")
    End Sub

    <Fact>
    Public Sub ExecuteSPNonQueryCallsTheProcedureByName()
        CreateProcedures()
        ' The parameter is named @Remark while the function declares remark. The call is expected
        ' to report one row touched.
        Assert.Equal(1, Db().executeSPNonQuery("test_add_remark", {New SqlParameter("@Remark", "SP " & Tag)}))
        Assert.Equal("SP " & Tag, Db().executeScalar("Select RemarkText from Remarks Where RemarkText = 'SP " & Tag & "'"))
    End Sub

    <Fact>
    Public Sub ExecuteSPReturnsTheProcedureRows()
        CreateProcedures()
        Db().ExecuteNonQuery("Insert into Remarks (RemarkText) Values ('Rows " & Tag & "')")
        Dim table = Db().ExecuteSP("", "test_remarks", {New SqlParameter("@Remark", "Rows " & Tag)}).Tables(0)
        Assert.Equal("Rows " & Tag, table.Rows(0)("RemarkText"))
    End Sub

    <Fact>
    Public Sub BadStatementComesBackAsDataAccessError()
        ' DataAccess does not let the SqlException out directly. It throws a plain Exception
        ' naming the method, and GetBaseException walks the InnerException chain down to the
        ' server's error.
        Dim ex = Assert.Throws(Of Exception)(Function() Db().ExecuteQuery("SELEC * FROM Zones"))
        Assert.Equal("Error in ExecuteQuery().", ex.Message)
        Assert.Equal(102, DirectCast(ex.GetBaseException(), SqlException).Number)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        ' Copies the working connection string with only the password changed, so the failure can
        ' come only from the login.
        Dim cs As New SqlConnectionStringBuilder(ConnectionString()) With {.Password = "wrong"}
        Dim ex = Assert.Throws(Of Exception)(Function() New DataAccess(DataAccess.enumDBType.SqlServer, cs.ConnectionString, False).ExecuteQuery("Select * from Zones"))
        Assert.Equal(18456, DirectCast(ex.GetBaseException(), SqlException).Number)
    End Sub

    ''' <summary>A library caller's manager.</summary>
    Private Class ToolSaverConnection
        Inherits SqlConnectionManager
    End Class

    <Fact>
    Public Sub SqlConnectionManagerOpensRunsAndEscapes()
        Dim db As New ToolSaverConnection()
        db.OpenDatabase(ConnectionString())
        Assert.True(db.IsOpen)
        ' The result is joined into SQL without added quotes, so it must already carry its quotes
        ' and an escaped apostrophe. Reading back "O'Brien" exactly proves the escaping
        ' round-trips.
        Dim remark = SqlConnectionManager.AsValueString("O'Brien " & Tag, 250, False)
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO Remarks (RemarkText) VALUES (" & remark & ")"))
        Dim reader = db.ExecuteQuery("SELECT RemarkText FROM Remarks WHERE RemarkText = " & remark)
        Assert.True(reader.Read())
        Assert.Equal("O'Brien " & Tag, reader(0))
        reader.Close()
        Assert.Equal(1, db.ExecuteCountQuery("SELECT COUNT(*) FROM Remarks WHERE RemarkText = " & remark))
        db.CloseDatabase()
        Assert.False(db.IsOpen)
    End Sub

    ''' <summary>From a SQLite file into the database in one SqlClient transaction, replacing what the
    ''' table held; a copy that fails after the DELETE rolls back and leaves those rows.</summary>
    <Fact>
    Public Sub CopyTableCopiesRowsIntoTheDatabase()
        ' A table name unique to this test, created and dropped here.
        Dim table = "CopyTools" & Tag
        ' The seeded row (9, 'old') shows that CopyTable replaces the target's contents rather
        ' than appending.
        Db().ExecuteNonQuery("CREATE TABLE " & table & " (ToolID int, ToolName varchar(20)); INSERT INTO " & table & " VALUES (9, 'old')")
        Dim src As New SqliteConnection("Data Source=" & IO.Path.GetTempFileName())
        src.Open()
        Using cmd As New SqliteCommand("CREATE TABLE " & table & " (ToolID int, ToolName varchar(20)); INSERT INTO " & table & " VALUES (1, 'drill'), (2, 'saw')", src)
            cmd.ExecuteNonQuery()
        End Using
        Assert.True(RenleTro.Data.Misc.CopyTable(src, New SqlConnection(ConnectionString()), table))
        ' A function, not a value, so each assertion queries the table's current contents again.
        Dim names = Function() Db().ExecuteQuery("SELECT ToolName FROM " & table & " ORDER BY ToolID").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ToolName"))).ToArray()
        Assert.Equal({"drill", "saw"}, names())
        ' Aliasing ToolName as Nowhere gives the target a column it does not have. The copy fails,
        ' returns False, and the earlier drill and saw rows survive.
        Assert.False(RenleTro.Data.Misc.CopyTable(src, "SELECT ToolID, ToolName AS Nowhere FROM " & table, New SqlConnection(ConnectionString()), table))
        Assert.Equal({"drill", "saw"}, names())
        Db().ExecuteNonQuery("DROP TABLE " & table)
    End Sub

End Class

''' <summary>
''' The same DataAccess type, pointed at a SQL Server Compact file instead of a server.
''' </summary>
Public Class SqlServerCeTests

    <Fact>
    Public Sub DataAccessRunsOnTheCompactFileNamed()
        Dim file = IO.Path.GetTempFileName()
        Dim db As New DataAccess(DataAccess.enumDBType.SQLServerCE, "Data Source=" & file, False)
        db.ExecuteNonQuery("CREATE TABLE Zones (Zone varchar(20))")
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO Zones (Zone) VALUES ('A')"))
        Assert.Equal("A", db.ExecuteQuery("SELECT * FROM Zones").Tables(0).Rows(0)("Zone"))
        ' The count comes back as the string "1", not a number.
        Assert.Equal("1", db.executeScalar("SELECT COUNT(*) FROM Zones"))
        ' A bad statement surfaces as a plain Exception here too.
        Assert.Throws(Of Exception)(Function() db.ExecuteQuery("SELEC 1"))
    End Sub

End Class
