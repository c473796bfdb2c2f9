''' <summary>
''' Forwards the Click of the four menu items (copy, cut, delete, paste) through one
''' MenueItemClicked event. The clicked item is passed on as sender, so a single handler can tell
''' which action was chosen.
''' </summary>
Public Class mrMenue

    Public Event MenueItemClicked(sender As Object)

    Private Sub mnCopy_Click(sender As System.Object, e As System.EventArgs) Handles mnCopy.Click
        RaiseEvent MenueItemClicked(sender)
    End Sub

    Private Sub mnCut_Click(sender As System.Object, e As System.EventArgs) Handles mnCut.Click
        RaiseEvent MenueItemClicked(sender)
    End Sub

    Private Sub mnDel_Click(sender As System.Object, e As System.EventArgs) Handles mnDel.Click
        RaiseEvent MenueItemClicked(sender)
    End Sub

    Private Sub mnPaste_Click(sender As System.Object, e As System.EventArgs) Handles mnPaste.Click
        RaiseEvent MenueItemClicked(sender)
    End Sub

End Class
