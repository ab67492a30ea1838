Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Windows.Forms

Public Class RenleTroFormsTests

    ''' <summary>
    ''' XOpenDisplay with a null name opens the display that the DISPLAY variable names.
    ''' </summary>
    <DllImport("libX11")> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XSetInputFocus(ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Twenty rounds of DoEvents 10 ms apart, about 200 ms in all, let queued messages, paints and
    ''' timers run.
    ''' </summary>
    Private Shared Sub Pump()
        For i As Integer = 1 To 20
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Next
    End Sub

    <Fact>
    Public Sub OnScreenKeyboardTypesIntoFocusedControl()
        Using target As New Form, tb As New TextBox, oskButton As New OnScreenKeyboardButton
            target.Controls.AddRange(New Control() {tb, oskButton})
            target.Show()
            ' Xvfb runs no window manager: give the user's form the X input focus as one would.
            Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
            ' In Xlib, revertTo 2 is RevertToParent, and a time of zero is CurrentTime.
            XSetInputFocus(display, target.Handle, 2, IntPtr.Zero)
            ' Closing the display connection flushes the focus request to the server.
            XCloseDisplay(display)
            Pump()
            ' Key presses are sent to tb, the target text box.
            oskButton.FocusControl = tb
            CType(FindDescendant(oskButton, "btnOnScreenKeyboard"), Button).PerformClick()
            ' Single throws unless exactly one keyboard is open.
            Dim osk As Form = Application.OpenForms.OfType(Of OnScreenKeyboard)().Single()
            Dim kb As Keyboard = FindDescendant(osk, "Keyboard1")
            ' Every key lies inside the keyboard, the keyboard inside the window, and Space is centred.
            Dim keys As Rectangle = kb.Controls.Cast(Of Control)().Select(Function(c) c.Bounds).Aggregate(AddressOf Rectangle.Union)
            Assert.True(kb.ClientRectangle.Contains(keys) AndAlso osk.ClientRectangle.Contains(kb.Bounds), keys.ToString())
            Dim space As Control = FindDescendant(kb, "key_Space")
            ' The gap from Space to the right edge of the key block equals the gap from the left
            ' edge of the block to Space.
            Assert.Equal(keys.Right - space.Right, space.Left - keys.Left)
            Dim pressed As New List(Of String)
            AddHandler kb.UserKeyPressed, Sub(s, e) pressed.Add(e.KeyboardKeyPressed)
            ' Traced: "q" types "q", Caps is not reported and makes "w" come as "W", Back reports
            ' "{BACKSPACE}" and removes the W, and "-" is typed last. The text ends as "q-".
            For Each key As String In {"q", "Caps", "w", "Back", "-"}
                CType(FindDescendant(kb, "key_" & key), Button).PerformClick()
                Pump()
            Next
            Assert.Equal({"q", "W", "{BACKSPACE}", "-"}, pressed)
            Assert.Equal("q-", tb.Text)
            oskButton.CloseKeyboard()
            ' Once closed, the keyboard opens again on the next click.
            CType(FindDescendant(oskButton, "btnOnScreenKeyboard"), Button).PerformClick()
            ' A second click after closing opens one keyboard, not a second one beside a leftover.
            Assert.Single(Application.OpenForms.OfType(Of OnScreenKeyboard)())
            oskButton.CloseKeyboard()
        End Using
    End Sub


    <Fact>
    Public Sub FormValidatorRefusesEmptyAndOutOfRangeFields()
        Using name As New TextBox, int As New TextBox, lng As New TextBox, dbl As New TextBox, neg As New TextBox
            Dim validator As New FormValidator
            validator.AddNotBlank(name, "")
            validator.AddInteger(int, "", 1, 100)
            validator.AddInteger(neg, "", -50, 9)
            Dim Minus As New KeyPressEventArgs("-"c)
            ' OnKeyPress is Protected, so reflection raises it as if "-" had been typed. A range
            ' whose minimum is -50 must let the minus through unhandled.
            GetType(TextBox).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(neg, {Minus})
            ' -5 lies inside -50 to 9.
            neg.Text = "-5"
            Assert.False(Minus.Handled OrElse Not validator.IsControlValid(neg))
            validator.AddLong(lng, "", 1, 10000000000L)
            validator.AddDouble(dbl, "", 0.5, 9.5)
            ' The name box is blank, and it comes first in the order the fields were added. The
            ' check also colours it as invalid.
            Assert.Same(name, validator.GetFirstInvalidControl())
            Assert.Equal(FormValidator.InvalidBackColor, name.BackColor)
            ' Each value is just past its maximum: 101 > 100, 20000000000 > 10000000000 and 9.6 >
            ' 9.5. ToString uses the current culture's decimal separator.
            name.Text = "Hammer" : int.Text = "101" : lng.Text = "20000000000" : dbl.Text = (9.6).ToString
            Assert.Same(int, validator.GetFirstInvalidControl())
            Assert.False(validator.IsControlValid(lng) OrElse validator.IsControlValid(dbl))
            ' 100 and 10000000000 equal their maximums, which shows the bounds are inclusive.
            int.Text = "100" : lng.Text = "10000000000" : dbl.Text = (2.5).ToString
            Assert.True(validator.AllControlsAreValid())
            ' A field that becomes valid loses the invalid colour.
            Assert.NotEqual(FormValidator.InvalidBackColor, dbl.BackColor)
            ' Numbers past the type's limit are invalid: a combo box's text has no length limit, and
            ' a UInteger maximum of ten digits lets more than 4294967295 be typed.
            Using cbo As New ComboBox, uint As New TextBox
                validator.AddInteger(cbo, "", 1, 100)
                validator.AddUInteger(uint, "", 1, 4000000000UI)
                ' Eleven nines exceed Integer's maximum of 2147483647.
                cbo.Text = "99999999999" : uint.Text = "9999999999"
                Assert.False(validator.IsControlValid(cbo) OrElse validator.IsControlValid(uint))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ControlUtilsClonesAndFindsControls()
        Using panel As New Panel With {.Name = "pnl"}, menu As New MenuStrip
            Dim group As New GroupBox With {.Name = "grp"}
            group.Controls.Add(New Label With {.Name = "lbl", .Text = "Zone"})
            group.Controls.Add(New CheckBox With {.Name = "chk", .ThreeState = True, .CheckState = CheckState.Indeterminate})
            panel.Controls.Add(group)
            ' The True argument clones the children as well, since lbl_2 is found inside the copy.
            ' Each clone's name gets "_" and the suffix added.
            Dim copy As Control = CloneControl(panel, "2", True)
            Assert.Equal("Zone", FindDescendant(copy, "lbl_2").Text)
            Assert.Equal(CheckState.Indeterminate, CType(FindDescendant(copy, "chk_2"), CheckBox).CheckState)
            ' The original keeps its names.
            Assert.Same(group, FindDescendant(panel, "grp"))
            Dim file As New ToolStripMenuItem("File")
            file.DropDownItems.Add(New ToolStripMenuItem("Exit") With {.Name = "mnuExit"})
            menu.Items.Add(file)
            ' Drop-down items are cloned and renamed in the same way, so "mnuExit" becomes
            ' "mnuExit_2".
            Dim menuCopy As MenuStrip = CloneMenuStrip(menu, "2")
            Assert.Equal("mnuExit_2", CType(menuCopy.Items(0), ToolStripMenuItem).DropDownItems(0).Name)
        End Using
    End Sub

    <Fact>
    Public Sub SplashScreenShowsTextAndBackground()
        Using splash As New SplashScreen
            splash.Show()
            Pump()
            ' The version text starts with the major version of the assembly that holds BoW.
            Assert.StartsWith("Version " & GetType(BoW).Assembly.GetName().Version.Major, FindDescendant(splash, "Version").Text)
            ' The design-time placeholder title has been replaced.
            Assert.NotEqual("ApplicationTitle", FindDescendant(splash, "ApplicationTitle").Text)
            Assert.Equal(New Size(496, 303), FindDescendant(splash, "MainLayoutPanel").BackgroundImage.Size)
        End Using
        ' Load leaves an invisible stand-in main form open; close it.
        For Each leftOver As Form In Application.OpenForms.Cast(Of Form)().ToList()
            leftOver.Close()
        Next
    End Sub

    <Fact>
    Public Sub BigMessageBoxDialogShowsTextIconAndButtons()
        Using dialog As New BigMessageBoxDialog("Tool 17 is out", "Check in", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2, 0)
            dialog.Show()
            Pump()
            ' With YesNo, the second and third buttons carry Yes and No, and the first is hidden.
            Assert.Equal({"Check in", "Tool 17 is out", "&Yes", "&No"}, {dialog.Text, dialog.lblText.Text, dialog.btn2.Text, dialog.btn3.Text})
            Assert.False(dialog.btn1.Visible)
            ' Button2 is the second of the two visible buttons, which is btn3, No.
            Assert.Same(dialog.btn3, dialog.AcceptButton)
            Assert.Equal(New Size(48, 48), dialog.lblIcon.ImageList.Images(dialog.lblIcon.ImageIndex).Size)
            ' For the Question icon the image list's index is 1.
            Assert.Equal(1, dialog.lblIcon.ImageIndex)
        End Using
    End Sub

    <Fact>
    Public Sub LoadingCircleSpinsInMenu()
        Using form As New Form, menu As New MenuStrip
            Dim item As New LoadingCircleToolStripMenuItem
            menu.Items.Add(item)
            form.Controls.Add(menu)
            form.Show()
            ' The first row is captured before the pump and compared after about 200 ms. A
            ' difference means the circle was redrawn in a new position.
            Dim first As String = MiddleRow(item.LoadingCircleControl)
            Pump()
            Assert.True(item.Visible AndAlso item.Width > 0 AndAlso item.Height > 0)
            Assert.NotEqual(first, MiddleRow(item.LoadingCircleControl))
        End Using
    End Sub

    ''' <summary>The pixels of a control's middle row, as drawn now.</summary>
    Private Shared Function MiddleRow(ByVal ctrl As Control) As String
        Using bmp As New Bitmap(ctrl.Width, ctrl.Height)
            ctrl.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
            ' One pixel per column is taken from row Height \ 2, for example row 12 of a
            ' 24-pixel-high control.
            Return String.Join(",", Enumerable.Range(0, bmp.Width).Select(Function(x) bmp.GetPixel(x, bmp.Height \ 2).ToArgb()))
        End Using
    End Function

    <Fact>
    Public Sub LogoShowsItsImage()
        Using logo As New RenleTroRFIDLogo225x133
            ' The logo's image is expected at 255x133.
            Assert.Equal(New Size(255, 133), CType(FindDescendant(logo, "picLogo"), PictureBox).Image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub GUILoggerColoursRowsByLevelAndKeepsItsLimit()
        Using form As New Form, list As New ListView
            form.Controls.Add(list)
            form.Show()
            ' The Configuration threshold lets Error, Warning and Information messages all
            ' through.
            Dim log As New GUILogger(LogLevel.Configuration, list)
            log.LogMsg(LogLevel.Error, "disk {0}", "full")
            log.LogMsg(LogLevel.Warning, "slow")
            ' Both rows fit, so neither is scrolled out of view.
            Assert.Same(list.Items(0), list.TopItem)
            Assert.Equal("disk full", list.Items(0).SubItems(2).Text)
            ' Error rows are light pink and Warning rows are light goldenrod yellow. The message
            ' is in sub-item 2.
            Assert.Equal(Color.LightPink, list.Items(0).BackColor)
            Assert.Equal(Color.LightGoldenrodYellow, list.Items(1).BackColor)
            For i As Integer = 1 To 250
                log.LogMsg(LogLevel.Information, "row {0}", i)
            Next
            ' The list has seen 252 rows but keeps 200, dropping the oldest, so "row 250" is last,
            ' at index 199.
            Assert.Equal(200, list.Items.Count)
            Assert.Equal("row 250", list.Items(199).SubItems(2).Text)
            ' The newest row has been scrolled into view.
            Assert.InRange(list.Items(199).Bounds.Bottom, 0, list.ClientSize.Height)
            ' Clear empties the rows and keeps the columns for the next ones.
            log.Clear()
            log.LogMsg(LogLevel.Error, "after")
            ' The three columns remain after Clear, and the single new row again has its message
            ' in sub-item 2.
            Assert.Equal(3, list.Columns.Count)
            Assert.Equal("after", list.Items.Cast(Of ListViewItem)().Single().SubItems(2).Text)
        End Using
    End Sub

End Class
