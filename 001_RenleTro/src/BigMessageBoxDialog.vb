''' <summary>
''' Shows a message-box-style dialog. The constructor stores the text, caption, buttons, icon,
''' default button and options in fields, and the Load handler applies them to the text label, the
''' icon label and up to three buttons. SetButtons turns the button set into an ordered list of
''' DialogResult values and fills the rightmost buttons with it. Clicking a visible button copies
''' that button's DialogResult to the form and closes it. The fields must be set before Load runs,
''' because Load only reads them.
''' </summary>
Friend Class BigMessageBoxDialog
    ''' <summary>
    ''' An ImageIndex of -1 selects no image, so the icon label stays blank.
    ''' </summary>
    Private Const ICON_INDEX_NONE As Integer = -1
    Private Const ICON_INDEX_STOP As Integer = 0
    Private Const ICON_INDEX_QUESTION As Integer = 1
    Private Const ICON_INDEX_EXCLAMATION As Integer = 2
    Private Const ICON_INDEX_INFORMATION As Integer = 3

    Private mCaption As String
    Private mText As String
    Private mButtons As MessageBoxButtons
    Private mIcon As MessageBoxIcon
    Private mDefaultButton As MessageBoxDefaultButton
    Private mOptions As MessageBoxOptions

    Public Sub New(ByVal text As String, _
                   ByVal caption As String, _
                   ByVal buttons As MessageBoxButtons, _
                   ByVal icon As MessageBoxIcon, _
                   ByVal defaultButton As MessageBoxDefaultButton, _
                   ByVal options As MessageBoxOptions)
        MyBase.New()
        InitializeComponent()

        ' Only Nothing falls back to the assembly name; an empty caption is kept as given.
        If caption Is Nothing Then
            caption = My.Application.Info.AssemblyName
        End If

        Me.mCaption = caption
        Me.mText = text
        Me.mButtons = buttons
        Me.mIcon = icon
        Me.mDefaultButton = defaultButton
        Me.mOptions = options
    End Sub

    Private Sub BigMessageBoxDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = mCaption

        lblIcon.ImageIndex = GetIconImageIndex(Me.mIcon)

        lblText.Text = Me.mText

        'textAlignment and text orientation settings
        lblText.TextAlign = GetTextAlign(Me.mOptions)
        lblText.RightToLeft = GetTextRightToLeft(Me.mOptions)

        SetButtons(Me.mButtons, Me.mDefaultButton)
    End Sub

    ''' <summary>
    ''' One handler serves all three buttons. The result is the DialogResult that SetButtons
    ''' assigned to the clicked button.
    ''' </summary>
    Private Sub btnAny_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn3.Click, btn2.Click, btn1.Click
        Me.DialogResult = DirectCast(sender, Button).DialogResult

        Me.Close()
    End Sub

    Private Sub SetButtons(ByVal Buttons As MessageBoxButtons, ByVal DefaultButton As MessageBoxDefaultButton)
        Dim bs As Button() = New Button() {btn1, btn2, btn3}

        'hide all buttons
        For Each b As Button In bs
            b.Visible = False
        Next

        'clear accept and cancel buttons
        AcceptButton = Nothing
        ' CancelButton is not assigned again below, so no button is bound to Escape.
        CancelButton = Nothing

        'show necessary buttons
        Dim results As List(Of DialogResult) = GetButtonResultList(mButtons)
        Dim defaultButtonIndex As Integer = GetDefaultButtonIndex(mDefaultButton)
        ' Buttons are filled from the right. For example, YesNo yields 2 results, so buttonIndex =
        ' 3 - 2 = 1: btn2 shows Yes, btn3 shows No, and btn1 stays hidden.
        Dim buttonIndex As Integer = bs.Length - results.Count

        For i As Integer = 0 To results.Count - 1
            Dim b As Button = bs(buttonIndex + i)

            b.Text = LookupButtonText(results(i))
            b.DialogResult = results(i)
            b.Visible = True

            ' The default index counts from the first visible button. If it is past the end of the
            ' list, for example Button3 with only OK, no button becomes AcceptButton or gets
            ' focus.
            If i = defaultButtonIndex Then
                AcceptButton = b
                b.Select()
            End If
        Next
    End Sub

    Private Shared Function GetIconImageIndex(ByVal Icon As MessageBoxIcon) As Integer
        Select Case Icon
            Case MessageBoxIcon.Asterisk
                Return ICON_INDEX_INFORMATION
            Case MessageBoxIcon.Error
                Return ICON_INDEX_STOP
            Case MessageBoxIcon.Exclamation
                Return ICON_INDEX_EXCLAMATION
            Case MessageBoxIcon.Hand
                Return ICON_INDEX_STOP
            Case MessageBoxIcon.Information
                Return ICON_INDEX_INFORMATION
            Case MessageBoxIcon.None
                Return ICON_INDEX_NONE
            Case MessageBoxIcon.Question
                Return ICON_INDEX_QUESTION
            Case MessageBoxIcon.Stop
                Return ICON_INDEX_STOP
            Case MessageBoxIcon.Warning
                Return ICON_INDEX_EXCLAMATION
            ' Unlisted values fall back to the stop image.
            Case Else
                Return ICON_INDEX_STOP
        End Select
    End Function

    Private Shared Function GetButtonResultList(ByVal Buttons As MessageBoxButtons) As List(Of DialogResult)
        Dim results As New List(Of DialogResult)
        Select Case Buttons
            Case MessageBoxButtons.AbortRetryIgnore
                results.Add(DialogResult.Abort)
                results.Add(DialogResult.Retry)
                results.Add(DialogResult.Ignore)
            Case MessageBoxButtons.OK
                results.Add(DialogResult.OK)
            Case MessageBoxButtons.OKCancel
                results.Add(DialogResult.OK)
                results.Add(DialogResult.Cancel)
            Case MessageBoxButtons.RetryCancel
                results.Add(DialogResult.Retry)
                results.Add(DialogResult.Cancel)
            Case MessageBoxButtons.YesNo
                results.Add(DialogResult.Yes)
                results.Add(DialogResult.No)
            Case MessageBoxButtons.YesNoCancel
                results.Add(DialogResult.Yes)
                results.Add(DialogResult.No)
                results.Add(DialogResult.Cancel)
            ' Unlisted values fall back to a single OK button, so the list is never empty.
            Case Else
                results.Add(DialogResult.OK)
        End Select

        Return results
    End Function

    ''' <summary>
    ''' The parameter is an Integer, so the enum value converts on the call and is compared against
    ''' each enum member.
    ''' </summary>
    Private Shared Function GetDefaultButtonIndex(ByVal DefaultButton As Integer) As Integer
        Select Case DefaultButton
            Case MessageBoxDefaultButton.Button1
                Return 0
            Case MessageBoxDefaultButton.Button2
                Return 1
            Case MessageBoxDefaultButton.Button3
                Return 2
            ' Unlisted values make the first visible button the default.
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The "&amp;" marks the following letter as the button's access key. GetButtonResultList never
    ''' produces None, so "Close" is only reached for values outside its lists.
    ''' </summary>
    Private Shared Function LookupButtonText(ByVal DialogResult As DialogResult) As String
        Select Case DialogResult
            Case DialogResult.Abort
                Return "&Abort"
            Case DialogResult.Cancel
                Return "&Cancel"
            Case DialogResult.Ignore
                Return "&Ignore"
            Case DialogResult.No
                Return "&No"
            Case DialogResult.None
                Return "Close"
            Case DialogResult.OK
                Return "&OK"
            Case DialogResult.Retry
                Return "&Retry"
            Case DialogResult.Yes
                Return "&Yes"
            Case Else
                Return "Close"
        End Select
    End Function

    Private Shared Function GetTextAlign(ByVal Options As MessageBoxOptions) As System.Drawing.ContentAlignment
        ' MessageBoxOptions values can be combined, so the flag is tested with And instead of
        ' equality.
        If (Options And MessageBoxOptions.RightAlign) <> 0 Then
            Return Drawing.ContentAlignment.TopRight
        Else
            Return Drawing.ContentAlignment.TopLeft
        End If
    End Function

    Private Shared Function GetTextRightToLeft(ByVal Options As MessageBoxOptions) As RightToLeft
        ' When the flag is absent, Inherit takes the reading order from the parent control.
        If (Options And MessageBoxOptions.RtlReading) <> 0 Then
            Return System.Windows.Forms.RightToLeft.Yes
        Else
            Return System.Windows.Forms.RightToLeft.Inherit
        End If
    End Function

End Class
