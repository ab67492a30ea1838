''' <summary>
''' Shows a generated HTML report.
''' </summary>
Public Class frmWebBrowser

    Public Sub New(ByVal Html As String, ByVal Title As String)
        InitializeComponent()
        Me.Text = Title
        wbReport.DocumentText = Html
    End Sub

End Class
