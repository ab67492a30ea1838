''' <summary>
''' Shows a generated HTML report.
''' </summary>
Public Class frmWebBrowser

    Public Sub New(ByVal Html As String, ByVal Title As String)
        InitializeComponent()
        Me.Text = Title
        wbReport.DocumentText = Html
        ' Mono's WebBrowser has no HTML engine and gives no DocumentText back: the page stays here too.
        wbReport.Tag = Html
    End Sub

End Class
