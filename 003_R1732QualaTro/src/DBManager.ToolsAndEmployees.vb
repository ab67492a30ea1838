' Reads and writes tool, tag-association, tool-status and employee rows by building SQL text and
' sending it through DA.ExecuteQuery for reads and DA.ExecuteNonQuery for writes. Every
' caller-supplied text value goes through EscapeSqlText before it is placed inside a quoted
' literal. LookupZone, LookupTagAssocByTagId, LookupToolById, DoesToolExist and GetEmployeeInfo
' all store their query result in the shared oDS field, so each call replaces the previous result.
' Most methods log exceptions through AppLogger and return False or Nothing, but DoesToolExist,
' GetAllCatIDs and LookupToolByCatID rethrow a wrapped exception. LookupEmployeeById can prompt
' the user and then insert an employee, a tag association and a history row.
Imports GardeNix
Imports GardeNix.DataAccess
Imports GardeNix.Utilities
Imports RenleTro
Imports RenleTro.Logger

Partial Public Class DBManager

    'Doubles single quotes so a value can be placed inside a quoted SQL literal
    Private Shared Function EscapeSqlText(ByVal Value As String) As String
        ' Nothing is returned unchanged; VB's & operator treats Nothing as empty text, so callers
        ' end up writing an empty literal ''.
        If Value Is Nothing Then
            Return Nothing
        End If
        ' For example, O'Brien becomes O''Brien, which the database reads back as O'Brien inside
        ' '...'.
        Return Value.Replace("'", "''")
    End Function


#Region "Tool Functions"

    'Look up to see if a zone is in the Zones table
    Public Function LookupZone(ByVal Zone As String) As Boolean

        Try
            Dim sSQL As String = String.Format("SELECT Zone FROM Zones WHERE (Zone = '{0}')", EscapeSqlText(Zone))
            oDS = DA.ExecuteQuery(sSQL)
            Try
                ' Only exactly one match counts as found, so zero rows and a duplicated zone (two
                ' or more rows) both give False.
                Return oDS.Tables(0).Rows.Count = 1
            Catch ex As Exception
                ' This inner handler catches failures in reading the result, such as a DataSet
                ' with no tables; control then falls through to the final Return False.
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupZone: {0}", ex.Message)
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupZone: {0}", ex.Message)
        End Try

        Return False

    End Function

#End Region


#Region "tag asoc map functions"


    'Search for EmployeeID in ToolStatus to see what tools they currently have checkedout
    Public Function GetToolsCheckedOutToEmployee(ByVal employeeID As String) As List(Of ToolRecord)

        Try
            Dim ToolList As List(Of ToolRecord) = New List(Of ToolRecord)
            Dim SQL As String = "SELECT Tools.Description," & _
            " Tools.SerialNumber," & _
            " Tools.CatID," & _
            " Tools.MFRName," & _
            " Tools.MFRPart," & _
            " Tools.UTCNumber," & _
            " ToolStatus.CurrentStatus," & _
            " ToolStatus.EmployeeID," & _
            " ToolStatus.TimeStamp," & _
            " ToolStatus.CurrentZone" & _
            " FROM ToolStatus INNER JOIN Tools ON ToolStatus.ToolID = Tools.ToolId WHERE" & _
            " (ToolStatus.EmployeeID = '" & EscapeSqlText(employeeID) & "'" & _
            " AND ToolStatus.CurrentStatus = 'O')"
            ' Only tools whose status row is 'O' (checked out) and whose EmployeeID matches are
            ' returned; the join drops status rows that have no Tools row.
            Dim DS As DataSet = DA.ExecuteQuery(SQL)

            ' Each row holds only the ten columns selected above, and that row is what the
            ' ToolRecord constructor receives.
            For Each dr As DataRow In DS.Tables(0).Rows
                Dim TR As ToolRecord = New ToolRecord(dr)
                ToolList.Add(TR)
            Next

            ' An employee with nothing checked out gets an empty list; after a logged exception
            ' the function ends without a Return and yields Nothing.
            Return ToolList

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.GetToolsCheckedOutToEmployee: {0}", ex.Message)
        End Try
    End Function

    Public Function LookupTagAssocByTagId(ByVal TagId As String, ByRef TagAssoc As TagAssocRecord) As Boolean

        ' Cleared first, so on every path that finds no row the caller's variable is Nothing.
        TagAssoc = Nothing

        Try
            Dim sSQL As String = String.Format("SELECT AssetType, AssetId FROM TagAssoc WHERE (TagId = '{0}')", EscapeSqlText(TagId))
            oDS = DA.ExecuteQuery(sSQL)
            Try
                ' If several associations share the tag id, only the first row is used.
                If oDS.Tables(0).Rows.Count > 0 Then
                    TagAssoc = New TagAssocRecord
                    TagAssoc.TagId = TagId
                    ' AssetType is a single-letter code; GetEmployeeInfo treats 'E' as the
                    ' employee type.
                    TagAssoc.AssetType = CType(oDS.Tables(0).Rows(0)("AssetType"), Char)
                    TagAssoc.AssetId = CType(oDS.Tables(0).Rows(0)("AssetId"), String)
                    Return True
                End If
                Return False
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupTagAssocByTagId: {0}", ex.Message)
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.SelectTagAssocByTagId: {0}", ex.Message)
        End Try

        Return False

    End Function


#End Region

#Region "Tag Functions"


#End Region

#Region "Tool Functions"

    Public Function UpdateTool(ByVal ToolRec As ToolRecord) As Boolean

        Dim str As String
        Try
            ' Writes every editable column of the tool in one statement, with text fields
            ' quote-escaped.
            str = "UPDATE Tools SET " & _
                    "Description = '" & EscapeSqlText(ToolRec.Description) & "', " & _
                    "SerialNumber = '" & EscapeSqlText(ToolRec.SerialNumber) & "', " & _
                    "UTCNumber = '" & EscapeSqlText(ToolRec.UTCNumber) & "', " & _
                    "CatID = '" & EscapeSqlText(ToolRec.CatID) & "', " & _
                    "MFRName = '" & EscapeSqlText(ToolRec.MFRName) & "', " & _
                    "MFRPart = '" & EscapeSqlText(ToolRec.MFRPart) & "', " & _
                    "LastCalDate = " & DateToInsertValue(CDate(ToolRec.LastCalDate.ToShortDateString), "MM/dd/yyy HH:mm:ss") & ", " & _
                    "CalDueDate =" & DateToInsertValue(CDate(ToolRec.CalDueDate.ToShortDateString), "MM/dd/yyy HH:mm:ss") & ", " & _
                    "InServiceDate = '" & ToolRec.InServiceDate.ToShortDateString & "', " & _
                    "OutServiceDate = '" & ToolRec.OutServiceDate.ToShortDateString & "', " & _
                    "MaxComRating = '" & EscapeSqlText(ToolRec.MaxComRating) & "', " & _
                    "MaxComCategory = '" & EscapeSqlText(ToolRec.MaxComCategory) & "', " & _
                    "SAMM_ID = '" & EscapeSqlText(ToolRec.SAMMId) & "', " & _
                    "SAMM_Status = '" & EscapeSqlText(ToolRec.SAMMStatus) & "', " & _
                    "ShelfLife = '" & EscapeSqlText(ToolRec.ShelfLife) & "', " & _
                    "RecordLastUpdated = '" & Now.ToString & "' "


            ' The SET list ends with a trailing space, so appending WHERE here keeps the keywords
            ' separated.
            str &= "WHERE ToolID = '" & EscapeSqlText(ToolRec.ToolId) & "'"
            ' The ExecuteNonQuery result is converted to Boolean; UpdateToolStatus stores the same
            ' call's result in an Integer, and by VB conversion a nonzero integer becomes True and
            ' 0 becomes False.
            Return (DA.ExecuteNonQuery(str))

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.UpdateTool: {0}", ex.Message)
        End Try

        Return False

    End Function

    Public Function LookUpToolByTagID(ByVal TagID As String) As ToolRecord

        Dim sSQL As String
        Dim ds As DataSet = Nothing
        Dim t As ToolRecord = Nothing

        ' Finds a tool through its tag by joining TagAssoc.AssetId to Tools.ToolId; the join does
        ' not filter on AssetType.
        sSQL = "SELECT Tools.ToolId," & _
                       " Tools.Description," & _
                       " Tools.SerialNumber," & _
                       " Tools.CatID," & _
                       " Tools.MFRName," & _
                       " Tools.MFRPart," & _
                       " Tools.LastCalDate," & _
                       " Tools.CalDueDate," & _
                       " Tools.UTCNumber," & _
                       " Tools.InServiceDate," & _
                       " Tools.OutServiceDate," & _
                       " Tools.MaxComRating," & _
                       " Tools.MaxComCategory," & _
                       " Tools.SAMM_ID," & _
                       " Tools.SAMM_Status," & _
                       " Tools.ShelfLife," & _
                       " Tools.RecordLastUpdated," & _
                       " Tools.ToolRemoved," & _
                       " TagAssoc.AssetId," & _
                       " TagAssoc.TagId FROM Tools" & _
                       " INNER JOIN TagAssoc ON Tools.ToolId = TagAssoc.AssetId" & _
                       " WHERE (TagAssoc.TagId = '" & EscapeSqlText(TagID) & "')"

        Try
            ds = DA.ExecuteQuery(sSQL)
            ' When the tag matches several rows, only the first builds the record; with no match,
            ' t stays Nothing.
            If ds.Tables(0).Rows.Count > 0 Then
                t = New ToolRecord(ds.Tables(0).Rows(0))
            End If
            Return t

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupToolByUTC: {0}", ex.Message)
        Finally
            If Not ds Is Nothing Then
                ds = Nothing
            End If
            ' Assigning the function name makes the result t on every path; after a logged
            ' exception t is still Nothing, because it is set only once the constructor succeeds.
            LookUpToolByTagID = t
        End Try

    End Function

    Public Function LookupToolByToolID(ByVal ToolID As String) As ToolRecord

        Dim sSQL As String
        Dim ds As DataSet = Nothing

        Try
            sSQL = "Select * from Tools where ToolID = '" & EscapeSqlText(ToolID) & "'"
            ds = DA.ExecuteQuery(sSQL)
            ' Rows(0) throws when no tool matches; that exception is logged, and the function ends
            ' returning Nothing.
            Dim t As ToolRecord = New ToolRecord(ds.Tables(0).Rows(0))
            Return t

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupToolByUTC: {0}", ex.Message)
        Finally
            If Not ds Is Nothing Then
                ds = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Maps the stored letter to the enum: 'I' gives CheckedIn, 'O' gives CheckedOut, and any other
    ''' letter gives UnKnown.
    ''' </summary>
    Public Function GetToolStatus(ByVal ToolID As String) As ToolRecord.ToolStatus
        Try
            Dim sSQL As String
            Dim ds As DataSet
            sSQL = "Select CurrentStatus from ToolStatus where ToolID = '" & EscapeSqlText(ToolID) & "'"
            ds = DA.ExecuteQuery(sSQL)
            ' With no status row, or after a logged exception, the function ends without a Return
            ' and yields the enum's zero value.
            If ds.Tables(0).Rows.Count > 0 Then
                Select Case ds.Tables(0).Rows(0)(0).ToString
                    Case "I"
                        Return ToolRecord.ToolStatus.CheckedIn
                    Case "O"
                        Return ToolRecord.ToolStatus.CheckedOut
                    Case Else
                        Return ToolRecord.ToolStatus.UnKnown
                End Select
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.GetToolStatus: {0}", ex.Message)
        End Try
    End Function

    Public Function UpdateToolStatus(ByVal tool As ToolRecord, ByVal EID As String, ByVal CZ As String) As Integer
        Dim intRet As Integer
        Dim status As String
        ' The mapping is the reverse of GetToolStatus, so 'I' and 'O' read back unchanged and 'U'
        ' reads back as UnKnown.
        Select Case tool.Tool_Status
            Case ToolRecord.ToolStatus.CheckedIn
                status = "I"
                Exit Select
            Case ToolRecord.ToolStatus.CheckedOut
                status = "O"
                Exit Select
            Case ToolRecord.ToolStatus.UnKnown
                status = "U"
                Exit Select
            Case Else
                status = "U"
        End Select
        Try
            Dim sSQL As String
            Dim ds As DataSet
            ' Checks for an existing status row first, so each tool keeps one status row that is
            ' updated in place, and a new row is inserted only the first time.
            sSQL = "Select ToolID from ToolStatus where ToolID = '" & EscapeSqlText(tool.ToolId) & "'"
            ds = DA.ExecuteQuery(sSQL)
            If ds.Tables(0).Rows.Count > 0 Then
                ' The TimeStamp column gets Now as current-culture text, and the employee and zone
                ' values replace whatever was stored before.
                sSQL = "Update ToolStatus Set ToolID = '" & EscapeSqlText(tool.ToolId) & "', TimeStamp = '" & Now.ToString & _
                "', CurrentStatus = '" & status & "', EmployeeID = '" & EscapeSqlText(EID) & "', CurrentZone = '" & EscapeSqlText(CZ) & "'Where ToolID = '" & EscapeSqlText(tool.ToolId) & "'"
            Else
                sSQL = "Insert into ToolStatus (ToolID, TimeStamp, CurrentStatus, EmployeeID, CurrentZone) Values ('" & EscapeSqlText(tool.ToolId) & "', '" & Now.ToString & "', '" & status & "', '" & EscapeSqlText(EID) & "', '" & EscapeSqlText(CZ) & "')"
            End If
            intRet = DA.ExecuteNonQuery(sSQL)
            ' This is whatever DA.ExecuteNonQuery reports; after a logged exception the function
            ' returns 0, the Integer default.
            Return intRet
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.UpdateToolStatus: {0}", ex.Message)
        End Try

    End Function
    Public Function DeleteToolByToolID(ByVal ToolID As String) As Boolean
        Try
            ' Removal only sets the ToolRemoved flag, so the row stays in place and still joins in
            ' the lookups above; the method returns True only when exactly one row changed.
            Dim sSQL As String = String.Format("Update Tools Set ToolRemoved = 1 WHERE ToolID = '{0}'", EscapeSqlText(ToolID))
            Return (DA.ExecuteNonQuery(sSQL) = 1)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.DeleteToolById: {0}", ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Fills only ToolId and Description; all other ToolRecord fields are left as the parameterless
    ''' constructor sets them.
    ''' </summary>
    Public Function LookupToolById(ByVal ToolId As String, ByRef ToolRec As ToolRecord) As Boolean

        ToolRec = Nothing
        Try
            Dim sSQL As String = String.Format("SELECT Description " & _
                                                " FROM Tools WHERE (ToolId = '{0}')", EscapeSqlText(ToolId))
            oDS = DA.ExecuteQuery(sSQL)
            Try
                If oDS.Tables(0).Rows.Count > 0 Then
                    ToolRec = New ToolRecord
                    ToolRec.ToolId = ToolId
                    ToolRec.Description = CType(oDS.Tables(0).Rows(0)("Description"), String)

                    Return True
                End If
                ' Any number of matching rows above zero counts as found, and only the first row's
                ' Description is used.
                Return False
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupToolById: {0}", ex.Message)
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupToolById: {0}", ex.Message)
        End Try

        Return False

    End Function

    Public Function DoesToolExist(ByVal ToolID As String) As Boolean
        Try
            ' Unlike the lookups above, a failure here is both logged and rethrown, so callers
            ' must handle the exception.
            oDS = DA.ExecuteQuery("Select * from Tools where toolid = '" & EscapeSqlText(ToolID) & "'")
            If (oDS.Tables(0).Rows.Count > 0) Then
                Return True
            End If
            Return False

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.doestoolexist: {0}", ex.Message)
            ' New StackFrame() with no argument describes the current method, so the message names
            ' this function and the original exception is kept as InnerException.
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try

    End Function

    'Get a list of all CatIDs
    Public Function GetAllCatIDs() As AutoCompleteStringCollection
        ' The collection is meant for WinForms text-box autocomplete; an empty CatID table gives
        ' an empty collection.
        Dim mysource As AutoCompleteStringCollection = New AutoCompleteStringCollection
        Dim ds As DataSet
        Dim sSQL As String
        Try
            ' DISTINCT makes each CatID appear once, even if the table repeats it.
            sSQL = "Select distinct CatID from CatID"
            ds = DA.ExecuteQuery(sSQL)
            For Each dr As DataRow In ds.Tables(0).Rows
                mysource.Add(dr.Item(0).ToString)
            Next
            Return mysource
        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

    Public Function LookupToolByCatID(ByVal CatID As String) As List(Of ToolRecord)
        Dim ds As DataSet
        Dim sSQL As String
        Dim tl As List(Of ToolRecord) = Nothing
        Try
            ' The rows come from the CatID table, not Tools, and each one is handed to the
            ' ToolRecord constructor.
            sSQL = "Select * from CatID where CatID = '" & EscapeSqlText(CatID) & "'"
            ds = DA.ExecuteQuery(sSQL)
            If (ds.Tables(0).Rows.Count > 0) Then
                tl = New List(Of ToolRecord)
                For Each dr As DataRow In ds.Tables(0).Rows
                    tl.Add(New ToolRecord(dr))
                Next
            End If
            ' When no rows match, this returns Nothing rather than an empty list.
            Return tl
        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

#End Region


#Region "Employee Functions"

    'Look up to see if an employee id is in the Employees table
    Public Function LookupEmployeeById(ByVal EmployeeId As String, ByRef EmployeeRec As EmployeeRecord, ByVal CreateNewIfNotFound As Boolean) As Boolean

        EmployeeRec = Nothing
        Try
            Dim sSQL As String = String.Format("SELECT LastName, FirstName" & _
                                                " FROM Employees WHERE (EmployeeId = '{0}')", EscapeSqlText(EmployeeId))
            Dim ds As DataSet = DA.ExecuteQuery(sSQL)
            ' One match fills the record and returns True; two or more matches leave EmployeeRec
            ' Nothing and return False; no match may create the employee.
            Select Case ds.Tables(0).Rows.Count
                Case 1
                    EmployeeRec = New EmployeeRecord
                    EmployeeRec.EmployeeId = EmployeeId
                    EmployeeRec.LastName = ds.Tables(0).Rows(0)("LastName").ToString
                    EmployeeRec.FirstName = ds.Tables(0).Rows(0)("FirstName").ToString

                    Return True
                Case Is > 1
                    Exit Select
                Case 0
                    Try
                        If CreateNewIfNotFound Then
                            If EmployeeRec Is Nothing Then
                                EmployeeRec = New EmployeeRecord
                            End If
                            EmployeeRec.EmployeeId = EmployeeId
                            ' A newly created employee's tag id is set to the employee id itself.
                            EmployeeRec.TagID = EmployeeId
                            ' In VB, Nothing = "" is True, so unset names still enter the loop;
                            ' InputBox returns "" on Cancel, so the user is prompted again until a
                            ' name is typed.
                            Do While EmployeeRec.FirstName = ""
                                EmployeeRec.FirstName = InputBox("Enter the First Name", "First Name")
                                If EmployeeRec.FirstName = "" Then
                                    MsgBox("You must enter a first name")
                                End If
                            Loop

                            Do While EmployeeRec.LastName = ""
                                EmployeeRec.LastName = InputBox("Enter the Last Name", "Last Name")
                                If EmployeeRec.LastName = "" Then
                                    MsgBox("You must enter a last name")
                                End If
                            Loop

                            If Not EmployeeRec Is Nothing Then
                                ' The tag association and its history row ('A', stamped with the
                                ' current time) are written only after the employee insert
                                ' succeeds; their results are not checked, so True depends on the
                                ' employee insert alone.
                                If Me.InsertEmployee(EmployeeRec) Then
                                    Me.InsertTagAssoc(EmployeeRec.GetTagAssocRec())
                                    Me.InsertTagAssocHistory(EmployeeRec.GetTagAssocRec(), "A"c, Date.Now)
                                    Return True
                                End If
                                ' A failed employee insert clears the record, so the caller gets
                                ' Nothing and False.
                                EmployeeRec = Nothing
                            End If
                        End If
                    Catch ex As Exception
                        ' This failure is shown to the user rather than logged, and the method
                        ' then returns False.
                        MsgBox("There was a problem getting employee information:  " & ex.Message)
                    End Try
                    Exit Select
            End Select
        Catch ex As Exception
            ' getFullErrorMessage is used here instead of ex.Message, so the log gets more detail
            ' about the exception.
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.LookupemployeeById: {0}", GardeNix.Utilities.getFullErrorMessage(ex))
        End Try

        Return False
    End Function

    Public Function GetEmployeeInfo(ByRef EmployeeInfoList As List(Of EmployeeRecord)) As Boolean

        ' The caller's list is replaced up front, so after a failure it is empty or only partly
        ' filled.
        EmployeeInfoList = New List(Of EmployeeRecord)

        Try
            ' Because the AssetType test sits in the ON clause, employees without a tag still
            ' appear with a NULL TagId, and an employee with several 'E' tags appears once per
            ' tag.
            Dim sSQL As String = String.Format("SELECT EmployeeId, LastName, FirstName, TagId" & _
                                        " FROM Employees" & _
                                        " LEFT OUTER JOIN TagAssoc ON (Employees.EmployeeId = TagAssoc.AssetId)" & _
                                        " AND ((TagAssoc.AssetType = 'E') OR (TagAssoc.AssetType IS NULL))")

            oDS = DA.ExecuteQuery(sSQL)
            Try
                Dim EmployeeInfo As EmployeeRecord
                For Each Row As DataRow In oDS.Tables(0).Rows
                    EmployeeInfo = New EmployeeRecord
                    Dim o As Object = Row("TagId")
                    ' A missing tag (DBNull from the outer join) becomes Nothing in TagID.
                    If Not IsDBNull(o) Then
                        EmployeeInfo.TagID = CType(o, String)
                    Else : EmployeeInfo.TagID = Nothing
                    End If

                    EmployeeInfo.EmployeeId = CType(Row("EmployeeId"), String)
                    EmployeeInfo.LastName = CType(Row("LastName"), String)
                    EmployeeInfo.FirstName = CType(Row("FirstName"), String)

                    EmployeeInfoList.Add(EmployeeInfo)
                Next

                ' Returns True even when the Employees table is empty and the list stays empty.
                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.GetEmployeeInfo: {0}", ex.Message)
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "Globals: Exception in DBManager.GetEmployeeInfo: {0}", ex.Message)
        End Try

        Return False

    End Function

#End Region


End Class
