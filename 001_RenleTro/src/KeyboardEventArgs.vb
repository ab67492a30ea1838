''' <summary>
''' Carries the key that was pressed on a Keyboard, in SendKeys syntax (for example "a", "{ENTER}").
''' </summary>
Public Class KeyboardEventArgs
    Inherits EventArgs

    Private ReadOnly mKeyboardKeyPressed As String

    Public Sub New(ByVal KeyboardKeyPressed As String)
        mKeyboardKeyPressed = KeyboardKeyPressed
    End Sub

    Public ReadOnly Property KeyboardKeyPressed() As String
        Get
            Return mKeyboardKeyPressed
        End Get
    End Property

End Class
