''' <summary>
''' Edits the date range that the reports read (My.Settings.ReportDateFrom and ReportDateTo).
''' </summary>
Public Class frmReportDates

    ''' <summary>
    ''' Loading only shows the stored range, and only OK writes it back, so Cancel or closing the
    ''' window leaves the settings unchanged.
    ''' </summary>
    Private Sub frmReportDates_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dtpFrom.Value = My.Settings.ReportDateFrom
        dtpTo.Value = My.Settings.ReportDateTo
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Only the date parts are compared, so the time the pickers carry has no effect. Equal
        ' dates pass and give a one-day range, and a rejected range keeps the dialog open.
        If dtpTo.Value.Date < dtpFrom.Value.Date Then
            MsgBox("The end date is before the start date")
            Exit Sub
        End If
        ' Dates are stored at midnight, and Save keeps them for later runs.
        My.Settings.ReportDateFrom = dtpFrom.Value.Date
        My.Settings.ReportDateTo = dtpTo.Value.Date
        My.Settings.Save()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
