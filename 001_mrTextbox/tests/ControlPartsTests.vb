''' <summary>
''' Checks the parts of mrTextbox that are not plain typing: the calendar pop-up, the right-click
''' menu and its clipboard actions, Enter and Up moving the focus, the painted triangle and border,
''' the flash on a rejected key, and the older property names. Each test takes a box on the shown
''' form that the base class provides, in an Italian culture, and calls the control's protected
''' handlers by reflection. Painting, flashing and form creation finish later, so the tests wait for
''' them with PumpUntil. Modal steps are driven by WinForms timers that tick inside the modal
''' message loop.
''' </summary>
Public Class ControlPartsTests
    Inherits ShownBox

    <Fact>
    Public Sub CalendarWritesTheSelectedDateAndHides()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Date)
        Using calendar As New CalendarForm(box, New Point(50, 50))
            calendar.Show()
            ' The date is raised only after pubCreando reads False on the shown calendar.
            Assert.True(PumpUntil(Function() Not calendar.pubCreando))
            Raise(calendar.Controls.OfType(Of MonthCalendar).Single(), "OnDateSelected", New DateRangeEventArgs(#5/7/2025#, #5/7/2025#))
            ' #5/7/2025# is 7 May. The day-first Italian culture set by the base class writes it
            ' as 07/05/2025.
            Assert.Equal("07/05/2025", box.Text)
            Assert.False(calendar.Visible)

            ' The same calendar is shown again to check that Escape hides it as well.
            calendar.Show()
            Raise(calendar, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.False(calendar.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub CalendarButtonOpensItUnderTheBoxAndGivesTheFormBack()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Date, showCalendar:=True)
        Dim opened As Point
        ' The asserts after PerformClick expect the calendar to have opened and closed within the
        ' click. A timer that polls every 100 ms therefore finds the visible calendar and picks
        ' the date from inside that wait.
        Dim picker As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler picker.Tick, Sub()
                                    Dim calendar As CalendarForm = Application.OpenForms.OfType(Of CalendarForm)().FirstOrDefault(Function(f) f.Visible AndAlso Not f.pubCreando)
                                    If calendar Is Nothing Then Return
                                    picker.Stop()
                                    opened = calendar.Location
                                    Raise(calendar.Controls.OfType(Of MonthCalendar).Single(), "OnDateSelected", New DateRangeEventArgs(#1/14/2027#, #1/14/2027#))
                                End Sub
        box.Controls.OfType(Of Button).Single().PerformClick()
        ' The calendar's top-left corner must sit on the box's bottom-left corner, in screen
        ' coordinates.
        Assert.Equal(box.PointToScreen(New Point(0, box.Height)), opened)
        Assert.Equal("14/01/2027", box.Text)
        ' The form must be enabled again once the calendar has closed.
        Assert.True(Form.Enabled)
    End Sub

    <Fact>
    Public Sub RightClickOpensTheControlsOwnMenu()
        Dim box As mrTextbox = Shown()
        Dim corner As Point = box.PointToScreen(New Point(5, 5))
        ' Mono's own menu would hold the thread in a loop of its own, which a quit message ends.
        Dim held As New Threading.Timer(Sub() box.BeginInvoke(New MethodInvoker(AddressOf Application.ExitThread)), Nothing, 3000, Threading.Timeout.Infinite)
        ' &H7B is WM_CONTEXTMENU. Its lParam packs the screen point, with Y in the high word and X
        ' in the low word.
        Raise(box, "WndProc", Message.Create(box.Handle, &H7B, box.Handle, New IntPtr(corner.Y << 16 Or corner.X)))
        ' The timer is dropped as soon as WndProc returns, so the quit message fires only if a
        ' menu loop has held the thread for three seconds.
        held.Dispose()
        Assert.True(PumpUntil(Function() box.ContextMenuStrip.Visible))
        box.ContextMenuStrip.Close()
    End Sub

    <Fact>
    Public Sub EnterMovesFocusOnAndUpMovesItBack()
        Dim first As New mrTextbox With {.MaxLength = 3, .Text = "ab"}, second As New mrTextbox With {.Top = 40}
        Form.Controls.AddRange({first, second})
        ' Each key is raised once its box holds the focus; SendKeys needs the form's own message loop.
        ' Backspace in the all but full first box leaves the focus there.
        Dim moves = {(first, Keys.Back), (first, Keys.Enter), (second, Keys.Up)}
        Dim done As Integer
        Dim limit As Date = Now.AddSeconds(10)
        Dim stepper As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler stepper.Tick, Sub()
                                     ' A key is raised only while the form is active and the
                                     ' expected box has the focus. Each move therefore starts
                                     ' after the previous one has taken effect.
                                     If done < moves.Length AndAlso Form.ActiveForm Is Form AndAlso Form.ActiveControl Is moves(done).Item1 Then
                                         KeyDown(moves(done).Item1, moves(done).Item2)
                                         done += 1
                                     ElseIf (done = moves.Length AndAlso Form.ActiveControl Is first) OrElse Now > limit Then
                                         stepper.Stop()
                                         Form.Close()
                                     End If
                                 End Sub
        ' ShowDialog runs the modal message loop in which the timer ticks and the keys can move
        ' the focus.
        Form.ShowDialog()
        Assert.Equal(moves.Length, done)
        Assert.Same(first, Form.ActiveControl)
    End Sub

    <Fact>
    Public Sub MenuCutsCopiesPastesAndDeletes()
        Dim box As mrTextbox = Shown()
        Dim menu As ToolStripItemCollection = box.ContextMenuStrip.Items
        box.Text = "hello world"
        box.Select(6, 5)
        menu("mnCut").PerformClick()
        Assert.Equal("hello ", box.Text)
        Assert.Equal("world", Clipboard.GetText())
        ' With nothing selected, Cut changes neither the text nor the clipboard, which still holds
        ' "world".
        menu("mnCut").PerformClick()
        Assert.Equal("world", Clipboard.GetText())

        box.Select(0, 0)
        ' Copy with an empty selection copies the whole text.
        menu("mnCopy").PerformClick()
        Assert.Equal("hello ", Clipboard.GetText())
        Clipboard.SetText("XY")
        box.Select(1, 0)
        menu("mnPaste").PerformClick()
        Assert.Equal("hXYello ", box.Text)
        ' In "hXYello ", the selection from 3 of length 4 covers "ello", so pasting "XY" gives
        ' "hXYXY ".
        box.Select(3, 4)
        menu("mnPaste").PerformClick()
        Assert.Equal("hXYXY ", box.Text)
        box.Select(0, 3)
        menu("mnDel").PerformClick()
        Assert.Equal("XY ", box.Text)
        box.Text = ""
        ' Copy on an empty box leaves the clipboard unchanged.
        menu("mnCopy").PerformClick()
        Assert.Equal("XY", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub IntegerPasteRoundsNumbersAndRefusesText()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Integer)
        Dim paste As ToolStripItem = box.ContextMenuStrip.Items("mnPaste")
        ' In the Italian culture "12,7" reads as 12.7, which the Integer box rounds to 13.
        Clipboard.SetText("12,7")
        paste.PerformClick()
        Assert.Equal("13", box.Text)
        Clipboard.SetText("abc")
        paste.PerformClick()
        Assert.Equal("13", box.Text)
        ' The eleven digits are kept as they are, although the value is beyond the Int32 range.
        Clipboard.SetText("12345678901")
        paste.PerformClick()
        Assert.Equal("12345678901", box.Text)
    End Sub

    <Fact>
    Public Sub MenuTextsAreTheItemTexts()
        Dim box As mrTextbox = Shown()
        box.CMcut = "Taglia"
        box.CMcopy = "Copia"
        box.CMpaste = "Incolla"
        box.CMdel = "Cancella"
        ' The fourth item is the separator between Paste and Delete, whose text is empty.
        Assert.Equal({"Taglia", "Copia", "Incolla", "", "Cancella"}, box.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.Equal("Cancella", box.CMdel)
    End Sub

    <Fact>
    Public Sub TriangleAndBorderAreDrawnOnTheBox()
        Dim box As mrTextbox = Shown()
        ' The sampled pixel lies 6 pixels in from the bottom-right corner, where a Bottom_Right
        ' triangle is drawn.
        Dim corner As Func(Of Color) = Function() ScreenPixel(box, box.Width - 6, box.Height - 6)
        Assert.NotEqual(Color.Red.ToArgb(), corner().ToArgb())
        box.TriPosition = mrTextbox._TriPos.Bottom_Right
        box.TriangleColor = mrTextbox._TriColor.Red
        ' Painting happens after the setters return, so the screen is polled until the red shows.
        Assert.True(PumpUntil(Function() corner().ToArgb() = Color.Red.ToArgb()))

        box.BorderColor = Color.Blue
        ' Refresh forces the repaint, and the middle of the top edge must then show the border
        ' colour.
        box.Refresh()
        Assert.True(PumpUntil(Function() ScreenPixel(box, box.Width \ 2, 0).ToArgb() = Color.Blue.ToArgb()))
    End Sub

    <Fact>
    Public Sub RejectedKeyFlashesTheDefaultBackground()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Integer)
        Dim colours As New List(Of Color)
        AddHandler box.BackColorChanged, Sub() colours.Add(box.BackColor)
        box.Flash = True
        KeyPress(box, "x"c)
        ' A flash changes BackColor several times. The first change is to pink, and the box ends
        ' on white.
        Assert.True(PumpUntil(Function() colours.Count >= 4))
        Assert.Equal(Color.LightPink, colours(0))
        Assert.Equal(Color.White.ToArgb(), box.BackColor.ToArgb())
    End Sub

    <Fact>
    Public Sub OldPropertiesMapOntoTheNewOnes()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Decimal)
        ' WhatType reads 1 for Decimal and 2 for Date.
        Assert.Equal(1, box.WhatType)
        ' mrAlignment 1 maps to Right and 2 maps to Center, and mrBorderStyle 0 maps to None.
        box.mrAlignment = 1
        Assert.Equal(HorizontalAlignment.Right, box.TextAlign)
        box.mrAlignment = 2
        Assert.Equal(HorizontalAlignment.Center, box.TextAlign)
        box.mrBorderStyle = 0
        Assert.Equal(BorderStyle.None, box.BorderStyle)
        Assert.Equal(0, box.mrBorderStyle)
        box.MinNumber = 5
        box.MaxNumber = 50
        box.AllowNegative = False
        Assert.Equal({5.0, 50.0}, {box.RangeMin, box.RangeMax})
        Assert.False(box.NegativeAllowed)
        box.InputType = mrTextbox._IType.Date
        Assert.Equal(2, box.WhatType)
    End Sub

End Class
