' Dialog that collects a user name and e-mail and stores them in AppSettings together with the
' shared HDD value. GetUser and GetMail return the stored values only while HDD still equals the
' stored one. ShowLog opens an empty dialog, while EditLogData pre-fills the fields and keeps a
' StartPage so its user text is refreshed after saving or clearing. The window is dragged by its
' grid using mouse capture.
Imports System.Windows.Media.Animation
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports System.Security.Cryptography


Public Class LogWindow

    ''' <summary>
    ''' Compared against AppSettings.hdd by GetUser and GetMail, and written to it by BOk_Click.
    ''' </summary>
    Public Shared HDD As String
    Private m_StartPage As StartPage
    Private P As Point

    Public Shared Function GetUser() As String

        If HDD = AppSettings.hdd Then
            Return AppSettings.user
        Else
            Return ""
        End If

    End Function
    Public Shared Function GetMail() As String

        If HDD = AppSettings.hdd Then
            Return AppSettings.mail
        Else
            Return ""
        End If

    End Function

    Public Shared Sub ShowLog()
        Dim w As New LogWindow
        w.ShowDialog()

    End Sub
    Public Shared Sub EditLogData(startPage As StartPage)
        Dim w As New LogWindow
        ' Set only here, so the StartPage refresh in the click handlers happens only for dialogs
        ' opened through EditLogData.
        w.m_StartPage = startPage
        w.tName.Text = AppSettings.user
        w.tMail.Text = AppSettings.mail
        w.ShowDialog()

    End Sub

    Private Sub BOk_Click(sender As Object, e As EventArgs) Handles BOk.Click
        If Trim(tName.Text) = "" Then
            MsgBox("Please Enter Your Name.")
            Exit Sub
        End If

        If Trim(tMail.Text) = "" Then
            MsgBox("Please Enter Your e-mail.")
            Exit Sub
        End If

        ' Storing HDD with the details makes later GetUser and GetMail calls match while HDD is
        ' unchanged.
        AppSettings.hdd = HDD
        AppSettings.user = Trim(tName.Text)
        AppSettings.mail = Trim(tMail.Text)

        If m_StartPage IsNot Nothing Then
            m_StartPage.UpdatetUserText()
        End If

        Close()

    End Sub

    Private Sub Banoynm_Click(sender As Object, e As EventArgs) Handles Banoynm.Click

        AppSettings.hdd = ""
        AppSettings.user = ""
        AppSettings.mail = ""

        If m_StartPage IsNot Nothing Then
            m_StartPage.UpdatetUserText()
        End If

        Close()

    End Sub

    Private Sub BClose_Click(sender As Object, e As EventArgs) Handles BClose.Click
        Close()
    End Sub

    Private Sub Grid1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Grid1.MouseDown

        If e.ChangedButton = Input.MouseButton.Left Then
            ' Remembers the cursor offset inside the window; capture keeps MouseMove arriving even
            ' if the pointer leaves the grid.
            P = e.GetPosition(Me)
            Grid1.CaptureMouse()
            e.Handled = True
        End If

    End Sub

    Private Sub Grid1_MouseMove(sender As Object, e As MouseEventArgs) Handles Grid1.MouseMove

        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso Grid1.IsMouseCaptured Then
            Dim po As Point = e.GetPosition(Me)
            ' Offset from the grab point: with P=(10,5) and the cursor at (14,8), the window moves
            ' 4 right and 3 down, which puts the offset back at P.
            po -= P
            Left += po.X
            Top += po.Y
            e.Handled = True
        End If

    End Sub

    Private Sub Grid1_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Grid1.MouseUp

        If e.ChangedButton = Input.MouseButton.Left Then
            Grid1.ReleaseMouseCapture()
            e.Handled = True
        End If

    End Sub


End Class
