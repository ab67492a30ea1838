Imports GardeNix
Imports RenleTro

Partial Public Class DBManager


#Region "INSERT Methods"

    ''' <summary>
    ''' Builds one INSERT from sixteen quoted values and runs it. Any nonzero row count from
    ''' ExecuteNonQuery converts to True, and any exception is logged and gives False. ToolRec is
    ''' ByRef because ToolId may be filled in and Tool_Status is set here, and the caller sees both
    ''' changes.
    ''' </summary>
    Public Function InsertTool(ByRef ToolRec As ToolRecord) As Boolean
        'NOTES:  Dates are passed in here as native shortdate strings, but are inserted here as 
        '        mm/dd/yyyy strings because if we were passing a string to be inserted as a date Access would be expecting
        '        Y/M/D as when a string is passed as a date value.  Though our standards recommend the following:
        '        When you pass a date to a SQL command as parameterized as date time values,  
        '        please pass a string that is in the format yyyy/mm/dd (which in MS access and SQL server will
        '        be processed correctly to loosen locale and cultural differences in date format.
        '        When you just need to pass the time value but not the date, only the HH:MM:SS portion, see sample code on webpage 
        '        at http://www.webdeveloper.com/forum/showthread.php?109317-SQL-Server-with-MS-Access

        Try
            ' Slot i fills placeholder {i} of the INSERT below, so the order of these slots must
            ' match the column list there.
            Dim astrInsertTool(15) As String  ' Value Strings for Sql Insert Statement
            Dim sSql As String 'SQL Statement String

            ' VB's = treats Nothing and "" alike, so either gets a generated id: CatID, an
            ' underscore and the next sequence number. For example, CatID "W12" with sequence 57
            ' gives "W12_57".
            If ToolRec.ToolId = "" Then
                ToolRec.ToolId = ToolRec.CatID & "_" & GetNextSequenceNumber().ToString()
            End If

            ' UTCNumber and Description pass AllowNulls False, so a Nothing value becomes NULL.
            ' The other fields become '' instead.
            astrInsertTool(0) = StringToInsertValue(ToolRec.UTCNumber, 50, False)
            astrInsertTool(1) = StringToInsertValue(ToolRec.Description, 50, False)
            astrInsertTool(2) = StringToInsertValue(ToolRec.SerialNumber, 50, True)
            astrInsertTool(3) = StringToInsertValue(ToolRec.CatID, 50, True)
            astrInsertTool(4) = StringToInsertValue(ToolRec.MFRName, 50, True)
            astrInsertTool(5) = StringToInsertValue(ToolRec.MFRPart, 50, True)
            ' Each of the four dates goes in as its short date string when it compares greater
            ' than "01/01/1801", and as the literal '01/01/1801' otherwise.
            If IsDate(ToolRec.LastCalDate) Then
                If ToolRec.LastCalDate > "01/01/1801" Then
                    astrInsertTool(6) = StringToInsertValue(ToolRec.LastCalDate.ToShortDateString(), 50, True)
                Else
                    astrInsertTool(6) = "'01/01/1801'"
                End If
            End If
            If IsDate(ToolRec.CalDueDate) Then
                If ToolRec.CalDueDate > "01/01/1801" Then
                    astrInsertTool(7) = StringToInsertValue(ToolRec.CalDueDate.ToShortDateString(), 50, True)
                Else
                    astrInsertTool(7) = "'01/01/1801'"
                End If
            End If
            If IsDate(ToolRec.InServiceDate) Then
                If ToolRec.InServiceDate > "01/01/1801" Then
                    astrInsertTool(8) = StringToInsertValue(ToolRec.InServiceDate.ToShortDateString(), 50, True)
                Else
                    astrInsertTool(8) = "'01/01/1801'"
                End If
            End If

            If IsDate(ToolRec.OutServiceDate) Then
                If ToolRec.OutServiceDate > "01/01/1801" Then
                    astrInsertTool(9) = StringToInsertValue(ToolRec.OutServiceDate.ToShortDateString(), 50, True)
                Else
                    astrInsertTool(9) = "'01/01/1801'"
                End If
            End If

            astrInsertTool(10) = StringToInsertValue(ToolRec.MaxComRating, 50, True)
            astrInsertTool(11) = StringToInsertValue(ToolRec.MaxComCategory, 50, True)
            astrInsertTool(12) = StringToInsertValue(ToolRec.SAMMId, 50, True)
            astrInsertTool(13) = StringToInsertValue(ToolRec.SAMMStatus, 50, True)
            astrInsertTool(14) = StringToInsertValue(ToolRec.ShelfLife, 50, True)
            astrInsertTool(15) = StringToInsertValue(ToolRec.ToolId, 50, True)

            ' The array is the ParamArray of String.Format, so element i replaces {i}.
            sSql = String.Format("INSERT INTO Tools (UTCNumber, Description, SerialNumber, CatID, MFRName, MFRPart, LastCalDate, CalDueDate, InServiceDate, OutServiceDate, MaxComRating, MaxComCategory, SAMM_ID, SAMM_Status, ShelfLife, ToolID ) VALUES ( {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15} )", astrInsertTool)
            ' The record is marked CheckedIn and UpdateToolStatus is called with empty strings
            ' before the INSERT runs, so that call happens even when the insert then returns
            ' False.
            ToolRec.Tool_Status = ToolRecord.ToolStatus.CheckedIn
            UpdateToolStatus(ToolRec, "", "")
            Return DA.ExecuteNonQuery(sSql)
        Catch ex As Exception
            Logger.AppLogger.LogMsg(Logger.LogLevel.CRIT, "Globals: Exception in DBManager.InsertTool: {0}", ex.Message)
        End Try
        Return False
    End Function

#End Region

#Region " Employee CRUDS Methods"

    ''' <summary>
    ''' All three values go in with AllowNulls False, so Nothing becomes NULL, and EmployeeId is cut
    ''' to 20 characters. Returns True only when exactly one row is inserted, and False after
    ''' logging any exception.
    ''' </summary>
    Public Function InsertEmployee(EmployeeRec As EmployeeRecord) As Boolean
        Try
            Dim strInsert As String = String.Format("INSERT INTO Employees ( EmployeeId, LastName, FirstName ) VALUES ( {0}, {1}, {2} )", StringToInsertValue(EmployeeRec.EmployeeId, 20, False), StringToInsertValue(EmployeeRec.LastName, 50, False), StringToInsertValue(EmployeeRec.FirstName, 50, False))
            Return DA.ExecuteNonQuery(strInsert) = 1
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
        End Try
        Return False
    End Function

    Public Function UpdateEmployee(EmployeeRec As EmployeeRecord) As Boolean
        Try
            ' The placeholders are reordered: {0}, the id, goes in the WHERE clause and {1} and
            ' {2} set the names. An unknown id changes no rows and returns False.
            Dim strUpdate As String = String.Format("UPDATE Employees SET LastName = {1}, FirstName = {2} WHERE EmployeeId = {0}", StringToInsertValue(EmployeeRec.EmployeeId, 20, False), StringToInsertValue(EmployeeRec.LastName, 50, False), StringToInsertValue(EmployeeRec.FirstName, 50, False))
            Return DA.ExecuteNonQuery(strUpdate) = 1
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
        End Try
        Return False
    End Function

    Public Function DeleteEmployeeById(EmployeeeId As String) As Boolean
        Try
            ' The id does not go through StringToInsertValue, so quotes are doubled here and no
            ' length limit applies.
            Dim sSql As String = String.Format("DELETE FROM Employees WHERE EmployeeId = '{0}'", Replace(EmployeeeId, "'", "''"))
            ' Success means exactly one deleted row, so zero matches and several matches both
            ' return False.
            Return DA.ExecuteNonQuery(sSql) = 1
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
        End Try
        Return False
    End Function

    Public Function DeleteEmployeesAll() As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSql As String = String.Format("DELETE FROM Employees")
            ' Any non-negative count counts as success, including zero on an already empty table.
            Return DA.ExecuteNonQuery(sSql) >= 0
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
        End Try
        Return False
    End Function

#End Region


#Region "Value Conversion Methods"

    ''' <summary>
    ''' Builds a SQL literal. The text is cut to MaxLength, its quotes are doubled and it is wrapped
    ''' in quotes; for example "ab'cdef" with MaxLength 4 becomes 'ab''c'. A Nothing input becomes
    ''' '' when AllowNulls is True and NULL otherwise.
    ''' </summary>
    Public Function StringToInsertValue(ByVal StrVal As String, ByVal MaxLength As Integer, AllowNulls As Boolean) As String
        ' Convert the String to a quoted String that can be inserted or be empty string if allow nulls is true
        ' Otherwise the null value

        Dim strReturn As String = "''"
        Try
            If StrVal IsNot Nothing Then
                ' Truncation comes before escaping, so MaxLength limits the stored text, and the
                ' escaped literal may be longer than MaxLength plus two quotes.
                If StrVal.Length > MaxLength Then
                    ' truncate it
                    StrVal = StrVal.Substring(0, MaxLength)
                End If
                If InStr(StrVal, "'") > 0 Then
                    ' there are single quotes in there, so escape them for insert
                    StrVal = Replace(StrVal, "'", "''", 1, -1, CompareMethod.Binary)
                End If
                strReturn = "'" & StrVal & "'"
            Else
                ' I do not pass nulls here
                If AllowNulls Then
                    strReturn = "''"
                Else
                    strReturn = "NULL"
                End If
            End If
            Return strReturn
        Catch ex As Exception
            Return StrVal
        End Try
    End Function

    ''' <summary>
    ''' Integers go into SQL bare, without quotes.
    ''' </summary>
    Public Function IntegerToInsertValue(ByVal IntVal As Integer) As String
        ' Convert the integer to a string that can be inserted
        Return IntVal.ToString()
    End Function
    Public Function CharToInsertValue(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
        ' Convert the char to a quoted string that can be inserted
        Dim strReturn As String = "''"
        ' Comparing a Char with Nothing compares it with Chr(0), so only the null character takes
        ' the AllowNulls branch. A quote character becomes the literal ''''.
        If CharVal <> Nothing Then
            strReturn = "'" & CharVal.ToString().Replace("'", "''") & "'"
        Else
            If AllowNulls Then
                strReturn = "''"
            Else
                strReturn = "NULL"
            End If
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Formats the value with DateFmt inside single quotes. With the default layout, 3 March 2024
    ''' 14:05:09 gives '03/03/2024 14:05:09', where / is the current culture's date separator.
    ''' </summary>
    Public Function DateToInsertValue(ByVal DateVal As DateTime, Optional ByVal DateFmt As String = "MM/dd/yyy HH:mm:ss") As String
        '' Convert the Date to a string to be inserted
        Return "'" & DateVal.ToString(DateFmt) & "'"
    End Function

    ''' <summary>
    ''' Same formatting as DateToInsertValue, but wrapped in double quotes instead of single quotes.
    ''' </summary>
    Public Function QDateToInsertValue(ByVal DateVal As DateTime, Optional ByVal DateFmt As String = "MM/dd/yyy HH:mm:ss") As String
        '' Convert the Date to a string to be inserted 

        If IsDBNull(DateVal) Then DateVal = "1/1/1900"
        Return """" & DateVal.ToString(DateFmt) & """"
    End Function


#End Region


#Region " FENROZA Activity "

    ''' <summary>
    ''' Inserts one activity row and returns True only when exactly one row is added. Any exception
    ''' is logged and leaves bResult at its initial False.
    ''' </summary>
    Public Function InsertFENROZAActivityRecord(ByVal FENROZA_AR As FENROZAActivityRecord) As Boolean
        Dim bResult As Boolean

        Dim cmd As String = ""
        Dim sInspected As String
        Dim sLanyard As String
        Try
            ' Inspected and Lanyard are written as the bare literals 1 and 0.
            If FENROZA_AR.Inspected = True Then
                sInspected = "1"
            Else
                sInspected = "0"

            End If
            If FENROZA_AR.Lanyard = True Then
                sLanyard = "1"
            Else
                sLanyard = "0"
            End If
            ' The value list must follow this column order. TimeStamp takes Now as text in the
            ' current culture's format. Disposition and Quantity are concatenated bare, without
            ' quotes. DateIN and DateOut are converted with CStr and their quotes doubled.
            cmd = "Insert Into FENROZA_Activity (ActionCode, CartID, Zone, " & _
                " FirstName, LastName, WorkGroup, TimeStamp, ToolID, TagID, Remarks, Disposition, Inspected, Lanyard, Quantity, DateIN, DateOut) Values (" & _
                CharToInsertValue(FENROZA_AR.ActionCode, True) & ", " & _
                StringToInsertValue(FENROZA_AR.CartId, 20, False) & ", " & _
                StringToInsertValue(FENROZA_AR.Zone, 20, False) & ", " & _
                StringToInsertValue(FENROZA_AR.FirstName, 50, True) & ", " & _
                StringToInsertValue(FENROZA_AR.LastName, 50, True) & ", " & _
                StringToInsertValue(FENROZA_AR.WorkGroup, 20, True) & ", '" & _
                Now & "', " & _
                StringToInsertValue(FENROZA_AR.ToolId, 50, True) & ", " & _
                StringToInsertValue(FENROZA_AR.TagID, 128, True) & ", " & _
                StringToInsertValue(FENROZA_AR.Remarks, 250, True) & ", " & _
                FENROZA_AR.Disposition & ", " & _
                sInspected & ", " & _
                sLanyard & ", " & _
               FENROZA_AR.Quantity & ", '" & _
                Replace(CStr(FENROZA_AR.DateIN), "'", "''") & "', '" & _
                Replace(CStr(FENROZA_AR.DateOut), "'", "''") & "')"

            ' Only a count of exactly 1 gives True.
            bResult = DA.ExecuteNonQuery(cmd) = 1

        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error inserting FENROZA Activity REcord: " & " {0}", Utilities.getFullErrorMessage(ex))
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets Quantity on every row with this TagID, not on a single entry, and returns True when at
    ''' least one row changes. Errors are logged and rethrown wrapped, unlike the insert methods,
    ''' which return False.
    ''' </summary>
    Public Function UpdateFENROZARecordQuantity(ByVal FENROZA_AR As FENROZAActivityRecord) As Boolean
        Dim cmd As String = ""

        Try
            cmd = "Update FENROZA_Activity Set Quantity = " & FENROZA_AR.Quantity & " Where Tagid = '" & Replace(FENROZA_AR.TagID, "'", "''") & "'"
            If DA.ExecuteNonQuery(cmd) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try
    End Function

    Public Function SetDispositionToCheckedOut(ByVal FENROZA_AR As FENROZAActivityRecord)
        ' Moves every Disposition 1 row of this tool to Disposition 0. Returns True if any row
        ' changed; errors are logged and rethrown.
        Dim cmd As String = "Update FENROZA_Activity Set Disposition = 0 Where Disposition = 1 and ToolID = '" & Replace(FENROZA_AR.ToolId, "'", "''") & "'"
        Try
            Return DA.ExecuteNonQuery(cmd) > 0
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try
    End Function

    Public Function UpdateFENROZARecord(ByVal FENROZA_AR As FENROZAActivityRecord) As Boolean
        Dim cmd As String = ""
        Dim i As Integer
        Dim cInspected As Integer = 0
        Dim cLanyard As Integer = 0

        Try
            ' A zero EntryID is only logged; the UPDATE below still runs with EntryID 0.
            If FENROZA_AR.EntryID = 0 Then
                Logger.AppLogger.LogMsg(Logger.LogLevel.ERR, "FENROZA Record has no entry ID")
            End If
            If FENROZA_AR.Inspected = True Then
                cInspected = "1"
            Else
                cInspected = "0"

            End If
            If FENROZA_AR.Lanyard = True Then
                cLanyard = 1
            Else
                cLanyard = 0
            End If
            ' Changes only Quantity, Remarks (cut to 100 characters), Inspected, Lanyard and
            ' Disposition, on the single entry chosen by EntryID.
            cmd = "Update FENROZA_Activity Set Quantity = " & FENROZA_AR.Quantity.ToString & ", Remarks = " & StringToInsertValue(FENROZA_AR.Remarks, 100, True) & ", Inspected = " & cInspected.ToString & ", Lanyard = " & cLanyard.ToString & ", Disposition = " & FENROZA_AR.Disposition.ToString & " Where EntryID = '" & FENROZA_AR.EntryID & "'"
            i = DA.ExecuteNonQuery(cmd)
            If i > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try
    End Function

    Public Function UpdateFENROZARecordDisposition(ByVal FENROZA_AR As FENROZAActivityRecord, ByVal Dispo As Integer, ByVal CheckingOut As Boolean) As Boolean
        Dim cmd As String = ""

        Try
            ' A record that still has quantity is never given Disposition 0. For example, Quantity
            ' 2 with Dispo 0 writes Disposition 1.
            If FENROZA_AR.Quantity > 0 AndAlso Dispo = 0 Then Dispo = 1

            If FENROZA_AR.EntryID = 0 Then
                Logger.AppLogger.LogMsg(Logger.LogLevel.ERR, "Record does not have an entry ID")
            End If
            ' Checking out also writes ActionCode and Quantity and stamps DateOut with Now.
            ' Without an EntryID it updates every Disposition 1 row of the tool, and with one it
            ' updates only that entry. When not checking out, only Disposition changes, for the
            ' given EntryID.
            If CheckingOut Then
                If FENROZA_AR.EntryID = 0 Then
                    cmd = "Update FENROZA_Activity Set Disposition = " & Dispo & ", ActionCode = '" & Replace(CStr(FENROZA_AR.ActionCode), "'", "''") & "', DateOut = '" & Now & "', Quantity = " & FENROZA_AR.Quantity.ToString & " Where ToolID = '" & Replace(FENROZA_AR.ToolId, "'", "''") & "' and Disposition = 1 "
                Else
                    cmd = "Update FENROZA_Activity Set Disposition = " & Dispo & ", ActionCode = '" & Replace(CStr(FENROZA_AR.ActionCode), "'", "''") & "', DateOut = '" & Now & "', Quantity = " & FENROZA_AR.Quantity.ToString & " Where EntryID = " & FENROZA_AR.EntryID.ToString
                End If
            Else
                cmd = "Update FENROZA_Activity Set Disposition = " & Dispo & " Where entryID = '" & FENROZA_AR.EntryID & "'"
            End If
            ' True when any row changes. After a logged exception the function ends with no
            ' Return, so it gives Boolean's default, False.
            If DA.ExecuteNonQuery(cmd) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error updating FENROZA Activity Record: " & " {0}", Utilities.getFullErrorMessage(ex))

        End Try
    End Function

    Public Function GetFENROZAExceptions() As List(Of FENROZAActivityRecord)
        Dim FENROZAList As New List(Of FENROZAActivityRecord)
        Dim cmd As String = ""

        Try
            Dim row As DataRow
            ' Takes rows with ActionCode 'E' whose TimeStamp lies between the saved ReportDateFrom
            ' and ReportDateTo settings, both ends included, and makes one record per row. oDS is
            ' not declared in this method, so each query here overwrites the same shared DataSet.
            cmd = "Select * from FENROZA_Activity Where ActionCode = 'E' and TimeStamp >= '" & My.Settings.ReportDateFrom & "' AND TimeStamp <= '" & My.Settings.ReportDateTo & "'"
            oDS = DA.ExecuteQuery(cmd)
            For Each row In oDS.Tables(0).Rows
                FENROZAList.Add(New FENROZAActivityRecord(row))
            Next
            Return FENROZAList
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try

    End Function

    Public Function GetFENROZAActivityInZone(ByVal WG As String, ByVal Zone As String, ByVal BeginDate As String) As List(Of FENROZAActivityRecord)
        Dim FENROZAList As New List(Of FENROZAActivityRecord)
        Dim cmd As String = ""
        Dim bInList As Boolean
        Try
            ' Quotes in WG and Zone are doubled before they enter the query. A Nothing WG or Zone
            ' throws here, and the error is rethrown wrapped.
            If WG.Contains("'") Then
                WG = WG.Replace("'", "''")
            End If
            If Zone.Contains("'") Then
                Zone = Zone.Replace("'", "''")
            End If
            Dim row As DataRow
            ' Only the first instance of a tool that is checked out should be counted.
            ' if a tool is checked out 3 times, the original instance is Disposition 1, and 
            ' further instances are disposition -1 with the quantity still pointing to the checked out instance.

            cmd = "Select * from FENROZA_Activity Where WorkGroup = '" & WG & "' AND Zone = '" & Zone & "' AND Disposition = 1 AND DateIn > '" & Replace(BeginDate, "'", "''") & "'"
            oDS = DA.ExecuteQuery(cmd)
            bInList = False
            ' Duplicates are found by TagID against the records already added, in the order the
            ' query returns them. The check scans the list linearly, so n rows can cost up to
            ' n(n-1)/2 comparisons.
            For Each row In oDS.Tables(0).Rows
                bInList = False
                For Each activity As FENROZAActivityRecord In FENROZAList
                    If activity.TagID = row.Item("TagID").ToString() Then
                        bInList = True
                        Exit For
                    End If
                Next
                If bInList = False Then
                    FENROZAList.Add(New FENROZAActivityRecord(row))
                End If

            Next
            Return FENROZAList
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try
    End Function

    Public Function GetFENROZAHistory(ByVal Zone As String, ByVal BeginDate As String) As List(Of FENROZAActivityRecord)
        Dim FENROZAList As New List(Of FENROZAActivityRecord)
        Dim cmd As String = ""

        Try
            If Zone.Contains("'") Then
                Zone = Zone.Replace("'", "''")
            End If
            Dim row As DataRow
            ' No Disposition filter applies here: every row in the zone with DateIn from BeginDate
            ' up to the ReportDateTo setting is returned.
            cmd = "Select * from FENROZA_Activity Where Zone = '" & Zone & "' AND DateIn >= '" & Replace(BeginDate, "'", "''") & "' AND DateIn <= '" & My.Settings.ReportDateTo & "'"
            oDS = DA.ExecuteQuery(cmd)
            For Each row In oDS.Tables(0).Rows
                FENROZAList.Add(New FENROZAActivityRecord(row))
            Next
            Return FENROZAList
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try

    End Function

    Public Function GetFENROZAActivityReportAllWorkGroups(ByVal Zone As String) As List(Of FENROZAActivityRecord)
        Dim FENROZAList As New List(Of FENROZAActivityRecord)
        Dim cmd As String = ""

        Try
            If Zone.Contains("'") Then
                Zone = Zone.Replace("'", "''")
            End If
            Dim row As DataRow
            ' Only Disposition 1 rows of the zone whose DateIn falls in the report range, with the
            ' dates written as short date strings. Rows are sorted by WorkGroup, so each group's
            ' rows come out together.
            cmd = "Select * from FENROZA_Activity Where Zone = '" & Zone & "' AND Disposition = 1 " & "AND DateIn >= '" & My.Settings.ReportDateFrom.ToShortDateString() & "' AND DateIn <= '" & My.Settings.ReportDateTo.ToShortDateString() & "' ORDER BY WorkGroup"
            Logger.AppLogger.LogMsg(Logger.LogLevel.EXTDEBUG, "GetFENROZAActivityAllWorkGroups SQL Query = " & cmd)
            oDS = DA.ExecuteQuery(cmd)
            For Each row In oDS.Tables(0).Rows
                FENROZAList.Add(New FENROZAActivityRecord(row))
            Next
            Return FENROZAList
        Catch ex As Exception
            Logger.AppLogger.LogMsgUncond(Logger.LogLevel.ERR, "Error in " & (New StackFrame().GetMethod().Name) & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & (New StackFrame().GetMethod().Name) & "().", ex)
        End Try

    End Function

#End Region

End Class
