' Plays a video behind a poster image, with play and pause buttons and a seekable progress bar.
' SetSources stores the border pen, the poster and the URL, and a left click on the poster swaps
' it for the controls and starts playback. Once the media opens, the progress maximum becomes the
' duration in milliseconds, and Tim copies the position into the bar every half second. The
' ticking flag lets mProgress_ValueChanged tell those updates apart from user seeks. MouseTim
' hides the controls five seconds after the last mouse move.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class RVideo
    Friend source As String
    Friend imgsource As System.Windows.Media.Imaging.BitmapSource
    Friend _pen As Pen
    Private ticking As Boolean
    Friend WithEvents Tim As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(0.5)}
    Friend WithEvents MouseTim As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}

    Public Sub New()
        InitializeComponent()
    End Sub

    Sub SetSources(_pen As Pen, imgsource As BitmapSource, url As String)
        source = url
        Me.imgsource = imgsource
        Img.Source = imgsource
        Me._pen = _pen
        ' A null pen gives no stroke and zero inset; a pen of thickness 3 insets RFill by 3 on
        ' every side, so the fill sits inside the border.
        Dim d = If(_pen Is Nothing, 0, _pen.Thickness)
        RStroke.Stroke = If(_pen Is Nothing, Nothing, _pen.Brush)
        RStroke.StrokeThickness = d
        RFill.Margin = New Thickness(d)
    End Sub

    Private Sub Media_MediaEnded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Media.MediaEnded
        If Media.NaturalDuration.HasTimeSpan Then mProgress.Value = mProgress.Maximum
        Tim.Stop()
    End Sub

    Private Sub Media_MediaFailed(sender As Object, e As System.Windows.ExceptionRoutedEventArgs) Handles Media.MediaFailed
        ' A maximum of 0 stops both seeking and timer updates, because both test Maximum > 0.
        mProgress.Maximum = 0
    End Sub

    Private Sub Media_MediaOpened(sender As Object, e As System.Windows.RoutedEventArgs) Handles Media.MediaOpened
        If Media.NaturalDuration.HasTimeSpan Then
            mProgress.Maximum = (Media.NaturalDuration.TimeSpan.TotalMilliseconds)
            Tim.Start()
        Else
            ' Without a known duration, the bar cannot map to a time, so it is disabled the same
            ' way as on failure.
            mProgress.Maximum = 0
        End If

    End Sub

    ''' <summary>
    ''' Values set by Tim_Tick are skipped here, so only other changes set Position.
    ''' </summary>
    Private Sub mProgress_ValueChanged(sender As Object, e As System.EventArgs) Handles mProgress.ValueChanged
        If mProgress.Maximum > 0 AndAlso Not ticking Then
            Media.Position = TimeSpan.FromMilliseconds((mProgress.Value))
            ' Restarts the timer after a seek, because MediaEnded stops it.
            Tim.Start()
        End If

    End Sub

    Private Sub BPlay_Click(sender As Object, e As System.EventArgs) Handles BPlay.Click
        ' The source is set only on the first play; later clicks resume the existing media.
        If Media.Source = Nothing Then Media.Source = New Uri(source)
        Media.Play()
    End Sub

    Private Sub BPause_Click(sender As Object, e As System.EventArgs) Handles BPause.Click
        Media.Pause()

    End Sub

    Private Sub RVideo_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = False Then Media.Pause()
    End Sub

    Private Sub Img_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Img.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then e.Handled = True Else Exit Sub
        Controls.Visibility = Windows.Visibility.Visible
        Img.Visibility = Windows.Visibility.Collapsed
        Try
            ' Addresses starting with http are parsed as absolute; any exception from building the
            ' URI or starting playback is caught here, and the controls stay shown.
            If Not source Is Nothing AndAlso source.Length > 4 AndAlso source.ToLower.StartsWith("http") Then
                Media.Source = New Uri(source, UriKind.Absolute)
            Else
                Media.Source = New Uri(source)
            End If

            Media.Play()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles Tim.Tick
        If mProgress.Maximum > 0 Then
            ' Skipped while the bar holds mouse capture, so the playback position does not
            ' overwrite a drag in progress.
            If Not mProgress.IsMouseCaptureWithin Then
                If Media.NaturalDuration.HasTimeSpan Then
                    ticking = True
                    mProgress.Value = ((Media.Position.TotalMilliseconds))
                    ticking = False
                End If
            End If
        End If

    End Sub

    Private Sub RFill_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles RFill.MouseMove
        ' Stop then Start restarts the 5 second countdown; mouse moves at 0 s and 3 s hide the
        ' controls at 8 s.
        MouseTim.Stop()
        MouseTim.Start()
        Controls.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub MouseTim_Tick(sender As Object, e As System.EventArgs) Handles MouseTim.Tick
        MouseTim.Stop()
        Controls.Visibility = Windows.Visibility.Collapsed
    End Sub

End Class
