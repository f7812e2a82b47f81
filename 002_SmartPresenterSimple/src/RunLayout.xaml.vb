' Hosts the running presentation: a renderer grid sized to the chosen aspect ratio, plus ribbons
' of navigation, zoom, rotate, capture and close controls that hide themselves. The constructor
' links this control to RRenderer, which every handler then uses to move through the animation
' sequence or to change the current frame. Two dispatcher timers hold the shared state. TimConts
' hides the ribbons after five idle seconds, and a mouse move reopens them. Tim repeats a zoom or
' rotate step every 30 ms while a ribbon button is held, and the ind field selects which step it
' applies.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports WPFControls.Math2D
Imports System.Windows.Media.Effects

Public Class RunLayout

#Region "props/var"
    ''' <summary>
    ''' Hide timer for the ribbons; ShowRibbons restarts it and its tick collapses them. It only
    ''' runs while the control is visible.
    ''' </summary>
    Friend WithEvents TimConts As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}
    ''' <summary>
    ''' Mouse position recorded when the ribbons were last hidden or the control became visible;
    ''' moves are measured against it.
    ''' </summary>
    Private lastP As Point
    Friend _LastWindowContent As UIElement

    Private WithEvents Tim As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Selects the action Tim_Tick repeats; 0 means none, and a tick with 0 stops the timer.
    ''' </summary>
    Dim ind As Integer = 0 '1-4, 1-2 zoom, 3-4 rotate
    Friend _MouseMode As Boolean 'Rotate Cursor
    Friend Imode1, Imode2 As BitmapImage
#End Region

#Region "Inits"
    ''' <summary>
    ''' Focus settings let the control receive the keyboard events handled below.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Focusable = True
        Me.IsTabStop = True
        ' Registers this control with the renderer before LoadMode reads the saved mouse mode.
        RRenderer.RunLayout = Me
        LoadMode()
    End Sub
#End Region

#Region "Handling"
    Private Sub BClose_Click(sender As Object, e As System.EventArgs) Handles BClose.Click
        MainWindowManager.Current.EndPresentation()
    End Sub

    ''' <summary>
    ''' Updates BClose's opacity depending on if the mouse is over it. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdateBCloseOpacity()
        ' Opacity is 1 over the button, 0.5 within the 50-pixel square at the top-right corner,
        ' and 0 elsewhere, so the button appears as the mouse nears it.
        If BClose.IsMouseOver Then
            BClose.Opacity = 1
        Else
            Dim MP As Point = Mouse.GetPosition(Me)
            If MP.X > Me.ActualWidth - 50 AndAlso MP.Y < 50 Then
                BClose.Opacity = 0.5
            Else
                BClose.Opacity = 0
            End If
        End If
    End Sub

    Private Sub RunLayout_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' W/S zoom in and out, and D/A rotate right and left, each by one UpdateRenderFrame step
        ' per key press.
        If e.Key = Key.W Then
            UpdateRenderFrame(True, False)
            e.Handled = True
        ElseIf e.Key = Key.S Then
            UpdateRenderFrame(False, False)
            e.Handled = True
        ElseIf e.Key = Key.D Then
            UpdateRenderFrame(True, True)
            e.Handled = True
        ElseIf e.Key = Key.A Then
            UpdateRenderFrame(False, True)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures we receive keyup events. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunLayout_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        ' A click gives the control keyboard focus so the key handlers keep firing after focus has
        ' moved elsewhere.
        If Me.IsKeyboardFocusWithin = False Then
            Me.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Updates the bClose opacity or shows the ribbons if the mouse was moved enough
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Me_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.PreviewMouseMove
        ' Close-button fading is skipped while any element holds mouse capture, such as a held
        ' zoom button.
        If Mouse.Captured Is Nothing Then
            UpdateBCloseOpacity()   'Show BClose if in region
        End If
        'Show Ribbons
        Dim pos As Point = e.GetPosition(Me)
        ' Each axis has its own 20-pixel threshold: from lastP (100,100), a move to (115,130)
        ' shows the ribbons because Y changed by 30, while (115,110) does not.
        If pos.X > lastP.X + 20 OrElse pos.X < lastP.X - 20 OrElse pos.Y > lastP.Y + 20 OrElse pos.Y < lastP.Y - 20 Then
            ShowRibbons()
        End If
    End Sub
    Private Sub FrontButton_Click(sender As Object, e As System.EventArgs) Handles FrontButton.Click
        If RRenderer Is Nothing Then Exit Sub
        RRenderer.AnimationSeq.Click()
    End Sub
    Private Sub BackButton_Click(sender As Object, e As System.EventArgs) Handles BackButton.Click
        If RRenderer Is Nothing Then Exit Sub
        RRenderer.AnimationSeq.ClickBack()
    End Sub
    Private Sub BFullScreen_Click(sender As Object, e As System.EventArgs) Handles BFullScreen.Click
        If RRenderer Is Nothing Then Exit Sub
        RRenderer.FullScreen = Not RRenderer.FullScreen
    End Sub
    ''' <summary>
    ''' Captures this slide and saves the output to a file.
    ''' </summary>
    Private Sub BCapture_Click(sender As Object, e As System.EventArgs) Handles BCapture.Click
        If RRenderer Is Nothing Then Exit Sub
        Dim usz As New Size(Me.ActualWidth, Me.ActualHeight)
        ' A zero-sized control cannot be rendered, so it beeps and returns before asking for a
        ' file name.
        If usz.Width = 0 OrElse usz.Height = 0 Then Beep() : Exit Sub
        ' The frame is rendered at the control's current size, so the image matches what is on
        ' screen.
        Dim RTB As BitmapSource = RRenderer.GetFrameRTB(usz)
        Dim fsave As New Windows.Forms.SaveFileDialog
        If fsave.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
        Dim PngBitmapEncoder As New PngBitmapEncoder
        PngBitmapEncoder.Frames.Add(BitmapFrame.Create(RTB))
        ' OpenOrCreate keeps an existing file, so SetLength(0) truncates it; otherwise a longer
        ' old file would keep trailing bytes after the new PNG.
        Using filestream As New System.IO.FileStream(fsave.FileName, System.IO.FileMode.OpenOrCreate)
            filestream.SetLength(0)
            PngBitmapEncoder.Save(filestream)
            filestream.Close()
        End Using
        GC.Collect()
    End Sub

#End Region

    ''' <summary>
    ''' Makes sure you can't see things that are outside of the visible area
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunLayout_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        SetRenderAspect()
        ' The idle timer runs only while the control is shown; NewValue is the new visibility as a
        ' Boolean.
        TimConts.IsEnabled = e.NewValue
        If Me.IsVisible = True Then
            ' Resets the movement reference point so the first small move after showing does not
            ' count as a large one.
            lastP = Mouse.GetPosition(Me)
        End If
        ShowRibbons()
    End Sub

    Private Sub RunLayout_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        SetRenderAspect()
    End Sub

    ''' <summary>
    ''' Uses elements from Math2d.vb
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetRenderAspect()
        ' Aspect 1 fits a 4:3 box into the control and aspect 2 a 16:9 box, both through
        ' GetUniformRect; any other value fills the whole control.
        If RRenderer.Aspect = 1 Then '4:3
            Dim b As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
            Dim r As Size = GetUniformRect(b, New Size(4, 3)).Size
            RendererGrid.Width = r.Width
            RendererGrid.Height = r.Height
        ElseIf RRenderer.Aspect = 2 Then '16:9
            Dim b As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
            Dim r As Size = GetUniformRect(b, New Size(16, 9)).Size
            RendererGrid.Width = r.Width
            RendererGrid.Height = r.Height
        Else '16:10
            RendererGrid.Width = Me.ActualWidth
            RendererGrid.Height = Me.ActualHeight
        End If
    End Sub

    Public Property LastWindowContent As UIElement
        Get
            Return _LastWindowContent
        End Get
        Set(value As UIElement)
            _LastWindowContent = value
        End Set
    End Property

#Region "Button Controls and Updates for them"
    ''' <summary>
    ''' Triggers the timer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub B_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BPlus.PreviewMouseDown, BMinus.PreviewMouseDown, BRR.PreviewMouseDown, BRL.PreviewMouseDown
        ' Only the left button starts a repeat; the button's own code, 1 to 4, tells Tim_Tick
        ' whether to zoom in, zoom out, rotate right or rotate left.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            If sender Is BPlus Then
                ind = 1
            ElseIf sender Is BMinus Then
                ind = 2
            ElseIf sender Is BRR Then
                ind = 3
            ElseIf sender Is BRL Then
                ind = 4
            End If
            'Edit: Added target frame
            RRenderer.TargetFrame = RRenderer.GetCurrentFrame
            Tim.Interval = TimeSpan.FromMilliseconds(30)
            Tim.Start()
            ' Capture makes the release arrive at this button even if the pointer has moved off
            ' it.
            DirectCast(sender, System.Windows.Controls.Control).CaptureMouse()
            e.Handled = True
            'Change the picture right away
            Tim_Tick(Tim, Nothing)
        End If
    End Sub
    Private Sub B_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BPlus.PreviewMouseUp, BMinus.PreviewMouseUp, BRR.PreviewMouseUp, BRL.PreviewMouseUp
        ' Acts only when this button holds capture, so a release that started elsewhere is
        ' ignored.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left AndAlso DirectCast(sender, System.Windows.Controls.Control).IsMouseCaptured Then
            ind = 0
            DirectCast(sender, System.Windows.Controls.Control).ReleaseMouseCapture()
            Tim.Stop()
            e.Handled = True
        End If
    End Sub
    Private Sub BPlus_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles BPlus.IsMouseCapturedChanged, BMinus.IsMouseCapturedChanged, BRR.IsMouseCapturedChanged, BRL.IsMouseCapturedChanged
        ' Stops repeating whenever capture is lost in any way, not just on a normal mouse-up.
        If e.NewValue = False Then
            ind = 0
            Tim.Stop()
        End If
    End Sub
    ''' <summary>
    ''' This is trigged by the DispatchTimer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles Tim.Tick
        Dim cFrame As AnimationFrame = RRenderer.TargetFrame
        ' A Scale equal to Nothing (zero) counts as no target set, so it falls back to the current
        ' frame.
        If cFrame.Scale = Nothing Then
            cFrame = RRenderer.GetCurrentFrame()
        End If
        Select Case ind
            Case 1 'Zoom in
                ' Each case stops the running animation first so it cannot overwrite the frame
                ' being set.
                RRenderer.Anim.Stop()
                ' TransX and TransY scale with Scale so the offset grows with the zoom; a frame at
                ' Scale 2 and TransX 40 becomes 2.1 and 42 after one tick.
                cFrame.Scale = cFrame.Scale * 1.05
                cFrame.TransX = cFrame.TransX * 1.05
                cFrame.TransY = cFrame.TransY * 1.05
                RRenderer.GoToFrame(cFrame, 0)
            Case 2 'Zoom out
                RRenderer.Anim.Stop()
                cFrame.Scale = cFrame.Scale / 1.05
                cFrame.TransX = cFrame.TransX / 1.05
                cFrame.TransY = cFrame.TransY / 1.05
                RRenderer.GoToFrame(cFrame, 0)
            Case 3 'Rotate R
                RRenderer.Anim.Stop()
                Dim P1 As Point = New Point(cFrame.TransX, cFrame.TransY)
                cFrame.Rotation = cFrame.Rotation + 5
                ' The translation point goes through GetPointAt around the origin with the same
                ' 5-degree step, so the offset turns together with the rotation.
                P1 = GetPointAt(New Point(0, 0), P1, 5, 1)
                cFrame.TransX = P1.X
                cFrame.TransY = P1.Y
                RRenderer.SetCurrentFrame(cFrame)
                ' Rotation sets the frame directly and stores it as the target, so the next tick
                ' continues from it.
                RRenderer.TargetFrame = cFrame
            Case 4 'Rotate L
                RRenderer.Anim.Stop()
                Dim P1 As Point = New Point(cFrame.TransX, cFrame.TransY)
                cFrame.Rotation = cFrame.Rotation - 5
                P1 = GetPointAt(New Point(0, 0), P1, -5, 1)
                cFrame.TransX = P1.X
                cFrame.TransY = P1.Y
                RRenderer.SetCurrentFrame(cFrame)
                RRenderer.TargetFrame = cFrame
            Case Else
                ind = 0
                Tim.Stop()
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Updates the size of the squares.
    ''' </summary>
    ''' <param name="Increase"></param>
    ''' <param name="rotate"></param>
    ''' <remarks></remarks>
    Function UpdateRenderFrame(ByVal Increase As Boolean, ByVal rotate As Boolean)
        ' W/S zoom steps use a factor of 1.1, larger than the 1.05 held-button steps, and start
        ' from TargetFrame like Tim_Tick.
        Dim cFrame As New AnimationFrame
        If rotate = False Then
            Dim L As AnimationFrame = RRenderer.TargetFrame
            If L.Scale = Nothing Then
                L = RRenderer.GetCurrentFrame()
            End If
            If Increase = True Then
                RRenderer.Anim.Stop()
                L.Scale = L.Scale * 1.1
                L.TransX = L.TransX * 1.1
                L.TransY = L.TransY * 1.1
                RRenderer.GoToFrame(L, 0)
            Else
                RRenderer.Anim.Stop()
                L.Scale = L.Scale / 1.1
                L.TransX = L.TransX / 1.1
                L.TransY = L.TransY / 1.1
                RRenderer.GoToFrame(L, 0)
            End If
        Else
            ' The keyboard rotate step always starts from the current frame and not from
            ' TargetFrame.
            Dim L As AnimationFrame = RRenderer.GetCurrentFrame()
            RRenderer.Anim.Stop()
            Dim P1 As Point = New Point(L.TransX, L.TransY)
            ' Increase chooses +5 degrees and otherwise -5, with the same angle given to
            ' GetPointAt for the offset.
            L.Rotation = L.Rotation + If(Increase = True, 5, -5)
            P1 = GetPointAt(New Point(0, 0), P1, If(Increase = True, 5, -5), 1)
            L.TransX = P1.X
            L.TransY = P1.Y
            RRenderer.SetCurrentFrame(L)
            RRenderer.TargetFrame = L
        End If
    End Function
    Private Sub BOverview_Click(sender As Object, e As System.EventArgs) Handles BOverview.Click
        RRenderer.GoToOverview()
    End Sub


    ''' <summary>
    ''' Shows the ribbons and restarts the timer for hiding them
    ''' </summary>
    ''' <remarks></remarks>
    Sub ShowRibbons()
        RightRibbon.Visibility = System.Windows.Visibility.Visible
        LowerRibbon.Visibility = System.Windows.Visibility.Visible
        ' Stop followed by Start restarts the full five-second countdown.
        TimConts.Stop()
        TimConts.Start()
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub
    Private Sub TimConts_Tick(sender As Object, e As EventArgs) Handles TimConts.Tick
        ' While the mouse is over either ribbon they stay shown, and the timer ticks again five
        ' seconds later.
        If RightRibbon.IsMouseOver OrElse LowerRibbon.IsMouseOver Then
            Exit Sub
        End If
        TimConts.Stop()
        RightRibbon.Visibility = System.Windows.Visibility.Collapsed
        LowerRibbon.Visibility = System.Windows.Visibility.Collapsed
        ' Hiding the ribbons also hides the cursor; ShowRibbons sets the arrow again.
        Me.Cursor = System.Windows.Input.Cursors.None
        If Me.IsVisible = True Then
            ' Stores the hiding position so the next mouse move is measured from here.
            lastP = Mouse.GetPosition(Me)
        End If
    End Sub

    Public Property MouseMode As Boolean
        Get
            Return _MouseMode
        End Get
        Set(value As Boolean)
            ' An unchanged value returns early, so the setting is not written again and the icon
            ' is not reloaded.
            If Me._MouseMode = value Then Exit Property
            _MouseMode = value
            ' Setting this property saves the new mode to AppSettings.
            AppSettings.MouseClickMode = MouseMode
            RefreshMModeButton()
        End Set
    End Property

    'On current settings, don't do rotate on shift, handle the event (MouseDown)
    ''' <summary>
    ''' Returns the current mouse mode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetcurrentMouseMode() As Boolean
        ' Holding Shift inverts the stored mode for as long as it is held.
        If IsShiftPressed() Then Return Not _MouseMode
        Return _MouseMode
    End Function

    Sub LoadMode()
        ' Sets the field directly instead of the property so loading does not write the value back
        ' to the settings.
        _MouseMode = AppSettings.MouseClickMode
        RefreshMModeButton()
    End Sub

    Sub RefreshMModeButton()
        ' Each icon is loaded the first time it is needed and then reused; Imode1 shows mode False
        ' and Imode2 shows mode True.
        If Imode1 Is Nothing Then
            Imode1 = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/rightleft.png"))
        End If
        If Imode2 Is Nothing Then
            Imode2 = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/screenobject.png"))
        End If
        If _MouseMode = False Then
            BMMode.Image = Imode1
        Else
            BMMode.Image = Imode2
        End If
    End Sub

    Private Sub BMMode_Click(sender As Object, e As System.EventArgs) Handles BMMode.Click
        MouseMode = Not _MouseMode
    End Sub

    ''' <summary>
    ''' Handles keypress events
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Me_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' Left and Up go back in the sequence, and Right and Down go forward.
        If e.Key = Input.Key.Left Then
            e.Handled = True
            RRenderer.AnimationSeq.ClickBack()
        ElseIf e.Key = Input.Key.Right Then
            e.Handled = True
            RRenderer.AnimationSeq.Click()
        ElseIf e.Key = Input.Key.Up Then
            e.Handled = True
            RRenderer.AnimationSeq.ClickBack()
        ElseIf e.Key = Input.Key.Down Then
            e.Handled = True
            RRenderer.AnimationSeq.Click()
        ElseIf e.Key = Input.Key.Escape Then
            ' Escape ends the presentation but, unlike the arrow keys, leaves the event unhandled.
            MainWindowManager.Current.EndPresentation()
        End If
    End Sub

    Private Sub logoArea_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles logoArea.MouseDown
        ' Opens the address that URL builds for "index.php" through the shell's default handler.
        System.Diagnostics.Process.Start((URL("index.php")))
    End Sub
End Class
