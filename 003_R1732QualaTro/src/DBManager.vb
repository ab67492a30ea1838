Imports RenleTro.Logger
Imports GardeNix

Partial Class DBManager

    Private DA As DataAccess
    ''' <summary>
    ''' Holds the result of the most recent query. Every Get method overwrites it, so its contents
    ''' are only valid until the next call.
    ''' </summary>
    Private oDS As DataSet

    ''' <summary>
    ''' If the DataAccess constructor throws, DA stays Nothing and the status bar shows ERROR. Every
    ''' later method then fails inside its own handler, and it either returns False or an empty
    ''' result, or throws a wrapped exception.
    ''' </summary>
    Sub New()
        Try
            DA = New DataAccess(DataAccess.enumDBType.SQLServer, _
                            CreateConnectionString(My.Settings.DBServerName, _
                                                   My.Settings.DBName, _
                                                   My.Settings.DBUserID, _
                                                   My.Settings.DBPassWord), _
                                                   False)
            ' "Connected" only means the DataAccess constructor returned without throwing.
            frmMain.tsslDBStatus.Text = "Connected"
            frmMain.tsslDBStatus.BackColor = Color.LimeGreen
        Catch ex As Exception
            frmMain.tsslDBStatus.Text = "ERROR"
            frmMain.tsslDBStatus.BackColor = Color.Red
            AppLogger.LogMsg(LogLevel.ERROR, "Exception in DBManager.New: {0}", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Constructor using a Connection String
    ''' </summary>
    ''' <param name="CS"></param>
    ''' <remarks></remarks>
    Sub New(ByVal CS As String)
        Try
            DA = New DataAccess(DataAccess.enumDBType.SQLServer, CS, False)
            frmMain.tsslDBStatus.Text = "Connected"
            frmMain.tsslDBStatus.BackColor = Color.LimeGreen
        Catch ex As Exception
            frmMain.tsslDBStatus.Text = "ERROR"
            frmMain.tsslDBStatus.BackColor = Color.Red
            AppLogger.LogMsg(LogLevel.ERROR, "Exception in DBManager.New: {0}", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Constructor using database connection parameters
    ''' </summary>
    ''' <param name="DBServer"></param>
    ''' <param name="DBName"></param>
    ''' <param name="DBUserID"></param>
    ''' <param name="DBPW"></param>
    ''' <remarks></remarks>
    Sub New(ByVal DBServer As String, ByVal DBName As String, ByVal DBUserID As String, ByVal DBPW As String)
        Try
            DA = New DataAccess(DataAccess.enumDBType.SQLServer, CreateConnectionString(DBServer, DBName, DBUserID, DBPW), False)
            frmMain.tsslDBStatus.Text = "Connected"
            frmMain.tsslDBStatus.BackColor = Color.LimeGreen
        Catch ex As Exception
            frmMain.tsslDBStatus.Text = "ERROR"
            frmMain.tsslDBStatus.BackColor = Color.Red
            AppLogger.LogMsg(LogLevel.ERROR, "Exception in DBManager.New: {0}", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Creates a database connection string using the supplied connection parameters
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="DB"></param>
    ''' <param name="UID"></param>
    ''' <param name="PW"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateConnectionString(ByVal ServerName As String, ByVal DB As String, ByVal UID As String, ByVal PW As String) As String
        ' The four values are joined into the string unchanged.
        Return "Data Source=" & ServerName & ";Initial Catalog=" & DB & ";Persist Security Info=True;User ID=" & UID & ";Password=" & PW
    End Function

    ''' <summary>
    ''' Inserts TagAssoc record into database
    ''' </summary>
    ''' <param name="TagAssocRec">TagAssoc record to insert</param>
    ''' <returns>Success indicator</returns>
    Public Function InsertTagAssoc(ByVal TagAssocRec As TagAssocRecord) As Boolean

        Try
            Dim SQL As String = String.Format("INSERT INTO TagAssoc ( TagId, AssetType, AssetId ) VALUES ( {0}, {1}, {2} )", StringToInsertValue(TagAssocRec.TagId, 20, False), CharToInsertValue(TagAssocRec.AssetType, False), StringToInsertValue(TagAssocRec.AssetId, 20, False))

            ' True only when the insert reports exactly one affected row. Any exception is logged
            ' and turns into False.
            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.InsertTagAssoc: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns the First name and last name of the employee based on Employee ID
    ''' </summary>
    ''' <param name="EmployeeID">employee ID</param>
    ''' <returns>Employee First Name and last name</returns>
    ''' <remarks></remarks>
    Public Function GetFirstLastName(ByVal EmployeeID As String) As String
        Dim FirstLastname As String = ""
        Try
            Dim SQL As String
            Dim StaffTbl As DataTable
            Dim ds As DataSet
            SQL = "Select FirstName, LastName from Employees " & _
                        "Where employeeid = '" & Replace(EmployeeID, "'", "''") & "'"
            ds = DA.ExecuteQuery(SQL)
            StaffTbl = ds.Tables(0)
            ' A name is built only when exactly one employee row matches.
            If StaffTbl.Rows.Count = 1 Then
                FirstLastname = StaffTbl.Rows(0).Item("FirstName").ToString & " " & StaffTbl.Rows(0).Item("LastName").ToString
            End If
            Return FirstLastname
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.GetFirstLastname: {0}", ex.Message)
        Finally
            ' This runs on every exit, including after an exception. A failed query, no match, or
            ' more than one match all give an empty string.
            GetFirstLastName = FirstLastname
        End Try

    End Function

    ''' <summary>
    ''' Gets next sequence number from DB
    ''' </summary>
    ''' <returns>Int - The sequence number</returns>
    ''' <remarks></remarks>
    Public Function GetNextSequenceNumber() As Integer
        ' A Try with no Return on the error path means 0 can come back as a sequence number.
        ' Callers cannot tell it from a real one unless they check for it.
        Try
            Dim SeqNum As Integer
            Dim SQL As String = "Select NextSeqNumber from NextSeqNumber"
            Dim ds As DataSet = DA.ExecuteQuery(SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                ' The stored value is read, incremented and written back, and the new value is
                ' returned. With 1500 stored, the call returns 1501 and 1501 stays stored.
                SeqNum = ds.Tables(0).Rows(0).Item(0).ToString
                SeqNum = SeqNum + 1
                DA.ExecuteQuery("Update NextSeqNumber Set NextSeqNumber = " & SeqNum)
            Else
                ' With an empty table, one row is seeded, 1000 is returned and 1001 is stored, so
                ' the next call returns 1002.
                DA.ExecuteNonQuery("INSERT INTO NEXTSEQNUMBER (NEXTSEQNUMBER) VALUES (1000)")
                SeqNum = 1000
                DA.ExecuteQuery("Update NextSeqNumber Set NextSeqNumber = " & SeqNum + 1)
            End If
            Return SeqNum
        Catch ex As Exception
            ' No Return follows this handler, so after a failure the caller gets the Integer
            ' default of 0.
            AppLogger.LogMsg(LogLevel.ERROR, "Error getting sequence number:  {0}", ex.Message)
        End Try
    End Function

    Public Function SaveToolDescriptions(ByVal TDs As List(Of String)) As Boolean

        Dim sSQL As String = ""
        Dim ErrorCount As Integer = 0
        Try
            ' The whole list is deleted before any insert. If an insert fails, the table keeps
            ' only the rows that did go in.
            sSQL = "Delete from ToolDescriptionList"
            DA.ExecuteNonQuery(sSQL)
            For Each T As String In TDs
                sSQL = "Insert Into ToolDescriptionList (ToolDescription) Values (" & StringToInsertValue(T, 150, False) & ")"
                ' Each insert has its own handler, so one bad description is counted and the rest
                ' are still written.
                Try
                    If DA.ExecuteNonQuery(sSQL) <> 1 Then
                        ErrorCount = ErrorCount + 1
                    End If
                Catch ex As Exception
                    ErrorCount = ErrorCount + 1
                End Try

            Next
            ' Failure is reported by the thrown exception; success returns True.
            If ErrorCount > 0 Then
                Throw New Exception("There were " & ErrorCount.ToString & " errors adding Tool Descriptions")
            End If
            Return True
        Catch ex As Exception
            ' New StackFrame().GetMethod() names the enclosing method, so the log and the wrapped
            ' exception both carry the method name.
            AppLogger.LogMsgUncond(LogLevel.WARNING, "Error in " & New StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)
        End Try

    End Function

    ''' <summary>
    ''' Gets all Tool Descriptions from database and adds them to a collection
    ''' </summary>
    ''' <param name="Edited">When True, returns the Tool Descriptions entered by the user;
    '''  when False, returns the Tool Descriptions from the Tools and CatID tables</param>
    ''' <returns> AutoCompleteStringCollection</returns>
    ''' <remarks>Depending on the parameter value, retreives either edited data from the
    '''  ToolDescriptionList table or original data from the Tools and CatID tables.</remarks>
    Public Function GetAllToolDescriptions(ByVal Edited As Boolean) As AutoCompleteStringCollection
        Dim ListOfTDs As AutoCompleteStringCollection
        Dim sSQL As String = ""
        ListOfTDs = New AutoCompleteStringCollection
        Dim TD As String = ""

        Try
            'get the list of Tool Descriptions
            If Edited Then
                ' DISTINCT is applied before the quote and whitespace cleanup. Values that differ
                ' only in those characters can still show up twice.
                sSQL = "Select Distinct ToolDescription from ToolDescriptionList"
            Else
                sSQL = "Select Distinct Description from Tools"
            End If
            oDS = DA.ExecuteQuery(sSQL)
            'loop thru each Tool Description that was returned from the datatable
            For Each r As DataRow In oDS.Tables(0).Rows
                If Edited Then
                    TD = r.Item("ToolDescription").ToString
                Else
                    TD = r.Item("Description").ToString
                End If
                'add in error checking for bad data
                If TD.StartsWith("""") Then
                    TD = TD.Substring(1)
                End If
                TD = TD.TrimEnd()
                'add description to list of TD's 
                ListOfTDs.Add(TD)
            Next
            ' CatID descriptions are appended after the Tools ones without removing duplicates. A
            ' description found in both tables is added twice.
            If Edited = False Then
                'Add the CatID descriptions to the list
                sSQL = "Select Distinct Description from CatID"
                oDS = DA.ExecuteQuery(sSQL)
                'loop thru each Tool Description that was returned from the datatable
                For Each r As DataRow In oDS.Tables(0).Rows
                    TD = r.Item("Description").ToString
                    'add in error checking for bad data
                    If TD.StartsWith("""") Then
                        TD = TD.Substring(1)
                    End If
                    TD = TD.TrimEnd()
                    'add description to list of TD's 
                    ListOfTDs.Add(TD)
                Next
            End If
            Return ListOfTDs
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.WARNING, "Error in " & New StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)
        End Try

    End Function

    ''' <summary>
    ''' Deletes TagAssoc data by tag ID from database
    ''' </summary>
    ''' <param name="TagId">Tag to delete</param>
    ''' <returns>Success indicator</returns>
    Public Function DeleteTagAssocByTagId(ByVal TagId As String) As Boolean

        Try
            ' Single quotes are doubled so the value stays one SQL literal. For example, O'Neil
            ' becomes 'O''Neil'.
            Dim SQL As String = String.Format("DELETE FROM TagAssoc WHERE TagId = '{0}'", Replace(TagId, "'", "''"))

            ' True only when exactly one row was removed. Zero matches, or several rows with the
            ' same TagId, give False even though rows may have been deleted.
            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteTagAssocByTagId: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Deletes All TagAssoc data from database
    ''' </summary>
    ''' <returns>Success indicator</returns>
    Public Function DeleteAllTagAssoc() As Boolean

        Try
            Dim SQL As String = String.Format("DELETE FROM TagAssoc")
            'Return TRUE (T) If no error occurs or FALSE (F) If error occurs 
            Return (DA.ExecuteNonQuery(SQL) >= 0)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteAllTagAssoc: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Inserts TagAssocHistory record into database
    ''' </summary>
    ''' <returns>Success indicator</returns>
    Public Function InsertTagAssocHistory(ByVal TagAssocRec As TagAssocRecord, ByVal ActionCode As Char, ByVal Timestamp As DateTime) As Boolean

        Try
            ' The history row stores the action code and the timestamp together with the same tag,
            ' asset type and asset id fields as TagAssoc.
            Dim SQL As String = String.Format("INSERT INTO TagAssocHistory ( TagId, AssetType, AssetId, ActionCode, Timestamp ) VALUES ( {0}, {1}, {2}, {3}, {4} )", _
                                              StringToInsertValue(TagAssocRec.TagId, 20, False), _
                                              CharToInsertValue(TagAssocRec.AssetType, False), _
                                           StringToInsertValue(TagAssocRec.AssetId, 20, False), _
                                           CharToInsertValue(ActionCode, False), _
                                           DateToInsertValue(Timestamp, "MM/dd/yyy HH:mm:ss"))

            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.InsertTagAssoc: {0}", ex.Message)
        End Try
        Return False

    End Function

 
    ''' <summary>
    ''' Function to Get a list of Zones
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function GetZoneInfo(ByRef ZoneList As List(Of String)) As Boolean

        ' The caller always gets a new list, even when the result is False.
        ZoneList = New List(Of String)

        Try
            Dim SQL As String = String.Format("SELECT * FROM Zones")

            oDS = DA.ExecuteQuery(SQL)
            Try
                For Each DsRow As DataRow In oDS.Tables(0).Rows
                    ' A row whose Zone cannot be converted to String, such as a null, is logged
                    ' and skipped. The method still returns True.
                    Try
                        ZoneList.Add(DsRow.Item("Zone"))
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
                    End Try
                Next
               
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
            Finally

            End Try
           
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts WorkGroup into Database
    ''' </summary>
    ''' <param name="Zone"></param>
    ''' <param name="WorkGroup"></param>
    ''' <returns>true if inserted false if not</returns>
    ''' <remarks></remarks>
    Public Function InsertWorkGroup(ByVal WorkGroup As String, ByVal Zone As String) As Boolean
        Dim SQL As String = ""
        Try

            ' Zone is passed with a different last argument from WorkGroup. Both are limited to 50
            ' characters.
            SQL = "Insert Into WorkGroups (WorkGroup, Zone) " & _
                  "Values (" & StringToInsertValue(WorkGroup, 50, False) & _
                  ", " & StringToInsertValue(Zone, 50, True) & ")"
            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.InsertWorkGroup: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes WorkGroup by Workgroup
    ''' </summary>
    ''' <param name="WorkGroup"></param>
    ''' <returns>True if deleted, false if not</returns>
    ''' <remarks></remarks>
    Public Function DeleteWorkGroup(ByVal WorkGroup As String) As Boolean

        Try
            ' Doubles single quotes so a work group name with an apostrophe matches as a literal.
            If WorkGroup.Contains("'") Then
                WorkGroup = WorkGroup.Replace("'", "''")
            End If


            Dim SQL As String = String.Format("DELETE FROM WorkGroups WHERE WorkGroup = '{0}'", WorkGroup)

            ' Exactly one deleted row is needed for True.
            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteWorkGroup: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes All WorkGroups from database
    ''' </summary>
    ''' <returns>Success indicator</returns>
    Public Function DeleteAllWorkGroups() As Boolean

        Try
            Dim SQL As String = String.Format("DELETE FROM WorkGroups")
            'Return TRUE (T) If no error occurs or FALSE (F) If error occurs 
            Return (DA.ExecuteNonQuery(SQL) >= 0)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteWorkGroup: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Function to Get a list of Workgroups within a Specific Zone
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function GetWorkGroups(ByVal InZone As String, ByRef WorkGrouplist As List(Of String)) As Boolean
        Dim SQL As String = ""

        WorkGrouplist = New List(Of String)


        Try
            ' Only work groups whose Zone equals InZone exactly are returned.
            SQL = "SELECT * FROM WorkGroups Where Zone = '" & Replace(InZone, "'", "''") & "'"
            oDS = DA.ExecuteQuery(SQL)
            Try
                For Each DsRow As DataRow In oDS.Tables(0).Rows
                    ' Rows that fail conversion are logged and left out, and the list still counts
                    ' as a success.
                    Try
                        WorkGrouplist.Add(DsRow.Item("WorkGroup"))
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
                    End Try
                Next

                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
            Finally

            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Inserts Zone record into database
    ''' </summary>
    ''' <returns>Success indicator</returns>
    Public Function InsertZone(ByVal Zone As String) As Boolean

        Try
            Dim SQL As String = String.Format("INSERT INTO Zones ( Zone ) VALUES ( {0} )", _
                                              StringToInsertValue(Zone, 20, False))

            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.InsertZone: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Deletes Zone by name
    ''' </summary>
    ''' <returns>true if deleted, false if not</returns>
    ''' <remarks>deletes by Zone \ Zones</remarks>
    Public Function DeleteZone(ByVal Zone As String) As Boolean

        Try
            ' The value is reassigned to the literal that StringToInsertValue produces. It is then
            ' placed without surrounding quotes, the same way the insert statements use it.
            Zone = StringToInsertValue(Zone, 50, True)
            Dim SQL As String = String.Format("DELETE FROM Zones WHERE Zone = {0}", Zone)
            ' True only for exactly one deleted row. A missing zone gives False without an
            ' exception.
            Return (DA.ExecuteNonQuery(SQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteZone: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes All Zones from database
    ''' </summary>
    ''' <returns>Success indicator</returns>
    Public Function DeleteAllZones() As Boolean

        Try
            Dim SQL As String = String.Format("DELETE FROM Zones")
            'Return TRUE (T) If no error occurs or FALSE (F) If error occurs 
            Return (DA.ExecuteNonQuery(SQL) >= 0)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteAllZone: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Function to Get a list of Zone names from the Database
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function GetZones(ByRef Zonelist As List(Of String)) As Boolean

        ' Same reading as GetZoneInfo. A new list is always handed back, and failing rows are
        ' skipped.
        Zonelist = New List(Of String)
        Try
            Dim SQL As String = String.Format("SELECT * FROM Zones")

            oDS = DA.ExecuteQuery(SQL)
            Try
                For Each DsRow As DataRow In oDS.Tables(0).Rows
                    Try
                        Zonelist.Add(DsRow.Item("Zone"))
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
                    End Try
                Next

                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
            Finally

            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.Zones: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gets all Remarks from database into list
    ''' </summary>
    ''' <returns>List of Remarks</returns>
    ''' <remarks></remarks>
    Public Function GetAllRemarks() As List(Of String)
        Dim Remarks As New List(Of String)
        Try
            oDS = DA.ExecuteQuery("Select * from Remarks")
            For Each r As DataRow In oDS.Tables(0).Rows
                ' A null RemarkText fails the conversion to String and aborts the whole list,
                ' which is then rethrown wrapped.
                Remarks.Add(r.Item("RemarkText"))
            Next
            Return Remarks
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.WARNING, "Error in " & New StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

End Class
