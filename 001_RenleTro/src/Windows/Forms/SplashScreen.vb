Namespace Windows.Forms
Partial Public NotInheritable Class SplashScreen

#Region "Private Methods"

    ''' <summary>
    ''' Version.Text must still hold the designer's {0} placeholder when Load runs, because Load
    ''' formats the assembly version into it.
    ''' </summary>
    Private Sub SplashScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Set the title of the application
        If My.Application.Info.Title <> "" Then
            ' In Visual Basic a Nothing title also compares equal to "", so it falls through to
            ' the assembly name.
            ApplicationTitle.Text = My.Application.Info.Title
        Else
            ApplicationTitle.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If

        'Format the version information using the text set in the "Version" control at designtime.
        Version.Text = System.String.Format(Version.Text, My.Application.Info.Version.ToString)

        'Set the copyright information Text
        Copyright.Text = My.Application.Info.Copyright

        'This form does not stay up on its own.  We have to fake out that this is the main form.
        Dim dummyForm As New System.Windows.Forms.Form
        dummyForm.SuspendLayout()
        dummyForm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        dummyForm.Opacity = 0.0
        dummyForm.ShowInTaskbar = False
        dummyForm.ResumeLayout()
        ' Zero opacity, no border and no taskbar button keep this form invisible.
        dummyForm.Show()

    End Sub

#End Region

End Class
End Namespace
