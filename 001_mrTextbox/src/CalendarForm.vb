''' <summary>
''' Shows an always-on-top pop-up month calendar at the given screen point and writes the picked
''' date into the owning mrTextbox. pubCreando stays True until the Shown event fires, so any
''' DateSelected raised while the form is being built or first displayed is ignored. Picking a date
''' sets OK, and Escape or deactivation sets Cancel. Each of these, and validation, hides the form
''' rather than closing it.
''' </summary>
Public Class CalendarForm
    Inherits Form

    Private _calendar As New MonthCalendar
    Private _textBox As TextBox

    Public pubCreando As Boolean = True

    Public Sub New(ByRef parentTextBox As mrTextbox, parentPoint As Point)

        pubCreando = True

        _textBox = parentTextBox
        ShowInTaskbar = False
        Text = "Data"

        Size = New Size(250, 220)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        ControlBox = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        ' KeyPreview routes keys to the form's KeyDown first, so Escape works even while the
        ' calendar has focus.
        KeyPreview = True
        Location = parentPoint

        AddHandler Shown, AddressOf CalendarForm_Shown

        _calendar.Dock = System.Windows.Forms.DockStyle.Fill

        AddHandler _calendar.DateSelected, AddressOf Calendar_DateSelected

        Me.Controls.Add(_calendar)
    End Sub

    Private Sub CalendarForm_Shown(sender As Object, e As EventArgs)
        pubCreando = False
    End Sub

    Private Sub Calendar_DateSelected(sender As Object, e As DateRangeEventArgs)
        If Not pubCreando Then
            ' Writes the date day-first, as the box reads it.
            _textBox.Text = e.Start.ToString("dd'/'MM'/'yyyy")
            DialogResult = DialogResult.OK
            Me.Visible = False
        End If
    End Sub

    Private Sub CalendarForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Hide()
        End If
    End Sub

    Private Sub CalendarForm_Validated(sender As Object, e As EventArgs) Handles Me.Validated
        Hide()
    End Sub

    ''' <summary>
    ''' Clicking outside the pop-up deactivates it, so it cancels and hides just as Escape does.
    ''' </summary>
    Private Sub CalendarForm_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

End Class
