' Lets the user pick, preview and commit an Editor's background sound. TextBox1 holds the path;
' each change loads it into Media, whose length in seconds becomes the slider range, and moving
' the slider seeks. OK writes the text back to the editor and hides the window.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class BackSoundWin
    Private editor As Editor
    Public Sub New(editor As Editor)
        MyBase.New()
        InitializeComponent()
        Me.editor = editor
        TextBox1.Text = Me.editor.BackSound
    End Sub
    Private Sub BPause_Click(sender As Object, e As EventArgs) Handles BPause.Click
        Media.Pause()
    End Sub

    Private Sub BPlay_Click(sender As Object, e As EventArgs) Handles BPlay.Click
        Media.Play()
    End Sub


    Private Sub Media_MediaOpened(sender As Object, e As RoutedEventArgs) Handles Media.MediaOpened
        ' Whole seconds, rounded by CInt, so a 95.6 s clip gives a maximum of 96; an unknown
        ' duration gives 0, which turns seeking off.
        mProgress.Maximum = CInt(If(Media.NaturalDuration.HasTimeSpan, Media.NaturalDuration.TimeSpan.TotalSeconds, 0))
        Media.Play()
    End Sub
    Private Sub tUrl_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBox1.TextChanged
        ' The Text set in XAML raises this while InitializeComponent is still running, before Media
        ' is set; the constructor sets the text again once it is.
        If Media Is Nothing Then Return
        If TextBox1.Text = "" Then
            Media.Stop()
            Media.Source = Nothing
            ' A zero maximum keeps mProgress_ValueChanged from seeking.
            mProgress.Maximum = 0
        Else
            Media.Stop()
            Try
                Media.Source = New Uri(TextBox1.Text)
            Catch ex As Exception
                ' Text that is not a valid URI throws; the beep signals it and the source is
                ' cleared.
                Beep()
                Media.Source = Nothing
            End Try
        End If
    End Sub
    Private Sub mProgress_ValueChanged(sender As Object, e As EventArgs) Handles mProgress.ValueChanged
        If mProgress.Maximum > 0 Then Media.Position = TimeSpan.FromSeconds(mProgress.Value)
    End Sub

    Private Sub VideoOpen_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Playback stops whenever the window is shown or hidden.
        Media.Stop()
        If e.NewValue = True Then Return
    End Sub

    Private Sub BSelect_Click(sender As Object, e As EventArgs) Handles BSelect.Click
        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.Filter = "Sound Files|*.mp3;*.wav|AllFiles|*.*"
        If openFileDialog1.ShowDialog() = False Then
            Return
        Else
            TextBox1.Text = openFileDialog1.FileName
        End If
    End Sub

    Private Sub Bok_Click(sender As Object, e As EventArgs) Handles Bok.Click
        Dim oldsound As String = editor.BackSound
        editor.BackSound = TextBox1.Text
        ' A change is recorded only when the value really differs, so the history gets no empty
        ' entries.
        If editor.BackSound <> oldsound Then editor.ChangeManager.AddDone(New EditorChange(editor, "Action", "ChangeBackSound", "NewValue", editor.BackSound, "OldValue", oldsound))
        Hide()
    End Sub
End Class
