Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts mrTextbox controls on a shown form, in a day-first culture, and raises the control's own
''' events through its protected On... methods.
''' </summary>
Public MustInherit Class ShownBox
    Implements IDisposable

    Protected ReadOnly Form As New Form With {.ClientSize = New Size(300, 200), .StartPosition = FormStartPosition.Manual, .Location = New Point(100, 100)}

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
    End Sub

    Protected Function Shown(Optional type As mrTextbox._IType = mrTextbox._IType.NoValidation, Optional showCalendar As Boolean = False) As mrTextbox
        Dim box As New mrTextbox With {.InputType = type, .ShowCalendar = showCalendar, .Location = New Point(10, 10), .Width = 150}
        Form.Controls.Add(box)
        Form.Show()
        Application.DoEvents()
        Return box
    End Function

    Protected Shared Function Raise(Of T)(target As Control, method As String, e As T) As T
        target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {e})
        Return e
    End Function

    Protected Shared Function KeyDown(box As Control, key As Keys) As KeyEventArgs
        Return Raise(box, "OnKeyDown", New KeyEventArgs(key))
    End Function

    Protected Shared Function KeyPress(box As Control, ch As Char) As KeyPressEventArgs
        Return Raise(box, "OnKeyPress", New KeyPressEventArgs(ch))
    End Function

    ''' <summary>Types letters and digits as the native box would: what passes the events goes in at the caret.</summary>
    Protected Shared Sub Type(box As TextBox, text As String)
        For Each ch As Char In text
            If Not KeyDown(box, CType(AscW(Char.ToUpper(ch)), Keys)).SuppressKeyPress Then
                Dim e As KeyPressEventArgs = KeyPress(box, ch)
                If Not e.Handled AndAlso e.KeyChar <> Chr(0) Then box.SelectedText = e.KeyChar
            End If
        Next
    End Sub

    Protected Shared Sub Validate(box As Control)
        Raise(box, "OnValidating", New ComponentModel.CancelEventArgs())
        Raise(box, "OnValidated", EventArgs.Empty)
    End Sub

    ''' <summary>Pumps messages until the condition holds, for at most five seconds.</summary>
    Protected Shared Function PumpUntil(condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(5)
        Do Until condition() OrElse Now > limit
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    ''' <summary>The colour on the screen at a point of the box's client area.</summary>
    Protected Shared Function ScreenPixel(box As Control, x As Integer, y As Integer) As Color
        Dim p As Point = box.PointToScreen(New Point(x, y))
        Using shot As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(p, Point.Empty, shot.Size)
            End Using
            Return shot.GetPixel(0, 0)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

End Class
