' Runs a small feedback window where the user picks a rating of one to five stars, types text and
' posts both to a server. StarsCount holds the committed rating. Hovering a star only previews it
' by redrawing opacities, leaving restores the committed state, and clicking commits through
' SetStars. Submitting checks the login details and the rating, posts the form, and shows the
' server's reply or an error text before closing. Dragging on Grid1 with the left button moves the
' window.
Imports System.Windows
Imports WPFControls

Public Class RateApp


    Friend StarsCount As Integer = 0
    Dim P As Point
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub SetStars(count As Integer)
        StarsCount = count
        SetStarsOpacity(StarsCount)
    End Sub

    Public Sub SetStarsOpacity(count As Integer)
        ' The count is clamped to 0..5. Star n gets full opacity when count is at least n and is
        ' dimmed to 0.3 otherwise, so a count of 3 lights BR1 to BR3 and dims BR4 and BR5.
        If count > 5 Then count = 5
        If count < 0 Then count = 0

        If count > 0 Then
            BR1.Opacity = 1
        Else : BR1.Opacity = 0.3
        End If

        If count > 1 Then
            BR2.Opacity = 1
        Else : BR2.Opacity = 0.3
        End If

        If count > 2 Then
            BR3.Opacity = 1
        Else : BR3.Opacity = 0.3
        End If

        If count > 3 Then
            BR4.Opacity = 1
        Else : BR4.Opacity = 0.3
        End If

        If count > 4 Then
            BR5.Opacity = 1
        Else : BR5.Opacity = 0.3
        End If

    End Sub

    Private Sub BSubmit_Click(sender As Object, e As System.EventArgs) Handles BSubmit.Click
        If LogWindow.GetUser <> "" And LogWindow.GetMail <> "" Then

        Else : MsgBox("Please Log in to write Feedback") : Exit Sub
        End If


        ' StarsCount stays 0 until a star is clicked, so this blocks submitting without a rating.
        If StarsCount > 5 Or StarsCount < 1 Then MsgBox("Please add stars to your feedback") : Exit Sub

        Dim name As String = Utility.URL("feed_back.php")
        Dim client = New System.Net.WebClient()
        Dim values = New System.Collections.Specialized.NameValueCollection()
        values.Add("user", AppSettings.user)
        values.Add("mail", AppSettings.mail)
        values.Add("stars", StarsCount)
        values.Add("version", Utility.Version)
        values.Add("feed", TextBox1.Text)

        Dim response As Byte()
        Dim resp As String
        Try

            ' Posts the values as an HTML form. Any exception, including a network error, is
            ' replaced by a fixed message, so a reply is still shown and the window still closes.
            response = client.UploadValues(name, "POST", values)
            resp = System.Text.Encoding.UTF8.GetString(response)

        Catch ex As Exception
            resp = "Unable to send data to server."
        End Try

        MsgBox(resp)
        Close()
    End Sub

    Private Sub BR_MouseEnter(sender As Object, e As System.EventArgs) Handles BR5.MouseEnter, BR4.MouseEnter, BR3.MouseEnter, BR2.MouseEnter, BR1.MouseEnter

        If BR1 Is sender Then
            SetStarsOpacity(1)
        ElseIf BR2 Is sender Then
            SetStarsOpacity(2)
        ElseIf BR3 Is sender Then
            SetStarsOpacity(3)
        ElseIf BR4 Is sender Then
            SetStarsOpacity(4)
        ElseIf BR5 Is sender Then
            SetStarsOpacity(5)
        End If
    End Sub

    Private Sub BR_MouseLeave(sender As Object, e As System.EventArgs) Handles BR5.MouseLeave, BR4.MouseLeave, BR3.MouseLeave, BR2.MouseLeave, BR1.MouseLeave
        ' Restores the committed rating after a hover preview.
        SetStarsOpacity(StarsCount)
    End Sub

    Private Sub BR_Click(sender As Object, e As EventArgs) Handles BR1.Click, BR2.Click, BR3.Click, BR4.Click, BR5.Click
        If BR1 Is sender Then
            SetStars(1)
        ElseIf BR2 Is sender Then
            SetStars(2)
        ElseIf BR3 Is sender Then
            SetStars(3)
        ElseIf BR4 Is sender Then
            SetStars(4)
        ElseIf BR5 Is sender Then
            SetStars(5)
        End If
    End Sub

    Private Sub BClose_Click(sender As Object, e As EventArgs) Handles BClose.Click
        Me.Close()
    End Sub

    Private Sub Grid1_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid1.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            ' Remembers where the window was grabbed, relative to the window. Capturing the mouse
            ' keeps move events arriving when the cursor leaves Grid1.
            P = e.GetPosition(Me)
            Grid1.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub Grid1_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Grid1.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso Grid1.IsMouseCaptured Then
            Dim P2 = e.GetPosition(Me)
            ' This is the offset from the grab point. Pressed at (10, 10) and now at (15, 12), the
            ' window moves by (5, 2), after which the grab point is again at (10, 10) inside it.
            P2 -= P
            Me.Left += P2.X
            Me.Top += P2.Y
            e.Handled = True
        End If
    End Sub

    Private Sub Grid1_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid1.MouseUp
        If e.ChangedButton = Input.MouseButton.Left Then
            ' Releasing capture ends dragging, because MouseMove acts only while the grid holds
            ' the capture.
            Grid1.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub
End Class
