' Forwards each key clicked on the Keyboard1 control to whichever window currently has focus by
' calling SendKeys. The form never takes focus itself. At creation it adds an extended window
' style, and on mouse clicks it refuses activation, so the keystrokes land in the control that was
' focused before the click.
Imports System.Windows.Forms

Public Class OnScreenKeyboard

    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_NOACTIVATE As Integer = 3

    Private Sub OnScreenKeyboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler Keyboard1.UserKeyPressed, AddressOf Keyboard1_UserKeyPressed
    End Sub

    Private Sub Keyboard1_UserKeyPressed(ByVal sender As Object, ByVal e As RenleTro.KeyboardEventArgs)
        ' SendKeys targets the active window, so this works only because the form never activates.
        SendKeys.Send(e.KeyboardKeyPressed)
    End Sub

    ''' <summary>
    ''' Keyboard displays without stealing focus
    ''' </summary>
    ''' <remarks>http://msdn.microsoft.com/en-us/library/windows/desktop/ms646360(v=vs.85).aspx</remarks>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle + WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_MOUSEACTIVATE Then
            ' Answering MA_NOACTIVATE without calling the base handler stops a click on the form
            ' from activating it. Every other message gets default handling.
            m.Result = New IntPtr(MA_NOACTIVATE)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private Sub lblClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblClose.Click
        ' Hiding rather than closing keeps the window alive for OnScreenKeyboardButton to show
        ' again.
        Me.Hide()
    End Sub
End Class
