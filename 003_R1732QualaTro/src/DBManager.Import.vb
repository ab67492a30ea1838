' Rebuilds the tool, tool status, work group and zone tables from fixed CSV files, and adds
' helpers that query work groups and read or extend the tool description list. Each import first
' checks that its file exists and then empties its tables through the DeleteAll functions. It then
' reads the file line by line, splits each line on commas, strips quotes, trims the fields,
' inserts the rows and reports on frmMain's status label. The delete helpers log failures and
' return False, GetWorkGroupByWorkGroup_Zone returns Nothing, and ToolDescExists logs and rethrows
' a wrapped exception. The query helpers share the class field oDS, so each query replaces the
' data set the previous one left there.
Imports GardeNix
Imports RenleTro.Logger

Partial Public Class DBManager

#Region "Import Tools File From FMS Utility"
    ''' <summary>
    ''' Replaces every Tools and ToolStatus row with rows from C:\FENROZAImport\Tools.csv, using only
    ''' the first two columns as tool ID and description. Exceptions go to the log rather than a
    ''' message box, and the count lands in frmMain's status bar.
    ''' </summary>
    Public Sub ImportTools()

        Dim ToolRow As ToolRecord
        Dim iCount As Integer = 0
        Dim sCSVRow As String = ""
        ' Each Split below replaces this array wholesale, so its 19 slots place no limit on the
        ' number of columns read.
        Dim values As String() = New String(18) {}
        ' "/" names, under Mono too, the file whose "\" path its file streams (MONO_IOMAP) read.
        Dim oFileInfo As System.IO.FileInfo = New System.IO.FileInfo("C:/FENROZAImport/Tools.csv")
        Dim sToolID As String
        Dim sToolDesc As String
        Dim objReader As System.IO.StreamReader = Nothing

        ' The existence check comes before any delete, so a missing file leaves the existing Tools
        ' and ToolStatus rows untouched.
        Try
            'check to see if file exists
            If oFileInfo.Exists = False Then
                MsgBox(String.Format("File 'Tools.csv' NOT FOUND."), MsgBoxStyle.Critical, "FENROZA Monitor Error")

                If oFileInfo IsNot Nothing Then
                    oFileInfo = Nothing
                End If
                Exit Sub
            End If

            ' The reader is opened before the deletes, so a file that exists but cannot be opened
            ' throws into the Catch while the old rows are still in place.
            objReader = New System.IO.StreamReader("C:\FENROZAImport\Tools.csv")

            'delete all tool records
            If DeleteAllTools() = False Then
                MsgBox(String.Format("Error Deleting Tool Records."), MsgBoxStyle.Critical, "Import Tool Error")
                ' Exit Sub inside the Try still runs the Finally, so the reader opened above is
                ' disposed on this path too.
                Exit Sub
            End If

            'delete all toolstatus records
            If DeleteAllToolStatus() = False Then
                MsgBox(String.Format("Error Deleting ToolStatus Records."), MsgBoxStyle.Critical, "Import ToolStatus Error")
                ' Reaching this line means Tools was already emptied, so the import stops with no
                ' tools at all.
                Exit Sub
            End If

            Do While objReader.EndOfStream = False
                sCSVRow = objReader.ReadLine()

                ' Only truly empty lines are skipped; a line of spaces goes on to the split and is
                ' handled like any other.
                If sCSVRow <> "" Then

                    ' For example `"T100", "Drill 5mm"` splits into `"T100"` and ` "Drill 5mm"`,
                    ' which the quote removal and Trim below turn into T100 and Drill 5mm; a
                    ' quoted field with an inner comma such as "Bit, 5mm" is cut in two here, so
                    ' only Bit reaches the description.
                    values = sCSVRow.Split(New Char() {","c}) 'split csv on comma values

                    If values(0).Contains("""") Then
                        sToolID = values(0).Replace(Chr(34), "")  'remove the double quotes i.e. ""
                    Else
                        sToolID = values(0)
                    End If
                    If sToolID.Contains(",") Then
                        sToolID = sToolID.Replace(",", "")
                    End If
                    sToolID = sToolID.Trim

                    ' A line with no comma yields a single element, so values(1) throws
                    ' IndexOutOfRangeException; the Catch logs it and the import ends with the
                    ' tables emptied and only the earlier lines inserted.
                    If values(1).Contains("""") Then
                        sToolDesc = values(1).Replace(Chr(34), "")  'remove the double quotes i.e. ""
                    Else
                        sToolDesc = values(1)
                    End If
                    If sToolDesc.Contains(",") Then
                        sToolDesc = sToolDesc.Replace(",", "")
                    End If
                    sToolDesc = sToolDesc.Trim

                    If ToolRow IsNot Nothing Then
                        ToolRow = Nothing
                    End If

                    ' Tools was emptied above, so this only finds IDs inserted earlier in this
                    ' run: when an ID repeats in the file the first line's description is kept and
                    ' later lines are skipped with no message and no count.
                    If DoesToolExist(sToolID) = False Then
                        ToolRow = New ToolRecord(sToolID, sToolDesc)

                        If Not ToolRow Is Nothing Then
                            If InsertTool(ToolRow) = False Then
                                MsgBox(String.Format("Error Importing Tool Row: {0}, {1}", sToolID, sToolDesc), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                            Else
                                ' Only successful inserts are counted; five lines with one blank,
                                ' one repeated ID and one failed insert report 2.
                                iCount = iCount + 1
                            End If
                        End If
                    End If
                End If
            Loop

            ' The status text is set only after the whole file is read, so an exception leaves the
            ' label as it was.
            frmMain.tsslMessage.Text = "Successfully Imported " & iCount.ToString & " Tools"

        Catch ex As Exception
            ' The log title carries the name of the method the StackFrame is created in, with the
            ' text from Utilities.getFullErrorMessage as detail; the user sees no message box for
            ' this error.
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & (New StackFrame).GetMethod.Name & "().", Utilities.getFullErrorMessage(ex)) 'call the centralized exception handler
        Finally
            If objReader IsNot Nothing Then
                objReader.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Replaces all work groups from C:\FENROZAImport\WorkGroup.csv, where the first column is the work
    ''' group and the second the zone. No existence check is made here, so a repeated pair is passed
    ''' to InsertWorkGroup each time it appears.
    ''' </summary>
    Public Sub ImportWorkGroup()
        Dim objReader As System.IO.StreamReader = Nothing
        Try
            Dim sCSVRow As String = ""
            Dim values As String() = New String(2) {}
            Dim oFileInfo As System.IO.FileInfo = New System.IO.FileInfo("C:/FENROZAImport/WorkGroup.csv")
            Dim iCount As Integer = 0
            Dim WorkGroup As String
            Dim Zone As String

            If oFileInfo.Exists = False Then
                MsgBox(String.Format("File 'WorkGroup.csv' NOT FOUND."), MsgBoxStyle.Critical, "FENROZA Monitor Error")

                If oFileInfo IsNot Nothing Then
                    oFileInfo = Nothing
                End If
                Exit Sub
            End If

            ' Unlike ImportTools, the table is emptied before the reader is opened, so a file that
            ' exists but cannot be opened leaves WorkGroups empty.
            If DeleteAllWorkGroups() = False Then
                MsgBox(String.Format("Error Deleting WorkGroups"), MsgBoxStyle.Critical, "Import WorkGroup Error")
                Exit Sub
            End If

            objReader = New System.IO.StreamReader("C:\FENROZAImport\WorkGroup.csv")

            Do While objReader.EndOfStream = False
                sCSVRow = objReader.ReadLine()

                If sCSVRow <> "" Then

                    values = sCSVRow.Split(New Char() {","c}) 'split csv on comma values

                    If values(0).Contains("""") Then
                        WorkGroup = values(0).Replace(Chr(34), "")  'remove the double quotes i.e. ""
                    Else
                        WorkGroup = values(0)
                    End If
                    If WorkGroup.Contains(",") Then
                        WorkGroup = WorkGroup.Replace(",", "")
                    End If
                    WorkGroup = WorkGroup.Trim

                    ' As in ImportTools, a line without a comma throws here and ends the import in
                    ' the Catch, after the earlier lines have been inserted.
                    If values(1).Contains("""") Then
                        Zone = values(1).Replace(Chr(34), "")  'remove the double quotes i.e. ""
                    Else
                        Zone = values(1)
                    End If
                    If Zone.Contains(",") Then
                        Zone = Zone.Replace(",", "")
                    End If
                    Zone = Zone.Trim

                    ' Every successful insert is counted, so a pair listed twice adds 2 when both
                    ' inserts succeed.
                    If InsertWorkGroup(WorkGroup, Zone) = False Then
                        MsgBox(String.Format("Error Importing Work Group Row: {0}, {1}", WorkGroup, Zone), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                    Else
                        iCount = iCount + 1
                    End If
                End If
            Loop


            frmMain.tsslMessage.Text = "Successfully Imported " & iCount.ToString & " WorkGroups"

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & (New StackFrame).GetMethod.Name & "().", Utilities.getFullErrorMessage(ex)) 'call the centralized exception handler
        Finally
            If objReader IsNot Nothing Then
                objReader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all zones from C:\FENROZAImport\Zones.csv using only the first column, so lines without
    ''' a comma are accepted here.
    ''' </summary>
    Public Sub ImportZone()
        Try

            Dim sCSVRow As String = ""
            Dim values As String() = New String(1) {}
            Dim oFileInfo As System.IO.FileInfo = New System.IO.FileInfo("C:/FENROZAImport/Zones.csv")
            Dim Zone As String
            Dim Zones As New List(Of String)

            If oFileInfo.Exists = False Then
                MsgBox(String.Format("File 'Zones.csv' NOT FOUND."), MsgBoxStyle.Critical, "FENROZA Monitor Error")

                If oFileInfo IsNot Nothing Then
                    oFileInfo = Nothing
                End If
                Exit Sub
            End If

            If DeleteAllZones() = False Then
                MsgBox(String.Format("Error Deleting Zones"), MsgBoxStyle.Critical, "Import Zones Error")
                Exit Sub
            End If


            ' The reader is created after DeleteAllZones has succeeded, and it is disposed at the
            ' end of the Try.
            Dim objReader As New System.IO.StreamReader("C:\FENROZAImport\Zones.csv")

            Do While objReader.EndOfStream = False
                sCSVRow = objReader.ReadLine()

                If sCSVRow <> "" Then

                    ' Only values(0) is used, so a line such as `Z1,extra` stores Z1 and the rest
                    ' is ignored.
                    values = sCSVRow.Split(New Char() {","c}) 'split csv on comma values

                    If values(0).Contains("""") Then
                        Zone = values(0).Replace(Chr(34), "")  'remove the double quotes i.e. ""
                    Else
                        Zone = values(0)
                    End If
                    If Zone.Contains(",") Then
                        Zone = Zone.Replace(",", "")
                    End If
                    Zone = Zone.Trim

                    ' Failed inserts raise a message but nothing is counted, so the status text
                    ' below carries no number.
                    If InsertZone(Zone) = False Then
                        MsgBox(String.Format("Error Importing Zones Row: {0}", Zone), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                    End If
                End If
            Loop

            frmMain.tsslMessage.Text = "Successfully Imported Zones"

            objReader.Dispose()
            If oFileInfo IsNot Nothing Then
                oFileInfo = Nothing
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & (New StackFrame).GetMethod.Name & "().", Utilities.getFullErrorMessage(ex)) 'call the centralized exception handler
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Any result of zero or more returns True, so emptying a table that is already empty still
    ''' succeeds; an exception is logged with its message only and turns into False.
    ''' </summary>
    Public Function DeleteAllToolDescList() As Boolean
        Try
            Dim sSql As String = String.Format("DELETE FROM ToolDescriptionList")
            Return DA.ExecuteNonQuery(sSql) >= 0
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.DeleteAllToolDescList: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same rule as DeleteAllToolDescList: zero or more is success, an exception is logged and
    ''' gives False; ImportTools stops when this returns False.
    ''' </summary>
    Public Function DeleteAllTools() As Boolean
        Try
            Dim sSql As String = String.Format("DELETE FROM Tools")
            Return DA.ExecuteNonQuery(sSql) >= 0
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.DeleteAllTools: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same rule again; ImportTools calls this only after DeleteAllTools has returned True.
    ''' </summary>
    Public Function DeleteAllToolStatus() As Boolean
        Try
            Dim sSql As String = String.Format("DELETE FROM ToolStatus")
            Return DA.ExecuteNonQuery(sSql) >= 0
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.DeleteAllToolStatus: {0}", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the WorkGroup column of each row matching both values: an empty list when nothing
    ''' matches, and Nothing when the query or the table access throws.
    ''' </summary>
    Public Function GetWorkGroupByWorkGroup_Zone(ByVal pWorkGroup As String, ByVal pZone As String) As List(Of String)
        Try
            Dim sSql As String = ""
            Dim WorkGroups As New List(Of String)
            Dim dr As DataRow

            Try
                ' Single quotes are doubled so each value stays inside its SQL literal; for
                ' example O'Brien becomes 'O''Brien'.
                sSql = "SELECT * FROM WorkGroups Where Zone = '" & Replace(pZone, "'", "''") & "' and WorkGroup = '" & Replace(pWorkGroup, "'", "''") & "'"
                ' oDS is the class field shared with ToolDescExists, so this call overwrites
                ' whatever data set it held.
                oDS = DA.ExecuteQuery(sSql)

                Try
                    For Each dr In oDS.Tables(0).Rows
                        Try
                            ' A row whose WorkGroup value cannot be converted to a string is
                            ' logged and skipped, and the remaining rows are still collected.
                            WorkGroups.Add(CStr(dr("WorkGroup")))
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
                        End Try
                    Next
                    Return WorkGroups
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
                End Try

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Exception, "Globals: Exception in DBManager.WorkGroups: {0}", ex.Message)
            End Try
            ' Reached only after one of the two outer handlers above has logged an exception.
            Return Nothing

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when at least one row holds the description; on failure it logs and rethrows a
    ''' wrapped exception rather than returning False.
    ''' </summary>
    Public Function ToolDescExists(ByVal pDesc As String) As Boolean
        Dim sSql As String = ""
        Dim bExists As Boolean = False

        Try
            sSql = "Select ToolDescription from ToolDescriptionList where ToolDescription = " & StringToInsertValue(pDesc, 150, False)
            ' The result replaces the shared oDS data set, as in GetWorkGroupByWorkGroup_Zone.
            oDS = DA.ExecuteQuery(sSql)

            If oDS.Tables(0).Rows.Count > 0 Then
                bExists = True
            Else
                bExists = False
            End If
            Return bExists

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & (New StackFrame).GetMethod.Name & "().", Utilities.getFullErrorMessage(ex)) 'call the centralized exception handler
            ' The wrapped exception keeps the original as its InnerException, so callers of this
            ' function must catch it themselves.
            Throw New Exception("Error in " & (New StackFrame).GetMethod.Name & "().", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the insert call reports exactly one row; any other result, or an
    ''' exception from the call itself, returns False without logging.
    ''' </summary>
    Public Function InsertToolDescriptionList(ByVal pDesc As String) As Boolean
        Dim sSql As String = ""
        Dim iErrors As Integer = 0
        Dim bResult As Boolean = False

        Try
            sSql = "Insert Into ToolDescriptionList (ToolDescription) Values (" & StringToInsertValue(pDesc, 150, False) & ")"

            Try
                ' A result of 0 or of more than 1 falls through to iErrors and gives False as
                ' well.
                If DA.ExecuteNonQuery(sSql) = 1 Then
                    bResult = True
                    Return bResult
                End If
                iErrors = iErrors + 1
            Catch ex As Exception
                iErrors = iErrors + 1
            End Try

            If iErrors > 0 Then
                bResult = False
                Return bResult
            End If

        Catch ex As Exception
            ' Only exceptions raised while building the SQL text reach this handler, and they are
            ' logged and rethrown.
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & (New StackFrame).GetMethod.Name & "().", Utilities.getFullErrorMessage(ex)) 'call the centralized exception handler
            Throw New Exception("Error in " & (New StackFrame).GetMethod.Name & "().", ex)
        End Try
    End Function
End Class
