' A button that toggles a single OnScreenKeyboard window shared by every instance, creating it
' when it is missing. After showing the window, it moves focus back to FocusControl so sent keys
' reach that control. The position, hide and close methods all act on the shared window.
' CloseKeyboard disposes it and clears the field, so the next click makes a new one.
Imports RenleTro.Logger

''' <summary>
''' Raises on-screen keyboard
''' </summary>
Public Class OnScreenKeyboardButton

    ''' <summary>
    ''' Because this field is Shared, hiding, moving or closing from one button affects the keyboard
    ''' for every button.
    ''' </summary>
    Private Shared mOSK As OnScreenKeyboard

    Private mFocusedCtrl As Control
    Public Property FocusControl() As Control
        Get
            Return mFocusedCtrl
        End Get
        Set(ByVal value As Control)
            mFocusedCtrl = value
        End Set
    End Property

    Public Sub PositionKeyboard(ByVal X As Integer, ByVal Y As Integer)
        If mOSK IsNot Nothing Then
            mOSK.Location = New Point(X, Y)
        End If
    End Sub

    Public Sub HideKeyboard()
        If mOSK IsNot Nothing Then
            mOSK.Hide()
        End If
    End Sub

    Public Sub CloseKeyboard()
        If mOSK IsNot Nothing Then
            mOSK.Close()
            mOSK = Nothing
        End If
    End Sub

    Private Sub btnOnScreenKeyboard_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOnScreenKeyboard.Click
        Try
            If mOSK Is Nothing Then
                mOSK = New OnScreenKeyboard()
            End If

            If mOSK.Visible Then
                mOSK.Hide()
            Else
                mOSK.Show()
                ' FocusControl must be set before the first show. If it is Nothing, the exception
                ' is caught and logged, and the keyboard stays visible.
                mFocusedCtrl.Focus()
            End If
        Catch ex As Exception
            ' Click failures are logged and not rethrown, so the form keeps running.
            AppLogger.LogMsg(LogLevel.Error, "OnScreenKeyboardButton Error: {0}", ex.Message)
        End Try
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If mOSK Is Nothing Then
            ' Creating the keyboard here means PositionKeyboard can place it before the first
            ' click.
            mOSK = New OnScreenKeyboard()
        End If
    End Sub

End Class
