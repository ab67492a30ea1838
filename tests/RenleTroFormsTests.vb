Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports RenleTro
Imports RenleTro.Windows.Forms

<Collection("Forms")>
Public Class RenleTroFormsTests

    <DllImport("libX11")> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XSetInputFocus(ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function

    Private Shared Sub Pump()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    <Fact>
    Public Sub OnScreenKeyboardTypesIntoFocusedControl()
        Using target As New Form, tb As New TextBox, oskButton As New OnScreenKeyboardButton
            target.Controls.AddRange(New Control() {tb, oskButton})
            target.Show()
            ' Xvfb runs no window manager: give the user's form the X input focus as one would.
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            XSetInputFocus(display, target.Handle, 2, IntPtr.Zero)
            XCloseDisplay(display)
            Pump()
            oskButton.FocusControl = tb
            CType(FindDescendant(oskButton, "btnOnScreenKeyboard"), Button).PerformClick()
            Dim osk As Form = Application.OpenForms.OfType(Of OnScreenKeyboard)().Single()
            Dim kb As Keyboard = FindDescendant(osk, "Keyboard1")
            Dim pressed As New List(Of String)
            AddHandler kb.UserKeyPressed, Sub(s, e) pressed.Add(e.KeyboardKeyPressed)
            For Each key As String In {"q", "Caps", "w", "Back", "-"}
                CType(FindDescendant(kb, "key_" & key), Button).PerformClick()
                Pump()
            Next
            Assert.Equal({"q", "W", "{BACKSPACE}", "-"}, pressed)
            Assert.Equal("q-", tb.Text)
            oskButton.CloseKeyboard()
        End Using
    End Sub

End Class
