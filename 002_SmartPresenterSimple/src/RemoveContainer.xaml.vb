''' <summary>
''' Forwards clicks from two buttons as one click event, passing False for Sremove and True for
''' SBreak.
''' </summary>
Public Class RemoveContainer
    Public Event click(ByVal sender As Object, ByVal break As Boolean)

    Private Sub Sup_Click(sender As Object, e As EventArgs) Handles Sremove.Click
        RaiseEvent click(Me, False)
    End Sub

    Private Sub Sdown_Click(sender As Object, e As EventArgs) Handles SBreak.Click
        RaiseEvent click(Me, True)
    End Sub
End Class
