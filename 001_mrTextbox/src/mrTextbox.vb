' Extends the WinForms TextBox into an input box that, depending on InputType, takes free text
' (optionally limited to ValidCharaters), whole numbers, decimal numbers or day-first dates.
' KeyDown and KeyPress filter keystrokes. Validating writes numbers with group separators and
' GotFocus strips them back to a plain number, so both must agree on the separators that
' DecimalSign sets. Date text is cleaned against a dd/mm/yyyy mask on each TextChanged and on
' Validating, SetMaskDate completes it from short digit runs, and the result is kept in _Value.
' Every rewrite of Text from code first detaches numericTexbox_TextChanged and then reattaches it,
' so the mask logic never runs on its own output, while WndProc draws an optional border and
' corner triangle and a docked button opens a calendar form for date boxes.
Option Explicit On

Imports System.Threading
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<ToolboxBitmap(GetType(TheToolboxItem), "numTextbox.bmp"), _
ToolboxItem(True)> _
Public Class mrTextbox
    Inherits TextBox

    Private CInfo As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
    Private CurrentCultureInfo As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' KeyPress reads these separators when it splits off the decimal part, and Validating reads
    ''' them when it formats. The default pair matches DecimalSign's default ".".
    ''' </summary>
    Private DecSeparator As String = "."
    Private GroupeSeparator As String = ","
    ''' <summary>
    ''' Drives the error flash, which KeyPress and a rejected paste start; the constructor sets 250
    ''' ms ticks and leaves it stopped.
    ''' </summary>
    Private WithEvents timerFlash As New System.Windows.Forms.Timer
    Private WithEvents CM As New mrMenue
    Private WithEvents _calendar As MonthCalendar
    ''' <summary>
    ''' Pen for the corner triangle. WndProc compares it by reference with Pens.Transparent, so only
    ''' that exact pen, as set by TriangleColor, turns the triangle off.
    ''' </summary>
    Private Triangle As Pen = Pens.Transparent
    Private PICpadd As PictureBox
    Private intFlash As Integer = 0
    ''' <summary>
    ''' Colour that the flash returns to. BackColorChanged keeps it in step with BackColor, except
    ''' while the box is LightPink.
    ''' </summary>
    Private BufferColor As Color = SystemColors.Window
    ''' <summary>
    ''' Set when KeyDown queues a Tab or Shift+Tab, and cleared at the start of each KeyDown.
    ''' </summary>
    Private MoveKeyPressed As Boolean


    Private _BorderColor As Color = Color.Black
    Private _BorderSize As Integer = 1
    Private _TriPosition As Integer = 0
    ''' <summary>
    ''' Holds an _IType value as an Integer. KeyPress can switch it from Decimal to Integer without
    ''' going through the InputType setter.
    ''' </summary>
    Private _InputType As Integer = 0
    Private _decimals As Integer = 0
    Private _validCharaters As String = ""
    Private _negativ As Boolean = True
    Private _Range As Boolean = False
    Private _RangeMax As Double = 0
    Private _RangeMin As Double = 0
    Private _TriangleColor As Integer
    Private _Flash As Boolean = False
    Private _CMcut As String 'SET THE TEXT OF CONTEXTUALMENU
    Private _CMcopy As String 'SET THE TEXT OF CONTEXTUALMENU
    ''' <summary>
    ''' When True, an empty Integer or Decimal box stays empty on Validating instead of being
    ''' written as zero.
    ''' </summary>
    Private _numericEmptyIsNotZero As Boolean = False
    Private _allowEmptyDateTextValue As Boolean = False 'indica se quando la proprieta' e' Data il campo e' vuoto , puo'essere lasciato vuoto e restituire una stringa vuota 
    ''' <summary>
    ''' Decimal sign that GotFocus and Validating use to read and write numbers. DecimalSign sets it
    ''' together with DecSeparator.
    ''' </summary>
    Private cDecimalSign As String = "."
    Private _AutoTab As Boolean = True
    Private _ErrorBeep As Boolean = False
    ''' <summary>
    ''' When True, entering the box selects all its text, and the next typed key clears that text
    ''' first.
    ''' </summary>
    Private _IsTextToBeSelected As Boolean = False


    'proprieta ammesse per i controlli tipo data'
    Private _MinDate As Date
    ''' <summary>
    ''' The constructor sets both limits to the first of January of their years. The Value setter
    ''' does not compare against them.
    ''' </summary>
    Private _MaxDate As Date
    ''' <summary>
    ''' Date behind the box. It is rewritten from the text whenever a full day-first date parses
    ''' there.
    ''' </summary>
    Private _Value As Date

    ''' <summary>
    ''' The box writes its dates day-first, "dd/mm/yyyy", so it reads them day-first in any culture.
    ''' </summary>
    Private Shared ReadOnly DayFirst As New Globalization.DateTimeFormatInfo With {.ShortDatePattern = "dd/MM/yyyy"}

    ''' <summary>
    ''' Tests only whether the text parses with the day-first format and discards the parsed date.
    ''' TryParse is not limited to the exact pattern, so "27/11/12" also passes.
    ''' </summary>
    Private Shared Function IsDayFirstDate(text As String) As Boolean
        Return Date.TryParse(text, DayFirst, Globalization.DateTimeStyles.None, Nothing)
    End Function


    ''' <summary>
    ''' Calendar button docked inside the box. The constructor creates it, and it is shown only for
    ''' date boxes with ShowCalendar on.
    ''' </summary>
    Private WithEvents btn As Button
    ' Boolean value stores whether to show Button
    Private _showCalendar As Boolean = False
    ' EventHandler is used for event
    Public Event OnValueChange As EventHandler

    ''' <summary>
    ''' Corner that holds the triangle; WndProc places it 6 pixels in from that corner.
    ''' </summary>
    Enum _TriPos
        Top_Left = 0
        Top_Right = 1
        Bottom_Left = 2
        Bottom_Right = 3
    End Enum

    ''' <summary>
    ''' Pen choices for TriangleColor; Transparent hides the triangle.
    ''' </summary>
    Enum _TriColor
        Transparent = 0
        Black = 1
        Green = 2
        Red = 3
        Orange = 4
    End Enum

    ''' <summary>
    ''' Input modes. WhatType and mrTextType fold Integer and Decimal into 1 and Date into 2.
    ''' </summary>
    Enum _IType
        NoValidation = 0
        [Integer] = 1
        [Decimal] = 2
        [Date] = 3
    End Enum

    ''' <summary>
    ''' Show or hide the button
    ''' </summary>
    <Description("Show or hide the button"), _
    Category("Appearance")> _
    Public Property [ShowCalendar]() As Boolean
        Get
            Return _showCalendar
        End Get
        Set(ByVal value As Boolean)
            _showCalendar = value
            ' AdjustControl picks the button image and the right padding. It does not make the
            ' button visible; VisibleChanged does that.
            Call AdjustControl()
        End Set
    End Property

    ''' <summary>
    ''' Reserves room for the button with a right padding equal to its width, and uses the 24-pixel
    ''' image from a height of 26 up. Turning ShowCalendar off hides the button and removes the
    ''' padding.
    ''' </summary>
    Private Sub AdjustControl()

        If _showCalendar Then
            If (Me.Height >= 26) Then
                btn.Image = My.Resources.calendar_31_24
            Else
                btn.Image = My.Resources.calendar_31_16
            End If
            Me.Padding = New Padding(0, 0, btn.Width, 0)
        Else
            btn.Visible = False
            Me.Padding = New Padding(0)
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)

        MyBase.OnResize(e)

        ' Only date boxes resize the button. Its height follows the client height plus 2, and the
        ' image is chosen again for the new height.
        If Me.InputType = _IType.Date Then
            ' Change Height of Button
            btn.Height = Me.ClientSize.Height + 2
            Call AdjustControl()
        End If
    End Sub

    ''' <summary>
    ''' Sets defaults in an order that matters. InputType and Value run before btn exists, which
    ''' works because their NoValidation branches never touch btn. Value = Now() therefore leaves
    ''' Text alone, and _Value keeps the time of day until VisibleChanged reparses it.
    ''' </summary>
    Public Sub New()


        _decimals = 0
        Me.Range = False
        Me.PasswordChar = Chr(0)
        cDecimalSign = "."
        Me.MaxLength = 50
        Me.SelectionStart = 0
        Me.SelectionLength = 0
        _AutoTab = True
        _ErrorBeep = False
        ' Turns off the built-in shortcuts. With ContextMenu cleared, the menu comes from CM,
        ' whose items CM_MenueItemClicked handles by name.
        Me.ShortcutsEnabled = False

        Me.ContextMenu = Nothing
        Me.ContextMenuStrip = Me.CM
        'SET THE TIMER FOR FLASH
        Me.timerFlash.Interval = 250
        Me.timerFlash.Enabled = False
        DecSeparator = "."
        GroupeSeparator = ","

        Me.InputType = _IType.NoValidation
        Me.IsTextToBeSelected = False

        ' Day and month are both 1, so these strings parse the same whichever order the culture
        ' reads them in.
        Me._MinDate = CDate("01/01/1900")
        Me._MaxDate = CDate("01/01/2060")
        Me.Value = Now()

        'INIT BUTTON FOR MYDATE TYPE
        btn = New Button()
        ' Docked right inside the text box. It is 20 pixels wide, and AdjustControl copies that
        ' width into the right padding.
        btn.Size = New Size(20, Me.ClientSize.Height + 2)
        btn.Dock = DockStyle.Right
        btn.Cursor = Cursors.Default
        If Me.Height >= 24 Then
            btn.Image = My.Resources.calendar_31_24
        Else
            btn.Image = My.Resources.calendar_31_16
        End If
        btn.Visible = False
        btn.TabStop = False
        Me.Controls.Add(btn)
    End Sub

    Private frmCalendar As CalendarForm = Nothing

    ''' <summary>
    ''' The first call builds the form just below the box's bottom-left corner, in screen
    ''' coordinates, and shows it modally with this box as owner. Later calls only make the existing
    ''' form visible again instead of creating a new one.
    ''' </summary>
    Private Sub ShowCalendario2()

        If Me.frmCalendar Is Nothing Then
            Dim loc As Point = Me.PointToScreen(New Point(0, Me.Height))
            Me.frmCalendar = New CalendarForm(Me, loc)
            Me.frmCalendar.ShowDialog(Me)
        Else
            Me.frmCalendar.Visible = True
        End If

    End Sub


    Private Sub HideCalendario2()
        ' Reached only from btn_Click, after frmCalendar has been created.
        Me.frmCalendar.Hide()
    End Sub

    ''' <summary>
    ''' Toggles the calendar: it opens it when no form exists yet or the form is hidden, and hides
    ''' it when it is visible. Clicks do nothing while ShowCalendar is off.
    ''' </summary>
    Private Sub btn_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) Handles btn.Click
        'nuovo calendario

        If _showCalendar Then
            If (Me.frmCalendar Is Nothing) Then
                ShowCalendario2()
                Return
            End If
            If (Not Me.frmCalendar.Visible) Then
                ShowCalendario2()
                Return
            End If
            HideCalendario2()
            Return
        End If

    End Sub
    ''' <summary>
    ''' Draws over the native painting after the base class has handled each message. The border is
    ''' drawn on every message when BorderColor is not Black; the triangle is drawn only on message
    ''' 15.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        'nuovo disegno bordino  
        Dim g As Graphics
        Dim p As Pen
        Dim rect As Rectangle


        MyBase.WndProc(m)

        If _BorderColor <> Color.Black Then
            g = Graphics.FromHwnd(m.HWnd)

            p = New Pen(_BorderColor, _BorderSize)

            ' With BorderSize 1 on a box 100 by 20, the rectangle is 0,0,99,19, so its outline
            ' lands on the last pixel column and the last pixel row.
            rect = New Rectangle(0, 0, Me.Width - _BorderSize, Me.Height - _BorderSize)
            g.DrawRectangle(p, rect)
            g.Dispose()
            p.Dispose()
        End If

        Dim x As Integer
        Dim y As Integer

        If m.Msg = 15 And Triangle IsNot Pens.Transparent Then

            ' x, y is the triangle's right-angle corner, 6 pixels in from the chosen corner of the
            ' box.
            Select Case TriPosition

                Case _TriPos.Bottom_Left
                    x = 6
                    y = Me.Height - 6

                Case _TriPos.Bottom_Right
                    x = Me.Width - 6
                    y = Me.Height - 6

                Case _TriPos.Top_Left
                    x = 6
                    y = 6


                Case _TriPos.Top_Right
                    x = Me.Width - 6
                    y = 6

            End Select
            ' Four points that close back on the first: from x-6 along the baseline, up to x, y-4,
            ' down to x, y, and back. For Top_Right on a box 100 wide this gives (88,6), (94,2),
            ' (94,6), (88,6).
            Dim triangleGraph(3) As Point
            triangleGraph(0).X = x - 6
            triangleGraph(0).Y = y
            triangleGraph(1).X = x
            triangleGraph(1).Y = y - 4
            triangleGraph(2).X = x
            triangleGraph(2).Y = y
            triangleGraph(3).X = x - 6
            triangleGraph(3).Y = y

            g = Graphics.FromHwnd(m.HWnd)
            g.DrawPolygon(Me.Triangle, triangleGraph)
            g.Dispose()

        End If
    End Sub


    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.DrawString(Me.Text & "  OK", Me.Font, New SolidBrush(Me.ForeColor), 3, 1)
    End Sub

#Region "Options Old Mr Text"
    '#nuove proprieta inserite in questa relase '


    <Browsable(True)> _
    <DisplayName("AllowEmptyDateTextValue")> _
    <Description("Consente di lasciare vuoto il campo nel caso di date type ")> _
    <Category("custom Properties")> _
    Public Property AllowEmptyDateTextValue() As Boolean
        Get
            Return _allowEmptyDateTextValue
        End Get
        Set(ByVal value As Boolean)
            _allowEmptyDateTextValue = value
        End Set
    End Property


    '#OLD MTRTEXT PROPERTIES

    '#BORDER COLOR
    <Browsable(False)> _
<DisplayName("BorderColor")> _
<Description("Choose the border color")> _
<Category("OLD MRTEXT")> _
    Public Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal Value As Color)
            ' Any colour other than Black turns on the border that WndProc and mrtextbox_Paint
            ' draw; Black means no border.
            _BorderColor = Value
        End Set
    End Property
    <Browsable(False)> _
<DisplayName("CtlEnabled")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property CtlEnabled() As Boolean
        Get
            ' Mirrors Enabled and keeps no state of its own.
            Return Me.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me.Enabled = Value
        End Set
    End Property
    <Browsable(False)> _
<DisplayName("DecimalSign")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property DecimalSign() As String
        Get
            Return cDecimalSign
        End Get
        Set(ByVal Value As String)
            cDecimalSign = Value
            ' Typing, leaving and entering the box all use this sign; groups use the other of "."
            ' and ",".
            DecSeparator = Value
            GroupeSeparator = If(Value = ".", ",", ".")
        End Set
    End Property
    ''' <summary>
    ''' Shares _ErrorBeep with ErrorBeep, so setting either one changes both. The InputType setter
    ''' overwrites it.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("Beep")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property BP() As Boolean
        Get
            Return _ErrorBeep
        End Get
        Set(ByVal Value As Boolean)
            _ErrorBeep = Value
        End Set
    End Property

    <Browsable(False)> _
<DisplayName("ErrorBeep")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property ErrorBeep() As Boolean
        Get
            Return _ErrorBeep
        End Get
        Set(ByVal Value As Boolean)
            _ErrorBeep = Value
        End Set
    End Property
    ''' <summary>
    ''' Read in KeyDown for free-text boxes and in numericTexbox_TextChanged for date boxes.
    ''' VisibleChanged turns it off when a date box is shown.
    ''' </summary>
    <Browsable(True)> _
<DisplayName("AutoTab")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property AutoTab() As Boolean
        Get
            Return _AutoTab
        End Get
        Set(ByVal Value As Boolean)
            _AutoTab = Value
        End Set
    End Property
    ''' <summary>
    ''' Views RangeMin as a Long. CLng rounds halves to even, so a RangeMin of 2.5 reads back as 2.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("MinNumber")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property MinNumber As Long
        Get
            Return CLng(RangeMin)
        End Get
        Set(ByVal Value As Long)
            RangeMin = Value
        End Set
    End Property
    ''' <summary>
    ''' Same as MinNumber, but over RangeMax. Both limits are read by the Range test in KeyPress.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("MaxNumber")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property MaxNumber() As Long
        Get
            Return CLng(RangeMax)
        End Get
        Set(ByVal Value As Long)
            RangeMax = Value
        End Set
    End Property
    ''' <summary>
    ''' Shares _negativ with NegativeAllowed. The InputType setter overwrites it, so set it after
    ''' InputType.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("AllowNegative")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property AllowNegative As Boolean
        Get
            Return _negativ
        End Get
        Set(ByVal Value As Boolean)
            _negativ = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only in effect, because the setter ignores its value. NoValidation gives 0, Integer and
    ''' Decimal give 1, and Date gives 2.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("WhatType")> _
<Description(" ")> _
<Category("OLD MRTEXT")> _
    Public Property WhatType() As Integer
        Get
            Dim funciondevolver As Integer = 0
            If InputType = _IType.NoValidation Then funciondevolver = 0
            If InputType = _IType.Decimal Or InputType = _IType.Integer Then funciondevolver = 1
            If InputType = _IType.Date Then funciondevolver = 2
            Return funciondevolver
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property


    ''' <summary>
    ''' Write-only in effect: the getter always returns 0. Setting 0, 1 or 2 sets TextAlign to Left,
    ''' Right or Center, and any other value changes nothing.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("mrAlignment")> _
<Description("NON IN USO")> _
<Category("OLD MRTEXT")> _
    Public Property mrAlignment() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then Me.TextAlign = HorizontalAlignment.Left
            If Value = 1 Then Me.TextAlign = HorizontalAlignment.Right
            If Value = 2 Then Me.TextAlign = HorizontalAlignment.Center
        End Set
    End Property

    ''' <summary>
    ''' Codes 0, 1 and 2 map to None, FixedSingle and Fixed3D in both directions; other values are
    ''' ignored on set.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("mrBorderStyle")> _
<Description("Bordo")> _
<Category("OLD MRTEXT")> _
    Public Property mrBorderStyle() As Integer
        Get
            Return CInt(Me.BorderStyle)
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then Me.BorderStyle = System.Windows.Forms.BorderStyle.None
            If Value = 1 Then Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            If Value = 2 Then Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        End Set
    End Property
    ''' <summary>
    ''' Always reads 0, and setting it has no effect.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("mrAppearance")> _
<Description("Appearance, NON IN USO")> _
<Category("OLD MRTEXT")> _
    Public Property mrAppearance() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' Same mapping as WhatType, but read from _InputType directly; this setter also ignores its
    ''' value.
    ''' </summary>
    <Browsable(False)> _
<DisplayName("mrTextType")> _
<Description("Sostituito da InputType")> _
<Category("OLD MRTEXT")> _
    Public Property mrTextType() As Integer
        Get
            Dim funciondevolver As Integer = 0
            If _InputType = _IType.NoValidation Then funciondevolver = 0
            If _InputType = _IType.Decimal Or _InputType = _IType.Integer Then funciondevolver = 1
            If _InputType = _IType.Date Then funciondevolver = 2
            Return funciondevolver
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property
#End Region

#Region "Options"


    '#flag per indicare che un campo integer e' vuoto significa che non deve forzare lo 0
    <Browsable(True)> _
    <DisplayName("NumericEmptyIsNotZero")> _
    <Description("Indica che non deve forzare lo 0 nel campo quando non viene inserito alcun valore ")> _
    <Category("custom Properties")> _
    Public Property NumericEmptyIsNotZero() As Boolean
        Get
            Return _numericEmptyIsNotZero
        End Get
        Set(ByVal value As Boolean)
            _numericEmptyIsNotZero = value
        End Set
    End Property


    ''' <summary>
    ''' Read on Enter, on KeyPress and after CheckMaskFormat rewrites a date.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("IsTextToBeSelected")> _
    <Description("Indica se il testo deve essere selezionato on gotfocus ")> _
    <Category("custom Properties")> _
    Public Property IsTextToBeSelected() As Boolean
        Get
            Return _IsTextToBeSelected
        End Get
        Set(ByVal value As Boolean)
            _IsTextToBeSelected = value
        End Set
    End Property


    ''' <summary>
    ''' Reparses the text day-first and writes it back with zero-padded day, month and four-digit
    ''' year. Non-date boxes and blank text give an empty string; text that fails to parse shows a
    ''' message box and also gives an empty string.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Get_TextDDMMYYYY")> _
    <Description("Restituisce la data in formato dd/mm/yyyy")> _
    <Category("custom Properties")> _
    Public ReadOnly Property Get_TextDDMMYYYY() As String
        Get
            Dim risultato As String = ""
            If _InputType = _IType.Date Then
                If Trim(Me.Text) <> "" Then
                    Try
                        Dim valoredatatime As Date = Date.Parse(Me.Text, DayFirst)
                        risultato = valoredatatime.Day.ToString("00") & "/" & valoredatatime.Month.ToString("00") & "/" & valoredatatime.Year.ToString("0000")
                    Catch ex As Exception
                        MsgBox("ERROR !" & vbNewLine & vbNewLine & Me.Text & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "ERROR DATE CONVERSION")
                    End Try
                End If
            End If
            Return risultato
        End Get
    End Property

    '#Get or Set CONTEXTMENUSTRIP
    <Browsable(True)> _
    <DisplayName("Menuitem Delete")> _
    <Description("Textstring")> _
    <Category("custom Properties")> _
    Public Property CMdel() As String
        Get
            ' Needs ContextMenuStrip to still hold an item named "mnDel". Otherwise the lookup
            ' gives Nothing and reading Text throws. The item names here match those in
            ' CM_MenueItemClicked.
            Return Me.ContextMenuStrip.Items("mnDel").Text
        End Get
        Set(ByVal Value As String)
            Me.ContextMenuStrip.Items("mnDel").Text = Value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Menuitem Cut")> _
    <Description("Textstring")> _
    <Category("custom Properties")> _
    Public Property CMcut() As String
        Get
            Return Me.ContextMenuStrip.Items("mnCut").Text
        End Get
        Set(ByVal Value As String)
            Me.ContextMenuStrip.Items("mnCut").Text = Value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Menuitem Copy")> _
    <Description("Textstring")> _
    <Category("custom Properties")> _
    Public Property CMcopy() As String
        Get
            Return Me.ContextMenuStrip.Items("mnCopy").Text
        End Get
        Set(ByVal Value As String)
            Me.ContextMenuStrip.Items("mnCopy").Text = Value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Menuitem Paste")> _
    <Description("Textstring")> _
    <Category("custom Properties")> _
    Public Property CMpaste() As String
        Get
            Return Me.ContextMenuStrip.Items("mnPaste").Text
        End Get
        Set(ByVal Value As String)
            Me.ContextMenuStrip.Items("mnPaste").Text = Value
        End Set
    End Property

    ''#Triangle Properties

    <Browsable(True)> _
<DisplayName("Triangle Position")> _
<Description("Choose Triangle Position")> _
<Category("custom Properties")> _
    Public Property TriPosition() As _TriPos
        Get
            ' _TriPosition is stored as an Integer. Refresh repaints, so WndProc draws the
            ' triangle at the new corner.
            Return CType(_TriPosition, _TriPos)
        End Get
        Set(ByVal Value As _TriPos)
            _TriPosition = Value
            Refresh()
        End Set
    End Property

    <Browsable(True)> _
<DisplayName("Error Flash")> _
<Description("enabled/disable background flash if error")> _
<Category("custom Properties")> _
    Public Property Flash() As Boolean
        Get
            Return _Flash
        End Get
        Set(ByVal Value As Boolean)
            _Flash = Value
        End Set
    End Property

    <Browsable(True)> _
<DisplayName("Triangle Color")> _
<Description("Choose the color of the triangle")> _
<Category("custom Properties")> _
    Public Property TriangleColor() As _TriColor
        Get
            Return CType(_TriangleColor, _TriColor)
        End Get
        Set(ByVal Value As _TriColor)
            ' Keeps both the enum value and the matching pen; Green maps to the darker DarkGreen
            ' pen. A value outside the enum keeps the previous pen.
            _TriangleColor = Value
            Select Case Value
                Case _TriColor.Transparent
                    Triangle = Pens.Transparent
                Case _TriColor.Black
                    Triangle = Pens.Black
                Case _TriColor.Green
                    Triangle = Pens.DarkGreen
                Case _TriColor.Red
                    Triangle = Pens.Red
                Case _TriColor.Orange
                    Triangle = Pens.Orange
            End Select
            Refresh()
        End Set
    End Property

    '#Rangetontrol Properties
    <Browsable(True)> _
<DisplayName("Rangecontrol active")> _
<Description("enable/disable range control")> _
<Category("custom Properties")> _
    Public Property Range() As Boolean
        Get
            Return _Range
        End Get
        Set(ByVal Value As Boolean)
            ' When on, KeyPress takes only digits that keep the number within RangeMin and
            ' RangeMax, plus backspace and, in a Decimal box, a first ".". Every other key, the
            ' minus sign included, is rejected.
            _Range = Value
        End Set
    End Property
    <Browsable(True)> _
<DisplayName("Range Max")> _
<Description("Set maximum value of the range")> _
<Category("custom Properties")> _
    Public Property RangeMax() As Double
        Get
            Return _RangeMax
        End Get
        Set(ByVal Value As Double)
            _RangeMax = Value
        End Set
    End Property
    <Browsable(True)> _
<DisplayName("Range Min")> _
<Description("Set minimum value of the range")> _
<Category("custom Properties")> _
    Public Property RangeMin() As Double
        Get
            Return _RangeMin
        End Get
        Set(ByVal Value As Double)
            _RangeMin = Value
        End Set
    End Property
    <Browsable(True)> _
<DisplayName("Allow negative value")> _
<Description("Allow/refuse negativ values")> _
<Category("custom Properties")> _
    Public Property NegativeAllowed() As Boolean
        Get
            Return _negativ
        End Get
        Set(ByVal Value As Boolean)
            _negativ = Value
        End Set
    End Property
    '#InputType Properties
    <Browsable(True)> _
<DisplayName("Input type")> _
<Description("Choose the type of the input value")> _
<Category("custom Properties")> _
    Public Property InputType() As _IType
        Get
            Return CType(_InputType, _IType)
        End Get
        Set(ByVal Value As _IType)
            ' Each mode presets beep, decimal places and negatives, so DecimalPlaces,
            ' AllowNegative and ErrorBeep set before InputType are overwritten. Date mode also
            ' sets MaxLength to 10, and leaving Date mode does not restore it.
            _InputType = Value
            ' Decimal starts with 2 places. If the places are 0, KeyPress turns the box into an
            ' Integer box the first time any key other than backspace or the decimal sign reaches
            ' its check while Range is off.
            If Value = _IType.Decimal Then
                Me._ErrorBeep = False
                Me._decimals = 2
                Me._negativ = True
            End If
            If Value = _IType.Integer Then
                Me._ErrorBeep = False
                Me._decimals = 0
                Me._negativ = True
            End If
            ' Date mode fills in today's date, day-first. MaxLength 10 fits "dd/mm/yyyy".
            If Value = _IType.Date Then
                Me._ErrorBeep = True
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = Today.ToString("dd/MM/yyyy", DayFirst)
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.MaxLength = 10
            End If
            If Value = _IType.NoValidation Then
                Me._ErrorBeep = False
                Me._decimals = 0
                Me._negativ = False
            End If
        End Set
    End Property
    '#Various Properties
    <Browsable(True)> _
<DisplayName("Decimal Places")> _
<Description("Choose the number of decimal digits")> _
<Category("custom Properties")> _
    Public Property DecimalPlaces() As Integer
        Get
            Return _decimals
        End Get
        Set(ByVal Value As Integer)
            ' KeyPress reads it to cap typed decimals, paste reads it to round, and Validating
            ' reads it to pick the N format; 0 rounds to a whole number.
            _decimals = Value
        End Set
    End Property

    <Browsable(True)> _
<DisplayName("Valid input charaters")> _
<Description("Choose the valid charaters that can be entered")> _
<Category("custom Properties")> _
    Public Property ValidCharaters() As String
        Get
            Return _validCharaters
        End Get
        Set(ByVal Value As String)
            _validCharaters = Value
        End Set
    End Property

    '#PROPRIETA PER MENU A SETTACCIA CON VALUE PROPERTY
    <Browsable(True)> _
<DisplayName("Limite inferiore per la data")> _
<Description("Imposta il limite inferiore delle date inseribili")> _
<Category("custom Properties")> _
    Public Property MinDate() As Date
        Get
            Return _MinDate
        End Get
        Set(ByVal Value As Date)
            _MinDate = Value
        End Set
    End Property

    <Browsable(True)> _
<DisplayName("Limite superiore per la data")> _
<Description("Imposta il limite superiore delle date inseribili")> _
<Category("custom Properties")> _
    Public Property MaxDate() As Date
        Get
            Return _MaxDate
        End Get
        Set(ByVal Value As Date)
            _MaxDate = Value
        End Set
    End Property

    <Browsable(True)> _
<DisplayName("Valore in formato data")> _
<Description("Valore in formato data")> _
<Category("custom Properties")> _
    Public Property Value() As Date
        Get
            Return _Value
        End Get
        Set(ByVal Value As Date)
            ' Stores the date as given, time of day included. The text is written only in Date
            ' mode and shows just the day. No check against MinDate or MaxDate is made here.
            _Value = Value
            If _InputType = _IType.Date Then
                ' TextChanged is detached so that writing the text does not rerun the mask and
                ' auto-tab logic.
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = Value.Day.ToString("00") & "/" & Value.Month.ToString("00") & "/" & Value.Year.ToString("0000")
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Remembers the colour for the flash to return to. LightPink is the flash colour itself, so it
    ''' is recorded as White instead. Runs only at run time.
    ''' </summary>
    Private Sub numericTexbox_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        If Not LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            If Me.BackColor = Color.LightPink Then
                BufferColor = Color.White
            Else
                BufferColor = Me.BackColor
            End If

        End If
    End Sub

    ''' <summary>
    ''' Filters typed characters after KeyDown. A key is accepted by leaving the handler early, and
    ''' rejected by setting Handled or, in Date mode, by turning it into character 0; free-text
    ''' boxes pass everything. In numeric boxes, backspace always passes, and so does "." in a
    ''' Decimal box that has none yet, unless "." is the group separator.
    ''' </summary>
    Private Sub numericTexbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim newtext As String
        '#nuova gestione della reintegrazione del valore
        If Me.IsTextToBeSelected Then
            ' With the whole text selected, the first key starts over. The text is cleared without
            ' running the mask, and the key is then filtered against the empty text.
            If Me.SelectionStart = 0 And Me.SelectionLength = Me.Text.Length Then
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = ""
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If
        End If
        '#se diverso da 0 (no limitazioni)
        If _InputType <> _IType.NoValidation Then
            'specifico data
            If _InputType = _IType.Date Then

                ' Date boxes take digits, backspace, "/", "-" and space; CheckMaskFormat later
                ' drops "-" and space.
                If Not (Char.IsDigit(e.KeyChar) Or e.KeyChar = Chr(8) Or e.KeyChar = "/" Or e.KeyChar = "-" Or e.KeyChar = " ") Then
                    e.KeyChar = Chr(0)
                    Exit Sub
                End If

            Else

                '#controllo sui decimali
                If e.KeyChar = Chr(8) Or (e.KeyChar = "." And (e.KeyChar <> Me.GroupeSeparator) And _InputType = _IType.Decimal And Not Me.Text.Contains(".")) Then
                Else
                    'ricerca del separatore Di decimali max2
                    If Me.Range Then
                        ' The range test appends the digit to the end of the text, whatever the
                        ' caret position. With RangeMin 1, RangeMax 100 and text "10", typing "5"
                        ' gives 105 and is rejected. A value below RangeMin is kept as long as one
                        ' more digit keeps it within RangeMax: with 10 to 99, "5" can become 50.
                        If Char.IsDigit(e.KeyChar) Then
                            newtext = Me.Text & e.KeyChar
                            If (Val(newtext) >= Me.RangeMin Or Val(newtext) * 10 <= Me.RangeMax) And Val(newtext) <= Me.RangeMax Then
                                Exit Sub
                            End If
                        End If
                    Else
                        ' A digit in a Decimal box is accepted while the text has no decimal sign
                        ' or fewer than DecimalPlaces digits after it, whatever the caret
                        ' position. With 2 places, "3.4" takes another digit but "3.45" does not.
                        If Me._InputType = _IType.Decimal And Me._decimals > 0 And Char.IsDigit(e.KeyChar) Then
                            'ricerca sei separatori decimali
                            Dim percorsi As String() = Me.Text.Split(DecSeparator)
                            If percorsi.Length = 2 Then
                                If percorsi(1).Length <= _decimals - 1 Then
                                    '#AGGIONTO UN ALTRO DECIMALE
                                    Exit Sub
                                End If
                            ElseIf percorsi.Length = 1 Then
                                '#NESSUN DECIMALE 
                                Exit Sub
                            End If

                        ElseIf Me._InputType = _IType.Decimal And e.KeyChar = Me.DecSeparator AndAlso Not Me.Text.Contains(DecSeparator) Then
                            ' Only the first decimal sign is accepted; a second one falls through
                            ' and is rejected.
                            Exit Sub
                        Else
                            ' Changes the mode itself, so from here on the box behaves as Integer
                            ' in KeyPress, Validating and GotFocus, and InputType reads Integer.
                            If _InputType = _IType.Decimal And _decimals = 0 Then
                                _InputType = _IType.Integer
                            End If
                        End If
                        'ZERO DECIMALE SI INSERISCONO SOLO INTERI
                        If Me._InputType = _IType.Integer And Char.IsDigit(e.KeyChar) Then
                            ' Integer boxes take digits only. A "-" is rejected there even when
                            ' negatives are allowed, because only Decimal boxes reach the minus
                            ' test below.
                            Me._decimals = 0
                            Exit Sub
                        End If

                        'se il numero e' decimale si puo inserire il segno meno
                        If Me._InputType = _IType.Decimal And e.KeyChar = "-" And Me._negativ Then
                            ' A minus sign clears the text, so it can only start the number: "12"
                            ' followed by "-" becomes "-".
                            RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                            Me.Text = ""
                            AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                            Exit Sub
                        End If

                    End If
                    ' Reached by every key not accepted above. With Flash on, it also starts the
                    ' flash.
                    e.Handled = True
                    If Me.Flash Then
                        Me.timerFlash.Enabled = e.Handled

                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked item's name through late binding; the names match the lookups in
    ''' CMdel, CMcut, CMcopy and CMpaste.
    ''' </summary>
    Private Sub CM_MenueItemClicked(ByVal sender As Object) Handles CM.MenueItemClicked

        Select Case sender.name
            Case "mnCut"
                ' The clipboard takes no empty text, so nothing selected leaves it as it is.
                If Me.SelectedText <> "" Then Windows.Forms.Clipboard.SetText(Me.SelectedText)
                Me.SelectedText = ""

            Case "mnCopy"
                ' Copy with nothing selected copies the whole text, or nothing when the box is
                ' empty.
                If Me.SelectedText = "" Then
                    If Me.Text <> "" Then Windows.Forms.Clipboard.SetText(Me.Text)
                Else
                    Windows.Forms.Clipboard.SetText(Me.SelectedText)
                End If
            Case "mnPaste"
                ' Integer and Decimal boxes replace the whole text, not the selection, with the
                ' clipboard number rounded to the box's places. A Date box is neither of these, so
                ' a numeric clipboard leaves its text unchanged, while non-numeric text flashes or
                ' calls GoBeep as in any other checked box.
                If Not _InputType = _IType.NoValidation Then
                    If IsNumeric(Windows.Forms.Clipboard.GetText) Then
                        If _InputType = _IType.Integer Then

                            ' Math.Round rounds halves to even, and a Double holds numbers past the
                            ' Integer range.
                            Me.Text = CStr(Math.Round(CDbl(Windows.Forms.Clipboard.GetText)))
                        ElseIf _InputType = _IType.Decimal Then

                            If _decimals = 0 Then
                                Me.Text = CStr(Math.Round(CDbl(Windows.Forms.Clipboard.GetText)))
                            Else
                                ' With 2 places, a clipboard value of 3.14159 is rounded to 3.14
                                ' before it is written.
                                Me.Text = CStr(Math.Round(CDbl(Windows.Forms.Clipboard.GetText), _decimals))
                            End If
                        End If
                    Else
                        If Flash Then Me.timerFlash.Enabled = True
                        If _ErrorBeep Then GoBeep()
                    End If
                Else
                    ' With no selection the clipboard text goes in at the caret. A non-empty
                    ' selection is replaced, and the rest of the text stays.
                    Me.SelectedText = Windows.Forms.Clipboard.GetText
                End If
            Case "mnDel"
                ' Deletes only the selection; with nothing selected the text is unchanged.
                Me.SelectedText = ""


        End Select
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)

        MyBase.OnTextChanged(e)

    End Sub
    ''' <summary>
    ''' Handles each date-box edit at run time. Short all-digit input goes to SetMaskDate, anything
    ''' else goes through the mask filter, then focus may move and _Value follows the text. The
    ''' helpers detach this handler while they rewrite, so it never runs on their output.
    ''' </summary>
    Private Sub numericTexbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged

        'nuova gestione Mask Date'

        If Not LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            If _InputType = _IType.Date Then
                Dim datapiena As String = Me.Text
                ' Eight characters without "/", as in "27112012", are taken as ddmmyyyy.
                ' SetMaskDate rewrites them and the handler stops, so no focus move follows, and
                ' _Value catches up only at the next edit or on Validating.
                If Len(datapiena) = 8 Then
                    'esempio 1) 27112012
                    'oppure      27/11/2012
                    If InStr(1, datapiena, "/") = 0 Then
                        SetMaskDate()
                        Exit Sub
                    Else
                        CheckMaskFormat()
                    End If
                Else
                    CheckMaskFormat()
                End If
                '# il tab assicura sempre che sia una data valida
                If Me.prvLastKeyPress = Keys.Up Then
                    PassaAlPrecedenteTabIndex()
                ElseIf _AutoTab Then
                    PassaAlProssimoTabIndex()
                End If


                If Not Me.Text.Trim = "" Then
                    If IsDayFirstDate(Me.Text) Then
                        Me._Value = Date.Parse(Me.Text, DayFirst)
                    End If
                End If

            End If

            ' Repaints for every input type, so the border and triangle are redrawn after each
            ' change.
            Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Filters the text against "99/99/9999" position by position, keeping characters that fit and
    ''' dropping the rest. Each character is checked at its original index, so a dropped one does
    ''' not shift later ones. For "12a4", 1 and 2 fit, "a" at a "/" position is dropped and 4 fits,
    ''' giving "124". Characters past the tenth are dropped without setting ritorno.
    ''' </summary>
    Private Sub CheckMaskFormat()

        '#verifica formato maschera - formati data - 99/99/9999

        If _InputType = _IType.Date Then
            '#CONTROLLO DATA VALIDA
            Dim TextChr As String
            Dim iMask As Integer
            Dim iText As Integer
            Dim result As Integer
            Dim ritorno As Boolean = False

            Dim newtext As String = Me.Text

            ''"99/99/9999"
            Dim bufferSCELTA As String = "99/99/9999"
            iMask = Len(bufferSCELTA)
            iText = Len(newtext)
            If iMask > 0 Then
                Dim newTMP As String = ""

                ' Compares only as many positions as the text has. With empty text the loop does
                ' not run and the text is written back empty.
                If iText < iMask Then
                    iMask = iText
                End If

                Dim i As Integer
                For i = 1 To iMask
                    ' Esamina la stringa di input maschera carattere per carattere.
                    TextChr = Mid(Me.Text, i, 1)

                    Dim MaskChr As String = Mid(bufferSCELTA, i, 1)

                    result = 0 'inizializza il risultato.

                    If MaskChr = "9" And (Asc(TextChr) >= 48 And Asc(TextChr) <= 57) Then
                        result = 1
                    End If

                    'se la maschero coincide |x|
                    If MaskChr = TextChr Then
                        result = 1
                    End If


                    ' A "/" position also keeps a digit, so "1234567" passes the mask unchanged,
                    ' and IsDayFirstDate judges the date later.
                    If MaskChr = "/" And (Asc(TextChr) >= 48 And Asc(TextChr) <= 57) Then
                        ' Aggiunge un carattere numerico alla fine del risultato.
                        result = 1
                    End If

                    Select Case result
                        Case 1 : newTMP = newTMP & TextChr : '# CARATTERE SOSTITUTIVO
                        ' ritorno records that at least one character was dropped, for the single
                        ' GoBeep call after the loop.
                        Case Else : ritorno = True : '#CARATTERE SOSTITUITO CON VUOTO
                    End Select
                Next

                'collaudo sostituzione stringa
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                ' Writes the filtered text even when nothing changed, then updates _Value only
                ' when the text forms a full day-first date. Partial text leaves _Value as it was.
                Me.Text = newTMP
                If Not Me.Text.Trim = "" Then
                    If IsDayFirstDate(Me.Text) Then
                        Me._Value = Date.Parse(Me.Text, DayFirst)
                    End If
                End If
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)

                If Me.IsTextToBeSelected Then
                    RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                    ' iMask is the number of positions compared, at most 10, not the length of the
                    ' filtered text.
                    Me.SelectionStart = iMask
                    AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                End If

                If ritorno And _ErrorBeep Then GoBeep()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Expands a run of 4, 6 or 8 digits into dd/mm form: 4 digits take the current year, 6 keep a
    ''' two-digit year and 8 give dd/mm/yyyy. Input with "-" or "\" has those separators removed and
    ''' is counted again, so "27-11-12" becomes "27/11/12". A result that is not a day-first date is
    ''' cleared, and empty input is replaced by today's date.
    ''' </summary>
    Private Sub SetMaskDate()

        Dim OutData As String
        Dim kValue As String
        Dim KKLen As Integer
        Dim KKSep As String


        '#nuova gestione della data
        kValue = Trim(Me.Text)
        '#intercettazione altri separatori discordanti 4-7 02-2012
        OutData = kValue

        ' KKLen is measured before separators are swapped; the Else branch measures it again once
        ' they are removed.
        KKLen = Len(kValue)
        KKSep = "/"
        kValue = kValue.Replace("-", KKSep)
        kValue = kValue.Replace("\", KKSep)
        'scelta riconoscimento formato maschera immessa dall utente

        If InStr(1, kValue, KKSep, CompareMethod.Text) = 0 Then

            ' In this branch KKLen is the length before separators are replaced. Lengths 5 and 7
            ' match no case and leave the text as typed for the IsDayFirstDate test.
            If KKLen < 4 Then
                'errore
                If _ErrorBeep Then GoBeep() : 'errore
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = ""
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If

            ' "1204" becomes "12/04/" followed by the current year.
            If KKLen = 4 Then
                'assunzione dell anno corrente
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                OutData = OutData + Mid$(Today.Year.ToString, 1, 4) 'anno corrente

            End If

            'caso numerico senza separatore
            If KKLen = 6 Then
                'assunzione dell secolo corrente
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                ' "271112" becomes "27/11/12"; expanding the two-digit year is left to the parser.
                OutData = OutData + Mid$(kValue, 5, 2)
            End If

            If KKLen = 8 Then
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                OutData = OutData + Mid$(kValue, 5, 4)
            End If
        Else
            'elimina il separatore
            kValue = kValue.Replace(KKSep, "")
            KKLen = kValue.Length

            If KKLen < 4 Then
                'errore
                If _ErrorBeep Then GoBeep() : 'errore
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = ""
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If

            If KKLen = 4 Then
                'assunzione dell anno corrente
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                OutData = OutData + Mid$(Today.Year.ToString, 1, 4) 'anno corrente

            End If

            If KKLen = 6 Then
                'assunzione dell secolo corrente
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                OutData = OutData + Mid$(kValue, 5, 2)
            End If

            If KKLen = 8 Then
                OutData = Mid$(kValue, 1, 2) + KKSep
                OutData = OutData + Mid$(kValue, 3, 2) + KKSep
                OutData = OutData + Mid$(kValue, 5, 4)
            End If

        End If

        ' Only here is the result checked. "99999999" gives "99/99/9999", which does not parse, so
        ' the box is emptied. A full date written here does not update _Value.
        If Not Trim(OutData) = "" Then
            If Not IsDayFirstDate(OutData) Then
                If _ErrorBeep Then GoBeep() : 'errore
                OutData = ""
            End If

            'collaudo sostituzione stringa
            RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            Me.Text = OutData
            AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)

        Else
            RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            ' Only this branch for empty input updates _Value.
            Me.Text = Now.Day.ToString("00") & "/" & Now.Month.ToString("00") & "/" & Now.Year.ToString("0000")
            If Not Me.Text.Trim = "" Then
                If IsDayFirstDate(Me.Text) Then
                    Me._Value = Date.Parse(Me.Text, DayFirst)
                End If
            End If
            AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
        End If


    End Sub

    '#passaggio al controllo dopo in tabindex per i controlli Data
    Public Sub PassaAlProssimoTabIndex()

        ' Moves to the next tab stop in the parent, looking into nested containers and wrapping at
        ' the end. A box with no parent keeps focus.
        If Not Me.Parent Is Nothing Then
            Me.Parent.SelectNextControl(Me, True, True, True, True)
        End If

    End Sub

    '#passaggio al controllo prima in tabindex per i controlli Data
    Public Sub PassaAlPrecedenteTabIndex()

        ' Same search, but backwards, wrapping round to the last tab stop.
        If Not Me.Parent Is Nothing Then
            Beep()
            Me.Parent.SelectNextControl(Me, False, True, True, True)
        End If


    End Sub

#Region "Keystroke Events"
    ''' <summary>
    ''' Last key code KeyDown saw; numericTexbox_TextChanged reads it to send focus back after Up.
    ''' </summary>
    Private prvLastKeyPress As Keys
    ''' <summary>
    ''' Runs before KeyPress. It records the key, limits read-only boxes to movement keys, filters
    ''' free-text boxes against ValidCharaters and auto-tabs them, then turns Up, Down and Enter
    ''' into focus moves for every type.
    ''' </summary>
    Private Sub mrTextbox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' Recorded before the read-only test, so a suppressed key still counts for the Up check.
        Me.prvLastKeyPress = e.KeyCode
        'disabilita i key che abilita lo spostameno all interno del controllo anche se disabled
        If Not (e.KeyCode = Keys.Left _
        Or e.KeyCode = Keys.Right _
        Or e.KeyCode = Keys.Up _
        Or e.KeyCode = Keys.Down _
        Or e.KeyCode = Keys.Home _
        Or e.KeyCode = Keys.End _
        Or e.KeyCode = Keys.PageUp _
        Or e.KeyCode = Keys.Back _
        Or e.KeyCode = Keys.Tab _
        Or e.KeyCode = Keys.Enter _
        Or e.KeyCode = Keys.PageDown) And Me.ReadOnly Then
            ' In a read-only box any other key, Delete included, is swallowed before it reaches
            ' KeyPress.
            e.SuppressKeyPress = True
            Exit Sub
        End If


        MoveKeyPressed = False
        ' Here upperCasing means "do not auto-tab". It is set for keys that ValidCharaters
        ' rejects, for movement keys and for keys that type nothing.
        Dim upperCasing As Boolean = False
        'String
        If _InputType = _IType.NoValidation Then
            'se sono stati assegnati elementi validi
            If Not ValidCharaters = "" Then

                ' The key code, not the typed character, is converted. Letter keys always give
                ' "A"–"Z" whatever the Shift state, so ValidCharaters must list letters in
                ' uppercase. The keypad's digit keys give "0"–"9".
                If Not _
                (e.KeyCode = Keys.Left _
                Or e.KeyCode = Keys.Right _
                Or e.KeyCode = Keys.Up _
                Or e.KeyCode = Keys.Down _
                Or e.KeyCode = Keys.Home _
                Or e.KeyCode = Keys.End _
                Or e.KeyCode = Keys.PageUp _
                Or e.KeyCode = Keys.Back _
                Or e.KeyCode = Keys.Tab _
                Or e.KeyCode = Keys.Delete _
                Or e.KeyCode = Keys.Enter _
                Or e.KeyCode = Keys.PageDown) Then
                    'char
                    Dim MyChr As String = ChrW(CInt(e.KeyCode))
                    If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then MyChr = CStr(e.KeyCode - Keys.NumPad0)
                    If CharacterCasing = CharacterCasing.Upper Then
                        MyChr = MyChr.ToUpper
                    End If
                    ' A rejected key is suppressed before KeyPress, and it also blocks auto-tab
                    ' for this keystroke.
                    If Not ValidCharaters.Contains(MyChr) Then
                        e.SuppressKeyPress = True
                        upperCasing = True
                    End If
                Else
                    upperCasing = True
                End If
            End If
            '# Autotab
            ' Keys below Space and from PageUp to Delete (navigation, deletion, Shift, Ctrl, Alt)
            ' type nothing, so they never auto-tab either.
            If e.KeyCode < Keys.Space Or (e.KeyCode >= Keys.PageUp And e.KeyCode <= Keys.Delete) Then upperCasing = True
            ' With MaxLength 50, a typing key queues a Tab once the text holds 49 or more
            ' characters, and the key itself is not suppressed. Only free-text boxes auto-tab
            ' here, and the early exit skips the Up, Down and Enter handling.
            If (Text.Length >= Me.MaxLength - 1) And Me.AutoTab And (Not upperCasing) Then
                SendKeys.Send("{TAB}")
                MoveKeyPressed = True
                Exit Sub
            End If
        End If

        Select Case e.KeyCode
            'TASTO UP
            Case Keys.Up
                'verifica che la cella contenga una data valida
                If _InputType = _IType.Date And Len(Trim(Text)) = 0 And Not Me.AllowEmptyDateTextValue Then
                    If _ErrorBeep Then
                        GoBeep()
                    End If

                    Exit Sub
                End If
                ' Shift+Tab is queued in every mode, so Up moves focus backwards from any kind of
                ' box.
                SendKeys.Send("+{TAB}")
                MoveKeyPressed = True
                Exit Sub

            Case Keys.Enter, Keys.Down
                ' Unlike Up, this ignores AllowEmptyDateTextValue: an empty date box always keeps
                ' focus on Enter or Down.
                If _InputType = _IType.Date And Len(Trim(Text)) = 0 Then
                    If _ErrorBeep Then
                        GoBeep()
                    End If
                    Exit Sub
                Else
                    ' Enter's character is suppressed, so it reaches neither KeyPress nor the
                    ' text.
                    If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True
                    SendKeys.Send("{TAB}")
                    MoveKeyPressed = True
                    Exit Sub
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Runs at run time, and only for Integer and Decimal boxes that hold text; other boxes and
    ''' blank ones are left as they are.
    ''' </summary>
    Private Sub mrTextbox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus

        If Not LicenseManager.UsageMode = LicenseUsageMode.Designtime Then

            Dim buffer As String = Me.Text

            ' Removes the group separators that Validating adds, so Val can read the number. For
            ' example, "1,234.50" becomes " 1234.5". Str$ always uses "." and adds a leading space
            ' to non-negative numbers; a Decimal box then shows DecimalSign in its place.
            If (_InputType = _IType.Decimal Or _InputType = _IType.Integer) AndAlso Not Trim(buffer) = "" Then

                ' With DecimalSign ",", groups are "." and the decimal sign is ",". So "1.234,50"
                ' becomes "1234.50", Val reads 1234.5, and the box shows " 1234,5".
                If cDecimalSign = "." Then
                    buffer = Replace(buffer, ",", "")
                Else
                    buffer = Replace(buffer, ".", "")
                    buffer = Replace(buffer, ",", ".")
                End If

                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                If Me._InputType = _IType.Integer Then
                    ' Integer boxes are rounded half to even on entry, so "2.5" shows as " 2".
                    Me.Text = Str$(Math.Round(Val(buffer), 0))
                Else
                    Me.Text = Replace(Str$(Val(buffer)), ".", cDecimalSign)
                End If

                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)

            End If

        End If

    End Sub


    ''' <summary>
    ''' Selecting the whole text on entry is what lets KeyPress clear it on the first typed key.
    ''' </summary>
    Private Sub mrTextbox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter

        '#verifica se e settato il flag per selezionare il testo all interno del campo
        If Me.IsTextToBeSelected Then
            RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            Me.SelectionStart = 0
            Me.SelectionLength = Len(Me.Text)
            AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Alternates BackColor between BufferColor and LightPink on each tick and stops after the
    ''' fourth tick, counting from intFlash 0. At 250 ms per tick, one flash lasts about a second.
    ''' </summary>
    Private Sub timerFlash_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerFlash.Tick


        If BackColor = BufferColor Then
            BackColor = Color.LightPink
        Else
            BackColor = BufferColor
        End If

        intFlash += 1
        If intFlash > 3 Then
            Me.timerFlash.Enabled = False
            intFlash = 0
        End If
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Normalises the text when the box is left: date boxes go through the mask once more, Integer
    ''' boxes are rounded, and Decimal boxes are formatted with groups and DecimalPlaces decimals.
    ''' Nothing here cancels validation, so focus leaves in every case.
    ''' </summary>
    Private Sub mrTextbox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating

        If Not LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            If _InputType = _IType.Date Then
                '#OCCORRE VERIFICARE CHE NON SIA STATO INSERITO UN VALORE QUALUNQUE VALIDO
                CheckMaskFormat()
            End If

            'se canmpo non deve essere lasciato vuoto non forza lo 0

            If _InputType = _IType.Integer Then

                Dim buffer As String = Me.Text
                ' A blank box stays blank only with NumericEmptyIsNotZero. Otherwise Val reads it
                ' as 0 and the box shows " 0".
                If buffer.Trim = "" And Me._numericEmptyIsNotZero = True Then

                    RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                    Me.Text = ""
                    AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Else
                    If cDecimalSign = "." Then
                        buffer = Replace(buffer, ",", "")
                    Else
                        buffer = Replace(buffer, ".", "")
                        buffer = Replace(buffer, ",", ".")
                    End If

                    RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                    ' Unlike a Decimal box, the Integer text gets no group separators: "1,234.6"
                    ' becomes " 1235".
                    Me.Text = Str$(Math.Round(Val(buffer), 0))
                    AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                End If

            End If

            If _InputType = _IType.Decimal Then

                Dim risultato As String = String.Empty
                Dim buffer As String = Me.Text

                '#se il campo deve essere lasciato vuoto
                If buffer.Trim = "" And Me._numericEmptyIsNotZero = True Then
                    RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                    Me.Text = ""
                    AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                    Exit Sub
                End If

                If cDecimalSign = "." Then
                    buffer = Replace(buffer, ",", "")
                Else
                    buffer = Replace(buffer, ".", "")
                    buffer = Replace(buffer, ",", ".")
                End If

                ' Val stops at the first character it cannot read, so "12abc" counts as 12.
                Dim convdouble As Double = Val(buffer)
                If convdouble < 1 And convdouble > 0 Then
                    buffer = "0" & Trim(Str$(convdouble))
                Else
                    buffer = Trim(Str$(convdouble))
                End If

                If convdouble < 0 Then
                    buffer = Mid(buffer, 2, Len(buffer) - 1)
                End If

                buffer = Replace(buffer, "-", "")

                ' The separators follow DecimalSign, so that GotFocus reads the text back. With "."
                ' they are en-US's: 1234.5 with 2 places gives "1,234.50", and a blank box "0.00".
                Dim formato As New Globalization.NumberFormatInfo With {.NumberDecimalSeparator = DecSeparator, .NumberGroupSeparator = GroupeSeparator}
                If _decimals > 0 Then

                    ' The N format rounds to the given places and keeps a leading minus sign, so
                    ' -1234.567 with 2 places gives "-1,234.57".
                    risultato = convdouble.ToString("N" & _decimals.ToString, formato)

                Else
                    ' With 0 places, Math.Round rounds halves to even before formatting, so 2.5
                    ' gives "2" and 3.5 gives "4".
                    risultato = Math.Round(convdouble, 0).ToString("N0", formato)
                    'problemi forse sulle impostazioni d eploy del programma
                End If

                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = risultato
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If
        End If

    End Sub

    Private Sub mrtextbox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        'TEST BORDER COLOR
        Dim myPen As Pen

        ' Runs only at run time and draws with a 2-pixel pen when BorderColor is not Black.
        If (Not LicenseManager.UsageMode = LicenseUsageMode.Designtime) Then
            If _BorderColor <> Color.Black Then

                myPen = New Pen(_BorderColor, 2)
                e.Graphics.DrawRectangle(myPen, New Rectangle(Me.Location + New Size(1, 1), Me.Size - New Size(2, 2)))
                myPen.Dispose()

            End If

        End If

    End Sub
    Private Sub GoBeep()

    End Sub

    ''' <summary>
    ''' When a date box becomes visible, auto-tab is switched off and an empty box is filled from
    ''' Value unless empty dates are allowed; the button then follows ShowCalendar. When the box is
    ''' hidden, or is not a date box, the button is hidden.
    ''' </summary>
    Private Sub mrTextbox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        If Me.Visible AndAlso _InputType = _IType.Date Then

            btn.TabStop = False

            Me.AutoTab = False  'disattiva la modalita autotab per il caso date
            If Me.Text = "" And Not _allowEmptyDateTextValue Then
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                ' DayFirst's date separator is "/", as in the text the Value setter writes.
                Me.Text = Me.Value.ToString("dd/MM/yyyy", DayFirst)
                If Not Me.Text.Trim = "" Then
                    If IsDayFirstDate(Me.Text) Then
                        ' Reparsing the text drops Value's time of day, so the Now() that the
                        ' constructor set becomes today at midnight.
                        Me._Value = Date.Parse(Me.Text, DayFirst)
                    End If
                End If
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
            End If

            btn.Visible = Me._showCalendar
        Else
            btn.Visible = False

        End If

    End Sub


    ''' <summary>
    ''' Runs after Validating has already masked the text. A blank box becomes today's date unless
    ''' empty dates are allowed, and text that is still not a day-first date is also replaced with
    ''' today. In both cases the caret goes to the end.
    ''' </summary>
    Private Sub mrTextbox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated

        If Me._InputType = _IType.Date Then

            If Me.Text.Trim = "" And Not _allowEmptyDateTextValue Then
                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                ' This branch leaves _Value as it was, unlike the branch below for invalid text.
                Me.Text = Now.Day.ToString("00") & "/" & Now.Month.ToString("00") & "/" & Now.Year.ToString("0000")
                Me.SelectionStart = 10
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Exit Sub
            End If
            '#imposta la data odierna se non valida'
            If Not Me.Text.Trim = "" And Not IsDayFirstDate(Me.Text.Trim) Then

                RemoveHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)
                Me.Text = Now.Day.ToString("00") & "/" & Now.Month.ToString("00") & "/" & Now.Year.ToString("0000")
                Me.SelectionStart = 10
                If Not Me.Text.Trim = "" Then
                    If IsDayFirstDate(Me.Text) Then
                        Me._Value = Date.Parse(Me.Text, DayFirst)
                    End If
                End If
                AddHandler Me.TextChanged, New System.EventHandler(AddressOf Me.numericTexbox_TextChanged)

            End If

        End If

    End Sub


    Private Sub mrTextbox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus

    End Sub

    Private Sub mrTextbox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click


    End Sub

    Private Sub mrTextbox_RightToLeftChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.RightToLeftChanged


    End Sub
End Class
