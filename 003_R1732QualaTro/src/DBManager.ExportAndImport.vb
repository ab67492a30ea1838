' Exports database tables to double-quoted CSV files under fixed folders on drive C and imports
' employees, tag links and tool descriptions back from C:\FENROZAImport. Each export runs "Select
' *" through DA.ExecuteQuery into the shared oDS field, writes one quoted line per row and puts a
' status text on frmMain.tsslMessage. Each import checks that its file exists, empties the target
' table through a delete helper, then inserts one record per non-empty line. Lines are split on
' every comma before quotes are stripped, so a comma inside a quoted value starts a new field. Any
' call here replaces oDS, so a caller must not keep reading oDS after calling one of these
' methods.
Imports System.Data.SqlClient
Imports RenleTro
Imports RenleTro.Logger
Imports GardeNix
Imports System.IO

Partial Public Class DBManager

    ''' <summary>
    ''' Writes every zone name, quoted, one per line, to the fixed file C:\FENROZABackup\Zones.csv,
    ''' replacing any earlier copy; any failure is logged, not raised.
    ''' </summary>
    Public Sub CreateBakUpZoneFile()
        Dim fBak As FileInfo = New FileInfo("C:\FENROZABackup\Zones.csv")
        ' A string holding one double-quote character; every field is written wrapped in it, so a
        ' zone named Dock A becomes the line "Dock A".
        Dim q As String = """"
        Dim sqlQuery As String = ""
        Dim Inserter As StreamWriter
        Dim ZoneRow As DataRow

        Try
            frmMain.tsslMessage.Text = "Creating Zone Backup File"

            If fBak.Exists Then
                fBak.Delete()
            End If

            ' C:\FENROZABackup is never created here. If it is missing, the writer throws and the
            ' error is only logged in the Catch below.
            Inserter = New System.IO.StreamWriter("C:\FENROZABackup\Zones.csv")

            sqlQuery = "Select * from Zones"
            ' oDS is the class-level data set, so this overwrites whatever a previous query left
            ' there.
            oDS = DA.ExecuteQuery(sqlQuery)
            For Each ZoneRow In oDS.Tables(0).Rows
                With Inserter
                    .WriteLine(q + ZoneRow.Item("Zone") + q)
                End With

            Next
            Inserter.Close()
            Inserter.Dispose()
        Catch ex As Exception
            ' The method name comes from a new StackFrame built here, so the log entry names
            ' CreateBakUpZoneFile without hard-coding it.
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Exports every employee to C:\FENROZAExport\&lt;pFname&gt;.csv, creating both the export and
    ''' import folders if needed.
    ''' </summary>
    Public Sub CreateEmployeesFile(ByVal pFname As String)
        ' "/" names, under Mono too, the folder whose "\" paths its file streams (MONO_IOMAP) write.
        Dim oDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAExport")
        ' The import folder is created here too, so after any export both folders exist, including
        ' C:\FENROZAImport, where the Import methods below look for their files.
        Dim iDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAImport")
        Dim fName As FileInfo
        Dim q As String = """"
        Dim r As String
        Dim s As String = ""

        If oDir.Exists = False Then
            oDir.Create()
        End If

        If iDir.Exists = False Then
            iDir.Create()
        End If


        ' pFname is only the base name; ".csv" is appended here and in the writer below, so a
        ' pFname of "Employees" produces C:\FENROZAExport\Employees.csv.
        fName = New FileInfo("C:\FENROZAExport\" & pFname & ".csv")

        If fName.Exists Then
            fName.Delete()
        End If

        Dim Inserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFname & ".csv")

        s = "Select * from Employees"
        oDS = DA.ExecuteQuery(s)
        r = ""
        For Each eRow As DataRow In oDS.Tables(0).Rows
            ' Fields go out in the order EmployeeId, LastName, FirstName, so a row with id 17,
            ' last name Last and first name First becomes the line "17","Last","First".
            r = q + eRow.Item("EmployeeId") + q + ","
            r = r + (q + eRow.Item("LastName") + q + ",")
            r = r + (q + eRow.Item("FirstName") + q)
            Inserter.WriteLine(r)
            r = ""
        Next
        Inserter.Close()
        Inserter.Dispose()

        frmMain.tsslMessage.Text = "Successfully Created Employees Export File"

        Try

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Exports every tag link as TagId, AssetType, AssetId to C:\FENROZAExport\&lt;pFname&gt;.csv.
    ''' </summary>
    Public Sub CreateTagAssocFile(ByVal pFname As String)
        Dim oDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAExport")
        Dim iDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAImport")
        Dim fName As FileInfo
        Dim q As String = """"
        Dim r As String
        Dim s As String = ""

        If oDir.Exists = False Then
            oDir.Create()
        End If

        If iDir.Exists = False Then
            iDir.Create()
        End If


        fName = New FileInfo("C:\FENROZAExport\" & pFname & ".csv")

        If fName.Exists Then
            fName.Delete()
        End If

        Dim Inserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFname & ".csv")

        s = "Select * from TagAssoc"
        oDS = DA.ExecuteQuery(s)
        r = ""
        For Each eRow As DataRow In oDS.Tables(0).Rows
            ' Each value goes through ToString and Trim before quoting, so padded values lose
            ' their spaces and a null column, whose ToString is empty, is written as "".
            r = q & eRow.Item("TagId").ToString.Trim & q & ","
            r = r & q & eRow.Item("AssetType").ToString.Trim & q & ","
            r = r & q & eRow.Item("AssetId").ToString.Trim & q
            Inserter.WriteLine(r)
            r = ""
        Next
        Inserter.Close()
        Inserter.Dispose()

        frmMain.tsslMessage.Text = "Successfully Created Tag Association Export File"

        Try

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Writes two files from one base name: the tool description list, one quoted description per
    ''' line, and then the full Tools table, one quoted 18-field line per tool.
    ''' </summary>
    Public Sub CreateToolsToolsFile(ByVal pFname As String)
        Dim oDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAExport")
        Dim iDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAImport")
        Dim dlName As FileInfo
        Dim tlName As FileInfo
        Dim q As String = """"
        Dim s As String
        Dim s1 As String = ""

        If oDir.Exists = False Then
            oDir.Create()
        End If

        If iDir.Exists = False Then
            iDir.Create()
        End If


        ' With pFname "Tool" this writes ToolDescriptionList.csv and Tools.csv. The first of these
        ' is the name ImportToolDescList reads from C:\FENROZAImport.
        dlName = New FileInfo("C:\FENROZAExport\" & pFname & "DescriptionList.csv")

        If dlName.Exists Then
            dlName.Delete()
        End If

        Dim dlInserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFname & "DescriptionList.csv")

        ' The description file is closed before the Tools query runs, because that query reuses
        ' oDS and replaces the description rows.
        s1 = "Select * from ToolDescriptionList"
        oDS = DA.ExecuteQuery(s1)
        For Each eRow As DataRow In oDS.Tables(0).Rows
            With dlInserter
                .WriteLine(q + eRow.Item("ToolDescription") + q)
            End With

        Next
        dlInserter.Close()
        dlInserter.Dispose()

        tlName = New FileInfo("C:\FENROZAExport\" & pFname & "s.csv")

        If tlName.Exists Then
            tlName.Delete()
        End If

        Dim tlInserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFname & "s.csv")

        s1 = "Select * from Tools"
        oDS = DA.ExecuteQuery(s1)
        s = ""
        For Each eRow As DataRow In oDS.Tables(0).Rows
            ' The line is built field by field in a fixed order: ToolID, Description,
            ' SerialNumber, CatID, MFRName, MFRPart, LastCalDate, CalDueDate, UTCNumber,
            ' InServiceDate, OutServiceDate, MaxComRating, MaxComCategory, SAMM_ID, SAMM_Status,
            ' ShelfLife, RecordLastUpdated, ToolRemoved.
            s = q + eRow.Item("ToolID") + q + ","
            s = s + (q + eRow.Item("Description") + q + ",")
            s = s + (q + eRow.Item("SerialNumber") + q + ",")
            s = s + (q + eRow.Item("CatID") + q + ",")
            s = s + (q + eRow.Item("MFRName") + q + ",")
            s = s + (q + eRow.Item("MFRPart") + q + ",")
            ' A null date is written as the fixed quoted text 01/01/1900 00:00:00.000 instead of
            ' being left out, so every tool line keeps all 18 fields. A non-null date is passed to
            ' QDateToInsertValue together with the format string.
            If eRow.IsNull("LastCalDate") Then
                s = s & q & "01/01/1900 00:00:00.000" & q & ","
            Else
                s = s & QDateToInsertValue(eRow.Item("LastCalDate"), "MM/dd/yyy HH:mm:ss") & ","
            End If
            If eRow.IsNull("CalDueDate") Then
                s = s & q & "01/01/1900 00:00:00.000" & q & ","
            Else
                s = s & QDateToInsertValue(eRow.Item("CalDueDate"), "MM/dd/yyy HH:mm:ss") & ","
            End If

            s = s + (q + eRow.Item("UTCNumber") + q + ",")
            If eRow.IsNull("InServiceDate") Then
                s = s & q & "01/01/1900 00:00:00.000" & q & ","
            Else
                s = s & QDateToInsertValue(eRow.Item("InServiceDate"), "MM/dd/yyy HH:mm:ss") & ","
            End If

            If eRow.IsNull("OutServiceDate") Then
                s = s & q & "01/01/1900 00:00:00.000" & q & ","
            Else
                s = s & QDateToInsertValue(eRow.Item("OutServiceDate"), "MM/dd/yyy HH:mm:ss") & ","
            End If
            s = s + (q + eRow.Item("MaxComRating") + q + ",")
            s = s + (q + eRow.Item("MaxComCategory") + q + ",")
            s = s + (q + eRow.Item("SAMM_ID") + q + ",")
            s = s + (q + eRow.Item("SAMM_Status") + q + ",")
            s = s + (q + eRow.Item("ShelfLife") + q + ",")
            If eRow.IsNull("RecordLastUpdated") Then
                s = s & q & "01/01/1900 00:00:00.000" & q & ","
            Else
                s = s & QDateToInsertValue(eRow.Item("RecordLastUpdated"), "MM/dd/yyy HH:mm:ss") & ","
            End If
            ' ToolRemoved is converted with ToString and is the only field with no trailing comma,
            ' so it closes the line.
            s = s & q & eRow.Item("ToolRemoved").ToString & q

            tlInserter.WriteLine(s)
            s = ""
        Next
        With tlInserter
            .Close()
            .Dispose()
        End With

        frmMain.tsslMessage.Text = "Successfully Created Tool Export Files"
    End Sub

    ''' <summary>
    ''' Exports each work group with its zone as two quoted fields per line to
    ''' C:\FENROZAExport\&lt;pFName&gt;.csv.
    ''' </summary>
    Public Sub CreateWorkGroupFile(ByVal pFName As String)
        Dim oDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAExport")
        Dim iDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAImport")
        Dim fName As New FileInfo("C:\FENROZAExport\" & pFName & ".csv")
        Dim q As String = """"
        Dim sqlQuery As String = ""

        If oDir.Exists = False Then
            oDir.Create()
        End If

        If iDir.Exists = False Then
            iDir.Create()
        End If

        If fName.Exists Then
            fName.Delete()
        End If

        Dim Inserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFName & ".csv")

        sqlQuery = "Select * from WorkGroups"
        oDS = DA.ExecuteQuery(sqlQuery)
        For Each WorkRow As DataRow In oDS.Tables(0).Rows
            With Inserter
                ' For a work group WG1 in zone Z2 the line written is "WG1","Z2".
                .WriteLine(q + WorkRow.Item("WorkGroup") + q + "," + q + WorkRow.Item("Zone") + q)
            End With

        Next
        Inserter.Close()
        Inserter.Dispose()
        frmMain.tsslMessage.Text = "Successfully Created Work Group Export File"
    End Sub

    ''' <summary>
    ''' Exports each zone name, quoted, one per line to C:\FENROZAExport\&lt;pFName&gt;.csv.
    ''' </summary>
    Public Sub CreateZoneFile(ByVal pFName As String)
        Dim oDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAExport")
        Dim iDir As DirectoryInfo = New DirectoryInfo("C:/FENROZAImport")
        Dim fName As New FileInfo("C:\FENROZAExport\" & pFName)
        Dim q As String = """"
        Dim sqlQuery As String = ""

        If oDir.Exists = False Then
            oDir.Create()
        End If

        If iDir.Exists = False Then
            iDir.Create()
        End If

        If fName.Exists Then
            fName.Delete()
        End If

        Dim Inserter As StreamWriter = New System.IO.StreamWriter("C:\FENROZAExport\" & pFName & ".csv")

        sqlQuery = "Select * from Zones"
        oDS = DA.ExecuteQuery(sqlQuery)
        For Each ZoneRow As DataRow In oDS.Tables(0).Rows
            With Inserter
                .WriteLine(q + ZoneRow.Item("Zone") + q)
            End With

        Next
        Inserter.Close()
        Inserter.Dispose()

        frmMain.tsslMessage.Text = "Successfully Created Zone Export File"
    End Sub

    ''' <summary>
    ''' Replaces all employees with the contents of C:\FENROZAImport\Employees.csv. The file must exist
    ''' before anything is deleted.
    ''' </summary>
    Public Sub ImportEmployees()
        Dim fReader As StreamReader = Nothing
        Try
            Dim itemCount As Integer = 0
            Dim fileLine As String = ""
            Dim lineItems(3) As String
            Dim lName As String
            Dim fName As String
            Dim empId As String
            Dim rowInserts As String = ""
            Dim eRecord As EmployeeRecord

            ' "/" names, under Mono too, the file whose "\" path its file streams (MONO_IOMAP) read.
            Dim eFile As New FileInfo("C:/FENROZAImport/Employees.csv")

            If Not eFile.Exists Then
                MsgBox("File 'Employees.csv' NOT FOUND.", MsgBoxStyle.Critical, "FENROZA Monitor Error")
                If eFile IsNot Nothing Then
                    eFile = Nothing
                End If
                Return
            End If

            ' The existence check above runs before this delete, so a missing file leaves the
            ' table untouched. From here on the old rows are gone, even if reading the file later
            ' fails.
            If Not DeleteEmployeesAll() Then
                MsgBox("Error Deleting Employee Records.", MsgBoxStyle.Critical, "Import Employees Error")
                Return
            End If

            ' The reader is opened inside the Try and released in the Finally, so the file is
            ' closed whether the loop ends normally, returns or throws.
            fReader = New StreamReader("C:\FENROZAImport\Employees.csv")

            While Not fReader.EndOfStream
                fileLine = fReader.ReadLine()
                If fileLine = "" Then
                    Continue While
                End If
                ' Split keeps empty fields, so the line "a",,"c" gives three items. A line with
                ' fewer than three fields throws on the index below; the Catch then logs it and no
                ' further lines are read.
                lineItems = fileLine.Split(",")
                ' The first field is taken as the last name, the second as the first name and the
                ' third as the employee id. Each field has its quotes removed and is trimmed, so "
                ' "Last" " becomes Last.
                If lineItems(0).Contains("""") Then
                    lName = lineItems(0).Replace("""", "")
                Else
                    lName = lineItems(0)
                End If
                If lName.Contains(",") Then
                    lName = lName.Replace(",", "")
                End If
                lName = lName.Trim
                If lineItems(1).Contains("""") Then
                    fName = lineItems(1).Replace("""", "")
                Else
                    fName = lineItems(1)
                End If
                If fName.Contains(",") Then
                    fName = fName.Replace(",", "")
                End If
                fName = fName.Trim
                If lineItems(2).Contains("""") Then
                    empId = lineItems(2).Replace("""", "")
                Else
                    empId = lineItems(2)
                End If
                If empId.Contains(",") Then
                    empId = empId.Replace(",", "")
                End If
                empId = empId.Trim

                rowInserts = ""
                eRecord = New EmployeeRecord(lName, fName, empId, "")
                ' A failed insert only shows a message box and the loop goes on with the next
                ' line, so itemCount counts successful inserts only.
                If Not InsertEmployee(eRecord) Then
                    MsgBox(String.Format("Error Importing Employees Row: {0}, {1}, {2}", lName, fName, empId), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                Else
                    itemCount += 1
                End If
            End While
            ' This status is only reached when the whole file was read without an exception;
            ' otherwise the Catch logs and the status bar keeps its previous text.
            frmMain.tsslMessage.Text = "Successfully Imported " & itemCount.ToString & " Employees"
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        Finally
            If fReader IsNot Nothing Then
                fReader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all tag links with the contents of C:\FENROZAImport\TagAssoc.csv.
    ''' </summary>
    Public Sub ImportTagAssoc()
        Dim fReader As StreamReader = Nothing
        Try
            Dim itemCount As Integer = 0
            Dim fileLine As String = ""
            Dim lineItems(3) As String
            Dim asssetType As String
            Dim assetId As String
            Dim tagId As String
            Dim rowInserts As String = ""
            Dim taExist As TagAssocRecord
            Dim taRecord As TagAssocRecord

            Dim eFile As New FileInfo("C:/FENROZAImport/TagAssoc.csv")

            If Not eFile.Exists Then
                MsgBox("File 'TagAssoc.csv' NOT FOUND.", MsgBoxStyle.Critical, "FENROZA Monitor Error")
                If eFile IsNot Nothing Then
                    eFile = Nothing
                End If
                Return
            End If

            ' Unlike ImportEmployees, the file is opened before the table is emptied, so a file
            ' that cannot be opened throws into the Catch while the existing tag links are still
            ' in place.
            fReader = New StreamReader("C:\FENROZAImport\TagAssoc.csv")

            If Not DeleteAllTagAssoc() Then
                MsgBox("Error Deleting Tag Association Records.", MsgBoxStyle.Critical, "Import Tag Association Error")
                Return
            End If

            While Not fReader.EndOfStream
                fileLine = fReader.ReadLine()
                If fileLine = "" Then
                    Continue While
                End If
                lineItems = fileLine.Split(",")
                If lineItems(0).Contains("""") Then
                    tagId = lineItems(0).Replace("""", "")
                Else
                    tagId = lineItems(0)
                End If
                If tagId.Contains(",") Then
                    tagId = tagId.Replace(",", "")
                End If
                tagId = tagId.Trim
                If lineItems(1).Contains("""") Then
                    asssetType = lineItems(1).Replace("""", "")
                Else
                    asssetType = lineItems(1)
                End If
                If asssetType.Contains(",") Then
                    asssetType = asssetType.Replace(",", "")
                End If
                asssetType = asssetType.Trim
                If lineItems(2).Contains("""") Then
                    assetId = lineItems(2).Replace("""", "")
                Else
                    assetId = lineItems(2)
                End If
                If assetId.Contains(",") Then
                    assetId = assetId.Replace(",", "")
                End If
                assetId = assetId.Trim

                rowInserts = ""
                ' A line whose tag id LookupTagAssocByTagId reports as present is skipped and not
                ' counted. taExist is only released here, never used.
                If LookupTagAssocByTagId(tagId, taExist) Then
                    If taExist IsNot Nothing Then
                        taExist = Nothing
                    End If
                    Continue While
                End If
                ' CChar keeps just the first character of the asset-type field, so a field reading
                ' Tool is stored as T.
                taRecord = New TagAssocRecord(tagId, CChar(asssetType), assetId)
                If Not InsertTagAssoc(taRecord) Then
                    MsgBox(String.Format("Error Importing Tag Association Row: {0}, {1}, {2}", tagId, asssetType, assetId), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                Else
                    itemCount += 1
                End If
                If taRecord IsNot Nothing Then
                    taRecord = Nothing
                End If
            End While
            frmMain.tsslMessage.Text = "Successfully Imported " & itemCount.ToString & " Tag Associations"
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        Finally
            If fReader IsNot Nothing Then
                fReader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Imports the tool description list first and the tools after it. If ImportToolDescList
    ''' returns early on a missing file or a failed delete, ImportTools still runs.
    ''' </summary>
    Public Sub ImportToolFiles()
        Try
            ImportToolDescList()
            ImportTools()
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the tool description list with the first field of each line of
    ''' C:\FENROZAImport\ToolDescriptionList.csv.
    ''' </summary>
    Public Sub ImportToolDescList()
        Try
            Dim itemCount As Integer = 0
            Dim fileLine As String = ""
            ' lineItems is reassigned by Split below, so its declared size does not limit how many
            ' fields a line may have. Only the first field is used.
            Dim lineItems(1) As String
            Dim toolDescList As New List(Of String)
            Dim toolDesc As String
            Dim importFile As FileInfo
            Dim fReader As StreamReader

            importFile = New FileInfo("C:/FENROZAImport/ToolDescriptionList.csv")
            If Not importFile.Exists Then
                MsgBox("File 'ToolDescriptionList.csv' NOT FOUND.", MsgBoxStyle.Critical, "FENROZA Monitor Error")
                If importFile IsNot Nothing Then
                    importFile = Nothing
                End If
                Return
            End If

            If Not DeleteAllToolDescList() Then
                MsgBox("Error Deleting Tool Description List Records.", MsgBoxStyle.Critical, "Import Tool Description List Error")
                Return
            End If

            fReader = New StreamReader("C:\FENROZAImport\ToolDescriptionList.csv")
            While Not fReader.EndOfStream
                fileLine = fReader.ReadLine()
                If fileLine = "" Then
                    Continue While
                End If
                ' Only the text before the first comma is kept, so a line "Torque Wrench","extra"
                ' imports just Torque Wrench.
                lineItems = fileLine.Split(",")
                If lineItems(0).Contains("""") Then
                    toolDesc = lineItems(0).Replace("""", "")
                Else
                    toolDesc = lineItems(0)
                End If
                If toolDesc.Contains(",") Then
                    toolDesc = toolDesc.Replace(",", "")
                End If
                toolDesc = toolDesc.Trim

                ' Each description is inserted on its own. A failure shows a message box and the
                ' loop continues, so itemCount reflects successful inserts only.
                If Not InsertToolDescriptionList(toolDesc) Then
                    MsgBox(String.Format("Error Importing Zones Row: {0}", toolDesc), MsgBoxStyle.Critical, "FENROZA Monitor Import Error")
                Else
                    itemCount += 1
                End If
            End While
            frmMain.tsslMessage.Text = "Successfully Imported " & itemCount.ToString & " ToolDescriptionList Records"
            fReader.Dispose()
            If importFile IsNot Nothing Then
                importFile = Nothing
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERR_MSG, "Error in " + (New StackFrame).GetMethod.Name + "().", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

End Class
