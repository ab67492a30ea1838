Imports System.ComponentModel

''' <summary>
''' On-screen keyboard: one button per key, laid out for KeyboardType. Pressing a key raises
''' UserKeyPressed with the key in SendKeys syntax; the keyboard itself sends nothing.
''' </summary>
Public Class Keyboard
    Inherits UserControl

    Public Event UserKeyPressed(ByVal sender As Object, ByVal e As KeyboardEventArgs)

    ''' <summary>
    ''' Rows of keys, separated by spaces. Back, Enter, Caps and Space are named keys; every other
    ''' entry types its own text. There are no shifted symbols or keys that SendKeys must brace:
    ''' Mono's SendKeys types those wrongly or not at all.
    ''' </summary>
    Private Shared ReadOnly Layouts()() As String = {
        New String() {"1 2 3 4 5 6 7 8 9 0 - = Back", "q w e r t y u i o p", "a s d f g h j k l ; Enter", "Caps z x c v b n m , . /", "Space"},
        New String() {"1 2 3 4 5 6 7 8 9 0 Back", "a b c d e f g h i j", "k l m n o p q r s t", "Caps u v w x y z , . Enter", "Space"},
        New String() {"A B C D E F G", "H I J K L M N", "O P Q R S T U", "V W X Y Z Back", "Space"}}

    Private mKeyboardType As BoW = BoW.Standard
    Private mCaps As Boolean = False

    Public Sub New()
        BuildKeys()
    End Sub

    <DefaultValue(GetType(BoW), "Standard")> _
    Public Property KeyboardType() As BoW
        Get
            Return mKeyboardType
        End Get
        Set(ByVal value As BoW)
            mKeyboardType = value
            BuildKeys()
        End Set
    End Property

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        BuildKeys()
    End Sub

    ''' <summary>
    ''' The keys are laid out for the keyboard's own size, which a form's auto-scaling has already
    ''' scaled: scaling the keys too would lay them out past its edges.
    ''' </summary>
    Protected Overrides ReadOnly Property ScaleChildren() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Named keys are two units wide and Space eight; the widest row fills the control.
    ''' </summary>
    Private Shared Function KeyUnits(ByVal Key As String) As Integer
        Select Case Key
            Case "Space" : Return 8
            Case "Back", "Enter", "Caps" : Return 2
            Case Else : Return 1
        End Select
    End Function

    Private Sub BuildKeys()
        For i As Integer = Controls.Count - 1 To 0 Step -1
            Controls(i).Dispose()
        Next
        Dim rows As String() = Layouts(mKeyboardType)
        Dim maxUnits As Integer = 1
        For Each row As String In rows
            Dim units As Integer = 0
            For Each key As String In row.Split(" "c)
                units += KeyUnits(key)
            Next
            maxUnits = Math.Max(maxUnits, units)
        Next
        Dim keyWidth As Integer = ClientSize.Width \ maxUnits
        Dim keyHeight As Integer = ClientSize.Height \ rows.Length
        Dim keyFont As New Font(Font.FontFamily, Math.Max(8, keyHeight \ 3), FontStyle.Regular, GraphicsUnit.Pixel)
        For r As Integer = 0 To rows.Length - 1
            ' The Space row is centred, which leaves the corners free.
            Dim x As Integer = If(rows(r) = "Space", ((maxUnits - KeyUnits("Space")) \ 2) * keyWidth, 0)
            For Each key As String In rows(r).Split(" "c)
                Dim btn As New Button
                btn.Name = "key_" & key
                btn.Text = KeyText(key)
                btn.Tag = key
                btn.TabStop = False
                btn.UseMnemonic = False
                btn.Font = keyFont
                btn.SetBounds(x, r * keyHeight, keyWidth * KeyUnits(key), keyHeight)
                AddHandler btn.Click, AddressOf Key_Click
                Controls.Add(btn)
                x += btn.Width
            Next
        Next
    End Sub

    ''' <summary>
    ''' Caps shows and types letters in upper case.
    ''' </summary>
    Private Function KeyText(ByVal Key As String) As String
        Return If(mCaps AndAlso Key.Length = 1, Key.ToUpper, Key)
    End Function

    Private Sub Key_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        Dim keys As String
        Select Case CStr(btn.Tag)
            Case "Caps"
                mCaps = Not mCaps
                For Each key As Control In Controls
                    key.Text = KeyText(CStr(key.Tag))
                Next
                Return
            Case "Back" : keys = "{BACKSPACE}"
            Case "Enter" : keys = "{ENTER}"
            Case "Space" : keys = " "
            Case Else : keys = btn.Text
        End Select
        RaiseEvent UserKeyPressed(Me, New KeyboardEventArgs(keys))
    End Sub

End Class
