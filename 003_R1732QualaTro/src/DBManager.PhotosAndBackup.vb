' Reads and writes the FENROZA tables for zone activity, remarks, photo records and user logins,
' and dumps several tables to CSV files under C:\FENROZABackup. Queries are built as SQL strings,
' with single quotes doubled in most text values, and run through DA. Every query method stores
' its result set in the shared oDS field and replaces whatever was there before. PhotosCleanUp
' ties the photo folder to the database: it lists the files on disk and keeps only those that
' GetPhotosForTool reports. CreateBackupFiles makes the backup folder and then calls the per-table
' writers in a fixed order, and the writers shown post a status message on the main form as they
' start.
Imports RenleTro
Imports RenleTro.Logger
Imports GardeNix
Imports System.IO

Partial Public Class DBManager

    ''' <summary>
    ''' Returns one record per TagID for the zone's Disposition 1 rows, keeping the first row met in
    ''' WorkGroup order. A non-empty BeginDate only turns the date filter on; DateIn is compared
    ''' with My.Settings.BeginDate. Example: rows (A, group 1), (A, group 2), (B, group 2) give
    ''' records for A/1 and B/2.
    ''' </summary>
    Public Function GetFENROZAActivityAllWorkGroups(ByVal Zone As String, ByVal BeginDate As String) As List(Of FENROZAActivityRecord)
        Dim results As New List(Of FENROZAActivityRecord)

        Dim SQLQuery As String = ""
        Try

            'BUG FIX 
            If Zone.Contains("'") Then
                ' Doubling each quote keeps the value inside the SQL literal, so O'Neil becomes
                ' O''Neil. A Nothing Zone throws on Contains here, and the Catch logs it and
                ' rethrows it.
                Zone = Zone.Replace("'", "''")
            End If


            If Not (BeginDate = "") Then
                SQLQuery = "Select * from FENROZA_Activity Where Zone = '" & Zone & "' AND Disposition = 1 AND DateIn >= '" & My.Settings.BeginDate & "' ORDER BY WorkGroup"
            Else
                SQLQuery = "Select * from FENROZA_Activity Where Zone = '" & Zone & "' AND Disposition = 1 ORDER BY WorkGroup"
            End If

            AppLogger.LogMsg(LogLevel.Debug, "GetFENROZAActivityAllWorkGroups SQL Query = " & SQLQuery)
            ' oDS is shared with the other query methods, so its rows are copied into results
            ' before the method returns.
            oDS = DA.ExecuteQuery(SQLQuery)

            Dim bRowAlreadyExists As Boolean = False
            For Each row As DataRow In oDS.Tables(0).Rows

                bRowAlreadyExists = False
                For Each item As FENROZAActivityRecord In results
                    ' Exact string equality, so the tags a1 and A1 count as different and both are
                    ' kept.
                    If item.TagID = row("TagID").ToString Then
                        bRowAlreadyExists = True
                        Exit For
                    End If
                Next

                If bRowAlreadyExists = False Then

                    results.Add(New FENROZAActivityRecord(row))

                End If

            Next

            Return results

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            ' Callers get a wrapper exception that names this method, with the database error as
            ' its InnerException.
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try

    End Function

    ''' <summary>
    ''' True only when DA reports exactly one affected row; any database error is logged and
    ''' rethrown wrapped.
    ''' </summary>
    Public Function InsertRemark(ByVal Remark As String) As Boolean
        Dim SQLQuery As String = ""
        Try

            SQLQuery = "Insert into Remarks (RemarkText) Values (" & StringToInsertValue(Remark, 250, False) & ")"
            If DA.ExecuteNonQuery(SQLQuery) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row whose RemarkText matches exactly but returns True only when the count is
    ''' one, so with two identical remarks both rows are removed and the result is False.
    ''' </summary>
    Public Function RemoveRemark(ByVal Remark As String) As Boolean
        Try

            Dim SQLQuery As String = "Delete from Remarks Where RemarkText = '" & Replace(Remark, "'", "''") & "'"
            If DA.ExecuteNonQuery(SQLQuery) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the tool's jpg files in the photo folder that PhotoInfo does not list. Errors are
    ''' only logged, never rethrown, and a failing delete ends the loop, so later files stay on
    ''' disk.
    ''' </summary>
    Public Sub PhotosCleanUp(ByVal pToolID As String)
        Try

            Dim PhotoPaths As New List(Of String)
            Dim sCleanPath As String = ""

            Dim ToolID As String = pToolID

            Dim Path As String = ""
            Dim FilePath As String = ""
            Dim Deleted As Boolean = False


            'Strip the trailing backslash from the photo folder
            If My.Settings.PhotoStorageLocation.EndsWith("\") Then
                ' For example, D:\Photos\ becomes D:\Photos, and GetFiles then returns paths such
                ' as D:\Photos\T1_2.jpg.
                sCleanPath = My.Settings.PhotoStorageLocation.Substring(0, My.Settings.PhotoStorageLocation.Length - 1)
            Else
                sCleanPath = My.Settings.PhotoStorageLocation
            End If
            FilePath = sCleanPath & ToolID & "_*.jpg"

            Dim Photos(Directory.GetFiles(sCleanPath, ToolID & "_*.jpg").Count) As String
            ' The pattern needs the underscore after the id, so for tool T1 it matches T1_2.jpg
            ' but not T10_2.jpg.
            Photos = Directory.GetFiles(sCleanPath, ToolID & "_*.jpg")

            ' If GetPhotosForTool fails, it returns Nothing; when files were found, the Count
            ' below then throws into the Catch and no file is deleted.
            PhotoPaths = GetPhotosForTool(pToolID)

            If Photos.Count > 0 Then
                ' With no database records for the tool, every matched file is removed.
                If PhotoPaths.Count = 0 Then
                    For Each pic As String In Photos
                        Dim fi As New FileInfo(pic)
                        fi.Delete()
                        fi = Nothing
                    Next
                Else
                    For Each pic As String In Photos
                        Deleted = False
                        For Each Dei As String In PhotoPaths
                            ' A case-sensitive exact match: a file on disk named T1_2.JPG is
                            ' deleted when the record says T1_2.jpg.
                            If pic = Dei Then
                                Deleted = True
                                Exit For
                            End If
                        Next
                        If Deleted = False Then
                            Dim fi As New FileInfo(pic)
                            fi.Delete()
                            fi = Nothing
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Builds one full path per PhotoInfo row for the tool by joining PhotoLocation and FileName
    ''' with exactly one backslash. On an error it logs and ends without Return, so the caller gets
    ''' Nothing instead of a list.
    ''' </summary>
    Public Function GetPhotosForTool(ByVal ToolID As String) As List(Of String)
        Dim SQLQuery As String = ""
        Dim results As New List(Of String)

        Dim basePath As String = ""
        Try
            SQLQuery = "Select * from PhotoInfo Where ToolID = '" & Replace(ToolID, "'", "''") & "'"
            oDS = DA.ExecuteQuery(SQLQuery)
            For Each row As DataRow In oDS.Tables(0).Rows
                basePath = row("PhotoLocation").ToString
                ' Example: C:\P\ with a.jpg and C:\P with a.jpg both give C:\P\a.jpg.
                If basePath.EndsWith("\") Then
                    basePath &= row("FileName").ToString
                Else
                    basePath &= ("\" & row("FileName").ToString)
                End If
                ' In the form the file system gives (as PhotosCleanUp's GetFiles names it), which a
                ' PictureBox loads under Mono too.
                results.Add(Path.GetFullPath(basePath))
            Next
            Return results
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error retrieving photos for tool: " & ToolID, Utilities.getFullErrorMessage(ex))
        End Try
    End Function

    ''' <summary>
    ''' Stores the folder and the file name in separate PhotoInfo columns, the two parts that
    ''' GetPhotosForTool joins again. True only for one inserted row; on an error it logs and falls
    ''' through to False, the Boolean default.
    ''' </summary>
    Public Function InsertPhotoForTool(ByVal ToolID As String, ByVal FilePath As String) As Boolean
        Dim SQLQuery As String = ""

        Dim FileName As String = ""
        Dim FileLocation As String = ""
        Try
            FileName = Path.GetFileName(FilePath)
            ' Removing the name text leaves the folder with its trailing backslash, so
            ' C:\P\T1_2.jpg gives C:\P\.
            FileLocation = FilePath.Replace(FileName, "")

            SQLQuery = "Insert Into PhotoInfo (ToolID, PhotoLocation, FileName) " & _
                       "Values ('" & Replace(ToolID, "'", "''") & "', '" & Replace(FileLocation, "'", "''") & "', '" & Replace(FileName, "'", "''") & "')"

            Return (DA.ExecuteNonQuery(SQLQuery) = 1)

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error inserting photo for tool: " & ToolID, Utilities.getFullErrorMessage(ex))
        End Try
    End Function

    ''' <summary>
    ''' Matches on FileName alone across all tools, and returns True only when exactly one row was
    ''' removed.
    ''' </summary>
    Public Function DeletePhoto(ByVal FileName As String) As Boolean
        Dim SQLQuery As String = "Delete from PhotoInfo Where FileName = '" & Replace(FileName, "'", "''") & "'"
        Try
            Return (DA.ExecuteNonQuery(SQLQuery) = 1)
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

    ''' <summary>
    ''' UserName is stored as the first name, a space, then the last name. TimeStamp is Now
    ''' converted to text in the current culture's date format, so the stored form follows the
    ''' machine's regional settings.
    ''' </summary>
    Public Function InsertUserLogin(ByVal empRec As EmployeeRecord, ByVal ActionCode As String) As Boolean
        Dim SQLQuery As String = ""
        Try

            SQLQuery = "Insert Into UserActivity (UserName, UserID, TimeStamp, ActionCode) " & _
                "Values ('" & Replace(empRec.FirstName, "'", "''") & " " & Replace(empRec.LastName, "'", "''") & "', '" & Replace(empRec.EmployeeId, "'", "''") & "', '" & Now() & "', '" & Replace(ActionCode, "'", "''") & "')"

            If DA.ExecuteNonQuery(SQLQuery) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try
    End Function

    ''' <summary>
    ''' True when any row for the tool has Disposition 1. On a database error it logs and returns
    ''' False, the same answer as not checked in.
    ''' </summary>
    Public Function IsToolCheckedInToFENROZA(ByVal ToolID As String) As Boolean
        Dim SQLQuery As String = ""
        Try
            SQLQuery = "Select * From FENROZA_Activity Where ToolID = '" & Replace(ToolID, "'", "''") & "' AND Disposition = 1"
            oDS = DA.ExecuteQuery(SQLQuery)
            If oDS.Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error querying if tool is checked into fenroza zone.  tool: " & ToolID, Utilities.getFullErrorMessage(ex))
        End Try
    End Function

    ''' <summary>
    ''' Returns the EntryID of the first Disposition 1 row for the tool, or 0 when there is no such
    ''' row or the query fails, so 0 covers both cases.
    ''' </summary>
    Public Function GetFMAR_EntryID(ByVal ToolID As String) As Integer
        Dim SQLQuery As String = ""
        Dim EntryID As Integer = 0
        Try
            SQLQuery = "Select * From FENROZA_Activity Where ToolID = '" & Replace(ToolID, "'", "''") & "' AND Disposition = 1"
            oDS = DA.ExecuteQuery(SQLQuery)
            If oDS.Tables(0).Rows.Count > 0 Then
                EntryID = CInt(oDS.Tables(0).Rows(0)("EntryID"))
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "DBManager.GetFMAR_EntryID Error" & ToolID, Utilities.getFullErrorMessage(ex))
        End Try
        Return EntryID
    End Function

    ''' <summary>
    ''' Empties five tables in this order, each delete on its own. If one fails, the earlier tables
    ''' stay empty, the later ones keep their rows, and the result is False with no log entry. Photo
    ''' files on disk are not touched.
    ''' </summary>
    Public Function DeleteEverythingForTools() As Boolean

        'Created this to solve a testing issue
        Dim SQLQuery As String = ""
        Try
            SQLQuery = "Delete from Tools"
            DA.ExecuteNonQuery(SQLQuery)
            SQLQuery = "Delete from TagAssoc"
            DA.ExecuteNonQuery(SQLQuery)
            SQLQuery = "Delete from TagAssocHistory"
            DA.ExecuteNonQuery(SQLQuery)
            SQLQuery = "Delete from PhotoInfo"
            DA.ExecuteNonQuery(SQLQuery)
            SQLQuery = "Delete from FENROZA_Activity"
            DA.ExecuteNonQuery(SQLQuery)
            Return True
        Catch ex As Exception
            Application.DoEvents()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns every Disposition 3 row for the zone whose TimeStamp falls between
    ''' My.Settings.ReportDateFrom and ReportDateTo, both ends inclusive, with no deduplication.
    ''' Zone must not be Nothing: the quote check runs before the Try, so that exception reaches the
    ''' caller unwrapped and unlogged.
    ''' </summary>
    Public Function GetConsumedItemsForZone(ByVal Zone As String) As List(Of FENROZAActivityRecord)
        Dim results As New List(Of FENROZAActivityRecord)

        Dim SQLQuery As String = ""

        'BUG FIX 
        If Zone.Contains("'") Then
            Zone = Zone.Replace("'", "''")
        End If


        Try
            ' The settings dates go into the SQL as text without quote doubling, so the database
            ' parses them in whatever form the settings hold.
            SQLQuery = "Select * from FENROZA_Activity Where Disposition = '3' And Zone = '" & Zone & "'" & _
                " AND TimeStamp >= '" & My.Settings.ReportDateFrom & "' AND timestamp <= '" & My.Settings.ReportDateTo & "'"

            oDS = DA.ExecuteQuery(SQLQuery)
            For Each row As DataRow In oDS.Tables(0).Rows
                results.Add(New FENROZAActivityRecord(row))
            Next row
            Return results
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
            Throw New Exception("Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", ex)
        End Try

    End Function

#Region "BackupDataToFiles"

    Public Sub CreateBackupFiles()
        Try

            ' "/" names, under Mono too, the folder whose "\" paths its file streams (MONO_IOMAP) write.
            Dim dir As New DirectoryInfo("C:/FENROZABackup")

            ' The writers below open their files in this folder by path and would fail if it did
            ' not exist.
            If Not (dir.Exists()) Then
                dir.Create()
            End If

            ' The shown writers each catch and log their own errors, so a failing table does not
            ' stop the later calls.
            Call CreateBakUpEmployeesFile()
            Call CreateBakUpFENROZAActivity()
            Call CreateBakUpNextSeqNumber()
            Call CreateBakUpPhotoInfo()
            Call CreateBakUpRemarks()
            Call CreateBakUpTagAssocFile()
            Call CreateBakUpTagAssocHistory()
            Call CreateBakUpToolsToolsFile()
            Call CreateBakUpUserActivity()
            Call CreateBakUpWorkGroupFile()
            Call CreateBakUpZoneFile()

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line per employee as three quoted fields, EmployeeId, LastName and FirstName,
    ''' with no header row. Quotes inside the values are not doubled.
    ''' </summary>
    Public Sub CreateBakUpEmployeesFile()

        Dim delim As String = Chr(34)
        Dim sSQL As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating Employee Backup File"
            Dim fi As New FileInfo("C:\FENROZABackup\Employees.csv")
            ' The old copy is gone once this runs, even if the query below then fails.
            If fi.Exists Then
                fi.Delete()
            End If

            ' A StreamWriter opened by path writes UTF-8 text.
            Dim sw As New StreamWriter("C:\FENROZABackup\Employees.csv")
            sSQL = "Select * from Employees"
            oDS = DA.ExecuteQuery(sSQL)

            Dim sLine As String = ""
            For Each r As DataRow In oDS.Tables(0).Rows

                sLine = delim + r("EmployeeId") + delim + ","
                sLine += delim + r("LastName") + delim + ","
                sLine += delim + r("FirstName") + delim
                sw.WriteLine(sLine)
                sLine = ""
            Next
            sw.Close()
            sw.Dispose()
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Writes each FENROZA_Activity row as sixteen comma-separated fields in this fixed order:
    ''' EntryID, CartID, Zone, TimeStamp, ActionCode, FirstName, WorkGroup, Disposition, Remarks,
    ''' TagID, Inspected, Lanyard, Quantity, DateIN, DateOUT, LastName. Numeric fields are unquoted
    ''' and text fields are quoted.
    ''' </summary>
    Public Sub CreateBakUpFENROZAActivity()

        Dim delim As String = Chr(34)
        Dim sSQL As String = ""
        Try

            frmMain.tsslMessage.Text = "Creating FENROZA Activity Backup File"
            Dim fi As New FileInfo("C:\FENROZABackup\FENROZAActivity.csv")
            If fi.Exists Then
                fi.Delete()
            End If

            Dim sw As New StreamWriter("C:\FENROZABackup\FENROZAActivity.csv")
            sSQL = "Select * from FENROZA_Activity"
            oDS = DA.ExecuteQuery(sSQL)

            Dim sLine As String = ""
            For Each r As DataRow In oDS.Tables(0).Rows

                sLine = r("EntryID").ToString & ","
                sLine += delim + r("CartID") + delim + ","
                sLine += delim + r("Zone") + delim + ","
                ' A null date is written as the quoted placeholder 01/01/1900 00:00:00.000, so a
                ' reader of the file cannot tell a missing date from that value.
                If r.IsNull("TimeStamp") Then
                    sLine += (delim & "01/01/1900 00:00:00.000" & delim & ",")
                Else
                    sLine += (QDateToInsertValue(CDate(r("TimeStamp")), "MM/dd/yyy HH:mm:ss") & ",")
                End If
                sLine += delim + r("ActionCode") + delim + ","
                sLine += delim + r("FirstName") + delim + ","
                sLine += delim + r("WorkGroup") + delim + ","
                sLine += r("Disposition").ToString & ","
                ' Only Remarks gets CSV quote escaping, so He said "hi" is written as "He said
                ' ""hi""". ToString turns a null Remarks into an empty field.
                sLine += delim + r("Remarks").ToString.Replace(delim, delim + delim) + delim + ","
                sLine += delim + r("TagID") + delim + ","
                sLine += r("Inspected").ToString & ","
                sLine += r("Lanyard").ToString & ","
                sLine += r("Quantity").ToString & ","
                If r.IsNull("DateIN") Then
                    sLine += (delim & "01/01/1900 00:00:00.000" & delim & ",")
                Else
                    sLine += (QDateToInsertValue(CDate(r("DateIN")), "MM/dd/yyy HH:mm:ss") & ",")
                End If
                If r.IsNull("DateOUT") Then
                    sLine += (delim & "01/01/1900 00:00:00.000" & delim & ",")
                Else
                    sLine += (QDateToInsertValue(CDate(r("DateOUT")), "MM/dd/yyy HH:mm:ss") & ",")
                End If
                sLine += delim + r("LastName") + delim

                sw.WriteLine(sLine)
                sLine = ""
            Next
            With sw
                .Close()
                .Dispose()
            End With

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Writes each NextSeqNumber value on its own line, unquoted and with no header.
    ''' </summary>
    Public Sub CreateBakUpNextSeqNumber()

        Dim fi As New FileInfo("C:\FENROZABackup\NextSeqNumber.csv")
        Dim delim As String = Chr(34)
        Dim sSQL As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating NextSeqNumber Backup File"
            If fi.Exists Then
                fi.Delete()
            End If

            Dim sw As New StreamWriter("C:\FENROZABackup\NextSeqNumber.csv")
            sSQL = "Select * from NextSeqNumber"
            oDS = DA.ExecuteQuery(sSQL)
            For Each r As DataRow In oDS.Tables(0).Rows
                With sw
                    .WriteLine(r("NextSeqNumber").ToString)
                End With
            Next

            sw.Close()
            sw.Dispose()

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "Error in " & New System.Diagnostics.StackFrame().GetMethod().Name & "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

#End Region

End Class
