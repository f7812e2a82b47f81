' A box for entering a duration in seconds, with five preset buttons that fill it. User edits
' raise Changed, while SetDuration and SetDurationMultiValue set the preventText flag so that
' their updates raise nothing.
Imports System.Windows.Controls

Public Class AnimtaionDurationSelector
    Public Event Changed As EventHandler

    Friend preventText As Boolean
    Private Sub Txt_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Txt.LostKeyboardFocus
        ' Val keeps only the leading number, so "1.5s" becomes 1.5 and text with no number becomes
        ' 0; this rewrite raises Changed when the text differs.
        Txt.Text = Val(Txt.Text)
    End Sub

    Private Sub Txt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Txt.TextChanged
        If preventText Then Exit Sub
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub B1_Click(sender As Object, e As EventArgs) Handles B1.Click, B2.Click, B3.Click, B4.Click, B5.Click
        ' Copying a preset's label into the box fires TextChanged, which raises Changed.
        Txt.Text = CType(sender, WPFControls.Controls.Button).Text
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub StartFromZero()
        B1.Text = 0
        B2.Text = 0.25
        B3.Text = 0.5
        B4.Text = 1
        B5.Text = 2
    End Sub

    Public Function GetDuration() As TimeSpan
        ' An empty box, as left by SetDurationMultiValue, reads as zero seconds.
        Return TimeSpan.FromSeconds(Val(Txt.Text))
    End Function

    Public Sub SetDurationMultiValue()
        preventText = True
        Txt.Text = ""
        preventText = False
    End Sub

    Public Sub SetDuration(ByVal value As TimeSpan)
        preventText = True
        ' Fix truncates to hundredths rather than rounding, so 1.239 seconds shows as 1.23.
        Txt.Text = Fix(value.TotalSeconds * 100) / 100
        preventText = False
    End Sub
End Class
