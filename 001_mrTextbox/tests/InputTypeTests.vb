''' <summary>
''' Checks how each InputType filters keys as they arrive and how it rewrites the text when Validate
''' raises OnValidating and OnValidated. KeyDown results are read through SuppressKeyPress and
''' KeyPress results through Handled. Type from the base class chains both and inserts whatever
''' passes at the caret. The Italian culture set by the base class shapes the decimal and date
''' results.
''' </summary>
Public Class InputTypeTests
    Inherits ShownBox

    <Fact>
    Public Sub FreeTextTakesOnlyValidCharacters()
        Dim box As mrTextbox = Shown()
        box.ValidCharaters = "ABC1"
        ' B is in ValidCharaters and D is not. Backspace passes as an editing key, and NumPad1
        ' passes because 1 is in the list.
        Assert.False(KeyDown(box, Keys.B).SuppressKeyPress)
        Assert.True(KeyDown(box, Keys.D).SuppressKeyPress)
        Assert.False(KeyDown(box, Keys.Back).SuppressKeyPress)
        Assert.False(KeyDown(box, Keys.NumPad1).SuppressKeyPress)
    End Sub

    <Fact>
    Public Sub IntegerTakesDigitsAndRoundsOnLeaving()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Integer)
        Type(box, "12x3")
        Assert.Equal("123", box.Text)
        box.Text = "1,234.6"
        Validate(box)
        ' The comma is dropped and .6 rounds up, so 1234.6 becomes 1235 preceded by one space.
        Assert.Equal(" 1235", box.Text)
    End Sub

    <Fact>
    Public Sub IntegerRangeRejectsDigitsThatLeaveIt()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Integer)
        box.Range = True
        box.RangeMin = 1
        box.RangeMax = 100
        box.Text = "10"
        ' After "10", a "5" would make 105, which is above 100. A "0" makes exactly 100.
        Assert.True(KeyPress(box, "5"c).Handled)
        Assert.False(KeyPress(box, "0"c).Handled)

        box.RangeMin = 10
        box.RangeMax = 99
        box.Text = ""
        ' On an empty box, the first digit 5 passes even though it is below RangeMin 10.
        Assert.False(KeyPress(box, "5"c).Handled)
    End Sub

    <Fact>
    Public Sub BlankNumberBecomesZeroUnlessEmptyIsAllowed()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Integer)
        Validate(box)
        Assert.Equal(" 0", box.Text)
        box.Text = ""
        box.NumericEmptyIsNotZero = True
        Validate(box)
        Assert.Equal("", box.Text)
    End Sub

    <Fact>
    Public Sub DecimalLimitsPlacesAndGroupsOnLeaving()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Decimal)
        box.Text = "3.1"
        ' "3.1" has one decimal place, so a second digit fits. "3.12" already has the two places,
        ' so a third is refused.
        Assert.False(KeyPress(box, "2"c).Handled)
        box.Text = "3.12"
        Assert.True(KeyPress(box, "5"c).Handled)

        box.Text = "1234.5"
        Validate(box)
        Assert.Equal("1,234.50", box.Text)
        ' On focus, the grouped text goes back to the plain number for editing.
        Raise(box, "OnGotFocus", EventArgs.Empty)
        Assert.Equal(" 1234.5", box.Text)

        box.DecimalPlaces = 0
        box.Text = "-1234.6"
        ' With no places, -1234.6 rounds to -1235 and is grouped as -1,235.
        Validate(box)
        Assert.Equal("-1,235", box.Text)

        box.DecimalPlaces = 2
        ' A comma as DecimalSign turns the group mark into a dot, so 1234.5 shows as 1.234,50.
        box.DecimalSign = ","
        box.Text = ""
        Type(box, "1234,5")
        Validate(box)
        Assert.Equal("1.234,50", box.Text)
        Raise(box, "OnGotFocus", EventArgs.Empty)
        ' Focusing and leaving again must give back the same text.
        Validate(box)
        Assert.Equal("1.234,50", box.Text)
    End Sub

    <Fact>
    Public Sub DateDigitsBecomeADate()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Date)
        box.Text = ""
        ' The letter a is dropped, and slashes appear after the day and the month digits.
        Type(box, "2512a2025")
        Assert.Equal("25/12/2025", box.Text)
        Validate(box)
        Assert.Equal(New Date(2025, 12, 25), box.Value)

        ' Dashes become slashes and the two-digit year stays in the text. Get_TextDDMMYYYY widens
        ' 25 to 2025.
        box.Text = "25-12-25"
        Assert.Equal("25/12/25", box.Text)
        Assert.Equal("25/12/2025", box.Get_TextDDMMYYYY)

        box.Value = New Date(2025, 3, 4)
        Assert.Equal("04/03/2025", box.Text)

        ' The box writes day-first in a month-first culture too, and reads its text back so.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Validate(box)
        Assert.Equal(New Date(2025, 3, 4), box.Value)
        box.Value = New Date(2025, 12, 25)
        Validate(box)
        Assert.Equal("25/12/2025", box.Text)
    End Sub

    <Fact>
    Public Sub BlankOrInvalidDateBecomesToday()
        ' The quoted slashes keep the separator a literal slash, whatever the culture.
        Dim today As String = Date.Today.ToString("dd'/'MM'/'yyyy")
        Dim box As mrTextbox = Shown(mrTextbox._IType.Date)
        box.Text = ""
        Validate(box)
        Assert.Equal(today, box.Text)

        box.AllowEmptyDateTextValue = True
        box.Text = ""
        Validate(box)
        Assert.Equal("", box.Text)
        ' 31 February is not a date, so it is replaced by today even when empty text is allowed.
        box.Text = "31/02/2025"
        Validate(box)
        Assert.Equal(today, box.Text)
    End Sub

    <Fact>
    Public Sub ReadOnlyBoxLetsOnlyNavigationThrough()
        Dim box As mrTextbox = Shown()
        box.ReadOnly = True
        Assert.True(KeyDown(box, Keys.A).SuppressKeyPress)
        Assert.False(KeyDown(box, Keys.Left).SuppressKeyPress)
    End Sub

    <Fact>
    Public Sub EnterIsHeldBackOnAnEmptyDate()
        Dim box As mrTextbox = Shown(mrTextbox._IType.Date)
        box.Text = ""
        ' Enter passes on an empty date but is suppressed once the date is filled.
        Assert.False(KeyDown(box, Keys.Enter).SuppressKeyPress)
        box.Text = "25/12/2025"
        Assert.True(KeyDown(box, Keys.Enter).SuppressKeyPress)
    End Sub

    <Fact>
    Public Sub SelectedTextIsReplacedByTheNextKey()
        Dim box As mrTextbox = Shown()
        box.Text = "123"
        box.IsTextToBeSelected = True
        ' OnEnter with IsTextToBeSelected selects all three characters, so the next typed key
        ' replaces them.
        Raise(box, "OnEnter", EventArgs.Empty)
        Assert.Equal(3, box.SelectionLength)
        Type(box, "7")
        Assert.Equal("7", box.Text)
    End Sub

End Class
