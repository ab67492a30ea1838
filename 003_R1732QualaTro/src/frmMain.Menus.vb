' Menu and button handlers for the main form: three reports, dialog launchers, the
' tag-initialization step, and export, import and backup commands that call straight into DBMgr.
' Each report handler gets a list of FENROZAActivityRecord from DBMgr. It writes a fixed HTML head
' and header row into one string and the encoded data rows into another. It then joins the two and
' shows the page in a modal frmWebBrowser, which is disposed afterwards. Any exception in a report
' handler, from the query or from building the page, ends the handler with a message box built by
' Utilities.getFullErrorMessage, so no partial report is shown.
Imports GardeNix

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Variables and properties"
#End Region

#Region "Menu Handlers"

#Region "File Menu"
    ''' <summary>
    ''' Lists the items currently checked in to CurrentZone across all work groups, one row per
    ''' record with description, work group, remarks, check-in date, person and quantity.
    ''' </summary>
    Private Sub ItemsCheckedInToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ItemsCheckedInToolStripMenuItem.Click
        Dim lcRenderedHTML As String = ""
        Dim lcBuildHTML As String = ""
        Dim lcAllRecords As List(Of FENROZAActivityRecord)
        Dim lcTempFrm As frmWebBrowser = Nothing
        Try
            lcAllRecords = DBMgr.GetFENROZAActivityReportAllWorkGroups(CurrentZone)
            ' The head, styles, title block and header row are built here; the Date line uses Now,
            ' so it shows when the report was built, not any record date.
            lcBuildHTML = "<!DOCTYPE html PUBLIC -//W3C//DTD XHTML 1.1//EN http://www.w3.org/TR/xhtml11/DTD/xhtml11.dtd>" & _
                             "<html><head><title>Items Currently in Zone</title><style type=""text/css"">" & _
                             "h1 {font-size:40px;} " & _
                              "h1.sansserif{font-family:Arial,Helvetica,sans-serif;}" & _
                              "h2 {font-size:30px;} " & _
                              "p {font-size:14px;} " & _
                             "table.stat th, table.stat td {font-size : 77%;" & _
                             "font-family : ""Myriad Web"",Verdana,Helvetica,Arial,sans-serif;" & _
                             "background : #efe none; color : #630; }" & _
                             "</style></head><body><div></div align=""center""><h1 >Items Currently In Zone</h1><p><b>Date:  " & _
                             Now.ToString & "</b></p><p><b>" & System.Net.WebUtility.HtmlEncode(CurrentZone) & "</b></p> " & _
                             "<table class = stat><tr align=""center""> " & _
                             "<td><b>Item Description</td>" & _
                             "<td><b> WorkGroup</b></td> " & _
                             "<td><b> Remarks</b></td> " & _
                             "<td><b> Date Checked IN</b></td> " & _
                             "<td><b> Checked In By</b></td> " & _
                             "<td><b> QTY </b></td>" & _
                             "</tr>"
            For Each lcRecord As FENROZAActivityRecord In lcAllRecords
                ' A quantity of zero or below is shown as 1, and the change is written into the
                ' record object itself, not only into the HTML; for example Quantity 0 prints QTY
                ' 1.
                If lcRecord.Quantity < 1 Then
                    lcRecord.Quantity = 1
                End If
                ' Text fields pass through HtmlEncode so characters such as < or & show as text
                ' instead of breaking the markup; dates and numbers go in as their default string
                ' form.
                lcRenderedHTML += "<TR><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.ToolRec.Description) & "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.WorkGroup) & "</td><td> " & _
                                System.Net.WebUtility.HtmlEncode(lcRecord.Remarks) & "</td><td> " & lcRecord.DateIN & _
                                "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.FirstName) & " " & System.Net.WebUtility.HtmlEncode(lcRecord.LastName) & "</td><td> " & lcRecord.Quantity.ToString & "</td></tr>"
            Next
            ' The closing tags go on the row string, so the page is complete only once it is
            ' joined after the header string on the next line.
            lcRenderedHTML += "</table></body></html>"
            lcTempFrm = New frmWebBrowser(lcBuildHTML & lcRenderedHTML, "Items in Zone")
            ' ShowDialog blocks until the viewer closes, so Dispose runs only after the user is
            ' done with the report.
            lcTempFrm.ShowDialog()
            lcTempFrm.Dispose()
        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' History report for CurrentZone that adds the check-out date and how long each item stayed
    ''' checked in.
    ''' </summary>
    Private Sub HistoryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HistoryToolStripMenuItem.Click
        Dim lcRenderedHTML As String = ""
        Dim lcBuildHTML As String = ""
        Dim lcAllRecords As List(Of FENROZAActivityRecord)
        Dim lcTempFrm As frmWebBrowser = Nothing
        Dim lcTimeDiff As TimeSpan = New TimeSpan
        Dim lcString As String = ""
        Try
            ' The saved BeginDate setting is passed as a short date string, which uses the current
            ' culture's date format.
            lcAllRecords = DBMgr.GetFENROZAHistory(CurrentZone, My.Settings.BeginDate.ToShortDateString)
            lcBuildHTML = "<!DOCTYPE html PUBLIC -//W3C//DTD XHTML 1.1//EN http://www.w3.org/TR/xhtml11/DTD/xhtml11.dtd>" & _
                             "<html><head><title>History Report</title><style type=""text/css"">" & _
                             "h1 {font-size:40px;} " & _
                              "h1.sansserif{font-family:Arial,Helvetica,sans-serif;}" & _
                              "h2 {font-size:30px;} " & _
                              "p {font-size:14px;} " & _
                             "table.stat th, table.stat td {font-size : 77%;" & _
                             "font-family : ""Myriad Web"",Verdana,Helvetica,Arial,sans-serif;" & _
                             "background : #efe none; color : #630; }" & _
                             "</style></head><body><div></div align=""center""><h1 >History Report</h1><p><b>Date:  " & _
                             Now.ToString & "</b></p><p><b>" & System.Net.WebUtility.HtmlEncode(CurrentZone) & "</b></p> " & _
                             "<table class = stat><tr align=""center""> " & _
                             "<td><b>Item Description</td>" & _
                             "<td><b> WorkGroup </td> " & _
                             "<td><b> Remarks </td> " & _
                             "<td><b> Date Checked IN </td> " & _
                             "<td><b> Checked In By </td> " & _
                             "<td><b> Date Checked Out </td>" & _
                             "<td><b> QTY </b></td>" & _
                             "<td><b> Duration </td>" & _
                             "</tr>"
            For Each lcRecord As FENROZAActivityRecord In lcAllRecords
                Try
                    ' Disposition 1 skips the duration math and jumps past the inner Try to
                    ' NotAvailable, so the Duration cell reads "Not available" while the rest of
                    ' the row is still built.
                    If lcRecord.Disposition = 1 Then
                        lcString = "Not available"
                        GoTo NotAvailable
                    End If
                    ' lcString is shared across loop passes, so it is reset here; without this a
                    ' record would inherit the previous row's duration text.
                    lcString = ""
                    ' Example: DateIN 08:00 on one day and DateOut 11:05 the next day give 1 day 3
                    ' hours 5 minutes, printed as "1 Days and 3 Hours and 5 Minutes"; when Days is
                    ' 0 the day part is dropped, giving "3 Hours and 5 Minutes".
                    lcTimeDiff = CType(lcRecord.DateOut - lcRecord.DateIN, TimeSpan)
                    If lcTimeDiff.Days <> 0 Then
                        lcString = lcTimeDiff.Days.ToString & " Days and "
                    End If
                    lcString = lcString & lcTimeDiff.Hours.ToString & " Hours and " & lcTimeDiff.Minutes.ToString & " Minutes"
                Catch ex As Exception

                End Try
' Any exception while computing the duration is swallowed by the inner Catch, and the row is still
' written with whatever lcString held at that point, usually the empty string from the reset.
NotAvailable:
                If lcRecord.Quantity < 1 Then
                    lcRecord.Quantity = 1
                End If
                ' lcString goes in without HtmlEncode because it is built only from numbers and
                ' fixed words.
                lcRenderedHTML += "<TR><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.ToolRec.Description) & "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.WorkGroup) & "</td><td> " & _
                                System.Net.WebUtility.HtmlEncode(lcRecord.Remarks) & "</td><td> " & lcRecord.DateIN & _
                                "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.FirstName) & " " & System.Net.WebUtility.HtmlEncode(lcRecord.LastName) & "</td><td> " & lcRecord.DateOut & "</td><td> " & lcRecord.Quantity.ToString & _
                                "</td><td> " & lcString & "</td></tr>"
            Next
            lcRenderedHTML += "</table></body></html>"
            lcTempFrm = New frmWebBrowser(lcBuildHTML & lcRenderedHTML, "History Report")
            lcTempFrm.ShowDialog()
            lcTempFrm.Dispose()
        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' GetFENROZAExceptions takes no zone argument and each row carries its own Zone column, while
    ''' the page heading still prints CurrentZone.
    ''' </summary>
    Private Sub ExceptionLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExceptionLogToolStripMenuItem.Click
        Dim lcRenderedHTML As String = ""
        Dim lcBuildHTML As String = ""
        Dim lcAllRecords As List(Of FENROZAActivityRecord)
        Dim lcTempFrm As frmWebBrowser = Nothing
        Try
            lcAllRecords = DBMgr.GetFENROZAExceptions()
            lcBuildHTML = "<!DOCTYPE html PUBLIC -//W3C//DTD XHTML 1.1//EN http://www.w3.org/TR/xhtml11/DTD/xhtml11.dtd>" & _
                             "<html><head><title>Exception Log</title><style type=""text/css"">" & _
                             "h1 {font-size:40px;} " & _
                              "h1.sansserif{font-family:Arial,Helvetica,sans-serif;}" & _
                              "h2 {font-size:30px;} " & _
                              "p {font-size:14px;} " & _
                             "table.stat th, table.stat td {font-size : 77%;" & _
                             "font-family : ""Myriad Web"",Verdana,Helvetica,Arial,sans-serif;" & _
                             "background : #efe none; color : #630; }" & _
                             "</style></head><body><div></div align=""center""><h1 >Exception Log</h1><p><b>Date:  " & _
                             Now.ToString & "</b></p><p><b>" & System.Net.WebUtility.HtmlEncode(CurrentZone) & "</b></p> " & _
                             "<table class = stat><tr align=""center""> " & _
                             "<td><b>Item Description</td>" & _
                             "<td><b> Zone </td> " & _
                             "<td><b> WorkGroup</td> " & _
                             "<td><b> Date IN </td> " & _
                             "<td><b> Remarks</td> " & _
                             "<td><b> Violator </td>" & _
                             "</tr>"
            For Each lcRecord As FENROZAActivityRecord In lcAllRecords
                If lcRecord.Quantity < 1 Then
                    lcRecord.Quantity = 1
                End If
                ' The Date IN column prints Timestamp rather than DateIN, and the Violator column
                ' is the record's first and last name.
                lcRenderedHTML += "<TR><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.ToolRec.Description) & "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.Zone) & "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.WorkGroup) & "</td><td> " & _
                                lcRecord.Timestamp.ToString & "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.Remarks) & _
                                "</td><td> " & System.Net.WebUtility.HtmlEncode(lcRecord.FirstName) & " " & System.Net.WebUtility.HtmlEncode(lcRecord.LastName) & "</td></tr>"
            Next
            lcRenderedHTML += "</table></body></html>"
            lcTempFrm = New frmWebBrowser(lcBuildHTML & lcRenderedHTML, "Exception Log")
            lcTempFrm.ShowDialog()
            lcTempFrm.Dispose()
        Catch ex As Exception
            MsgBox(Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the report-dates dialog modally; errors here show only ex.Message, not the full
    ''' message chain used by the report handlers.
    ''' </summary>
    Private Sub ReportDatesMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportDatesMenuItem.Click
        Dim lcFrm As New frmReportDates()
        Try
            lcFrm.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
#End Region


#Region "Edit Menu"
    ''' <summary>
    ''' Double-clicking the template list does the same as the edit command, passing the list as
    ''' sender.
    ''' </summary>
    Private Sub lvTemplate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvTemplate.DoubleClick
        EditItemFromMainScreen(sender, e)
    End Sub

    Private Sub EditToolListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditToolListToolStripMenuItem.Click
        Try
            ' The form is created inside the Try, so a failure in its constructor is caught and
            ' shown too.
            Dim lcFrm As New frmEditToolList()
            lcFrm.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
#End Region

#Region "Commands Menu"
    Private Sub btnNextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextItem.Click
        ' Acts only while CurrentState is InitializeTags; in any other state the click does
        ' nothing.
        If CurrentState = AppState.InitializeTags Then
            ' frmReadTool is created once and kept in ReadTools, so later clicks reuse the same
            ' instance and whatever state it holds.
            If ReadTools Is Nothing Then
                ReadTools = New frmReadTool()
            End If
            ReadTools.ShowDialog()
            ' ShowDialog returns only when the read-tool dialog closes, so the check-in/out panel
            ' is shown and set up after that and before the tag read.
            pnlCheckInOut.Show()
            SetCheckInOutPanel()

            'start a tag read
            lblTagID.Text = TagInitTagID
            ' TagInitTagID is handled as if that tag had just been read.
            HandleTagRead(TagInitTagID)
        End If
    End Sub
#End Region

#Region "Export Menu"

    ''' <summary>
    ''' Each export handler passes a fixed base name to its DBMgr method, and none of these calls is
    ''' wrapped in a Try block here.
    ''' </summary>
    Private Sub WorkGroupsToolStripMenuItemExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WorkGroupsToolStripMenuItem.Click
        DBMgr.CreateWorkGroupFile("WorkGroup")
    End Sub

    Private Sub EmployeesToolStripMenuItem1Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmployeesToolStripMenuItem1.Click
        DBMgr.CreateEmployeesFile("Employees")
    End Sub

    Private Sub ZonesToolStripMenuItemExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZonesToolStripMenuItem.Click
        DBMgr.CreateZoneFile("Zones")
    End Sub

    Private Sub ToolsToolStripMenuItem1Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolsToolStripMenuItem1.Click
        DBMgr.CreateToolsToolsFile("Tool")
    End Sub

    Private Sub TagAssociationsToolStripMenuItem1Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TagAssociationsToolStripMenuItem1.Click
        DBMgr.CreateTagAssocFile("TagAssoc")


    End Sub
#End Region


#Region "Import Menu"


    ''' <summary>
    ''' The import handlers call DBMgr with no arguments and have no Try block of their own.
    ''' </summary>
    Private Sub WorkGroupsToolStripMenuItem1Import_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WorkGroupsToolStripMenuItem1.Click
        DBMgr.ImportWorkGroup()
    End Sub

    Private Sub ZonToolStripMenuItemImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZonToolStripMenuItem.Click
        DBMgr.ImportZone()
    End Sub

    Private Sub EmployeesToolStripMenuItemImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmployeesToolStripMenuItem.Click
        DBMgr.ImportEmployees()
    End Sub

    Private Sub TagAssociationsToolStripMenuItemImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TagAssociationsToolStripMenuItem.Click
        DBMgr.ImportTagAssoc()
    End Sub


    Private Sub ToolsToolStripMenuItemImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolsToolStripMenuItem.Click
        DBMgr.ImportToolFiles()
    End Sub
#End Region

#Region "Backup Menu"
    ''' <summary>
    ''' Backup is a single DBMgr call with no arguments, so what is written and where is decided
    ''' inside DBMgr.
    ''' </summary>
    Private Sub BackUpDBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackUpDBToolStripMenuItem.Click
        DBMgr.CreateBackupFiles()
    End Sub
#End Region



#End Region

End Class
