' Turns four reorder buttons into one Click event with an action code (0 forward, 1 backward, 2 to
' front, 3 to back), and the listener performs the move.
Imports System.Windows.Input

Public Class EditorReOrder
    Public Delegate Sub ClickEventHandler([sneder] As Object, action As Integer)
    Public Event Click As ClickEventHandler
    Public Editor As Editor

    Private Sub SB_Click(sender As Object, e As EventArgs) Handles SB.Click
        RaiseEvent Click(Me, 1)
    End Sub

    Private Sub SF_Click(sender As Object, e As EventArgs) Handles SF.Click
        RaiseEvent Click(Me, 0)
    End Sub

    Private Sub STB_Click(sender As Object, e As EventArgs) Handles STB.Click
        RaiseEvent Click(Me, 3)
    End Sub

    Private Sub STF_Click(sender As Object, e As EventArgs) Handles STF.Click
        RaiseEvent Click(Me, 2)
    End Sub


    ''' <summary>
    ''' Marking the press handled stops it bubbling up to parent elements.
    ''' </summary>
    Private Sub BBack_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles BBack.MouseDown
        e.Handled = True
    End Sub
End Class
