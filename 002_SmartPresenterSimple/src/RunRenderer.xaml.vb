' Shows the run items of a presentation in a canvas that can be panned, zoomed and rotated. The
' view is four numbers, Scale, Roation, TransX and TransY, held in fields and pushed into the
' VScale, VRotate and VTrans transforms. A mouse drag pans or, with Ctrl held, rotates, and the
' wheel zooms. GoToFrame stores a TargetFrame and a mode and starts the FreeAnimation. On each
' tick AProg runs one Play routine, which blends from the StartFrame captured in AStarted and
' writes the result through SetCurrentFrame. Loading copies editor items into run items and links
' related items by index. StartSequence builds the click sequence of effects, and clicks then step
' through it.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.IO
Imports WPFControls.MediaImport
Imports System.Windows.Input
Imports WPFControls
Imports SmartPresenterSimple.AnimationFrame
Imports SmartPresenterSimple.NotChanging
Partial Public Class RunRenderer
    Inherits System.Windows.Controls.UserControl
    Implements IRunRenderer
    Public Event Click As EventHandler
    ''' <summary>
    ''' The constructor wires the drawing layers before anything is shown. The brush over
    ''' BackRenderer is what CaptureCurrentRender paints from, so it must exist before the first
    ''' capture.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        vb = New Media.VisualBrush(BackRenderer)
        ' The groups go into GridBackRenderer in a fixed order: white, then background, then grid.
        ' Each later group draws over the earlier ones.
        LoadGridAndBackAndWhite()

        ' BackDrawing is a white fill whose RectangleGeometry starts empty. Putting it inside
        ' WhiteBack places it at the bottom of the layer stack.
        WhiteBack.Children.Add(BackDrawing)
        ' Add any initialization after the InitializeComponent() call.
        Me.Focusable = True
        ' Being focusable lets RR_MouseDown take keyboard focus on a press. Turning off tab stops
        ' keeps the control out of the Tab order.
        Me.IsTabStop = False
    End Sub
    Friend _RunLayout As RunLayout
    Public Property RunLayout As RunLayout
        Get
            Return _RunLayout
        End Get
        Set(ByVal value As RunLayout)
            _RunLayout = value
            ' A new layout is asked to apply its aspect at once. The Aspect setter makes the same
            ' call, so either change refreshes the layout.
            If _RunLayout IsNot Nothing Then _RunLayout.SetRenderAspect()
        End Set
    End Property
#Region "Sound"

    ''' <summary>
    ''' It is declared WithEvents so that BackSoundPlayer_MediaEnded can loop the sound.
    ''' </summary>
    Public WithEvents BackSoundPlayer As Media.MediaPlayer = New Media.MediaPlayer

    Friend _BackSound As String

    Public Property BackSound As String
        Get
            Return _BackSound
        End Get
        Set(value As String)
            _BackSound = value
            ' Changing the path only closes the player. The new file is opened later by
            ' OpenSoundPlayer, which StartSequence calls at its end.
            CloseBackSoundPlayer()
        End Set
    End Property
    ''' <summary>
    ''' The player is closed first so that a running sound stops before the new source opens. Errors
    ''' from both steps are swallowed. A path of Nothing or an invalid one makes New Uri throw, so
    ''' the player just stays closed with no error.
    ''' </summary>
    Public Sub OpenSoundPlayer(play As Boolean)
        Try

            BackSoundPlayer.Close()
        Catch ex As Exception

        End Try

        ' Opening and playing share one Try block. If the open fails, play is never reached.
        Try
            BackSoundPlayer.Open(New Uri(_BackSound))
            If play Then BackSoundPlayer.Play()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub CloseBackSoundPlayer()
        Try

            BackSoundPlayer.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' While the renderer is visible, the sound loops by rewinding to zero and playing again. When
    ''' hidden, the sound ends after one pass.
    ''' </summary>
    Private Sub BackSoundPlayer_MediaEnded(sender As Object, e As EventArgs) Handles BackSoundPlayer.MediaEnded
        If Me.IsVisible Then
            BackSoundPlayer.Position = TimeSpan.Zero
            BackSoundPlayer.Play()
        End If
    End Sub
    ''' <summary>
    ''' Hiding the renderer closes the player. Sound comes back only when OpenSoundPlayer runs
    ''' again.
    ''' </summary>
    Private Sub PreviewRenderer_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = False Then
            CloseBackSoundPlayer()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' The preview event fires before child items see the press, so the renderer takes focus even
    ''' when a child handles the click.
    ''' </summary>
    Private Sub RR_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If Me.IsKeyboardFocused = False Then
            Me.Focus()
        End If
    End Sub
    ''' <summary>
    ''' p is the pointer position that the next pan delta is measured from. It moves on every pan
    ''' step.
    ''' </summary>
    Friend p As Point
    ''' <summary>
    ''' Lp is the pointer position from the last move. Ctrl-rotation measures its angle step from
    ''' it.
    ''' </summary>
    Friend Lp As Point
    ''' <summary>
    ''' RenderPoint is the pointer in Renderer (content) coordinates. Back_PreviewMouseMove keeps it
    ''' current.
    ''' </summary>
    Friend RenderPoint As Point
    ''' <summary>
    ''' Starting a drag stops any running frame animation, so the drag does not fight it. Capturing
    ''' the mouse keeps move and up events coming here even outside the bounds. The method is public
    ''' through the interface, so others can start a drag from a point they pass in.
    ''' </summary>
    Public Sub BeginMouseDown(startPoint As Windows.Point) Implements IRunRenderer.BeginMouseDown
        p = startPoint
        Lp = p
        moved = False
        IsLastRotate = False
        ' Stopping Anim here leaves TargetFrame as it was. The next wheel step then starts again
        ' from the current view, through UpdateTargetFrame.
        Anim.Stop()
        Me.CaptureMouse()
        moved = False
    End Sub
    Private Sub Back_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            BeginMouseDown(e.GetPosition(Me))
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' moved tells a click from a drag. Back_MouseUp counts a left release as a click only while
    ''' moved is False.
    ''' </summary>
    Friend moved As Boolean = False
    Friend IsLastRotate As Boolean = False
    Private Sub Back_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            ' Any change from the press point counts as a drag, even one pixel, because there is
            ' no threshold.
            If moved = False Then
                Dim newPoint = e.GetPosition(Me)
                If p <> newPoint Then
                    moved = True
                End If
            End If
            If moved Then

                ' Ctrl rotation works in three steps. It finds the content point that sits at the
                ' transform origin, adds the change in pointer angle around the control centre to
                ' the rotation, and then picks the translation that keeps that content point in
                ' place.
                If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.RightCtrl) OrElse System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.LeftCtrl) Then

                    Dim center As New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)

                    ' The translation is undone, then the scale, then the rotation. That gives the
                    ' content point at the origin in unscaled, unrotated units.
                    Dim olCenterPoint As New Point(-Me.TransX, -Me.TransY)

                    olCenterPoint.X /= Me.Scale
                    olCenterPoint.Y /= Me.Scale

                    Dim O As New Point
                    olCenterPoint = WPFControls.Math2D.GetPointAt(O, olCenterPoint, -Me.Roation, 1)

                    ' Both angles are measured around the control centre. The step is the angle
                    ' swept from the previous move position to the current one.
                    Dim lastAngle = WPFControls.Math2D.GetAngle(center, Lp)
                    Dim newAngle = WPFControls.Math2D.GetAngle(center, e.GetPosition(Me))
                    ' Adding 360 keeps a step across the 0/360 seam from going negative. For
                    ' example, last 350 and new 10 gives 10+360-350 = 20 degrees. Roation is never
                    ' wrapped, so it keeps growing up to the setter's clamp.
                    newAngle += 360
                    newAngle -= lastAngle

                    Roation += newAngle

                    ' The stored point is scaled and turned by the new rotation. The centre is
                    ' added, and then taken off again on the next step, so Trans ends up as minus
                    ' the rotated, scaled point.
                    Dim newCenterPoint = New Point(olCenterPoint.X * Scale, olCenterPoint.Y * Scale)

                    O = New Point(0, 0)
                    newCenterPoint = WPFControls.Math2D.GetPointAt(O, newCenterPoint, Roation, 1)
                    newCenterPoint = newCenterPoint + New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)

                    ' Setting Trans after Roation matters: the translation found here only keeps
                    ' the pivot fixed under the rotation that was just applied.
                    Trans = New Point(center.X - newCenterPoint.X, center.Y - newCenterPoint.Y)

                    IsLastRotate = True
                Else
                    ' After a rotate step, pan starts again from the current pointer. Without
                    ' this, releasing Ctrl would make the view jump by the whole distance moved
                    ' while rotating.
                    If IsLastRotate Then
                        p = e.GetPosition(Me)
                        Lp = p
                        IsLastRotate = False
                    End If
                    ' Pan adds the pointer delta since p to the translation. For example, a press
                    ' at (100,100) followed by a move to (110,95) adds 10 to TransX and −5 to
                    ' TransY.
                    TransX += e.GetPosition(Me).X - p.X
                    TransY += e.GetPosition(Me).Y - p.Y
                    p = e.GetPosition(Me)
                End If
                ' Lp is updated in both branches, so a rotation that starts mid-drag measures from
                ' the latest position.
                Lp = e.GetPosition(Me)
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The release is handled only when nothing holds the mouse or this control holds it. A release
    ''' that ends another element's capture is ignored.
    ''' </summary>
    Private Sub Back_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If Mouse.Captured Is Nothing OrElse
            Object.ReferenceEquals(Me, System.Windows.Input.Mouse.Captured) Then
            ' With no capture, no drag can have been running here, so a stale moved flag is
            ' cleared before the click test.
            If Mouse.Captured Is Nothing Then moved = False
            If e.ChangedButton = Input.MouseButton.Left Then
                Me.ReleaseMouseCapture()
                e.Handled = True
                ' A left release without movement is a click. The sequence advances unless the
                ' layout is in mouse mode, and the Click event is raised either way. RunLayout
                ' must be set here, because it is dereferenced.
                If moved = False Then
                    If Me.RunLayout.MouseMode = False Then
                        AnimationSeq.Click()

                    End If


                    RaiseEvent Click(Me, Nothing)
                End If
                moved = False
            ElseIf e.ChangedButton = Input.MouseButton.Right Then
                ' A right release steps the sequence back, with the same mouse-mode test as the
                ' left click. It does not raise Click.
                If Me.RunLayout.MouseMode = False Then
                    AnimationSeq.ClickBack()
                End If
            End If
        End If
    End Sub
    Private Sub Back_IsMouseCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue Then
        End If
    End Sub

    Private Sub Back_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Back.PreviewMouseMove
        ' This runs as a preview, so RenderPoint is current before any child handles the move.
        RenderPoint = e.GetPosition(Renderer)
    End Sub
    ''' <summary>
    ''' MaxScale limits Scale to the range 1/MaxScale..MaxScale, which is 0.004..250. The MaxTrans
    ''' initializer also reads it.
    ''' </summary>
    Public MaxScale As Double = 250
    ''' <summary>
    ''' The wheel zooms toward the pointer. The content point under the cursor stays under it,
    ''' because the new translation is solved for that point. The wheel is ignored while a
    ''' transition animation is running.
    ''' </summary>
    Private Sub Back_MouseWheel(sender As System.Object, e As System.Windows.Input.MouseWheelEventArgs) Handles Me.MouseWheel
        If CurrentAnimation IsNot Nothing Then
            e.Handled = True
            Exit Sub
        End If
        Dim Tframe As New AnimationFrame

        ' Reading TargetFrame after refreshing it means that wheel steps taken during a running
        ' zoom build on the goal, not on the half-way view. Fast scrolling therefore compounds.
        UpdateTargetFrame()
        Dim md = e.GetPosition(Renderer)
        Dim db = e.GetPosition(Back)


        ' Each notch divides or multiplies by 1 − ZoomSpeed. With the default 0.2, scale 1 goes to
        ' 1.25 on zoom in and to 0.8 on zoom out.
        If e.Delta > 0 Then
            Tframe.Scale = TargetFrame.Scale / (1 - _ZoomSpeed)
        ElseIf e.Delta < 0 Then
            Tframe.Scale = TargetFrame.Scale * (1 - _ZoomSpeed)
        End If
        ' The clamp matches the Scale setter. It is applied here as well so that the translation
        ' below is computed for the scale that will really be used.
        Tframe.Scale = Math.Max(Math.Min(Tframe.Scale, MaxScale), 1 / MaxScale)
        ' Values near 1 snap to exactly 1, so the original size can be reached again. For example,
        ' 0.85 / 0.8 = 1.0625 snaps to 1.
        If Tframe.Scale < 1.1 AndAlso Tframe.Scale > 0.9 Then
            Tframe.Scale = 1
        End If
        ' md is in content coordinates. Scaling it, rotating it by the current rotation and adding
        ' Back's centre gives where it would land with zero translation.
        Dim newCenterPoint = New Point(md.X * Tframe.Scale, md.Y * Tframe.Scale)

        Dim O As New Point
        newCenterPoint = WPFControls.Math2D.GetPointAt(O, newCenterPoint, Roation, 1)
        newCenterPoint = newCenterPoint + New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)

        ' The translation is the gap between the pointer in Back and that landing spot, so the
        ' pointed-at content stays under the cursor.
        Tframe.TransX = db.X - newCenterPoint.X
        Tframe.TransY = db.Y - newCenterPoint.Y

        Tframe.Rotation = TargetFrame.Rotation

        ' Mode 0 with step 0.025 finishes in 40 ticks of the 10 ms timer.
        GoToFrame(Tframe, 0, 0.025)

        e.Handled = True

    End Sub
    Private Sub RunRenderer_Click(sender As Object, e As System.EventArgs) Handles Me.Click
    End Sub
    Friend _Scale As Double = 1
    Public Property Scale As Double Implements IRunRenderer.Scale
        Get
            Return _Scale
        End Get
        Set(value As Double)

            ' Infinite or NaN input becomes 0, which the lower clamp then raises to 1/MaxScale.
            If Double.IsInfinity(value) Then
                value = 0
            End If

            If Double.IsNaN(value) Then
                value = 0
            End If

            If value > MaxScale Then
                value = MaxScale
            End If
            If value < 1 / MaxScale Then
                value = 1 / MaxScale
            End If
            ' An unchanged value returns before any transform update or event, so setting the same
            ' scale repeatedly costs nothing.
            If _Scale = value Then
                Exit Property
            End If
            _Scale = value

            VScale.ScaleX = value
            VScale.ScaleY = value

            ' The translation limit depends on Scale, so the current translation is clamped again
            ' for the new scale.
            SetTrans(Trans)

            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property


    Friend _Rotate As Double = 0
    Public Property Roation As Double Implements IRunRenderer.Roation
        Get
            Return _Rotate
        End Get
        Set(ByVal value As Double)
            If Double.IsInfinity(value) Then
                value = 0
            End If

            If Double.IsNaN(value) Then
                value = 0
            End If

            ' The angle is clamped to ±10,000,000 degrees but never wrapped. Blending from 0 to
            ' 720 therefore spins twice.
            If value > 10000000.0 Then
                value = 10000000.0
            End If
            If value < -10000000.0 Then
                value = -10000000.0
            End If

            If _Rotate = value Then
                Exit Property
            End If
            _Rotate = value

            VRotate.Angle = value
            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property


    Friend _TransX As Double = 0

    Public Property TransX As Double Implements IRunRenderer.TransX
        Get
            Return _TransX
        End Get
        Set(value As Double)

            ' Only X changes, and Y is kept. The event fires only when SetTrans reports an actual
            ' change.
            If Me.SetTrans(New Point(value, _TransY)) Then RaiseEvent Transformed(Me, Nothing)

        End Set
    End Property

    Friend _TransY As Double = 0

    Public Property TransY As Double Implements IRunRenderer.TransY
        Get
            Return _TransY
        End Get
        Set(value As Double)
            If Me.SetTrans(New Point(_TransX, value)) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' The value is 700 × 250 = 175000, taken from MaxScale's initial value because that field is
    ''' initialized first. Later changes to MaxScale do not update it.
    ''' </summary>
    Public MaxTrans As Double = 700 * MaxScale
    Public Const EditMaxTrans As Double = 175000
    Public Property Trans As Point Implements IRunRenderer.Trans
        Get
            Return New Point(_TransX, _TransY)
        End Get
        Set(value As Point)
            If Me.SetTrans(value) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' SetTrans clamps, stores and applies a translation. It returns True only when X or Y really
    ''' changed. The setters use that result to decide whether to raise Transformed.
    ''' </summary>
    Friend Function SetTrans(value As Point) As Boolean
        If Double.IsInfinity(value.X) Then
            value.X = 0
        End If

        If Double.IsNaN(value.X) Then
            value.X = 0
        End If

        If Double.IsInfinity(value.Y) Then
            value.Y = 0
        End If

        If Double.IsNaN(value.Y) Then
            value.Y = 0
        End If
        ' The bound grows with Scale and shrinks by half the control size. With width 1000 it is
        ' 174500 at scale 1 and 200 at scale 0.004, and it never goes below 0.
        Dim max = Math.Max(0, (Scale * MaxTrans) - Me.ActualWidth / 2)
        If value.X > max Then value.X = max
        If value.X < -max Then value.X = -max

        max = Math.Max(0, (Scale * MaxTrans) - Me.ActualHeight / 2)
        If value.Y > max Then value.Y = max
        If value.Y < -max Then value.Y = -max

        ' Because the limit reads the current Scale, callers that set both must set Scale first,
        ' as SetCurrentFrame does.
        If _TransX = value.X AndAlso _TransY = value.Y Then Return False
        _TransX = value.X
        _TransY = value.Y

        VTrans.X = value.X
        VTrans.Y = value.Y


        Return True
    End Function

    Friend _ZoomSpeed As Double = 0.2
    Public Property ZoomSpeed As Double
        Get
            Return _ZoomSpeed
        End Get
        Set(value As Double)
            If Double.IsInfinity(value) Then
                value = 0
            End If

            If Double.IsNaN(value) Then
                value = 0
            End If

            ' ZoomSpeed is held in 0.01..1. At 1, zoom out multiplies to 0, which clamps to 0.004,
            ' and zoom in divides by 0, which clamps to 250.
            If value > 1 Then value = 1
            If value < 0.01 Then value = 0.01
            If _ZoomSpeed = value Then Exit Property

            _ZoomSpeed = value
        End Set
    End Property
    Public Event Transformed As EventHandler Implements IRunRenderer.Transformed
#Region "Back Front"
    ''' <summary>
    ''' A white fill with an empty RectangleGeometry. Its rectangle is not given a size in this
    ''' class.
    ''' </summary>
    Friend BackDrawing As New Media.GeometryDrawing(Media.Brushes.White, Nothing, New Media.RectangleGeometry)
    Friend WhiteBack As New Media.DrawingGroup
    Friend GridDrawing As New Media.DrawingGroup
    Friend BackgroundDrawing As New Media.DrawingGroup
    ''' <summary>
    ''' This must run after InitializeComponent, because it adds into GridBackRenderer.DG.
    ''' </summary>
    Friend Sub LoadGridAndBackAndWhite()
        GridBackRenderer.DG.Children.Add(WhiteBack)
        GridBackRenderer.DG.Children.Add(BackgroundDrawing)
        GridBackRenderer.DG.Children.Add(GridDrawing)
    End Sub
    Friend _CurrentBackground As RunBackground
    Public Property CurrentBackground As RunBackground Implements IRunRenderer.CurrentBackground
        Get
            Return _CurrentBackground
        End Get
        Set(ByVal value As RunBackground)
            ' Setting the same object does nothing. Otherwise the old background is detached with
            ' SetRenderer(Nothing) before the new one is attached.
            If Object.ReferenceEquals(_CurrentBackground, value) Then Exit Property
            If _CurrentBackground IsNot Nothing Then _CurrentBackground.SetRenderer(Nothing)
            _CurrentBackground = value
            If _CurrentBackground IsNot Nothing Then _CurrentBackground.SetRenderer(Me)
        End Set
    End Property

    ''' <summary>
    ''' The frame animator ticks every 10 ms. AStarted captures the start view, and AProg advances
    ''' one step per tick and returns False when done. Speed is the progress step per tick, which
    ''' GoToFrame replaces on each call.
    ''' </summary>
    Public Anim As New FreeAnimation With {
        .AnimationStarted = AddressOf AStarted,
        .AnimationEnded = AddressOf AEnded,
        .Progress = AddressOf AProg,
        .AutoStop = True,
        .Interval = TimeSpan.FromMilliseconds(10),
        .Speed = 0.1F
    }
#End Region
#Region "Animator"
    ''' <summary>
    ''' TargetFrame is the view being animated toward. GoToFrame writes it, UpdateTargetFrame
    ''' refreshes it, and every Play routine reads it each tick.
    ''' </summary>
    Public TargetFrame As AnimationFrame
    Friend StartFrame As AnimationFrame
    Friend animProgress As Double
    Dim PG As System.Windows.Media.PathGeometry

    Public Sub StopCanvasAnimation() Implements IRunRenderer.StopCanvasAnimation
        Anim.Stop()
    End Sub

    Public Sub AEnded()

    End Sub
    ''' <summary>
    ''' Each move starts from the view shown when the animation starts.
    ''' </summary>
    Public Sub AStarted()
        StartFrame = GetCurrentFrame()
        animProgress = 0
    End Sub
    ''' <summary>
    ''' Outside an animation the target is the view shown now.
    ''' </summary>
    Public Sub UpdateTargetFrame()
        If Anim.State <> WPFControls.AnimationState.Play Then TargetFrame = GetCurrentFrame()
    End Sub
    Private AnimationMode As Integer = 0

    ''' <summary>
    ''' Modes 0 to 7 each pick one Play routine. Any other value matches no branch, and the Boolean
    ''' function returns False, so nothing moves.
    ''' </summary>
    Public Function AProg() As Boolean
        If AnimationMode = 0 Then
            Return Play0()
        ElseIf AnimationMode = 1 Then
            Return Play1()
        ElseIf AnimationMode = 2 Then
            Return Play2()
        ElseIf AnimationMode = 3 Then
            Return Play3()
        ElseIf AnimationMode = 4 Then
            Return Play4()
        ElseIf AnimationMode = 5 Then
            Return Play5()
        ElseIf AnimationMode = 6 Then
            Return Play6()
        ElseIf AnimationMode = 7 Then
            Return Play7()
        Else
        End If
    End Function

    ''' <summary>
    ''' Mode 0 blends all four values on one shared curve of progress, in straight lines from
    ''' StartFrame to TargetFrame.
    ''' </summary>
    Public Function Play0() As Boolean
        animProgress += Anim.Speed
        Dim newT = WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, animProgress)

        Dim cframe As New AnimationFrame

        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * newT
        cframe.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * newT
        cframe.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * newT
        cframe.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * newT

        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 1 blends scale and rotation directly. It moves the view so that the content point at
    ''' the target's origin glides to the origin on an eased path.
    ''' </summary>
    Public Function Play1() As Boolean
        animProgress += Anim.Speed

        Dim newT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim lastT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, newT)

        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * newT
        cframe.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * newT


        ' targetPoint is the content point that the target frame puts at the origin. lastPoint is
        ' where that point sits under the start frame.
        Dim targetPoint As Point = GetRelativePointToFrame(TargetFrame, New Point)
        Dim lastPoint As Point = GetAbsolutePointFromFrame(StartFrame, targetPoint)

        Dim newPoint As New Point(0, 0)

        ' Easing twice (lastT is the curve applied to newT) makes the move lag behind the scale
        ' change.
        Dim moved As New Point(lastPoint.X + (newPoint.X - lastPoint.X) * lastT, lastPoint.Y + (newPoint.Y - lastPoint.Y) * lastT)

        ' This solves for the translation that puts targetPoint at the blended position under the
        ' current scale and rotation.
        Dim netP = GetDirectTranslationPoint(moved, targetPoint, cframe.Scale, cframe.Rotation)

        cframe.TransX = netP.X
        cframe.TransY = netP.Y

        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 2 blends like mode 3 in unrotated space. It also pulls scale and translation toward
    ''' zero in the middle of the move, so far-apart views zoom out and back in.
    ''' </summary>
    Public Function Play2() As Boolean
        animProgress += Anim.Speed

        Dim newT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim lastT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, newT)

        Dim scaleT = WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.9, 1, lastT)
        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * lastT
        cframe.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * scaleT

        Dim startP As Point = WPFControls.Math2D.GetPointAt(New Point, New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, 1)
        Dim targetp As Point = WPFControls.Math2D.GetPointAt(New Point, New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, 1)

        Dim moved As Point = New Point(startP.X + (targetp.X - startP.X) * scaleT, startP.Y + (targetp.Y - startP.Y) * scaleT)
        moved = WPFControls.Math2D.GetPointAt(New Point, moved, cframe.Rotation, 1)


        cframe.TransX = moved.X
        cframe.TransY = moved.Y

        ' inPerc is a tent that goes 0 → 1 → 0 across the run, with its peak at progress 0.5, and
        ' then eased.
        Dim inPerc As Double
        If animProgress < 0.5 Then
            inPerc = animProgress * 2
        Else
            inPerc = (1 - animProgress) * 2
        End If
        inPerc = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, inPerc)


        Dim startS As New Point(startP.X / StartFrame.Scale, startP.Y / StartFrame.Scale)
        Dim targetS As New Point(targetp.X / TargetFrame.Scale, targetp.Y / TargetFrame.Scale)

        ' The distance between the two origins is measured in content units (translation divided
        ' by scale).
        Dim orgTraveled = WPFControls.Math2D.GetDistance(startS, targetS)

        ' maxTraveled is half a view width at the start scale plus half at the target scale.
        Dim maxTraveled As Double = (Me.ActualWidth * 0.5 / StartFrame.Scale + Me.ActualWidth * 0.5 / TargetFrame.Scale)
        Dim inPerct3 As Double

        If orgTraveled = 0 Then
            inPerct3 = 0
        Else
            inPerct3 = (1 - maxTraveled / orgTraveled)
        End If
        If orgTraveled < 0.00002 Then
            inPerct3 = 0
        End If
        ' The dip depth is 1 − max/distance, held in 0..0.85. For example, a distance of 4000
        ' against 1000 gives 0.75. When the views are closer than maxTraveled the result is
        ' negative, so there is no dip.
        inPerct3 = Math.Min(Math.Max(0, inPerct3), 0.85)

        inPerc *= inPerct3

        ' At the peak, scale and translation are both cut by the dip fraction, which zooms out
        ' around the origin.
        cframe.Scale = cframe.Scale - cframe.Scale * inPerc
        cframe.TransX = cframe.TransX - cframe.TransX * inPerc
        cframe.TransY = cframe.TransY - cframe.TransY * inPerc

        SetCurrentFrame(cframe)

        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 3 interpolates translations after undoing each frame's rotation and multiplying by its
    ''' scale. It then rotates back and divides by the current scale.
    ''' </summary>
    Public Function Play3() As Boolean
        animProgress += Anim.Speed

        Dim newT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim lastT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, newT)

        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * newT
        cframe.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * newT


        ' Each translation is first turned by minus its frame's rotation and multiplied by that
        ' frame's scale. That puts both endpoints in one common space before they are blended.
        Dim startP As Point = WPFControls.Math2D.GetPointAt(New Point, New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, StartFrame.Scale)
        Dim targetp As Point = WPFControls.Math2D.GetPointAt(New Point, New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, TargetFrame.Scale)

        Dim moved As Point = New Point(startP.X + (targetp.X - startP.X) * newT, startP.Y + (targetp.Y - startP.Y) * newT)

        ' The blended point goes back through the current rotation and 1/scale, giving the
        ' translation for this tick.
        moved = WPFControls.Math2D.GetPointAt(New Point, moved, cframe.Rotation, 1 / cframe.Scale)

        cframe.TransX = moved.X
        cframe.TransY = moved.Y

        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 4 uses a fixed step of 0.005, so it always takes 200 ticks whatever Anim.Speed is.
    ''' Translation and rotation are double-eased, while scale is linear in progress.
    ''' </summary>
    Public Function Play4() As Boolean
        animProgress += 0.005
        Dim newT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress))
        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * newT

        cframe.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * newT
        cframe.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * newT
        cframe.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * animProgress


        Dim startsz = Me.Back.ActualWidth / StartFrame.Scale
        Dim minSz = WPFControls.Math2D.GetDistance(
            New Point(StartFrame.TransX * StartFrame.Scale, StartFrame.TransY * StartFrame.Scale),
            New Point(TargetFrame.TransX * TargetFrame.Scale, TargetFrame.TransY * TargetFrame.Scale))
        Dim distFact As Double = startsz / minSz
        Dim cs = cframe.Scale
        If animProgress > 0.5 Then
            cs -= cs * distFact * (1 - animProgress) * 2
        Else
            cs -= cs * distFact * animProgress * 2
        End If

        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 5 runs in two phases. The view first changes from the start scale to a middle scale,
    ''' then goes on to the target scale. The centre travels the line between the two frame centres,
    ''' split at the same point.
    ''' </summary>
    Public Function Play5() As Boolean
        animProgress += Anim.Speed
        animProgress = Math.Min(1, animProgress)
        Dim newT = animProgress
        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, newT)


        Dim cp As Point = getFrameCenter(StartFrame)
        Dim ep As Point = getFrameCenter(TargetFrame)

        Dim percent As Double

        Dim startS As Double = StartFrame.Scale
        Dim targetS As Double = TargetFrame.Scale

        Dim currentMid As Double

        ' The middle scale factor is the smaller side divided by the distance between centres at
        ' the start scale. Equal centres give infinity, and anything above 0.5 becomes 1, meaning
        ' no zoom out.
        currentMid =
            Math.Min(Me.ActualWidth, Me.ActualHeight) / (WPFControls.Math2D.GetDistance(cp, ep) * StartFrame.Scale)
        If Double.IsInfinity(currentMid) OrElse currentMid > 0.5 Then
            currentMid = 1
        End If

        ' The factor becomes an actual scale. It is capped at the target scale, so the middle
        ' never zooms in beyond the target.
        currentMid *= startS
        currentMid = Math.Min(targetS, currentMid)
        Dim s1 As Double = startS * MaxScale
        Dim t2 As Double = targetS * MaxScale
        Dim mida As Double = currentMid * MaxScale

        ' cperc is the share of progress given to phase one, in proportion to how much scale each
        ' phase changes. For example, start 1, target 1 and middle 0.2 give 200/(200+200) = 0.5.
        Dim cperc As Double = (s1 - mida) / (s1 - mida + (t2 - mida))
        If (Double.IsInfinity(cperc) OrElse Double.IsNaN(cperc)) Then cperc = 0.5
        ' In each phase, percent runs 0→1 over that phase's share of progress. A NaN from a cperc
        ' of 1 in phase two becomes 1.
        If animProgress < cperc Then
            percent = animProgress / cperc
            cframe.Scale = startS + (currentMid - startS) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.5, 0.8, 1, percent))
        Else
            percent = 1 - ((1 - animProgress) / (1 - cperc))

            If Double.IsInfinity(percent) OrElse Double.IsNaN(percent) Then
                percent = 1
            End If

            cframe.Scale = currentMid + (targetS - currentMid) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.2, 0.5, 1, percent))
        End If

        ' When cperc is 0 or 1 only one phase exists, so the path is one eased span. Otherwise the
        ' line is split at cperc and each phase covers its own part.
        Dim pt As Point
        If cperc = 0 Then
            pt = WPFControls.Math2D.GetPointAt(cp, ep, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, percent)))
        ElseIf cperc = 1 Then
            pt = WPFControls.Math2D.GetPointAt(cp, ep, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, percent)))
        Else
            pt = WPFControls.Math2D.GetPointAt(cp, ep, cperc)
            If animProgress < cperc Then
                pt = WPFControls.Math2D.GetPointAt(cp, pt, percent)
            Else
                pt = WPFControls.Math2D.GetPointAt(pt, ep, percent)
            End If
        End If
        cframe.Scale = cframe.Scale


        pt = GetDirectTranslationPoint(New Point, pt, cframe.Scale, cframe.Rotation)
        cframe.TransX = pt.X
        cframe.TransY = pt.Y


        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mode 6 drives scale along a Bezier curve from start through a low middle scale to target.
    ''' The centre follows a quadratic curve through a point placed by how much zoom out each side
    ''' needs.
    ''' </summary>
    Public Function Play6() As Boolean
        animProgress += Anim.Speed
        animProgress = Math.Min(1, animProgress)
        Dim newT = animProgress
        Dim cframe As New AnimationFrame
        cframe.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, newT)


        Dim cp As Point = getFrameCenter(StartFrame)
        Dim ep As Point = getFrameCenter(TargetFrame)

        Dim newS As Double

        Dim startS As Double = StartFrame.Scale
        Dim targetS As Double = TargetFrame.Scale

        Dim mid As Double

        Dim midLength As Double

        Dim Mid1 As Double
        Dim Mid2 As Double
        Dim Mid3 As Double
        Dim Mid4 As Double


        ' Mid1 is the smaller control side divided by the centre distance. Equal centres give
        ' infinity or NaN, which falls back to the start scale.
        mid = Math.Min(Me.ActualWidth, Me.ActualHeight)
        midLength = WPFControls.Math2D.GetDistance(cp, ep)

        Mid1 = mid / midLength

        If Double.IsInfinity(Mid1) OrElse Double.IsNaN(Mid1) Then
            Mid1 = StartFrame.Scale
        End If

        ' The middle scale never goes above either end scale, so the curve can only dip.
        Mid1 = Math.Min(Math.Min(startS, targetS), Mid1)

        ' Mid2 is the share of the zoom out done on the start side. For example, start 2, target 1
        ' and Mid1 0.5 give 0.75/(0.75+0.5) = 0.6. When both shares are 0 it is NaN and becomes
        ' 0.5.
        Mid2 = 1 - Mid1 / startS
        Mid3 = 1 - Mid1 / targetS
        Mid4 = Mid2 + Mid3
        Mid2 = Mid2 / Mid4

        If Double.IsNaN(Mid2) Then Mid2 = 0.5

        ' Both inner control values equal Mid1, which pulls the scale curve down toward the middle
        ' scale.
        newS = WPFControls.Math2D.BezierInterPolate4(startS, Mid1, Mid1, targetS, animProgress)

        Dim pt As Point
        ' The curve's control point lies between the two centres at fraction Mid2.
        pt = WPFControls.Math2D.BezierInterPolate3(cp, WPFControls.Math2D.GetPointAt(cp, ep, Mid2), ep, animProgress)
        cframe.Scale = newS


        pt = GetDirectTranslationPoint(New Point, pt, cframe.Scale, cframe.Rotation)
        cframe.TransX = pt.X
        cframe.TransY = pt.Y

        SetCurrentFrame(cframe)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The length of PG is estimated by summing chords over 61 samples. If the first sample throws,
    ''' a tiny positive value is returned instead.
    ''' </summary>
    Private Function GetPGLength() As Double
        Dim length As Double = 0
        Dim lastPoint As Point
        Dim p1 As Point
        Try
            PG.GetPointAtFractionLength(0, lastPoint, New Point(0.1, 0.1))
        Catch ex As Exception
            Return 0.00001
        End Try
        p1 = lastPoint

        ' 60 equal fraction steps are taken. Straight chords make the result slightly shorter than
        ' the true curve.
        For i As Integer = 1 To 60
            PG.GetPointAtFractionLength(i / 60, p1, New Point(0.01, 0.01))
            length += WPFControls.Math2D.GetDistance(lastPoint, p1)
            lastPoint = p1
        Next
        Return length
    End Function

    ''' <summary>
    ''' Mode 7 moves through a plane whose X axis is the distance along the line between centres and
    ''' whose Y axis is log scale. It zooms out by going down, across, then up. The path geometry is
    ''' rebuilt every tick and sampled by arc length.
    ''' </summary>
    Function Play7() As Boolean
        ' The figure is built once with placeholder points: line, curve, line, curve, line. Later
        ' ticks only move those points.
        If PG Is Nothing Then
            PG = New PathGeometry
            PG.Figures = New PathFigureCollection
            PG.Figures.Add(New PathFigure)
            PG.Figures(0).StartPoint = New Point(0, 0)

            PG.Figures(0).Segments.Add(New LineSegment(New Point(0, 0), True))
            PG.Figures(0).Segments.Add(New BezierSegment(New Point(0, 0), New Point(0, 0), New Point(0, 0), True))
            PG.Figures(0).Segments.Add(New LineSegment(New Point(1, 0), True))
            PG.Figures(0).Segments.Add(New BezierSegment(New Point(1, 0), New Point(1, 0), New Point(1, 0), True))
            PG.Figures(0).Segments.Add(New LineSegment(New Point(0, 0), True))
        End If

        ' Identical frames end at once without writing a frame.
        If StartFrame = TargetFrame Then

            Return False

        End If


        Dim cp As Point = getFrameCenter(StartFrame)
        Dim ep As Point = getFrameCenter(TargetFrame)

        Dim mid, mid2, mid1, mid3, mid5, mid7 As Double
        Dim d, e, f As Double

        ' mid is the distance between centres in content units. d is the diagonal of Back.
        mid = WPFControls.Math2D.GetDistance(cp, ep)
        d = Math.Sqrt(Math.Pow(Back.ActualWidth, 2) + Math.Pow(Back.ActualHeight, 2))

        Dim startScaleA As Double = StartFrame.Scale
        Dim endScaleA As Double = TargetFrame.Scale
        ' The limit is the scale at which 0.75 of the diagonal spans both centres, and it never
        ' goes above either end scale.
        Dim scaleLimit As Double = d * 0.75 / mid
        scaleLimit = Math.Min(Math.Min(startScaleA, endScaleA), scaleLimit)
        ' Multiplying by 250 and taking log base 1.1 maps scale 0.004 to 0 and scale 1 to about
        ' 57.9. Zoom steps of ×1.1 then become equal distances.
        Dim startScaleLog As Double = startScaleA * 250
        Dim endScaleLog As Double = endScaleA * 250
        Dim scaleLimitLog As Double = scaleLimit * 250

        startScaleLog = Math.Log(startScaleLog, 1.1)
        endScaleLog = Math.Log(endScaleLog, 1.1)
        scaleLimitLog = Math.Log(scaleLimitLog, 1.1)

        ' A dip smaller than 3.3 log units (a factor of about 1.37) on the start side, or failing
        ' that on the end side, is dropped by setting the limit to that end's level.
        If scaleLimitLog + 3.3000000000000003 > startScaleLog Then
            scaleLimitLog = startScaleLog
        ElseIf scaleLimitLog + 3.3000000000000003 > endScaleLog Then
            scaleLimitLog = endScaleLog
        End If

        scaleLimitLog = Math.Min(Math.Min(startScaleLog, endScaleLog), scaleLimitLog)

        ' Log values are multiplied by 250, so that vertical distances compare sensibly with the
        ' horizontal span.
        mid3 = 250
        e = startScaleLog * mid3
        f = endScaleLog * mid3
        mid7 = scaleLimitLog * mid3
        mid1 = e * 1
        mid2 = f * 1
        ' mid5 is the horizontal width of the path: the distance between centres at the limit
        ' scale, times 10.
        mid5 = mid * scaleLimit * 10
        Dim toOrginal As Double
        Dim OrginalB As Double
        ' The corner radii toOrginal and OrginalB come from the vertical drops. If the drops are
        ' wider than the span, each corner gets half the span. An end with no dip gives the whole
        ' span to the other corner.
        If mid1 + mid2 > mid5 Then
            toOrginal = mid5 / 2
            OrginalB = toOrginal

            If startScaleLog = scaleLimitLog Then
                toOrginal = 0
                OrginalB = mid5
            End If
            If endScaleLog = scaleLimitLog Then
                OrginalB = 0
                toOrginal = mid5
            End If
        Else
            toOrginal = mid1
            OrginalB = mid2
        End If
        ' mid1 and mid2 are where the vertical lines end and the corners begin. They are capped at
        ' each end's own level.
        mid1 = mid7 + toOrginal
        mid2 = mid7 + OrginalB
        mid1 = Math.Min(e, mid1)
        mid2 = Math.Min(f, mid2)

        ' The path goes down from the start level, curves into the bottom level, runs across,
        ' curves up, and rises to the end level at X = mid5.
        PG.Figures(0).StartPoint = New Point(0, e)
        CType(PG.Figures(0).Segments(0), LineSegment).Point = New Point(0, mid1)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point1 = New Point(0, mid1)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point2 = New Point(0, mid7)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point3 = New Point(toOrginal, mid7)
        CType(PG.Figures(0).Segments(2), LineSegment).Point = New Point(mid5 - OrginalB, mid7)
        CType(PG.Figures(0).Segments(3), BezierSegment).Point1 = New Point(mid5, mid7)
        CType(PG.Figures(0).Segments(3), BezierSegment).Point2 = New Point(mid5, mid2)
        CType(PG.Figures(0).Segments(3), BezierSegment).Point3 = New Point(mid5, mid2)
        CType(PG.Figures(0).Segments(4), LineSegment).Point = New Point(mid5, f)

        ' The rotation change, times 5, competes with path length in setting the duration, so
        ' large spins slow the move.
        Dim rLength = If(TargetFrame.Rotation - StartFrame.Rotation > 0, TargetFrame.Rotation - StartFrame.Rotation, StartFrame.Rotation - TargetFrame.Rotation) * 5

        Dim pgL = GetPGLength()

        ' The duration measure is at least 1000 when positive. At 15 per tick, 1000 gives about 67
        ' ticks. A zero measure gives an infinite step, so progress jumps to 1 at once.
        Dim distance = Math.Max(pgL / 10, rLength)

        If distance > 0 Then
            distance = Math.Max(1000, distance)
        End If

        animProgress += 15 / distance

        animProgress = Math.Min(Math.Max(0, animProgress), 1)

        ' The eased fraction drives both the rotation and the position along the path.
        Dim sproc = Math2D.Smooth(0.35, 0.35, animProgress, 1)

        Dim newRotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * sproc

        Dim ptG As Point

        ' Very short paths skip arc-length sampling and use the final point.
        If pgL > 0.00001 Then
            PG.GetPointAtFractionLength(sproc, ptG, New Point(5, 5))
        Else
            ptG = CType(PG.Figures(0).Segments(4), LineSegment).Point
        End If


        ' Y is turned back into a scale: 1.1 raised to Y/250, divided by 250.
        Dim newScale = ptG.Y / mid3

        newScale = 1.1 ^ newScale
        newScale = newScale / 250
        ' X as a share of mid5 places the centre along cp→ep. A zero width gives NaN, which
        ' becomes 0.
        Dim newmid As Double = ptG.X
        newmid = newmid / mid5
        If Double.IsNaN(newmid) Then newmid = 0

        Dim cframe As New AnimationFrame
        cframe.Scale = newScale
        ' The centre is negated because GetFrameAt takes the point to bring to the origin.
        Dim pt As Point = (cp + (ep - cp) * newmid)
        pt.X = -pt.X
        pt.Y = -pt.Y

        cframe = GetFrameAt(newScale, newRotation, pt)

        Dim np = cframe

        SetCurrentFrame(np)
        If animProgress >= 1 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region
#Region "Rendering"
    ''' <summary>
    ''' Frames equal to the current view are skipped, so no Transformed events fire.
    ''' </summary>
    Friend Sub SetCurrentFrame(frame As AnimationFrame) Implements IRunRenderer.SetCurrentFrame
        If GetCurrentFrame() = frame Then Exit Sub
        ' Scale is set before Trans because the translation clamp depends on the scale. Each
        ' setter can raise Transformed, so one call may raise it up to three times.
        Me.Scale = frame.Scale
        Me.Trans = New Windows.Point(frame.TransX, frame.TransY)
        Me.Roation = frame.Rotation

    End Sub
    ''' <summary>
    ''' The returned frame is a new snapshot of the four view fields.
    ''' </summary>
    Public Function GetCurrentFrame() As AnimationFrame Implements IRunRenderer.GetCurrentFrame
        Return New AnimationFrame(Scale, Roation, TransX, TransY)
    End Function


    Public Sub GoToFrame(frame As AnimationFrame, animMode As Integer) Implements IRunRenderer.GoToFrame
        GoToFrame(frame, animMode, Me.Anim.Speed)
    End Sub
    ''' <summary>
    ''' The stop comes before the start, so AStarted captures the current view as the new
    ''' StartFrame.
    ''' </summary>
    Public Sub GoToFrame(frame As AnimationFrame, animMode As Integer, speed As Double) Implements IRunRenderer.GoToFrame
        ' A scale of 0 is replaced with 0.004, the smallest scale the Scale setter allows.
        If frame.Scale = 0 Then frame.Scale = 0.004
        Anim.Speed = CType(speed, Single)
        TargetFrame = frame
        AnimationMode = animMode
        Anim.Stop()

        ' When hidden, the view jumps straight to the frame because there is nothing to animate on
        ' screen. When visible and already at the frame, nothing starts.
        If Me.IsVisible Then
            If GetCurrentFrame() <> frame Then
                Anim.Start()
            End If
        Else
            SetCurrentFrame(frame)
        End If
    End Sub

    ''' <summary>
    ''' The item is fitted to the screen with a 10 pixel margin on each side. The item's rotation is
    ''' undone, and the move animates with mode 7.
    ''' </summary>
    Public Sub FitItemToScreen(runItemObject As Object) Implements IRunRenderer.FitItemToScreen
        Dim newScaleFrame As AnimationFrame
        Dim item = CType(runItemObject, RunItem)
        Dim ItemW = item.ESize.Width * item.EScale
        Dim ItemH = item.ESize.Height * item.EScale
        Dim BackW = Back.ActualWidth
        Dim BackH = Back.ActualHeight
        Dim itemCenter = item.ECenter
        ' Whichever side fills more of Back limits the fit. For example, Back 1000×800 and an item
        ' 400×200 give 0.4 against 0.25, so the width branch applies: (1000−20)/400 = 2.45.
        If ItemW / BackW < ItemH / BackH Then


            newScaleFrame.Rotation = -item.ERotation
            ' The same 0.004..250 limits as the Scale setter are applied.
            newScaleFrame.Scale = (BackH - 20) / ItemH

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            ' The translation that brings the item centre to the origin is minus the centre,
            ' scaled and then turned by the new rotation.
            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -item.ERotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        Else

            newScaleFrame.Rotation = -item.ERotation
            newScaleFrame.Scale = (BackW - 20) / ItemW

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -item.ERotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        End If

        If GetCurrentFrame() <> newScaleFrame Then
            ' Play7 uses its own progress step, so the 0.005 speed passed here only sets
            ' Anim.Speed.
            GoToFrame(newScaleFrame, 7, 0.005)
        End If

    End Sub
    Public Function GetTranslationFromCenter(rendererPoint As Point, frameScale As Double, rotation As Double) As Point Implements IRunRenderer.GetTranslationFromCenter
        Return Me.GetDirectTranslationPoint(New Point, rendererPoint, frameScale, rotation)
    End Function
    ''' <summary>
    ''' The result is absolutePoint minus rendererPoint turned by the rotation and multiplied by
    ''' frameScale. The polar form (distance, plus angle plus rotation) does that turn.
    ''' </summary>
    Public Function GetDirectTranslationPoint(absolutePoint As Point, rendererPoint As Point, frameScale As Double, rotation As Double) As Point Implements IRunRenderer.GetDirectTranslationPoint
        Dim newPoint As Point = New Point
        Dim p1 As New Point
        Dim p3 As Point = rendererPoint
        Dim distance As Double = WPFControls.Math2D.GetDistance(p1, p3)
        Dim fromBackY As Double = absolutePoint.Y
        Dim fromBackX As Double = absolutePoint.X
        Dim Main_Rotation As Double = rotation
        Dim angle3 As Double = WPFControls.Math2D.GetAngle(p1, p3)
        Dim AngleSum As Double = Main_Rotation + angle3
        ' Degrees are converted to radians.
        Dim mFromY As Double = Math.Sin(AngleSum * Math.PI / 180) * distance
        Dim mFromX As Double = Math.Cos(AngleSum * Math.PI / 180) * distance
        newPoint.Y = fromBackY - mFromY * frameScale
        newPoint.X = fromBackX - mFromX * frameScale
        Return newPoint
    End Function
    ''' <summary>
    ''' Maps a content point through one frame in the order scale, rotate, translate, which is the
    ''' same order GetRelativePointToFrame inverts.
    ''' </summary>
    Public Function GetAbsolutePointFromFrame(frame As AnimationFrame, rendererPoint As Point) As Point Implements IRunRenderer.GetAbsolutePointFromFrame

        Dim frameTransform As New TransformGroup
        frameTransform.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        frameTransform.Children.Add(New RotateTransform(frame.Rotation))
        frameTransform.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))
        rendererPoint = frameTransform.Transform(rendererPoint)
        Return rendererPoint

    End Function

    ''' <summary>
    ''' Undoes a frame's transform. With the origin as input it gives the content point that the
    ''' frame shows at the origin.
    ''' </summary>
    Public Function GetRelativePointToFrame(frame As AnimationFrame, absPoint As Point) As Point Implements IRunRenderer.GetRelativePointToFrame

        'Scale First
        'Rotate
        'Move

        Dim t As New TransformGroup
        t.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        t.Children.Add(New RotateTransform(frame.Rotation))
        t.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))

        Return t.Inverse.Transform(absPoint)
    End Function

    ''' <summary>
    ''' Frame centres are compared in content space by the mode 5, 6 and 7 paths.
    ''' </summary>
    Public Function getFrameCenter(frame As AnimationFrame) As Point Implements IRunRenderer.getFrameCenter
        Return GetRelativePointToFrame(frame, New Point)

    End Function

    ''' <summary>
    ''' The content point is rotated and scaled into a translation. Mode 7 passes the negated
    ''' centre, so that point lands at the origin.
    ''' </summary>
    Public Function GetFrameAt(frameScale As Double, rotation As Double, rendererPoint As Point) As AnimationFrame Implements IRunRenderer.GetFrameAt
        rendererPoint = WPFControls.Math2D.GetPointAt(New Point, rendererPoint, rotation, frameScale)
        Dim nFrame = New AnimationFrame(frameScale, rotation, rendererPoint.X, rendererPoint.Y)

        Return (nFrame)
    End Function

    ''' <summary>
    ''' The same as the other overload, plus the offset of backPoint from Back's centre. The content
    ''' point then lands at backPoint instead of at the centre.
    ''' </summary>
    Public Function GetFrameAt(frameScale As Double, rotation As Double, rendererPoint As Point, backPoint As Point) As AnimationFrame Implements IRunRenderer.GetFrameAt
        rendererPoint = WPFControls.Math2D.GetPointAt(New Point, rendererPoint, rotation, frameScale)
        Dim bc As Point = New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)
        backPoint = backPoint - bc
        rendererPoint = rendererPoint + backPoint


        Dim nFrame = New AnimationFrame(frameScale, rotation, rendererPoint.X, rendererPoint.Y)

        Return (nFrame)
    End Function

    ''' <summary>
    ''' Returns an outline band, not a filled area. For the renderer itself it is a rectangle inset
    ''' by 10 pixels. For an item it is its four corners in Back coordinates, widened by a 3 pixel
    ''' pen.
    ''' </summary>
    Public Function GetBoundGeometry(visualItem As RunItem) As Media.PathGeometry
        Dim myPen As New Media.Pen(Nothing, 3)
        If visualItem Is Nothing OrElse Object.ReferenceEquals(visualItem, Me) Then
            Dim newR As Rect

            ' Above 50 pixels per side the inset rectangle is widened into an outline. Otherwise
            ' the flattened rectangle itself is returned.
            If Me.ActualWidth > 50 AndAlso Me.ActualHeight > 50 Then
                newR = New Rect(10, 10, Me.ActualWidth - 20, Me.ActualHeight - 20)
                Dim RG As New Media.RectangleGeometry(newR)
                Return RG.GetWidenedPathGeometry(myPen, 0.1, ToleranceType.Absolute).GetOutlinedPathGeometry
            Else
                newR = New Rect(10, 10, Me.ActualWidth - 20, Me.ActualHeight - 20)

                Return New Media.RectangleGeometry(newR).GetFlattenedPathGeometry
            End If
        Else
            Dim PG As Media.PathGeometry

            Dim topLeft As Point
            Dim topRight As Point
            Dim bottomLeft As Point
            Dim bottomRight As Point

            ' The item's corners are mapped into Back, so rotation and scale from both the item
            ' and the view are included.
            Dim itemTransform As GeneralTransform = visualItem.TransformToVisual(Back)

            topLeft = itemTransform.Transform(New Point(0, 0))
            topRight = itemTransform.Transform(New Point(visualItem.ActualWidth, 0))
            bottomLeft = itemTransform.Transform(New Point(0, visualItem.ActualHeight))
            bottomRight = itemTransform.Transform(New Point(visualItem.ActualWidth, visualItem.ActualHeight))


            PG = New PathGeometry

            PG.Figures.Add(New PathFigure)
            PG.Figures(0).IsFilled = True
            PG.Figures(0).IsClosed = True
            PG.Figures(0).StartPoint = topLeft
            PG.Figures(0).Segments.Add(
                New PolyLineSegment(New Point() {
                    topRight,
                    bottomRight,
                    bottomLeft,
                    topLeft
                }, True))

            ' Widening the closed quadrilateral and outlining it gives the stroked border as a
            ' region.
            Return PG.GetWidenedPathGeometry(myPen).GetOutlinedPathGeometry
        End If
    End Function
    ''' <summary>
    ''' Does the fit of FitItemToScreen for a stored frame description and returns the frame without
    ''' animating. It is used for the start frame and the overview.
    ''' </summary>
    Public Function GetCustomFrame(frame As CustomTransitionFrame) As AnimationFrame Implements IRunRenderer.GetCustomFrame
        Dim newScaleFrame As AnimationFrame
        Dim ItemW = frame.Size.Width * frame.Scale
        Dim ItemH = frame.Size.Height * frame.Scale
        Dim BackW = Back.ActualWidth
        Dim BackH = Back.ActualHeight
        Dim itemCenter = frame.Center
        If ItemW / BackW < ItemH / BackH Then


            newScaleFrame.Rotation = -frame.Rotation
            newScaleFrame.Scale = (BackH - 20) / ItemH

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -frame.Rotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        Else

            newScaleFrame.Rotation = -frame.Rotation
            newScaleFrame.Scale = (BackW - 20) / ItemW

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -frame.Rotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        End If

        Return newScaleFrame
    End Function
    ''' <summary>
    ''' Gives the fitted frame for an item in the same way, without animating, so others can plan a
    ''' move.
    ''' </summary>
    Public Function GetItemFrame(item As RunItem) As AnimationFrame Implements IRunRenderer.GetItemFrame
        Dim newScaleFrame As AnimationFrame
        Dim ItemW = item.ESize.Width * item.EScale
        Dim ItemH = item.ESize.Height * item.EScale
        Dim BackW = Back.ActualWidth
        Dim BackH = Back.ActualHeight
        Dim itemCenter = item.ECenter
        If ItemW / BackW < ItemH / BackH Then


            newScaleFrame.Rotation = -item.ERotation
            newScaleFrame.Scale = (BackH - 20) / ItemH

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -item.ERotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        Else

            newScaleFrame.Rotation = -item.ERotation
            newScaleFrame.Scale = (BackW - 20) / ItemW

            If newScaleFrame.Scale < 0.004 Then newScaleFrame.Scale = 0.004
            If newScaleFrame.Scale > 250 Then newScaleFrame.Scale = 250


            itemCenter = New Point(-itemCenter.X * newScaleFrame.Scale, -itemCenter.Y * newScaleFrame.Scale)
            itemCenter = WPFControls.Math2D.GetPointAt(New Point, itemCenter, -item.ERotation, 1)

            newScaleFrame.TransX = itemCenter.X
            newScaleFrame.TransY = itemCenter.Y


        End If

        Return newScaleFrame

    End Function
#End Region
#Region "Manage Children"
    ''' <summary>
    ''' The runner is set on the item before it is added to Renderer. Its Click then brings the item
    ''' to screen through Item_Click.
    ''' </summary>
    Public Sub Add(ByVal obj As System.Windows.UIElement) Implements IRunRenderer.Add
        CType(obj, RunItem).SetRunner(Me)

        Me.Renderer.Children.Add(obj)
        AddHandler CType(obj, RunItem).Click, AddressOf Item_Click
    End Sub
    ''' <summary>
    ''' The handler is removed even when the element was not a child. The cast throws if the element
    ''' is not a RunItem.
    ''' </summary>
    Public Sub Remove(ByVal element As System.Windows.UIElement) Implements IRunRenderer.Remove
        If Children.Contains(element) Then
            Children.Remove(element)
        End If
        RemoveHandler CType(element, RunItem).Click, AddressOf Item_Click
    End Sub
    Public ReadOnly Property Children As System.Windows.Controls.UIElementCollection Implements IRunRenderer.Children
        Get
            Return Renderer.Children
        End Get
    End Property
    ''' <summary>
    ''' Clicking an item fits it to the screen with the mode 7 path.
    ''' </summary>
    Public Sub Item_Click(ByVal sender As Object, ByVal e As EventArgs)
        FitItemToScreen(sender)
    End Sub

    Public Event Closed As EventHandler Implements IRunRenderer.Closed
    Public Sub OnClosed() Implements IRunRenderer.OnClosed
        RaiseEvent Closed(Me, Nothing)
    End Sub
#End Region
#Region "AnimationControls"
    Friend WithEvents _CurrentAnimation As TransitionAnimation

    Public ReadOnly Property CurrentAnimation As TransitionAnimation Implements IRunRenderer.CurrentAnimation
        Get
            Return _CurrentAnimation
        End Get
    End Property

    ''' <summary>
    ''' At most one transition animation is active at a time. The old one is turned off before the
    ''' new one is turned on.
    ''' </summary>
    Friend Sub SetCurrentAnimation(animation As TransitionAnimation) Implements IRunRenderer.SetCurrentAnimation
        If Object.ReferenceEquals(animation, _CurrentAnimation) Then Exit Sub
        ' Passing an animation that is already active throws.
        If animation IsNot Nothing AndAlso animation.IsActive = True Then Throw New Exception
        If _CurrentAnimation IsNot Nothing Then _CurrentAnimation.SetIsActive(False)
        _CurrentAnimation = animation
        If _CurrentAnimation IsNot Nothing Then
            _CurrentAnimation.SetIsActive(True)
        Else
            ' Clearing the animation restores hit testing and full visibility and opacity of the
            ' renderer layers.
            Me.IsHitTestVisible = True
            BackRenderer.Visibility = Visibility.Visible
            BackRenderer.Opacity = 1
            Me.Opacity = 1
        End If

    End Sub

    Private Sub CurrentAnimation_OnEnded(sender As Object, e As EventArgs) Handles _CurrentAnimation.OnEnded
        SetCurrentAnimation(Nothing)
    End Sub

    Private vb As Media.VisualBrush
    Private dv As New Media.DrawingVisual
    Friend _LastCapturedImage As Media.ImageSource
    ''' <summary>
    ''' A visible renderer is captured by drawing white and then the BackRenderer brush into a
    ''' bitmap at 96 DPI. The size is the actual size converted to whole pixels.
    ''' </summary>
    Public Function CaptureCurrentRender() As System.Windows.Media.ImageSource Implements IRunRenderer.CaptureCurrentRender
        If Me.Visibility = Windows.Visibility.Visible Then
            Dim dc = dv.RenderOpen

            dc.DrawRectangle(Media.Brushes.White, Nothing, New Rect(0, 0, Me.ActualWidth, Me.ActualHeight))
            dc.DrawRectangle(vb, Nothing, New Rect(0, 0, Me.ActualWidth, Me.ActualHeight))

            dc.Close()
            Dim RTB = New Media.Imaging.RenderTargetBitmap(CType(Me.ActualWidth, Integer), CType(Me.ActualHeight, Integer), 96, 96, Media.PixelFormats.Pbgra32)
            RTB.Render(dv)
            _LastCapturedImage = RTB
            Return RTB
        Else
            ' When not visible, the last capture is returned again. It is Nothing if no capture
            ' was ever taken.
            Return _LastCapturedImage
        End If
    End Function

    ''' <summary>
    ''' A 500 ms timer that starts when the sequence reaches its end and stops on its first tick.
    ''' StartSequence, ResetAnimations and StopAnyAnimation also stop it.
    ''' </summary>
    Friend WithEvents CompleteDelay As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}

    Private Sub CompleteDelay_Tick(sender As Object, e As EventArgs) Handles CompleteDelay.Tick
        CompleteDelay.Stop()
    End Sub
    Friend WithEvents AnimationStory As New AnimationStory With {.Renderer = Me}
    Friend WithEvents AnimationSeq As New AnimationClickSequence With {.Repeat = False, .AutoClick = False}


    Friend LastEditorState As EditorState
    ''' <summary>
    ''' Starts in normal mode, with the story and sequence running.
    ''' </summary>
    Public Sub StartSequence(sequence As List(Of AnimationEffectData), targets As List(Of Object), startIndex As Integer)
        StartSequence(sequence, targets, startIndex, False)
    End Sub

    ''' <summary>
    ''' Builds a click sequence from effect data. Targets are matched by position, so targets(i)
    ''' belongs to sequence(i). Afterwards it hides items that enter later, applies the start index,
    ''' sets full screen from settings and starts the sound.
    ''' </summary>
    Public Sub StartSequence(sequence As List(Of AnimationEffectData), targets As List(Of Object), startIndex As Integer, adjustForVideo As Boolean)

        CompleteDelay.Stop()
        LastEditorState = LastEditorState
        ' Earlier effects are removed and items reset before the lists are cleared, so no effect
        ' from a previous run stays on an item.
        ResetAnimations()
        Me.AnimationStory.Children.Clear()
        AnimationSeq.Children.Clear()

        AnimationStory.Children.Add(AnimationSeq)

        Dim effect As AnimationEffect
        ' Effects other than transitions are always added. Transitions are added only when their
        ' EnableAnimation value is True, and they get this renderer as their transition target.
        For i = 0 To sequence.Count - 1
            If Not sequence(i).Getter.Type = EffectType.Transition Then
                effect = sequence(i).Getter.GetEffect(sequence(i))
                effect.SetTarget(targets(i))
                AnimationSeq.Children.Add(effect)
            ElseIf sequence(i).Getter.Type = EffectType.Transition Then
                ' A skipped transition keeps its index, so later entries still take the matching
                ' target.
                If sequence(i)("EnableAnimation") = True Then
                    effect = sequence(i).Getter.GetEffect(sequence(i), False)
                    CType(effect, TransitionAnimation).SetTransitionTarget(Me)
                    effect.SetTarget(targets(i))
                    AnimationSeq.Children.Add(effect)

                End If
            End If
        Next
        If adjustForVideo Then
            AnimationSeq.Repeat = False
        Else
            AnimationSeq.Repeat = False
        End If

        ' In video mode the sequence clicks itself, and neither the story nor the sequence is
        ' started here.
        If adjustForVideo Then
            AnimationSeq.AutoClick = True
        Else
            AnimationSeq.AutoClick = False
        End If
        ' Items must be hidden before the layout pass and the start, so entering items never flash
        ' visible.
        HideItemsWithEnteranceAtFirst()
        Me.UpdateLayout()
        If adjustForVideo = False Then AnimationStory.Start()
        If adjustForVideo = False Then AnimationSeq.Run()
        Me.UpdateLayout()
        ' A start index of −1 or less keeps the sequence at its beginning.
        If startIndex > -1 Then AnimationSeq.SetStartIndex(startIndex)
        Me.UpdateLayout()
        Me.FullScreen = AppSettings.RunFullScreen

        ' The sound opens and plays last, after the sequence is set up.
        OpenSoundPlayer(True)
    End Sub

    ''' <summary>
    ''' An item is hidden when the first effect that targets it in the sequence is an entrance.
    ''' </summary>
    Friend Sub HideItemsWithEnteranceAtFirst()
        Dim enters(Children.Count - 1) As AnimationEffect
        ' Walking backward means the earliest effect for each item is written last and wins. For
        ' example, an item with an entrance at 2 and an exit at 5 ends up holding the entrance.
        For i As Integer = AnimationSeq.Children.Count - 1 To 0 Step -1
            Dim ritem = TryCast(AnimationSeq.Children(i).Target, RunItem)
            If ritem IsNot Nothing Then
                enters(Children.IndexOf(ritem)) = AnimationSeq.Children(i)
            End If
        Next
        ' The array is indexed like Children, so Children(i) is the item that enters(i) belongs
        ' to.
        For i As Integer = 0 To enters.Count - 1
            If enters(i) IsNot Nothing AndAlso enters(i).Getter.Type = EffectType.Enterance Then
                CType(Children(i), RunItem).ItemOpacity.VisibleProp.SetValue(False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Effects are removed from their targets in order, then every child is reset, and then the
    ''' effect list is cleared.
    ''' </summary>
    Public Sub ResetAnimations() Implements IRunRenderer.ResetAnimations
        CompleteDelay.Stop()
        AnimationStory.Stop()
        AnimationSeq.Reset()
        ' With no effects loaded, items are not reset.
        If AnimationSeq.Children.Count = 0 Then Exit Sub

        For i = 0 To AnimationSeq.Children.Count - 1
            AnimationSeq.Children(i).Getter.RemoveEffect(AnimationSeq.Children(i).Target, AnimationSeq.Children(i))
        Next
        For i = 0 To Renderer.Children.Count - 1
            CType(Children(i), RunItem).ResetItem()
        Next
        AnimationSeq.Children.Clear()
    End Sub
    ''' <summary>
    ''' Reaching the end starts the short completion delay.
    ''' </summary>
    Private Sub AnimationSeq_OnReachComplete(sender As Object, e As EventArgs) Handles AnimationSeq.OnReachComplete
        CompleteDelay.Start()
    End Sub

    Public Sub StopAnyAnimation() Implements IRunRenderer.StopAnyAnimation
        CompleteDelay.Stop()
        ResetAnimations()
    End Sub


#End Region
    ''' <summary>
    ''' Sizes the renderer and transition grid to the video. It makes the layers transparent and
    ''' clipped, and prepares brushes and a bitmap of the video size for GetFrameRTB.
    ''' </summary>
    Public Sub FitForVideo(videoWidth As Integer, videoHeight As Integer)
        Me.Width = videoWidth
        Me.Height = videoHeight

        TransitionGrid.Width = videoWidth
        TransitionGrid.Height = videoHeight

        BackAnim.Background = New Media.SolidColorBrush(Media.Colors.Transparent)
        FrontAnim.Background = New Media.SolidColorBrush(Media.Colors.Transparent)
        BackRenderer.Background = New Media.SolidColorBrush(Media.Colors.Transparent)

        BackAnim.ClipToBounds = True
        FrontAnim.ClipToBounds = True
        BackRenderer.ClipToBounds = True
        TransitionGrid.ClipToBounds = True
        Vpre = New Media.VisualBrush(BackAnim)
        Vpost = New Media.VisualBrush(FrontAnim)
        Vfrm = New Media.VisualBrush(BackRenderer)
        vAll = New Media.VisualBrush(TransitionGrid)
        ' vAll is flipped vertically about its centre, so frames read from it come out upside down
        ' relative to the screen.
        vAll.RelativeTransform = New Media.ScaleTransform(1, -1, 0.5, 0.5)
        RTB = New Media.Imaging.RenderTargetBitmap(videoWidth, videoHeight, 96, 96, Media.PixelFormats.Pbgra32)
        VDrawing = New Media.DrawingVisual()
    End Sub
    Public Vpre As Media.VisualBrush
    Public Vpost As Media.VisualBrush
    Public Vfrm As Media.VisualBrush
    Public vAll As Media.VisualBrush

    Private RTB As Media.Imaging.RenderTargetBitmap
    Private VDrawing As Media.DrawingVisual

    ''' <summary>
    ''' Renders the transition grid into a bitmap of the requested size. The bitmap is reused across
    ''' calls and reallocated only when the size changes, so each call draws into the same object.
    ''' </summary>
    Public Function GetFrameRTB(sz As Size) As System.Windows.Media.Imaging.BitmapSource

        If vAll Is Nothing Then vAll = New System.Windows.Media.VisualBrush(TransitionGrid)
        ' The bitmap is recreated only when the requested size differs. Same-size calls reuse it.
        If RTB Is Nothing OrElse RTB.Width <> sz.Width OrElse RTB.Height <> sz.Height Then
            RTB = New Media.Imaging.RenderTargetBitmap(sz.Width, sz.Height, 96, 96, Media.PixelFormats.Pbgra32)
        End If
        If VDrawing Is Nothing Then VDrawing = New Media.DrawingVisual

        Dim dc = VDrawing.RenderOpen


        ' The white fill is used only when the source is the BackRenderer brush. The transition
        ' layers stay transparent.
        If Object.ReferenceEquals(vAll, Vfrm) Then
            dc.DrawRectangle(Media.Brushes.White, Nothing, New Rect(0, 0, RTB.Width, RTB.Height))
        End If
        ' Layout is updated on the source visual, so the brush shows the current state before it
        ' is drawn.
        CType(vAll.Visual, FrameworkElement).UpdateLayout()
        dc.DrawRectangle(vAll, Nothing, New Rect(0, 0, RTB.Width, RTB.Height))
        dc.Close()
        RTB.Render(VDrawing)
        Return RTB
    End Function
#Region "Loading"
    Friend _LastStartFrame As CustomTransitionFrame
    Public ReadOnly Property LastStartFrame As CustomTransitionFrame Implements IRunRenderer.LastStartFrame
        Get
            Return _LastStartFrame
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the run view from an editor. Each editor child of a known type becomes the matching
    ''' run item in the same order. Related-item links are resolved by index, and the start frame is
    ''' applied.
    ''' </summary>
    Public Sub LoadRunnerFromEditor(ByVal editor As Editor)
        Children.Clear()

        LoadRunnerBackgroundFromEditor(editor)


        ' Each editor child is tagged with its index first, so LoadRelatedFriendsFromEditor can
        ' find the matching run item by that number.
        For i = 0 To editor.Editor.Children.Count - 1


            CType(editor.Editor.Children(i), EditItem).TagValue = i
        Next


        For i = 0 To editor.Editor.Children.Count - 1
            If TypeOf editor.Editor.Children(i) Is EditRect Then

                Dim rct As EditRect = editor.Editor.Children(i)
                Dim nr = New RunRect
                nr.SetEditSourceItem(editor.Editor.Children(i))
                Me.Add(nr)

                ' Each item gets the same cache settings: its cached bitmap is kept while the
                ' scale stays within 0.33× to 3× of when it was cached.
                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(nr, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(nr, 0.33)

                Media.RenderOptions.SetCachingHint(nr, Media.CachingHint.Cache)
            ElseIf TypeOf editor.Editor.Children(i) Is EditInvesible Then

                Dim newinv = CType(editor.Editor.Children(i), EditInvesible)

                Dim ninv As New RunInvisible
                ninv.SetEditSourceItem(editor.Editor.Children(i))

                Me.Add(ninv)
                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(ninv, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(ninv, 0.33)
                Media.RenderOptions.SetCachingHint(ninv, Media.CachingHint.Cache)
            ElseIf TypeOf editor.Editor.Children(i) Is EditText Then
                Dim sourceText As EditText = CType(editor.Editor.Children(i), EditText)


                Dim newrText As New RunText
                newrText.SetEditSourceItem(editor.Editor.Children(i))


                Me.Add(newrText)
                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(newrText, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(newrText, 0.33)
                Media.RenderOptions.SetCachingHint(newrText, Media.CachingHint.Cache)

            ElseIf TypeOf editor.Editor.Children(i) Is EditShape Then


                Dim sh As EditShape = CType(editor.Editor.Children(i), EditShape)
                Dim newsh = New RunShape


                newsh.SetEditSourceItem(editor.Editor.Children(i))

                Me.Add(newsh)


                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(newsh, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(newsh, 0.33)
                Media.RenderOptions.SetCachingHint(newsh, Media.CachingHint.Cache)
            ElseIf TypeOf editor.Editor.Children(i) Is EditVideo Then


                Dim sh As EditVideo = CType(editor.Editor.Children(i), EditVideo)
                Dim newsh = New RunVideo


                newsh.SetEditSourceItem(sh)

                Me.Add(newsh)


                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(newsh, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(newsh, 0.33)
                Media.RenderOptions.SetCachingHint(newsh, Media.CachingHint.Cache)

            ElseIf TypeOf editor.Editor.Children(i) Is EditLine Then
                Dim newline As EditLine = CType(editor.Editor.Children(i), EditLine)
                Dim np = New RunLine

                np.SetEditSourceItem(editor.Editor.Children(i))

                Me.Add(np)

                Media.RenderOptions.SetCacheInvalidationThresholdMaximum(np, 3)
                Media.RenderOptions.SetCacheInvalidationThresholdMinimum(np, 0.33)
                Media.RenderOptions.SetCachingHint(np, Media.CachingHint.Cache)
            End If
        Next
        ' Data is set only after all items exist, because related items are looked up in Children
        ' by index.
        For i = 0 To Children.Count - 1
            Dim ritem = CType(editor.Editor.Children(i), EditItem).GetRuntimeData
            Me.LoadRelatedFriendsFromEditor(ritem, Me, editor.Editor)
            CType(Children(i), RunItem).SetData(ritem)
        Next
        ' The start frame comes from the editor ribbon and is stored for later.
        ' RunRenderer_SizeChanged fits it again when the size first arrives.
        _LastStartFrame = editor.Ribbon._Quicks.GetStartFrameAsCustom
        SetCurrentFrame(GetCustomFrame(_LastStartFrame))
    End Sub

    ''' <summary>
    ''' Turns editor references to a parent and to friends into run items, using the editor items'
    ''' TagValue indexes into targetRenderer.Children.
    ''' </summary>
    Friend Sub LoadRelatedFriendsFromEditor(data As EditToRunData, targetRenderer As RunRenderer, editor As RR)
        If data.EditParentFriend IsNot Nothing Then

            data.ParentFriend = targetRenderer.Children(CInt(CType(data.EditParentFriend, EditItem).TagValue))
        End If
        If data.EditFriends.Count > 0 Then
            Dim nf(data.EditFriends.Count - 1) As RunItem
            For i = 0 To data.EditFriends.Count - 1
                nf(i) = targetRenderer.Children(CInt(CType(data.EditFriends(i), EditItem).TagValue))
            Next
            data.Friends = nf
        End If
    End Sub


    Public Sub LoadRunnerBackgroundFromEditor(ByVal editor As Editor)
        If editor.CurrentBackground Is Nothing Then
            CurrentBackground = Nothing

        Else
            CurrentBackground = editor.CurrentBackground.GetRunBackground
        End If
    End Sub

    ''' <summary>
    ''' Stops the story, resets the sequence, removes all items and forces a garbage collection.
    ''' </summary>
    Public Sub EndPresentation()
        AnimationStory.Stop()
        AnimationSeq.Reset()
        Children.Clear()
        GC.Collect()
    End Sub
#End Region
    ''' <summary>
    ''' Nothing and the string "Overview" give the frame over all items. A frame passes through
    ''' unchanged, and an Integer picks that child's frame. Other strings return the default value,
    ''' and other types throw.
    ''' </summary>
    Public Function GetCustomStartFrame(startValue As Object) As CustomTransitionFrame
        If startValue Is Nothing Then
            Return GetOverViewFrame()
        ElseIf TypeOf startValue Is String Then
            If CStr(startValue) = "Overview" Then
                Return GetOverViewFrame()
            Else
            End If
        ElseIf TypeOf startValue Is CustomTransitionFrame Then
            Return CType(startValue, CustomTransitionFrame)
        ElseIf TypeOf startValue Is Integer Then
            ' The Integer is an index into Children and must be in range.
            Dim ritem = CType(Children(CInt(startValue)), RunItem)
            Dim ct As CustomTransitionFrame
            ct.Center = ritem.ECenter
            ct.Rotation = ritem.ERotation
            ct.Scale = ritem.EScale
            ct.Size = ritem.ESize
            Return ct
        Else
            Throw New Exception
        End If
    End Function

    Public Function GetBackAnim() As Windows.Controls.Border Implements IRunRenderer.GetBackAnim
        Return BackAnim
    End Function

    Public Function GetFrontAnim() As Windows.Controls.Border Implements IRunRenderer.GetFrontAnim
        Return FrontAnim
    End Function

    Public Function GetRenderer() As Windows.Controls.Grid Implements IRunRenderer.GetRenderer
        Return Renderer
    End Function

    Public Function GetBack() As Windows.Controls.Grid Implements IRunRenderer.GetBack
        Return Back
    End Function

    Public Function GetBackgroundDrawing() As System.Windows.Media.DrawingGroup Implements IRunRenderer.GetBackgroundDrawing
        Return BackgroundDrawing
    End Function

    Public Function GetMaxTrans() As Double Implements IRunRenderer.GetMaxTrans
        Return MaxTrans
    End Function

    Public Function GetHeight() As Double Implements IRunRenderer.GetHeight
        Return Me.ActualHeight
    End Function

    Public Function GetWidth() As Double Implements IRunRenderer.GetWidth
        Return Me.ActualWidth
    End Function

    Friend _Aspect As Byte

    ''' <summary>
    ''' Setting the aspect asks the current layout to apply it again, as setting RunLayout does.
    ''' </summary>
    Public Property Aspect As Byte
        Get
            Return _Aspect
        End Get
        Set(ByVal value As Byte)
            _Aspect = value
            If Me.RunLayout IsNot Nothing Then
                Me.RunLayout.SetRenderAspect()
            End If
        End Set
    End Property

    Friend _LastState As WindowState
    Friend _LastStyle As WindowStyle
    Public Event FullScreenChanged As EventHandler
    Friend _FullScreen As Boolean

    ''' <summary>
    ''' Entering full screen saves the window's state and style, removes the border, maximizes the
    ''' window and keeps it on top. Leaving restores the saved state and style.
    ''' </summary>
    Public Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            If _FullScreen = value Then Exit Property
            _FullScreen = value
            If _FullScreen Then
                ' The saved values are read before the style changes, so leaving can restore them
                ' exactly.
                _LastState = MainWindowManager.Current.Window.WindowState
                _LastStyle = MainWindowManager.Current.Window.WindowStyle
                MainWindowManager.Current.Window.WindowStyle = WindowStyle.None
                ' An already maximized window is set to Normal first, so the maximize below is
                ' applied again with no border.
                If MainWindowManager.Current.Window.WindowState = WindowState.Maximized Then
                    MainWindowManager.Current.Window.WindowState = WindowState.Normal
                End If
                MainWindowManager.Current.Window.WindowState = WindowState.Maximized
                MainWindowManager.Current.Window.Topmost = True
            Else
                MainWindowManager.Current.Window.WindowStyle = _LastStyle
                MainWindowManager.Current.Window.WindowState = _LastState
                MainWindowManager.Current.Window.Topmost = False
            End If
            RaiseEvent FullScreenChanged(Me, Nothing)
        End Set
    End Property

    Private Sub RunRenderer_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' A file played before the window was laid out had its start frame fitted to a zero size,
        ' so it is fitted again when the renderer first gets a size.
        If e.PreviousSize.Width = 0 OrElse e.PreviousSize.Height = 0 Then SetCurrentFrame(GetCustomFrame(_LastStartFrame))
    End Sub

    Private w As New Window1()

    ''' <summary>
    ''' Moves to the frame that fits every item, using the mode 7 path at the current speed.
    ''' </summary>
    Public Sub GoToOverview()
        Dim frame = GetOverViewFrame()
        Me.GoToFrame(GetCustomFrame(frame), 7)
    End Sub
    ''' <summary>
    ''' The frame that shows every item.
    ''' </summary>
    Public Function GetOverViewFrame() As CustomTransitionFrame
        ' One frame is built from each run item's centre, size, scale and rotation, and Bounds
        ' combines them.
        Return CustomTransitionFrame.Bounds(From item In Children.OfType(Of RunItem)() Select New CustomTransitionFrame(item.EScale, item.ERotation, item.ECenter, item.ESize))
    End Function

    ''' <summary>
    ''' Reads the type key at the stream's current position, then rewinds, so the returned item's
    ''' loader can read the same data from the start.
    ''' </summary>
    Public Shared Function GetRunItemFromEditByteData(s As Stream) As RunItem
        Dim currentPos = s.Position
        ' The key is read and converted to text only to choose a type. Unknown keys throw.
        Dim ServiceKey As String = FileIO.BytesToString(FileIO.ReadMountData(s))
        s.Position = currentPos
        Select Case ServiceKey
            Case "OBJ_EditRect"
                Return New RunRect
            Case "OBJ_EditText"
                Return New RunText
            Case "OBJ_EditShape"
                Return New RunShape
            Case "OBJ_EditLine"
                Return New RunLine
            Case "OBJ_EditInv"
                Return New RunInvisible
            Case "OBJ_EditVideo"
                Return New RunVideo
            Case Else
                Throw New Exception
        End Select
    End Function

    ''' <summary>
    ''' After any view change, only items without a ParentFriend get ParentTransformed. Items that
    ''' have one are skipped here.
    ''' </summary>
    Private Sub RunRenderer_Transformed(sender As Object, e As EventArgs) Handles Me.Transformed
        For i = 0 To Children.Count - 1
            With CType(Children(i), RunItem)
                If .ParentFriend Is Nothing Then .ParentTransformed()
            End With
        Next
    End Sub
End Class
