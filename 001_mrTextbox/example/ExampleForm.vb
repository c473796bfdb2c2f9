''' <summary>
''' The example program: one labelled mrTextbox for each InputType.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Public Sub New()
        Text = "mrTextbox example"
        ClientSize = New Size(360, 170)

        ' The free-text box turns away every key outside ValidCharaters, so the caption lists
        ' exactly these six characters.
        Dim letters As New mrTextbox.mrTextbox With {.ValidCharaters = "ABC123"}
        AddBox("Free text (A, B, C, 1, 2, 3)", letters)

        ' Range with RangeMin and RangeMax makes the box reject any keystroke that would take the
        ' number outside 1 to 100.
        Dim number As New mrTextbox.mrTextbox With {.InputType = mrTextbox.mrTextbox._IType.Integer}
        number.Range = True
        number.RangeMin = 1
        number.RangeMax = 100
        number.TriangleColor = mrTextbox.mrTextbox._TriColor.Red
        AddBox("Integer (1 to 100)", number)

        Dim amount As New mrTextbox.mrTextbox With {.InputType = mrTextbox.mrTextbox._IType.Decimal}
        amount.BorderColor = Color.Blue
        amount.Flash = True
        AddBox("Decimal", amount)

        Dim day As New mrTextbox.mrTextbox With {.InputType = mrTextbox.mrTextbox._IType.Date}
        day.ShowCalendar = True
        AddBox("Date", day)
    End Sub

    Private Sub AddBox(caption As String, box As mrTextbox.mrTextbox)
        ' Each call adds one label and one box, so half of Controls.Count is the number of rows
        ' already placed. Multiplication binds before \, so the third row (Count 4) gets 15 + 140
        ' \ 2 = 85.
        Dim top As Integer = 15 + 35 * Controls.Count \ 2
        Controls.Add(New Label With {.Text = caption, .Location = New Point(10, top + 3), .Size = New Size(190, 20)})
        box.Location = New Point(210, top)
        box.Size = New Size(130, 24)
        Controls.Add(box)
    End Sub

End Class
