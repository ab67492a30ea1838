' Writes one CSV backup file per database table into a fixed folder on drive C. Each method
' queries a whole table through DA.ExecuteQuery, walks the rows of the first result table and
' writes one text line per row. Every method reuses the class's oDS field, which each query
' overwrites, and sets frmMain's status bar text before writing. Text columns are wrapped in
' double quotes, and null date columns are replaced by a fixed 1900 value. Any exception ends the
' current method and is logged with that method's name, so no later rows or later files in that
' method are written.
Option Explicit On

Imports RenleTro
Imports RenleTro.Logger
Imports GardeNix
Imports System.Data

Imports System.Data.SqlClient
Imports System.IO

Partial Public Class DBManager
#Region "Class Vars"

#End Region

    ''' <summary>
    ''' Writes PhotoInfo.csv with PhotoId unquoted, followed by ToolId, PhotoLocation and FileName
    ''' in quotes; the values are written as they come, with embedded quotes left as they are.
    ''' </summary>
    Public Sub CreateBakUpPhotoInfo()
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""

        Try
            frmMain.tsslMessage.Text = "Creating PhotoInfo Backup File" ' Side bar message

            ' Removing any earlier file first means the CSV holds only the rows written in this
            ' run.
            Dim oFileInfo As New FileInfo("C:\FENROZABackup\PhotoInfo.csv") 'delete file if exists

            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\PhotoInfo.csv") ' create the file and the streamer

            sQuery = "Select * from PhotoInfo"


            ' oDS is a class-level field, so this call replaces whatever DataSet an earlier backup
            ' method left there.
            oDS = DA.ExecuteQuery(sQuery)

            Dim sLine As String = ""
            Dim oDR As DataRow

            For Each oDR In oDS.Tables(0).Rows

                sLine = oDR("PhotoId").ToString() + ","

                sLine += sQuote + oDR("ToolId") + sQuote + ","
                sLine += sQuote + oDR("PhotoLocation") + sQuote + ","

                sLine += sQuote + oDR("FileName") + sQuote

                oSW.WriteLine(sLine)
                sLine = ""


            Next

            ' Close flushes buffered text to disk and is reached only when every row was written
            ' without an exception.
            oSW.Close()
            oSW.Dispose()


        Catch ex As Exception

            ' The StackFrame is created inside this method, so GetMethod().Name yields this
            ' method's own name and the log identifies which backup failed.
            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Writes Remarks.csv with one quoted RemarkText per line and no other columns; a quote in the
    ''' text is doubled.
    ''' </summary>
    Public Sub CreateBakUpRemarks()
        ' The FileInfo is built before the Try, so its construction is the only step here that the
        ' error logging below does not cover.
        Dim oFileInfo As New FileInfo("C:\FENROZABackup\Remarks.csv")
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating Remarks Backup File"

            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\Remarks.csv")

            sQuery = "Select * from Remarks"

            oDS = DA.ExecuteQuery(sQuery)
            Dim oDR As DataRow
            For Each oDR In oDS.Tables(0).Rows
                With oSW
                    ' Doubling quotes keeps the field in one CSV cell, so He said "hi" is written
                    ' as "He said ""hi""". ToString turns a null RemarkText into an empty quoted
                    ' field.
                    .WriteLine(sQuote + oDR("RemarkText").ToString.Replace(sQuote, sQuote + sQuote) + sQuote)
                End With

            Next

            oSW.Close()
            oSW.Dispose()
        Catch ex As Exception

            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Writes TagAssoc.csv with TagId, AssetType and AssetId, each trimmed and quoted.
    ''' </summary>
    Public Sub CreateBakUpTagAssocFile()
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating Tag Association Backup File"

            Dim oFileInfo As New FileInfo("C:\FENROZABackup\TagAssoc.csv")
            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\TagAssoc.csv")

            sQuery = "Select * from TagAssoc"


            oDS = DA.ExecuteQuery(sQuery)
            Dim sLine As String = ""
            Dim oDR As DataRow
            For Each oDR In oDS.Tables(0).Rows

                ' ToString comes before Trim so any value can be trimmed; a padded value such as
                ' "AB  " is written as "AB".
                sLine = sQuote + oDR("TagId").ToString().Trim + sQuote + ","

                sLine += sQuote + oDR("AssetType").ToString.Trim + sQuote + ","
                sLine += sQuote + oDR("AssetId").ToString.Trim + sQuote

                oSW.WriteLine(sLine)
                sLine = ""
            Next

            oSW.Close()
            oSW.Dispose()
        Catch ex As Exception

            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Writes TagAssocHistory.csv with TagId, AssetType, AssetID, ActionCode and TimeStamp for each
    ''' row.
    ''' </summary>
    Public Sub CreateBakUpTagAssocHistory()
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""

        Try
            frmMain.tsslMessage.Text = "Creating User Tag Association History Backup File" ' Side bar message

            Dim oFileInfo As New FileInfo("C:\FENROZABackup\TagAssocHistory.csv") 'delete file if exists

            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\TagAssocHistory.csv") ' create the file and the streamer

            sQuery = "Select * from TagAssocHistory"


            oDS = DA.ExecuteQuery(sQuery)

            Dim sLine As String = ""
            Dim oDR As DataRow

            For Each oDR In oDS.Tables(0).Rows


                sLine = sQuote + oDR("TagId") + sQuote + ","
                sLine += sQuote + oDR("AssetType") + sQuote + ","
                sLine += sQuote + oDR("AssetID") + sQuote + ","

                sLine += sQuote + oDR("ActionCode") + sQuote + ","
                ' A null TimeStamp is written as the quoted sentinel 01/01/1900 00:00:00.000 so
                ' the field is never empty. Any other value goes through QDateToInsertValue with
                ' the format string shown.
                If oDR.IsNull("TimeStamp") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("TimeStamp")), "MM/dd/yyy HH:mm:ss")
                End If

                oSW.WriteLine(sLine)
                sLine = ""

            Next

            oSW.Close()
            oSW.Dispose()

        Catch ex As Exception

            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub


    ''' <summary>
    ''' Writes three files in turn: ToolDescriptionList.csv, Tools.csv and ToolStatus.csv. They
    ''' share one Try, so an exception while writing an earlier file stops the later files from
    ''' being written at all.
    ''' </summary>
    Public Sub CreateBakUpToolsToolsFile()
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""

        Try
            frmMain.tsslMessage.Text = "Creating ToolDescriptionList Backup File" ' Side bar message

            Dim oFileInfo As New FileInfo("C:\FENROZABackup\ToolDescriptionList.csv") ' Create File info
            If oFileInfo.Exists Then
                oFileInfo.Delete() ' if file exsits delete it
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\ToolDescriptionList.csv") ' Create the streamer

            sQuery = "Select * from ToolDescriptionList" ' Build query
            Dim oDR As DataRow ' Create datarow
            oDS = DA.ExecuteQuery(sQuery) ' Execute query

            ' Each row yields a single line holding only the quoted ToolDescription.
            For Each oDR In oDS.Tables(0).Rows                'Loop through row collection, write off contents of row to file
                With oSW
                    .WriteLine(sQuote + oDR("ToolDescription") + sQuote)
                End With

            Next

            oSW.Close() 'close out the SW
            oSW.Dispose()  'dispose of the SW

            ' The Tools file is started only after the first writer has been closed.
            frmMain.tsslMessage.Text = "Creating Tools Backup File" ' Side bar message

            Dim oFileInfoI As New FileInfo("C:\FENROZABackup\Tools.csv") 'delete file if exists

            If oFileInfoI.Exists Then
                oFileInfoI.Delete()
            End If

            Dim oSWI As New StreamWriter("C:\FENROZABackup\Tools.csv") ' create the file and the streamer


            sQuery = "Select * from Tools"

            oDS = DA.ExecuteQuery(sQuery)

            Dim sLine As String = ""

            ' oDR is reused from the first section, and sLine is rebuilt from scratch for each
            ' row.
            For Each oDR In oDS.Tables(0).Rows


                ' The column order is fixed by these lines, not by the table's schema: ToolID,
                ' Description, SerialNumber, CatID, MFRName, MFRPart, LastCalDate, CalDueDate,
                ' UTCNumber, InServiceDate, OutServiceDate, MaxComRating, MaxComCategory, SAMM_ID,
                ' SAMM_Status, ShelfLife, RecordLastUpdated, ToolRemoved.
                sLine = sQuote + oDR("ToolID") + sQuote + ","
                sLine += sQuote + oDR("Description") + sQuote + ","
                sLine += sQuote + oDR("SerialNumber") + sQuote + ","
                sLine += sQuote + oDR("CatID") + sQuote + ","
                sLine += sQuote + oDR("MFRName") + sQuote + ","
                sLine += sQuote + oDR("MFRPart") + sQuote + ","
                ' Each of the five nullable date columns follows the same rule. A null becomes the
                ' quoted 1900 sentinel plus a comma; a value goes through QDateToInsertValue and
                ' is then followed by a comma.
                If oDR.IsNull("LastCalDate") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("LastCalDate")), "MM/dd/yyy HH:mm:ss") + ","
                End If
                If oDR.IsNull("CalDueDate") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("CalDueDate")), "MM/dd/yyy HH:mm:ss") + ","
                End If


                sLine += sQuote + oDR("UTCNumber") + sQuote + ","

                If oDR.IsNull("InServiceDate") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("InServiceDate")), "MM/dd/yyy HH:mm:ss") + ","
                End If

                If oDR.IsNull("OutServiceDate") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("OutServiceDate")), "MM/dd/yyy HH:mm:ss") + ","
                End If

                sLine += sQuote + oDR("MaxComRating") + sQuote + ","
                sLine += sQuote + oDR("MaxComCategory") + sQuote + ","

                sLine += sQuote + oDR("SAMM_ID") + sQuote + ","
                sLine += sQuote + oDR("SAMM_Status") + sQuote + ","

                sLine += sQuote + oDR("ShelfLife") + sQuote + ","
                If oDR.IsNull("RecordLastUpdated") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("RecordLastUpdated")), "MM/dd/yyy HH:mm:ss") + ","
                End If
                ' ToolRemoved is the last field, so no comma follows it; ToString turns its value
                ' into text before it is quoted.
                sLine += sQuote + oDR("ToolRemoved").ToString() + sQuote

                oSWI.WriteLine(sLine)
                sLine = ""

            Next

            With oSWI
                .Close()
                .Dispose()
            End With
            ' The ToolStatus file is started only after the Tools writer has been closed.
            frmMain.tsslMessage.Text = "Creating ToolStatus Backup File" ' Side bar message

            Dim oFileInfoS As New FileInfo("C:\FENROZABackup\ToolStatus.csv") 'delete file if exists

            If oFileInfoS.Exists Then
                oFileInfoS.Delete()
            End If

            Dim oSWS As New StreamWriter("C:\FENROZABackup\ToolStatus.csv") ' create the file and the streamer

            sQuery = "Select * from ToolStatus"

            sLine = ""


            oDS = DA.ExecuteQuery(sQuery)

            For Each oDR In oDS.Tables(0).Rows

                ' ToolStatus lines hold ToolID, TimeStamp, EmployeeID, CurrentStatus, CurrentZone
                ' and CurrentWorkGroup, with the same null date rule as Tools.
                sLine = sQuote + oDR("ToolID") + sQuote + ","
                If oDR.IsNull("TimeStamp") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("TimeStamp")), "MM/dd/yyy HH:mm:ss") + ","
                End If

                sLine += sQuote + oDR("EmployeeID") + sQuote + ","
                sLine += sQuote + oDR("CurrentStatus") + sQuote + ","
                sLine += sQuote + oDR("CurrentZone") + sQuote + ","
                sLine += sQuote + oDR("CurrentWorkGroup") + sQuote + ","


                ' Quantity is written unquoted at the end of the line, so a quantity of 3 ends the
                ' line as ,3.
                sLine += oDR("Quantity").ToString()

                oSWS.WriteLine(sLine)
                sLine = ""
            Next

            oSWS.Close()
            oSWS.Dispose()
        Catch ex As Exception

            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Writes UserActivity.csv with UserName, UserId, ActionCode and TimeStamp per row, replacing a
    ''' null TimeStamp with the same quoted 1900 sentinel as the other history backups.
    ''' </summary>
    Public Sub CreateBakUpUserActivity()
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating User Activity Backup File"

            Dim oFileInfo As New FileInfo("C:\FENROZABackup\UserActivity.csv")
            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\UserActivity.csv")

            sQuery = "Select * from UserActivity"


            oDS = DA.ExecuteQuery(sQuery)
            Dim sLine As String = ""
            Dim oDR As DataRow
            For Each oDR In oDS.Tables(0).Rows

                sLine = sQuote + oDR("UserName") + sQuote + ","

                sLine += sQuote + oDR("UserId") + sQuote + ","
                sLine += sQuote + oDR("ActionCode") + sQuote + ","
                If oDR.IsNull("TimeStamp") Then
                    sLine += sQuote + "01/01/1900 00:00:00.000" + sQuote + ","
                Else
                    sLine += QDateToInsertValue(CDate(oDR("TimeStamp")), "MM/dd/yyy HH:mm:ss")
                End If


                oSW.WriteLine(sLine)
                sLine = ""
            Next

            oSW.Close()
            oSW.Dispose()
        Catch ex As Exception

            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Writes WorkGroups.csv with one quoted WorkGroup and Zone pair per row; for example, WG1 in
    ''' zone Z1 becomes "WG1","Z1".
    ''' </summary>
    Public Sub CreateBakUpWorkGroupFile()
        Dim oFileInfo As New FileInfo("C:\FENROZABackup\WorkGroups.csv")
        Dim sQuote As String = Chr(34) 'This is the " quote charcter
        Dim sQuery As String = ""
        Try
            frmMain.tsslMessage.Text = "Creating Work Group Backup File"

            If oFileInfo.Exists Then
                oFileInfo.Delete()
            End If

            Dim oSW As New StreamWriter("C:\FENROZABackup\WorkGroups.csv")

            sQuery = "Select * from WorkGroups"


            oDS = DA.ExecuteQuery(sQuery)
            Dim oDR As DataRow
            For Each oDR In oDS.Tables(0).Rows
                With oSW
                    .WriteLine(sQuote + oDR("WorkGroup") + sQuote + "," + sQuote + oDR("Zone") + sQuote)
                End With

            Next

            oSW.Close()
            oSW.Dispose()
        Catch ex As Exception

            ' Only the failing method stops here; a caller that runs several backups in a row can
            ' still go on to the next file.
            AppLogger.LogMsgUncond(LogLevel.Errors, "Error in " + New System.Diagnostics.StackFrame().GetMethod().Name + "().", Utilities.getFullErrorMessage(ex))

        End Try
    End Sub

End Class
