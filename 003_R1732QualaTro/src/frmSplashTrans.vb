Imports System.IO

Public Class frmSplashTrans

    Private Sub frmSplashTrans_Load(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Set up the dialog text at runtime according to the application's assembly information (project properties).
            Me.Opacity = 0
            opacityRate = 0
            maximizeRate = True
            minimizeRate = False
            Visible = True
            'Application title
            If My.Application.Info.Title <> "" Then
                lblname.Text = My.Application.Info.Title
            Else
                'If the application title is missing, use the application name, without the extension
                lblname.Text = Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
            End If

            'Format the version information using the text set into the lblVersion control at design time as the
            '	 formatting string.  This allows for effective localization if desired.
            lblVersion.Text = System.String.Format(lblVersion.Text, My.Application.Info.Version.ToString)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The fade runs once the window is shown (Mono maps a form only after Load returns): Show
    ''' only returns once Done is set and the form is closed. DoEvents keeps messages flowing so
    ''' the form paints, Tick fires and Click can set Done.
    ''' </summary>
    Private Sub frmSplashTrans_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Do
            Application.DoEvents()
        Loop Until Done
        Me.Close()
    End Sub

    ''' <summary>
    ''' These are Shared, so their values carry over between splash instances, and Load resets them
    ''' each time.
    ''' </summary>
    Public Shared opacityRate As Double = 0
    Public Shared maximizeRate As Boolean = True
    Public Shared minimizeRate As Boolean = False
    Private Done As Boolean
    Private Sub TimerSplash_Tick(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles TimerSplash.Tick
        Try

            ' Done is set by the last fade step or by a click, and the form closes on the next
            ' tick.
            If Done Then
                Me.TimerSplash.Enabled = False
                Me.Close()
            End If
            ' This is the hold phase. Fade-in leaves opacityRate at about 1, and each tick adds 1
            ' until it reaches 20 (about 19 ticks, roughly 1 s at 50 ms). Setting 0.99 then starts
            ' the fade-out.
            If opacityRate >= 1 Then

                opacityRate = opacityRate + 1
                If opacityRate >= 20 Then
                    opacityRate = 0.99
                    Me.Opacity = opacityRate
                End If
            ElseIf maximizeRate Then

                ' At 0.025 per 50 ms tick, fading in or out takes about 40 ticks, roughly 2 s.
                opacityRate = opacityRate + 0.025
                Me.Opacity = opacityRate
                If opacityRate >= 1 Then
                    maximizeRate = False
                    minimizeRate = True
                End If
            ElseIf minimizeRate Then

                opacityRate = opacityRate - 0.025
                ' Clamping at 0 makes sure the stop test below is reached.
                If opacityRate < 0 Then
                    opacityRate = 0
                End If
                Me.Opacity = opacityRate
                If Me.Opacity <= 0 Then
                    minimizeRate = False
                    maximizeRate = False
                End If
            Else
                Me.TimerSplash.Stop()
                Me.TimerSplash.Enabled = False
                Me.TimerSplash.Dispose()

                Done = True
            End If
        Catch ex As Exception
            Application.DoEvents()
        End Try
    End Sub

    Private Sub frmSplash_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles MyBase.Click
        Done = True
    End Sub
End Class
