' Hosts the slide preview and path-editing surface: the item canvas in Renderer is seen through a
' scale, rotate and translate view whose values sit in _Scale, _Rotate, _TransX and _TransY, are
' clamped by their setters and are pushed into VScale, VRotate and VTrans. Dragging pans,
' Ctrl-dragging rotates about the control's center and the wheel zooms toward the cursor. Camera
' moves go through GoToFrame, which sets TargetFrame and restarts Anim; AStarted captures
' StartFrame and AProg then calls one Play function per tick until it returns False. Every view
' change raises Transformed, which redraws the editing grid and notifies each child item.
' SetAsPreview and SetAsEditingPath switch modes, StartCustomSequence builds and runs an effect
' sequence, and after it completes the 500 ms CompleteDelay either restores LastEditorState or
' keeps the preview at the saved view.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Imports WPFControls

Partial Public Class PreviewRenderer
    Implements IRunRenderer

    Public Sub New()
        InitializeComponent()
        ' InitializeComponent must run first so BackRenderer exists; this VisualBrush is built
        ' once and reused by every CaptureCurrentRender call.
        vb = New VisualBrush(BackRenderer)
        ' Attaches the white, background and grid layers once; later code only changes what those
        ' layers contain.
        LoadGridAndBackAndWhite()
    End Sub

    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            ' The same editor instance is handed to AEditor so both parts work on one editor.
            _Editor = value
            AEditor.Editor = _Editor
        End Set
    End Property
    ''' <summary>
    ''' Plays the background sound; the MediaEnded handler loops it while this control is visible.
    ''' </summary>
    Public WithEvents BackSoundPlayer As New MediaPlayer
    Friend WithEvents _Editor As Editor
    ''' <summary>
    ''' Sound location as text; it is turned into a Uri only when OpenSoundPlayer runs.
    ''' </summary>
    Friend _BackSound As String
    Public Property BackSound As String
        Get
            Return _BackSound
        End Get
        Set(value As String)
            _BackSound = value
            ' Changing the sound closes the player, so the new sound is opened only on the next
            ' OpenSoundPlayer call.
            CloseBackSoundPlayer()
        End Set
    End Property
    ''' <summary>
    ''' Reopens the player on _BackSound and starts it only when play is True; with False the sound
    ''' is loaded but silent. Errors from closing or opening are swallowed, so a bad path leaves the
    ''' preview without sound instead of raising.
    ''' </summary>
    Public Sub OpenSoundPlayer(ByVal play As Boolean)
        Try
            ' Closing first stops any sound that is still open before the new one is opened.
            BackSoundPlayer.Close()
        Catch ex As Exception
        End Try
        Try
            ' New Uri throws on a relative or malformed path; the Catch below absorbs it and
            ' nothing plays.
            BackSoundPlayer.Open(New Uri(_BackSound))
            If play = True Then
                BackSoundPlayer.Play()
            End If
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
    ''' Loops by rewinding to zero, but only while the renderer is visible, so a hidden renderer
    ''' lets the sound end.
    ''' </summary>
    Private Sub BackSoundPlayer_MediaEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles BackSoundPlayer.MediaEnded
        If Me.IsVisible Then
            BackSoundPlayer.Position = TimeSpan.Zero
            BackSoundPlayer.Play()
        End If
    End Sub

    Private Sub PreviewRenderer_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Any pending completion exit is cancelled whenever visibility changes, so a hidden
        ' renderer never restores the editor later.
        CompleteDelay.Stop()
        ' Hiding closes the sound and gives input back to the editor; showing in preview mode
        ' disables editor input, while in path-editing mode input stays enabled.
        If e.NewValue = False Then
            CloseBackSoundPlayer()
            Editor.EnableEditorInput()
        Else
            If Not IsEditingPath Then
                Editor.DisableEditorInput(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' p is the reference point for pan deltas, Lp the last pointer point used as the angle
    ''' reference for rotation, and RenderPoint the cursor in Renderer coordinates.
    ''' </summary>
    Friend p, Lp, RenderPoint As Windows.Point
    ''' <summary>
    ''' Stays False until the pointer leaves the press point, so a plain click neither pans nor
    ''' rotates.
    ''' </summary>
    Friend moved As Boolean = False
    ''' <summary>
    ''' Marks that the last drag step rotated, so the next pan step restarts from the current point
    ''' instead of applying the travel made while rotating.
    ''' </summary>
    Friend IsLastRotate As Boolean = False

    Private Sub RR_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            ' A left press takes keyboard focus so key events such as PreviewKeyDown are routed
            ' through this control.
            Me.Focus()
        End If
    End Sub

    Private Sub RR_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' The grid is laid out from ActualWidth and ActualHeight, so every resize redraws it.
        DrawGrid()
    End Sub

    ''' <summary>
    ''' Backing values of the view transform; scale 1 with zero rotation and translation is the
    ''' identity view.
    ''' </summary>
    Friend _Scale As Double = 1
    Friend _Rotate As Double
    Friend _TransX, _TransY As Double


    ''' <summary>
    ''' Runs after every effective Scale, Roation or Trans change: the grid is redrawn, each child
    ''' gets PreviewParentTransformed, and ParentTransformed goes only to children whose
    ''' ParentFriend is Nothing.
    ''' </summary>
    Private Sub RenderRect_Transformed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Transformed
        DrawGrid()
        Dim i As Integer
        Dim RI As RunItem
        For i = 0 To Children.Count - 1
            ' Each child is converted to RunItem here, so Renderer is expected to hold only
            ' RunItem children.
            RI = Children(i)
            RI.PreviewParentTransformed()
            If RI.ParentFriend Is Nothing Then RI.ParentTransformed()
        Next
    End Sub

    ''' <summary>
    ''' Same drag setup as Back_MouseDown for a point supplied by the caller: stops any camera
    ''' animation so the drag does not fight it and captures the mouse so moves keep arriving.
    ''' </summary>
    Public Sub BeginMouseDown(ByVal point As Windows.Point) Implements IRunRenderer.BeginMouseDown
        p = point
        Lp = p
        moved = False
        IsLastRotate = False
        Anim.Stop()
        CaptureMouse()
    End Sub

    Private Sub Back_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            ' Records the press point and stops the camera animation; capture keeps MouseMove and
            ' MouseUp arriving even outside the control, and Handled stops the press from bubbling
            ' further.
            p = e.GetPosition(Me)
            Lp = p
            moved = False
            IsLastRotate = False
            Anim.Stop()
            CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub Back_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' Only a left-button drag that this control captured moves the view.
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            If Not moved Then
                Dim Mp As Windows.Point = e.GetPosition(Me)
                ' The first move that differs from the press point turns on moved; later moves
                ' skip this test.
                If p <> Mp Then
                    moved = True
                End If
            End If
            If moved Then
                ' With either Ctrl key held the drag rotates the view about the control's center,
                ' otherwise it pans.
                If Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) OrElse Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Then

                    'then rotare
                    Dim CenterPoint As Point = New Point(ActualWidth / 2, ActualHeight / 2)
                    ' The negated translation is the screen center's offset in the scaled, rotated
                    ' view; dividing by Scale and passing it through GetPointAt with -Roation
                    ' gives that spot in unscaled terms, so it can be held under the center while
                    ' the angle changes.
                    Dim TransedCenter As Point = New Point(-TransX, -TransY)
                    'drop the scale currently
                    TransedCenter.X = TransedCenter.X / Scale
                    TransedCenter.Y = TransedCenter.Y / Scale

                    Dim basset As Point = New Point(0, 0)
                    TransedCenter = WPFControls.Math2D.GetPointAt(basset, TransedCenter, -Me.Roation, 1)
                    ' pa and pp are the angles of the previous and current pointer seen from the
                    ' center; adding 360 before subtracting keeps the step positive when pp is
                    ' below pa. Example: pa 350 and pp 10 give 10 + 360 - 350 = 20 degrees.
                    Dim pa As Double = WPFControls.Math2D.GetAngle(CenterPoint, Lp)
                    Dim pp As Double = WPFControls.Math2D.GetAngle(CenterPoint, e.GetPosition(Me))
                    pp = pp + 360
                    pp = pp - pa

                    Me.Roation = Me.Roation + pp

                    ' The saved spot is rescaled, passed through GetPointAt with the new angle and
                    ' shifted to the control's middle; the translation that moves it back onto
                    ' CenterPoint keeps the content under the center fixed while rotating.
                    Dim BacktoRP As Point = New Point(TransedCenter.X * Scale, TransedCenter.Y * Scale)
                    basset = New Point(0, 0)
                    BacktoRP = WPFControls.Math2D.GetPointAt(basset, BacktoRP, Me.Roation, 1)
                    BacktoRP += New Point(ActualWidth / 2, ActualHeight / 2)


                    Me.Trans = New Point(CenterPoint.X - BacktoRP.X, CenterPoint.Y - BacktoRP.Y)
                    ' Flags this step as a rotation so the next pan step resets p.
                    IsLastRotate = True
                Else

                    ' After rotating, p still holds the point where rotation began, so it is reset
                    ' to avoid a jump equal to the pointer travel during rotation.
                    If IsLastRotate Then
                        p = e.GetPosition(Me)
                        Lp = p
                        IsLastRotate = False
                    End If
                    ' Panning adds the pointer travel since p straight to the translation, in
                    ' screen pixels whatever the scale. Example: p (100, 100) and pointer (110,
                    ' 95) add 10 to TransX and -5 to TransY; each setter clamps and raises
                    ' Transformed separately.
                    Me.TransX = Me.TransX + (e.GetPosition(Me).X - p.X)
                    Me.TransY = Me.TransY + (e.GetPosition(Me).Y - p.Y)
                    p = e.GetPosition(Me)
                End If

                ' Lp follows the pointer in both modes so the next rotation step measures its
                ' angle from here.
                Lp = e.GetPosition(Me)

                e.Handled = True
            End If
        End If
    End Sub

    Private Sub Back_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ' Releasing capture ends the drag; moved is cleared so the next press needs fresh
            ' travel before it moves the view.
            ReleaseMouseCapture()
            e.Handled = True
            moved = False
        End If
    End Sub

    Private Sub Back_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged

        If Not CBool(e.NewValue) Then

        End If
    End Sub

    Private Sub Back_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Back.PreviewMouseMove
        ' Preview handlers run before child handlers, so RenderPoint is current for any move over
        ' Back.
        RenderPoint = e.GetPosition(Renderer)
    End Sub

    ''' <summary>
    ''' Zooms toward the cursor: the Renderer point under the cursor stays under it at the new
    ''' scale.
    ''' </summary>
    Private Sub Back_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Me.MouseWheel

        If CurrentAnimation IsNot Nothing Then
            e.Handled = True 'prevent it from searching  up
            Exit Sub 'no functionality to zoom as doing a transition
        End If

        Dim SF As AnimationFrame 'starting frame for this animation

        ' Outside an animation TargetFrame becomes the current view; during one it keeps the
        ' pending target, so quick wheel turns compound on the target instead of on a half-way
        ' view.
        UpdateTargetFrame()

        Dim RFp As Windows.Point = e.GetPosition(Renderer) 'renderer point before scale
        Dim BFp As Windows.Point = e.GetPosition(Back)
        ' Each notch divides or multiplies the target scale by 1 - ZoomSpeed. Example: target 1
        ' and ZoomSpeed 0.2 give 1.25 when zooming in and 0.8 when zooming out. A Delta of 0
        ' leaves SF.Scale at 0, which the clamp turns into 1 / MaxScale.
        If e.Delta > 0 Then
            SF.Scale = TargetFrame.Scale / (1 - _ZoomSpeed)
        ElseIf e.Delta < 0 Then
            SF.Scale = TargetFrame.Scale * (1 - _ZoomSpeed)
        End If
        ' Clamped to the Scale setter's range, then snapped to 1 when within 10 percent of it, so
        ' zooming passes through the unscaled view. Example: 0.95 becomes 1.
        SF.Scale = Math.Max(Math.Min(SF.Scale, MaxScale), 1 / MaxScale)
        If SF.Scale < 1.1 AndAlso SF.Scale > 0.9 Then
            SF.Scale = 1
        End If

        ' The cursor's Renderer point is scaled, passed through GetPointAt with the current angle
        ' and shifted by Back's center; its distance from the cursor's Back point is the
        ' translation that leaves it under the cursor.
        Dim RFpt As Point = New Windows.Point(RFp.X * SF.Scale, RFp.Y * SF.Scale) 'renderer framed point in rFp
        Dim ba As Point = New Windows.Point(0, 0)
        RFpt = WPFControls.Math2D.GetPointAt(ba, RFpt, Roation, 1)
        RFpt += New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)
        SF.TransX = BFp.X - RFpt.X
        SF.TransY = BFp.Y - RFpt.Y
        SF.Rotation = TargetFrame.Rotation
        ' Mode 0 at speed 0.025 per Progress call needs 40 calls to reach the target; rotation is
        ' carried over from TargetFrame unchanged.
        GoToFrame(SF, 0, 0.025)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Upper scale limit; the lower limit is its reciprocal, 1 / 250 = 0.004.
    ''' </summary>
    Public MaxScale As Double = 250

    Public Property Scale As Double Implements IRunRenderer.Scale
        Get
            Return _Scale
        End Get
        Set(value As Double)
            ' Infinite or NaN values become 0 and then the lower limit, so Scale always stays
            ' between 1 / MaxScale and MaxScale; an unchanged value raises no event.
            If Double.IsInfinity(value) Then value = 0
            If Double.IsNaN(value) Then value = 0
            If value > MaxScale Then value = MaxScale
            If value < 1 / MaxScale Then value = 1 / MaxScale
            If _Scale = value Then Exit Property
            _Scale = value
            VScale.ScaleX = value
            VScale.ScaleY = value
            ' Translation limits grow with scale, so the current translation is clamped again
            ' under the new scale before Transformed is raised.
            SetTrans(Me.Trans) 'to reset trans based on the new scale
            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property

    Public Property Roation As Double Implements IRunRenderer.Roation
        Get
            Return _Rotate
        End Get
        Set(ByVal value As Double)
            ' Angle in degrees for VRotate; infinite or NaN values become 0, the value is held
            ' within plus or minus 10^7, and an unchanged value raises no event.
            If Double.IsInfinity(value) Then value = 0
            If Double.IsNaN(value) Then value = 0
            If value > 10 ^ 7 Then value = 10 ^ 7
            If value < -10 ^ 7 Then value = -10 ^ 7
            If _Rotate = value Then Exit Property
            _Rotate = value
            VRotate.Angle = value
            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property

    Public Property TransX As Double Implements IRunRenderer.TransX
        Get
            Return _TransX
        End Get
        Set(ByVal value As Double)
            ' Each axis setter goes through SetTrans and raises Transformed only when the clamped
            ' value actually changed.
            If Me.SetTrans(New Point(value, _TransY)) Then
                RaiseEvent Transformed(Me, Nothing)
            End If
        End Set
    End Property

    Public Property TransY As Double Implements IRunRenderer.TransY
        Get
            Return _TransY
        End Get
        Set(ByVal value As Double)
            If Me.SetTrans(New Point(_TransX, value)) Then
                RaiseEvent Transformed(Me, Nothing)
            End If
        End Set
    End Property

    Public Property Trans As Windows.Point Implements IRunRenderer.Trans
        Get
            ' Point is a structure, so the returned value is a copy; changing it does not move the
            ' view.
            Return New Point(_TransX, _TransY)
        End Get
        Set(value As Windows.Point)
            If SetTrans(value) Then
                RaiseEvent Transformed(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Half-size of the translation area at scale 1; computed from MaxScale when the control is
    ''' built, 700 * 250 = 175000, and not updated by later MaxScale changes.
    ''' </summary>
    Public MaxTrans As Double = 700 * MaxScale
    Public Const EditMaxTrans As Double = 175000

    ''' <summary>
    ''' Clamps a translation, stores it and copies it into VTrans, returning True only on change;
    ''' callers raise Transformed themselves. Each axis may reach Scale * MaxTrans minus half the
    ''' control size. Example: Scale 1, MaxTrans 175000 and width 800 allow X within plus or minus
    ''' 174600; when Scale * MaxTrans is below half the size the limit is 0 and the view stays
    ''' centered.
    ''' </summary>
    Friend Function SetTrans(ByVal value As Windows.Point) As Boolean
        ' Infinite or NaN components are taken as 0 before clamping.
        If Double.IsInfinity(value.X) Then value.X = 0
        If Double.IsNaN(value.X) Then value.X = 0
        If Double.IsInfinity(value.Y) Then value.Y = 0
        If Double.IsNaN(value.Y) Then value.Y = 0
        Dim allowdedx As Double = Math.Max(0, (Scale * MaxTrans - ActualWidth / 2))
        If value.X > allowdedx Then value.X = allowdedx
        If value.X < -allowdedx Then value.X = -allowdedx
        Dim allowedy As Double = Math.Max(0, (Scale * MaxTrans - ActualHeight / 2))
        If value.Y > allowedy Then value.Y = allowedy
        If value.Y < -allowedy Then value.Y = -allowedy
        If _TransX = value.X AndAlso _TransY = value.Y Then Return False
        _TransX = value.X
        _TransY = value.Y
        VTrans.X = value.X
        VTrans.Y = value.Y
        Return True
    End Function

    ''' <summary>
    ''' Fraction by which one wheel notch changes scale, kept between 0.01 and 1 with infinite or
    ''' NaN ending at 0.01. At 1 a notch jumps to a scale limit, since 1 - ZoomSpeed is 0: dividing
    ''' gives infinity, clamped to MaxScale, and multiplying gives 0, clamped to 1 / MaxScale.
    ''' </summary>
    Friend _ZoomSpeed As Double = 0.2

    Public Property ZoomSpeed As Double
        Get
            Return _ZoomSpeed
        End Get
        Set(value As Double)
            If Double.IsInfinity(value) Then value = 0
            If Double.IsNaN(value) Then value = 0
            If value > 1 Then value = 1
            If value < 0.01 Then value = 0.01
            If _ZoomSpeed = value Then Exit Property
            _ZoomSpeed = value
        End Set
    End Property


    Public Event Transformed As EventHandler Implements IRunRenderer.Transformed

    ''' <summary>
    ''' Grid spacing in pixels at scale 1; DrawGrid multiplies it by Scale.
    ''' </summary>
    Dim Normal As Double = 160

    Friend _DrawWhiteBack As Boolean = False
    Property DrawWhiteBack As Boolean
        Get
            Return _DrawWhiteBack
        End Get
        Set(value As Boolean)
            ' The white rectangle sits in WhiteBack only while this is True; preview mode turns it
            ' on and path editing turns it off.
            If _DrawWhiteBack = value Then Exit Property
            _DrawWhiteBack = value
            If _DrawWhiteBack Then
                WhiteBack.Children.Add(BackDrawing)
            Else
                WhiteBack.Children.Clear()
            End If
        End Set
    End Property

    Friend _CurrentBackground As RunBackground
    Property CurrentBackground As RunBackground Implements IRunRenderer.CurrentBackground
        Get
            Return _CurrentBackground
        End Get
        Set(value As RunBackground)
            ' Assigning the same instance does nothing; otherwise the old background is detached
            ' with SetRenderer(Nothing) before the new one is attached, so only the current
            ' background points at this renderer.
            If _CurrentBackground Is value Then Exit Property
            If _CurrentBackground IsNot Nothing Then
                _CurrentBackground.SetRenderer(Nothing)
            End If
            _CurrentBackground = value
            If _CurrentBackground IsNot Nothing Then
                _CurrentBackground.SetRenderer(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' White fill added to WhiteBack in preview mode.
    ''' </summary>
    Friend BackDrawing As New GeometryDrawing(Brushes.White, Nothing, New RectangleGeometry)

    Friend WhiteBack As New DrawingGroup
    Friend GridDrawing As New DrawingGroup


    ''' <summary>
    ''' Returned by GetBackgroundDrawing; it is painted above the white fill and below the grid.
    ''' </summary>
    Friend BackgroundDrawing As New DrawingGroup

    Friend Sub LoadGridAndBackAndWhite()
        'background
        'grid

        GridBackRenderer.DG.Children.Add(WhiteBack)
        ' Child order is paint order in GridBackRenderer.DG: white fill at the bottom, then the
        ' background, then the grid on top.
        GridBackRenderer.DG.Children.Add(BackgroundDrawing)
        GridBackRenderer.DG.Children.Add(GridDrawing)


    End Sub

    ''' <summary>
    ''' In path-editing mode redraws GridDrawing for the current view: major lines every chunk
    ''' pixels, minor lines that fade in between them, two axis lines through the scene origin and a
    ''' red square at the translation limits. Outside editing the grid's content is cleared.
    ''' </summary>
    Friend Sub DrawGrid()
        If IsEditingPath Then
            Dim dc As DrawingContext = GridDrawing.Open
            Dim p As Point = New Point(ActualWidth / 2, ActualHeight / 2)

            Dim GridColor As Color = Color.FromArgb(255, 210, 210, 230)

            Dim smallChunkCount As Integer = 3 'smallpieces from Normal to Normal/smallchunkcount

            Dim np As Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, GridColor.R, GridColor.G, GridColor.B)), 1)

            ' chunk is the screen spacing of major lines: Normal * Scale, divided or multiplied by
            ' 3 until it lies above 160 and at most 480. Example: Scale 10 gives 1600, then 533.3,
            ' then 177.8; Scale 0.5 gives 80, then 240.
            Dim chunk As Double = Normal
            Dim minChunk As Double = Normal
            Dim maxchunk As Double = minChunk * smallChunkCount

            chunk *= Scale

            Do While chunk > maxchunk
                chunk = chunk / smallChunkCount
            Loop
            Do While chunk <= minChunk
                chunk = chunk * smallChunkCount

            Loop

            ' p starts at the scene origin on screen, the control center moved by the translation,
            ' so lines stay anchored to the content while panning.
            p.X += TransX
            p.Y += TransY

            Dim CenterPoint As Windows.Point = New Point(ActualWidth / 2, ActualHeight / 2)
            CenterPoint.Y += TransY
            CenterPoint.X += TransX

            Dim nnp As New System.Globalization.CultureInfo("en-us")

            Dim RenderRectMax As Rect = New Rect(0, 0, ActualWidth, ActualHeight) 'This grid starts at the top left corner in the render rect
            RenderRectMax = GetGridRect() 'Grid comes out of the sides

            ' p is moved toward the visible area by whole chunks, so lines stay aligned with the
            ' origin while the loops start near the area. Example: p.X 5000, right edge 900 and
            ' chunk 200 give Fix(4100 / 200) = 20 steps and p.X 1000.
            If p.X > RenderRectMax.Right Then
                p.X = p.X - Fix((p.X - RenderRectMax.Right) / chunk) * chunk

            End If
            If p.Y > RenderRectMax.Bottom Then
                p.Y = p.Y - Fix((p.Y - RenderRectMax.Bottom) / chunk) * chunk

            End If
            If p.X < RenderRectMax.Left Then
                p.X = p.X - Fix((p.X - RenderRectMax.Left) / chunk) * chunk

            End If
            If p.Y < RenderRectMax.Top Then
                p.Y = p.Y - Fix((p.Y - RenderRectMax.Top) / chunk) * chunk

            End If
            ' Grown by one chunk on every side so partial cells at the edges are still covered.
            RenderRectMax = New Rect(RenderRectMax.Left - chunk, RenderRectMax.Top - chunk, RenderRectMax.Width + chunk * 2, RenderRectMax.Height + chunk * 2)


            Dim smp As Pen = Nothing

            Dim pe As Double = 0.65

            ' Minor lines appear only once chunk is at least 65 percent of the way from 160 to
            ' 480, with alpha eased from 0 toward 255. Example: chunk 400 gives (400 - 160) / 320
            ' = 0.75, so they are drawn, and a ratio of (1 - 0.65 - 80 / 480) / 0.35, about 0.52,
            ' before easing.
            If (chunk - minChunk) / (maxchunk - minChunk) >= pe Then
                Dim ratio As Double = 1.0# - pe - (maxchunk - chunk) / (maxchunk)
                ratio = ratio * 1.0# / (1.0# - pe)

                ratio = WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.3, 1, ratio) * 255
                smp = New Pen(Nothing, 1)
                smp.Brush = New SolidColorBrush( _
                    Color.FromArgb(ratio, GridColor.R, GridColor.G, GridColor.B))

            End If
            Dim i As Integer = 0
            Dim lineIndex As Double = 0
            ' Major lines run from p outward in both directions, each followed by smallChunkCount
            ' - 1 minor lines inside the next cell; the second loop starts one chunk back so the
            ' line at p is not drawn twice.
            For ys As Double = p.Y To RenderRectMax.Bottom Step chunk
                dc.DrawLine(np, New Point(RenderRectMax.Left, ys), New Point(RenderRectMax.Right, ys))
                If Not smp Is Nothing Then
                    For n As Integer = 1 To smallChunkCount - 1
                        dc.DrawLine(smp, New Point(RenderRectMax.Left, ys + chunk / smallChunkCount * n), New Point(RenderRectMax.Right, ys + chunk / smallChunkCount * n))
                    Next
                End If
                lineIndex += 1
            Next

            For ys As Double = p.Y - chunk To RenderRectMax.Top Step -chunk
                dc.DrawLine(np, New Point(RenderRectMax.Left, ys), New Point(RenderRectMax.Right, ys))
                If Not smp Is Nothing Then
                    For n As Integer = 1 To smallChunkCount - 1
                        dc.DrawLine(smp, New Point(RenderRectMax.Left, ys + chunk / smallChunkCount * n), New Point(RenderRectMax.Right, ys + chunk / smallChunkCount * n))
                    Next
                End If
                lineIndex += 1
            Next

            For xs As Double = p.X To RenderRectMax.Right Step chunk
                dc.DrawLine(np, New Point(xs, RenderRectMax.Top), New Point(xs, RenderRectMax.Bottom))

                If Not smp Is Nothing Then
                    For n As Integer = 1 To smallChunkCount - 1
                        dc.DrawLine(smp, New Point(xs + chunk / smallChunkCount * n, RenderRectMax.Top), New Point(xs + chunk / smallChunkCount * n, RenderRectMax.Bottom))
                    Next
                End If
                i += 1

                lineIndex += 1
            Next
            For xs As Double = p.X - chunk To RenderRectMax.Left Step -chunk
                dc.DrawLine(np, New Point(xs, RenderRectMax.Top), New Point(xs, RenderRectMax.Bottom))
                If Not smp Is Nothing Then
                    For n As Integer = 1 To smallChunkCount - 1
                        dc.DrawLine(smp, New Point(xs + chunk / smallChunkCount * n, RenderRectMax.Top), New Point(xs + chunk / smallChunkCount * n, RenderRectMax.Bottom))
                    Next
                End If
                lineIndex += 1
            Next
            ' Axis lines through the scene origin, 2 pixels wide and slightly darker than the
            ' grid.
            dc.DrawLine(New Windows.Media.Pen(New SolidColorBrush(Color.FromArgb(255, 200, 200, 230)), 2), New Point(RenderRectMax.X, CenterPoint.Y), New Point(RenderRectMax.Right, CenterPoint.Y))
            dc.DrawLine(New Windows.Media.Pen(New SolidColorBrush(Color.FromArgb(255, 200, 200, 230)), 2), New Point(CenterPoint.X, RenderRectMax.Y), New Point(CenterPoint.X, RenderRectMax.Bottom))
            ' Red outline of the translation limit: a square of side 2 * Scale * MaxTrans centered
            ' on Back's center plus the translation.
            dc.DrawRectangle(Nothing, New Pen(Brushes.Red, 2), New Rect((Back.ActualWidth / 2) - (Scale * MaxTrans) + TransX, (Back.ActualHeight / 2) - (Scale * MaxTrans) + TransY, (Scale * MaxTrans * 2) - 1, (Scale * MaxTrans * 2) - 1))

            dc.Close()
            Dim tg As New TransformGroup
            ' Lines are drawn in unrotated screen space; rotating the whole group by Roation about
            ' the scene origin lines it up with the rotated content.
            tg.Children.Add(New RotateTransform(Me.Roation, CenterPoint.X, CenterPoint.Y))
            Me.GridDrawing.Transform = tg
            ' Guidelines at half-pixel offsets let the 1-pixel lines snap to device pixels.
            Me.GridDrawing.GuidelineSet = New GuidelineSet( _
               New Double() {0.5, Me.ActualWidth + 0.5}, _
               New Double() {0.5, Me.ActualHeight + 0.5})

        Else
            GridDrawing.Children.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Passes the control's four corners through GetPointAt about the scene origin with -Roation
    ''' and returns their bounding box, the screen area in the grid's unrotated frame, so DrawGrid's
    ''' lines still reach every corner after the group is rotated.
    ''' </summary>
    Function GetGridRect() As Rect
        Dim p As Point = New Point(ActualWidth / 2, ActualHeight / 2)

        p.X += TransX
        p.Y += TransY

        Dim renderRect As Rect = New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
        Dim renderRectn As Point = renderRect.TopLeft
        Dim renderRectne As Point = renderRect.TopRight
        Dim renderRectns As Point = renderRect.BottomLeft
        Dim renderRects As Point = renderRect.BottomRight

        renderRectn = WPFControls.Math2D.GetPointAt(p, renderRectn, -Roation, 1)
        renderRectne = WPFControls.Math2D.GetPointAt(p, renderRectne, -Roation, 1)
        renderRectns = WPFControls.Math2D.GetPointAt(p, renderRectns, -Roation, 1)
        renderRects = WPFControls.Math2D.GetPointAt(p, renderRects, -Roation, 1)

        Dim renderRectTemN As Rect = New Rect(renderRectn, renderRectne)
        Dim renderRectTemS As Rect = New Rect(renderRectns, renderRects)
        Dim renderRectTem As Rect = Rect.Union(renderRectTemN, renderRectTemS)
        Return renderRectTem
    End Function

    ''' <summary>
    ''' Camera animation ticking every 10 ms with a default step of 0.1: AStarted runs at the start,
    ''' AProg is the progress callback, and each Play function returns False once its move is
    ''' complete.
    ''' </summary>
    Public Anim As New FreeAnimation With {.AnimationStarted = AddressOf AStarted, .AnimationEnded = AddressOf AEnded, .Progress = AddressOf AProg, .AutoStop = True, .Interval = TimeSpan.FromMilliseconds(10), .Speed = 0.1F}
    ''' <summary>
    ''' TargetFrame is the view being moved to and StartFrame the view captured at the start; every
    ''' Play function interpolates between them.
    ''' </summary>
    Public TargetFrame As AnimationFrame
    Friend StartFrame As AnimationFrame

    Public Sub StopCanvasAnimation() Implements IRunRenderer.StopCanvasAnimation
        Anim.Stop()
    End Sub

    Public Sub AEnded()
        ' Tells AEditor that the camera move has finished.
        AEditor.TransFormEnded()
    End Sub
    ''' <summary>
    ''' Each move starts from the view shown when the animation starts.
    ''' </summary>
    Public Sub AStarted()
        StartFrame = GetCurrentFrame()
        ' Each Play function advances animProgress from here toward 1.
        animProgress = 0
    End Sub
    ''' <summary>
    ''' Outside an animation the target is the view shown now.
    ''' </summary>
    Public Sub UpdateTargetFrame()
        If Anim.State <> WPFControls.AnimationState.Play Then TargetFrame = GetCurrentFrame()
    End Sub
    ''' <summary>
    ''' Dispatches on CurrentAnimationMode, set by GoToFrame; a mode outside 0 to 7 returns the
    ''' default False at once.
    ''' </summary>
    Public Function AProg() As Boolean
        If CurrentAnimationMode = 0 Then
            Return Play0()
        ElseIf CurrentAnimationMode = 1 Then
            Return Play1()
        ElseIf CurrentAnimationMode = 2 Then
            Return Play2()
        ElseIf CurrentAnimationMode = 3 Then
            Return Play3()
        ElseIf CurrentAnimationMode = 4 Then
            Return Play4()
        ElseIf CurrentAnimationMode = 5 Then
            Return Play5()
        ElseIf CurrentAnimationMode = 6 Then
            Return Play6()
        ElseIf CurrentAnimationMode = 7 Then
            Return Play7()
        Else

        End If
    End Function
    ''' <summary>
    ''' Fraction of the current move, reset by AStarted; most Play functions step it by Anim.Speed,
    ''' while Play4 and Play7 use their own steps.
    ''' </summary>
    Friend animProgress As Double
    Public Function Play0() As Boolean
        ' Blends rotation, translation and scale with one eased value, so the move takes about 1 /
        ' Anim.Speed ticks.
        animProgress += Anim.Speed
        Dim fr As AnimationFrame
        Dim prog As Double = WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, animProgress)
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * prog
        fr.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * prog
        fr.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * prog
        fr.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * prog

        ' The frame is applied before the end test, so the last tick still shows its frame.
        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'rotate first then move to center of target
    Public Function Play1() As Boolean
        ' Scale and rotation follow prog. TFcenterAbs is the renderer point at the screen center
        ' in TargetFrame and MFCenter is where StartFrame shows it; EndPoint slides from MFCenter
        ' to the origin by Tpro, a second easing of prog, and GetDirectTranslationPoint gives the
        ' translation that puts TFcenterAbs at EndPoint for the current scale and angle.
        animProgress += Anim.Speed
        Dim fr As AnimationFrame
        Dim prog As Double = WPFControls.Math2D.BezierInterPolate4(0, 0.0R, 1, 1, animProgress)

        Dim Tpro As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, prog)
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * prog

        fr.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * prog
        'trans interpolate
        Dim TFcenterAbs As Point = GetRelativePointToFrame(TargetFrame, New Point(0, 0))
        Dim MFCenter As Point = GetAbsolutePointFromFrame(StartFrame, TFcenterAbs)
        Dim Imaga As Point = New Point(0, 0)
        'interpolate m with i
        Dim EndPoint As Point = New Point( _
                                  MFCenter.X + ((Imaga.X - MFCenter.X) * Tpro), _
                                  MFCenter.Y + ((Imaga.Y - MFCenter.Y) * Tpro))
        Dim t As Point = GetDirectTranslationPoint(EndPoint, TFcenterAbs, fr.Scale, fr.Rotation)

        fr.TransX = t.X
        fr.TransY = t.Y

        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'scale down then move then scale up
    Public Function Play2() As Boolean
        ' Rotation follows Tpro and scale Spro; both translations go through GetPointAt with their
        ' own negated angles so they can be blended in one frame, and the blend is turned back
        ' with the current angle. A zoom-out dip is laid on top of that result.
        animProgress += Anim.Speed
        Dim fr As AnimationFrame
        Dim prog As Double = WPFControls.Math2D.BezierInterPolate4(0, 0.0R, 1, 1, animProgress)
        Dim Tpro As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, prog)
        Dim Spro As Double = WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.9, 1, Tpro)
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * Tpro

        fr.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * Spro
        'for scale and rotation down pass keep the center for the trans
        'trans interpolate

        Dim MFCenter As Point = WPFControls.Math2D.GetPointAt(New Point(0, 0), New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, 1)
        Dim TFCenter As Point = WPFControls.Math2D.GetPointAt(New Point(0, 0), New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, 1)
        'interpolate m with i
        Dim EndPoint As Point = New Point( _
                                  MFCenter.X + ((TFCenter.X - MFCenter.X) * Spro), _
                                  MFCenter.Y + ((TFCenter.Y - MFCenter.Y) * Spro))
        EndPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), EndPoint, fr.Rotation, 1)
        fr.TransX = EndPoint.X
        fr.TransY = EndPoint.Y

        Dim scaleprog As Double
        ' scaleprog rises from 0 to 1 by the midpoint and falls back to 0, so the dip is deepest
        ' half-way and gone at both ends.
        If animProgress < 0.5 Then
            scaleprog = animProgress * 2
        Else
            scaleprog = (1 - animProgress) * 2
        End If

        scaleprog = WPFControls.Math2D.BezierInterPolate4(0, 0.0R, 1, 1, scaleprog) 'scale weight
        ' The dip compares the distance between the two view centers, in unscaled units, with the
        ' sum of half the control width at each scale: percentageRoom = 1 - RadiusSum /
        ' RCenterDist, clamped to 0 through 0.85. Example: distance 4000 and RadiusSum 1000 give
        ' 0.75; views closer than RadiusSum get no dip.
        Dim StartRotCenter As Point = New Point(MFCenter.X / StartFrame.Scale, MFCenter.Y / StartFrame.Scale)
        Dim EndRotCenter As Point = New Point(TFCenter.X / TargetFrame.Scale, TFCenter.Y / TargetFrame.Scale)
        Dim RCenterDist As Double = WPFControls.Math2D.GetDistance(StartRotCenter, EndRotCenter)
        Dim RadiusSum As Double = ActualWidth * 0.5 / StartFrame.Scale + ActualWidth * 0.5 / TargetFrame.Scale
        Dim percentageRoom As Double
        If RCenterDist = 0 Then percentageRoom = 0 Else percentageRoom = 1 - RadiusSum / RCenterDist
        If RCenterDist < 0.00002 Then percentageRoom = 0 'less then a FHD pixel trans
        'if > 1 then center rot will totally leave frame
        Dim zoomFactor As Double = Math.Min(Math.Max(0, percentageRoom), 0.85)
        scaleprog *= zoomFactor
        ' Cutting scale and translation by the same fraction shrinks the view about the screen
        ' center, so the point shown there does not move.
        fr.Scale = fr.Scale - fr.Scale * scaleprog
        fr.TransX = fr.TransX - fr.TransX * scaleprog
        fr.TransY = fr.TransY - fr.TransY * scaleprog


        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'immediately rotate
    Public Function Play3() As Boolean
        ' Like Play2 without the dip: both translations go through GetPointAt with their negated
        ' angles and their own scales before blending by prog, and the blend goes back through
        ' GetPointAt with the current angle and 1 / current scale.
        animProgress += Anim.Speed
        Dim fr As AnimationFrame
        Dim prog As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)

        Dim Tpro As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, prog)
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * prog

        fr.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * prog
        'trans interpolate

        Dim MFCenter As Point = WPFControls.Math2D.GetPointAt(New Point(0, 0), New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, StartFrame.Scale)
        Dim TFCenter As Point = WPFControls.Math2D.GetPointAt(New Point(0, 0), New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, TargetFrame.Scale)
        'interpolate m with i
        Dim EndPoint As Point = New Point( _
                                  MFCenter.X + ((TFCenter.X - MFCenter.X) * prog), _
                                  MFCenter.Y + ((TFCenter.Y - MFCenter.Y) * prog))
        EndPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), EndPoint, fr.Rotation, 1 / fr.Scale)
        fr.TransX = EndPoint.X
        fr.TransY = EndPoint.Y

        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'immediately rotate scale down when animprogress<0.5 after animprogress>0.5, scale up
    Public Function Play4() As Boolean
        ' Steps by a fixed 0.005, so this move takes 200 ticks whatever Anim.Speed is.
        animProgress += 0.005
        Dim fr As AnimationFrame
        Dim Rpro As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress))
        ' Rotation and translation share the doubly eased Rpro while scale moves linearly with
        ' animProgress.
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * Rpro
        fr.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * Rpro
        fr.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * Rpro
        fr.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * animProgress
        'trans
        Dim rendererHalfD As Double = Me.Back.ActualWidth / StartFrame.Scale
        Dim backStart As Point = New Point(StartFrame.TransX * StartFrame.Scale, StartFrame.TransY * StartFrame.Scale)
        Dim backEnd As Point = New Point(TargetFrame.TransX * TargetFrame.Scale, TargetFrame.TransY * TargetFrame.Scale)
        Dim centerTransDist As Double = WPFControls.Math2D.GetDistance(backStart, backEnd)
        Dim zoomFactor As Double = rendererHalfD / centerTransDist
        Dim baseScale As Double = fr.Scale
        If animProgress > 0.5 Then
            baseScale -= baseScale * zoomFactor * (1 - animProgress) * 2
        Else
            baseScale -= baseScale * zoomFactor * animProgress * 2
        End If
        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'ALL IN ONE!
    Public Function Play5() As Boolean
        ' The view passes through an intermediate scale MinS: scale eases from the start scale to
        ' MinS until animProgress reaches speedUp, then to the target scale, while the center
        ' travels between the two frame centers and the translation is derived from it.
        animProgress += Anim.Speed
        ' Capping at 1 makes the last tick use exactly the end of each curve.
        animProgress = Math.Min(1, animProgress)
        Dim fr As AnimationFrame
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim SceneCenter As Point = getFrameCenter(StartFrame)
        Dim targetCenter As Point = getFrameCenter(TargetFrame)
        'scene center to target center
        'frame to large  then immediately zoom in fast
        'first move scale towards the minimum

        Dim SS As Double = StartFrame.Scale
        Dim TS As Double = TargetFrame.Scale
        Dim MinS As Double
        ' MinS is the smaller control side divided by the centers' on-screen distance at the start
        ' scale; if that is infinite (same centers) or above 0.5, the start scale itself is used.
        ' Example: side 800 and a 4000-pixel distance give 0.2, so MinS = 0.2 * start scale, then
        ' no larger than the target scale.
        MinS = Math.Min(Me.ActualWidth, Me.ActualHeight) / (WPFControls.Math2D.GetDistance(SceneCenter, targetCenter) * StartFrame.Scale)
        If Double.IsInfinity(MinS) OrElse MinS > 0.5 Then
            MinS = 1
        End If
        MinS *= SS
        'min scale smaller,.....before min scale speed up zooming after min scale slow down when reaching start
        Dim speedUp As Double
        Dim scaleprog As Double
        MinS = Math.Min(TS, MinS) 'scale minS down a bit not to overrevert the size
        Dim SE As Double = SS * MaxScale
        Dim TE As Double = TS * MaxScale
        Dim ScE As Double = MinS * MaxScale
        ' speedUp is the share of the move spent zooming out, from how far each end scale is above
        ' MinS; the common MaxScale factor cancels. Example: start 2, target 1 and MinS 0.5 give
        ' 1.5 / (1.5 + 0.5) = 0.75. Both ends equal to MinS give NaN, replaced by 0.5.
        speedUp = (SE - ScE) / (SE - ScE + (TE - ScE))
        If Double.IsInfinity(speedUp) OrElse Double.IsNaN(speedUp) Then
            speedUp = 0.5
        End If
        ' Before speedUp, scaleprog covers the zoom-out part from 0 to 1; after it, the zoom-in
        ' part. With speedUp 1 the division gives NaN or infinity, mapped to 1.
        If animProgress < speedUp Then
            scaleprog = animProgress / speedUp
            fr.Scale = SS + (MinS - SS) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.5, 0.8, 1, scaleprog))
        Else
            scaleprog = 1 - (1 - animProgress) / (1 - speedUp)
            If Double.IsInfinity(scaleprog) OrElse Double.IsNaN(scaleprog) Then
                scaleprog = 1
            End If
            fr.Scale = MinS + (TS - MinS) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.2, 0.5, 1, scaleprog)) 'intensify animation!
        End If


        Dim RCenter As Point
        ' When speedUp is 0 or 1 one part of the move is empty, so the center follows a single
        ' eased GetPointAt between the centers over scaleprog; otherwise a waypoint at fraction
        ' speedUp splits the route and each part is covered by scaleprog.
        If speedUp = 0 Then
            RCenter = WPFControls.Math2D.GetPointAt(SceneCenter, targetCenter, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, scaleprog)))
        ElseIf speedUp = 1 Then
            RCenter = WPFControls.Math2D.GetPointAt(SceneCenter, targetCenter, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, scaleprog)))
        Else
            RCenter = WPFControls.Math2D.GetPointAt(SceneCenter, targetCenter, speedUp)
            If animProgress < speedUp Then
                RCenter = WPFControls.Math2D.GetPointAt(SceneCenter, RCenter, scaleprog)
            Else
                RCenter = WPFControls.Math2D.GetPointAt(RCenter, targetCenter, scaleprog)
            End If
        End If

        fr.Scale = fr.Scale
        Dim tr As Point
        ' Translation that shows RCenter at the screen center under the current scale and angle.
        tr = GetDirectTranslationPoint(New Point(0, 0), RCenter, fr.Scale, fr.Rotation)

        fr.TransX = tr.X
        fr.TransY = tr.Y

        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'straight to target scene
    Public Function Play6() As Boolean
        ' Scale follows a four-value Bezier from the start scale through MaxS twice to the target
        ' scale, and the center a three-point Bezier through a waypoint between the centers at
        ' fraction speedup; the translation is derived from that center.
        animProgress += Anim.Speed
        animProgress = Math.Min(1, animProgress)
        Dim fr As AnimationFrame
        fr.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim SceneCenter As Point = getFrameCenter(StartFrame)
        Dim targetCenter As Point = getFrameCenter(TargetFrame)
        Dim SS As Double = StartFrame.Scale
        Dim TS As Double = TargetFrame.Scale
        Dim MaxS As Double
        Dim minDim As Double = Math.Min(ActualWidth, ActualHeight)

        Dim SD As Double = WPFControls.Math2D.GetDistance(SceneCenter, targetCenter)
        ' MaxS is the scale at which the centers' distance equals the smaller control side, capped
        ' by both end scales; identical centers give infinity or NaN, replaced by the start scale.
        MaxS = minDim / SD
        If Double.IsInfinity(MaxS) OrElse Double.IsNaN(MaxS) Then
            MaxS = StartFrame.Scale
        End If

        MaxS = Math.Min(Math.Min(SS, TS), MaxS)
        ' speedup is the start side's share of the scale drop, SB / (SB + TB); when both are 0 the
        ' NaN becomes 0.5. Example: SS 2, TS 1 and MaxS 0.5 give SB 0.75, TB 0.5 and speedup 0.6.
        Dim SB As Double = 1 - MaxS / SS
        Dim TB As Double = 1 - MaxS / TS
        Dim SpB As Double = SB + TB
        Dim speedup As Double = SB / SpB
        If Double.IsNaN(speedup) Then speedup = 0.5
        Dim scaleprog As Double

        Dim rcprog As Point
        Dim SMin As Double = MaxS
        Dim ST As Double = TargetFrame.Scale
        Dim SS1 As Double = StartFrame.Scale
        scaleprog = WPFControls.Math2D.BezierInterPolate4(SS1, SMin, SMin, ST, animProgress)

        rcprog = WPFControls.Math2D.BezierInterPolate3(SceneCenter, WPFControls.Math2D.GetPointAt(SceneCenter, targetCenter, speedup), targetCenter, animProgress)

        fr.Scale = scaleprog
        Dim tr As Point
        tr = GetDirectTranslationPoint(New Point(0, 0), rcprog, fr.Scale, fr.Rotation)
        fr.TransX = tr.X
        fr.TransY = tr.Y

        SetCurrentFrame(fr)
        'current frame is the interpolation
        If animProgress >= 1 Then Return False
        Return True
    End Function
    'find the perfect scale to next frame no zoom constraint! playfull skyscape scene!
    'reset transform first
    Private Function GetPGLength() As Double
        ' Approximates PG's length by summing straight steps between 61 points at fractions 0,
        ' 1/60 through 1. A failing first lookup returns 0.00001, a failing later lookup uses the
        ' end point of the last segment, and a zero sum is raised to 0.00001 so callers can divide
        ' by it.
        Dim l As Double = 0
        Dim p1, p2 As Windows.Point
        Try
            PG.GetPointAtFractionLength(0, p1, New Point(0.1, 0.1))
        Catch ex As Exception
            Return 0.00001
        End Try
        p2 = p1
        Dim fra As Integer = 60
        For i As Integer = 1 To fra
            Try
                PG.GetPointAtFractionLength(i / fra, p1, New Point(0.01, 0.01))
            Catch ex As Exception
                p1 = CType(PG.Figures(0).Segments(4), LineSegment).Point
            End Try
            l += WPFControls.Math2D.GetDistance(p2, p1)
            p2 = p1
        Next
        If l = 0 Then l = 0.00001
        Return l
    End Function
    Public Function Play7() As Boolean
        ' PG is created once with five segments, line, Bezier, line, Bezier and line, which later
        ' ticks only move; the code below reaches them by position.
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
        ' Identical start and target frames end the move at once.
        If StartFrame = TargetFrame Then Return False
        ' Lays the move out as a path where X is distance along the route between centers and Y is
        ' a log-scale height: down from the start scale, a curve into the overview height, across,
        ' a curve and up to the target scale. The point at eased progress gives each frame's scale
        ' and center.
        Dim SceneCenter As Point = getFrameCenter(StartFrame)
        Dim targetCenter As Point = getFrameCenter(TargetFrame)
        Dim DistanceA As Double = WPFControls.Math2D.GetDistance(SceneCenter, targetCenter)
        Dim DiaL As Double = Math.Sqrt((Back.ActualWidth ^ 2) + (Back.ActualHeight ^ 2))

        Dim SSR As Double = StartFrame.Scale
        Dim TSR As Double = TargetFrame.Scale
        ' Mapscale is the scale at which the centers' distance covers three quarters of Back's
        ' diagonal, capped by both frame scales. Example: a 1600 by 1200 Back has a 2000 diagonal,
        ' so centers 3000 apart give 0.5.
        Dim Mapscale As Double = DiaL * 0.75 / DistanceA 'this is the scale where distance  is not bigger then latge scale half diaL 
        Mapscale = Math.Min(Math.Min(SSR, TSR), Mapscale)

        Dim SSL As Double = SSR * 250
        Dim TSL As Double = TSR * 250
        Dim MapL As Double = Mapscale * 250

        ' Height is log base 1.1 of scale times 250, so one unit is one 10 percent zoom step and
        ' scale 0.004 sits at 0.
        SSL = Math.Log(SSL, 1.1)
        TSL = Math.Log(TSL, 1.1)
        MapL = Math.Log(MapL, 1.1)

        ' An overview height within 3.3 units, about 37 percent in scale, of the start height is
        ' raised to it, or failing that to the target height; the Min below then keeps it no
        ' higher than either end.
        If MapL + 3.3 > SSL Then
            MapL = SSL
        ElseIf MapL + 3.3 > TSL Then
            MapL = TSL
        End If
        MapL = Math.Min(Math.Min(SSL, TSL), MapL)

        Dim MaxDist As Double = 250


        ' Heights are multiplied by MaxDist 250 to get path units; the horizontal span ddist is
        ' the centers' distance at Mapscale times 10.
        Dim PSSL As Double = SSL * MaxDist
        Dim PTSL As Double = TSL * MaxDist
        Dim PMapL As Double = MapL * MaxDist

        Dim DPOS As Double = PSSL * 1
        Dim DPOT As Double = PTSL * 1

        Dim ddist As Double = DistanceA * Mapscale * 10
        Dim xd, xt As Double
        ' When both descents together exceed the span, each curve gets half the span, or the whole
        ' span goes to the far side when one end already sits at the overview height; otherwise
        ' each curve is as wide as its end height.
        If DPOS + DPOT > ddist Then
            xd = ddist / 2
            xt = xd
            If SSL = MapL Then
                xd = 0
                xt = ddist
            End If
            If TSL = MapL Then
                xt = 0
                xd = ddist
            End If
        Else
            xd = DPOS
            xt = DPOT
        End If

        ' DPOS and DPOT are where the straight descents end: the overview height plus the curve
        ' width, but never above the end heights.
        DPOS = PMapL + xd
        DPOT = PMapL + xt
        DPOS = Math.Min(PSSL, DPOS)
        DPOT = Math.Min(PTSL, DPOT)
        PG.Figures(0).StartPoint = New Point(0, PSSL)
        CType(PG.Figures(0).Segments(0), LineSegment).Point = New Point(0, DPOS)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point1 = New Point(0, DPOS)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point2 = New Point(0, PMapL)
        CType(PG.Figures(0).Segments(1), BezierSegment).Point3 = New Point(xd, PMapL)
        CType(PG.Figures(0).Segments(2), LineSegment).Point = New Point(ddist - xt, PMapL)
        CType(PG.Figures(0).Segments(3), BezierSegment).Point1 = New Point(ddist, PMapL)

        CType(PG.Figures(0).Segments(3), BezierSegment).Point2 = New Point(ddist, DPOT)
        CType(PG.Figures(0).Segments(3), BezierSegment).Point3 = New Point(ddist, DPOT)
        CType(PG.Figures(0).Segments(4), LineSegment).Point = New Point(ddist, PTSL)
        'calculate percentage of end in Y
        Dim progping As Double
        Dim rotationDiff As Double
        ' Five times the absolute angle change, so a large turn lengthens a move even over a short
        ' path.
        rotationDiff = If(TargetFrame.Rotation - StartFrame.Rotation > 0, TargetFrame.Rotation - StartFrame.Rotation, StartFrame.Rotation - TargetFrame.Rotation) * 5

        Dim Rpath As Double = GetPGLength()
        ' Each tick adds 15 / Cpath, Cpath being the larger of a tenth of the path length and
        ' rotationDiff, raised to at least 1000, so a move takes at least about 67 ticks. Example:
        ' path length 30000 gives Cpath 3000 and 200 ticks.
        Dim Cpath As Double = Math.Max((Rpath / 10), rotationDiff)
        If Cpath > 0 Then Cpath = Math.Max(1000, Cpath)
        animProgress += 15 / Cpath

        animProgress = Math.Min(Math.Max(0, animProgress), 1)

        ' The smoothed value drives both the rotation blend and the fraction of PG's length.
        Dim ScprogP As Double = Math2D.Smooth(0.35, 0.35, animProgress, 1)
        Dim prev As Double

        prev = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * ScprogP


        Dim p As Windows.Point
        ' A near-zero path skips the length lookup and uses the end of the last segment.
        If Rpath > 0.00001 Then
            PG.GetPointAtFractionLength(ScprogP, p, New Point(5, 5))
        Else
            p = CType(PG.Figures(0).Segments(4), LineSegment).Point
        End If
        ' Height converts back to scale as 1.1 ^ (Y / 250) / 250. Example: Y of about 14483, which
        ' is 250 times log base 1.1 of 250, returns scale 1.
        Dim SCALED As Double = p.Y / MaxDist
        SCALED = Math.Pow(1.1, SCALED)
        SCALED /= 250
        ' X divided by the span gives the fraction of the way between centers; a zero span gives
        ' NaN, taken as 0.
        progping = p.X
        progping /= ddist
        If Double.IsNaN(progping) Then progping = 0

        Dim f As AnimationFrame
        f.Scale = SCALED
        ' The blended center is negated and handed to GetFrameAt with the current scale and angle
        ' to build the frame.
        Dim p1 As Point = SceneCenter + (targetCenter - SceneCenter) * progping
        p1.X = -p1.X
        p1.Y = -p1.Y
        Dim FR As AnimationFrame = GetFrameAt(SCALED, prev, p1)
        f = FR
        SetCurrentFrame(f)
        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Path reused by Play7 across ticks and moves.
    ''' </summary>
    Private PG As Windows.Media.PathGeometry
    ''' <summary>
    ''' Chooses which Play function AProg calls; set by GoToFrame.
    ''' </summary>
    Dim CurrentAnimationMode As Integer = 0

    'sets the renderer params to the frame
    Friend Sub SetCurrentFrame(ByVal frame As AnimationFrame) Implements IRunRenderer.SetCurrentFrame
        ' Scale goes first because its setter clamps the translation again; setting Trans
        ' afterwards uses the new scale's limits. Each setter raises Transformed, so one frame may
        ' redraw up to three times.
        Scale = frame.Scale
        Me.Trans = New Point(frame.TransX, frame.TransY)
        Roation = frame.Rotation
    End Sub

    Public Function GetCurrentFrame() As AnimationFrame Implements IRunRenderer.GetCurrentFrame
        ' Snapshot of the current view values.
        Return New AnimationFrame(Scale, Roation, TransX, TransY)
    End Function

    Public Sub GoToFrame(ByVal frame As AnimationFrame, ByVal animationMode As Integer) Implements IRunRenderer.GoToFrame
        ' Keeps the current Anim.Speed, so the last move's speed carries over.
        GoToFrame(frame, animationMode, Anim.Speed)
    End Sub
    Public Sub GoToFrame(ByVal frame As AnimationFrame, ByVal animationMode As Integer, ByVal speed As Double) Implements IRunRenderer.GoToFrame
        ' The speed stays on Anim, so later calls without a speed reuse it.
        Anim.Speed = CType(speed, Single)
        TargetFrame = frame
        CurrentAnimationMode = animationMode
        ' Stopping first lets AStarted capture a fresh StartFrame from the view reached so far; a
        ' hidden renderer jumps to the frame without animating.
        Anim.Stop()
        If Me.IsVisible Then
            Anim.Start()
        Else
            SetCurrentFrame(frame)
        End If
    End Sub

    ''' <summary>
    ''' Builds the frame that shows the item unrotated and filling the screen with 10 pixels on each
    ''' side of the fitting dimension, then moves there in mode 6 at speed 0.01, clamping scale to
    ''' 0.004 through 250. Example: item 400 by 300 on an 800 by 600 screen gives equal ratios, so
    ''' width decides: (800 - 20) / 400 = 1.95.
    ''' </summary>
    Public Sub FitItemToScreen(ByVal editItem As Object) Implements IRunRenderer.FitItemToScreen
        Dim ITW As IChild = CType(editItem, IChild)
        Dim iW As Double = ITW.GetSize.Width * ITW.GetScale
        Dim iH As Double = ITW.GetSize.Height * ITW.GetScale
        Dim ScreenW As Double = Back.ActualWidth
        Dim ScreenH As Double = Back.ActualHeight
        Dim center As Windows.Point = ITW.GetCenter
        Dim f As AnimationFrame
        If iW / ScreenW < iH / ScreenH Then
            f.Rotation = -ITW.GetRotation
            f.Scale = (ScreenH - 20) / iH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            ' The item center is negated and scaled, then passed through GetPointAt with the
            ' item's negated angle to give the translation that brings it to the screen middle.
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -ITW.GetRotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        Else
            f.Rotation = -ITW.GetRotation
            f.Scale = (ScreenW - 20) / iW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -ITW.GetRotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        End If

        GoToFrame(f, 6, 0.01)
    End Sub

    Public Function GetTranslationFromCenter(ByVal rendererPoint As Windows.Point, ByVal scale As Double, ByVal rotation As Double) As Windows.Point Implements IRunRenderer.GetTranslationFromCenter
        ' Translation that shows rendererPoint at the screen center for the given scale and
        ' rotation.
        Return GetDirectTranslationPoint(New Point(0, 0), rendererPoint, scale, rotation)
    End Function
    'abs source must be at center point

    Public Function GetDirectTranslationPoint(ByVal absolutePoint As Windows.Point, ByVal rendererPoint As Windows.Point, ByVal scale As Double, ByVal rotation As Double) As Windows.Point Implements IRunRenderer.GetDirectTranslationPoint
        ' Turns rendererPoint by rotation degrees about the renderer origin using its angle and
        ' length, scales it and subtracts it from absolutePoint; the result is the translation
        ' that shows rendererPoint at absolutePoint relative to the screen center.
        Dim source As Point = New Point(0, 0)
        Dim target As Point = rendererPoint
        Dim dist As Double = WPFControls.Math2D.GetDistance(source, target)

        Dim DRotation As Double = rotation

        Dim DBaseAngle As Double = WPFControls.Math2D.GetAngle(source, target)
        Dim DTargetAngle As Double = DRotation + DBaseAngle

        Dim deltaY As Double = Math.Sin(DTargetAngle * Math.PI / 180) * dist
        Dim deltaX As Double = Math.Cos(DTargetAngle * Math.PI / 180) * dist

        Dim finalPoint As Windows.Point = New Point
        finalPoint.Y = absolutePoint.Y - deltaY * scale
        finalPoint.X = absolutePoint.X - deltaX * scale
        Return finalPoint
    End Function

    ''' <summary>
    ''' Applies the frame's scale, then rotation, then translation to a renderer point, giving its
    ''' position relative to the screen center.
    ''' </summary>
    Public Function GetAbsolutePointFromFrame(ByVal frame As AnimationFrame, ByVal rendererPoint As Windows.Point) As Windows.Point Implements IRunRenderer.GetAbsolutePointFromFrame
        Dim abs As TransformGroup = New TransformGroup
        abs.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        abs.Children.Add(New RotateTransform(frame.Rotation))
        abs.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))
        rendererPoint = abs.Transform(rendererPoint)
        Return rendererPoint
    End Function
    'gets a renderer point as is
    Public Function GetRelativePointToFrame(ByVal frame As AnimationFrame, ByVal absPoint As Windows.Point) As Windows.Point Implements IRunRenderer.GetRelativePointToFrame
        ' Inverse of GetAbsolutePointFromFrame: maps a position relative to the screen center back
        ' to renderer coordinates.
        Dim t As TransformGroup = New TransformGroup
        t.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        t.Children.Add(New RotateTransform(frame.Rotation))
        t.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))
        Dim pt As Windows.Point = t.Inverse.Transform(absPoint)
        Return pt
    End Function

    Public Function getFrameCenter(ByVal frame As AnimationFrame) As Windows.Point Implements IRunRenderer.getFrameCenter
        ' The renderer point that the frame shows at the screen center.
        Return GetRelativePointToFrame(frame, New Point(0, 0))
    End Function

    Public Function GetFrameAt(ByVal scale As Double, ByVal rotation As Double, ByVal rendererPoint As Point) As AnimationFrame Implements IRunRenderer.GetFrameAt
        ' The translation is rendererPoint passed through GetPointAt with the given rotation and
        ' scale.
        rendererPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        Return New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
    End Function
    Public Function GetFrameAt(ByVal scale As Double, ByVal rotation As Double, ByVal rendererPoint As Point, ByVal backPoint As Point) As AnimationFrame Implements IRunRenderer.GetFrameAt
        rendererPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        ' Same as the three-argument form, then shifted by backPoint's offset from Back's center,
        ' so the content lands at backPoint instead of the middle.
        Dim backCenter As Point = New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)
        backCenter = backPoint - backCenter
        rendererPoint += backCenter
        Return New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
    End Function
    Public Function GetPreviewItemAt(ByVal p As Point) As FrameworkElement
        ' Walks children from last to first, the topmost first, and returns the first whose
        ' rendered content is hit; p is taken in Editor.PRenderer coordinates and mapped into each
        ' child. Returns Nothing when no child is hit.
        For i As Integer = Me.Children.Count - 1 To 0 Step -1
            Dim child As FrameworkElement = CType(Me.Children(i), FrameworkElement)
            Dim np As Point = Editor.PRenderer.TransformToVisual(child).Transform(p)
            Dim result As HitTestResult = VisualTreeHelper.HitTest(child, np)
            If result Is Nothing OrElse result.VisualHit Is Nothing Then
                Continue For
            Else
                Return child
            End If
        Next
        Return Nothing
    End Function
    Public Function GetItemAt(ByVal p As Point) As FrameworkElement
        ' Same walk, but tests each child's layout box, so any point inside width and height
        ' counts regardless of content; the -1 leaves out the last pixel row and column.
        For i As Integer = Me.Children.Count - 1 To 0 Step -1
            Dim child As FrameworkElement = CType(Me.Children(i), FrameworkElement)
            Dim np As Point = Editor.PRenderer.TransformToVisual(child).Transform(p)
            If np.X < 0 OrElse np.Y < 0 OrElse np.X > child.ActualWidth - 1 OrElse np.Y > child.ActualHeight - 1 Then
                Continue For
            Else
                Return child
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a 3-pixel band around the item in Back coordinates. Nothing or this control gives a
    ''' rectangle inset by 10 pixels, widened when both sides exceed 50 pixels and only flattened
    ''' otherwise.
    ''' </summary>
    Function GetBoundGeometry(ByVal visual As RunItem) As Geometry
        Dim Pen As Pen = New Pen(Nothing, 3)
        If visual Is Nothing OrElse visual Is Me Then
            If ActualWidth > 50 AndAlso ActualHeight > 50 Then
                Dim RecGo As RectangleGeometry = New RectangleGeometry(New Rect(10, 10, ActualWidth - 20, ActualHeight - 20))
                Return RecGo.GetWidenedPathGeometry(Pen, 0.1, ToleranceType.Absolute).GetOutlinedPathGeometry
            Else
                Return New RectangleGeometry(New Rect(10, 10, ActualWidth - 20, ActualHeight - 20)).GetFlattenedPathGeometry
            End If
        End If
        ' A RunShape supplies its own container geometry, widened the same way.
        If TypeOf visual Is RunShape Then
            Dim Shapego As Geometry = CType(visual, RunShape).GetContainerGeometry(Me)
            Return Shapego.GetWidenedPathGeometry(Pen).GetOutlinedPathGeometry
        End If

        ' Other items use their four layout corners mapped into Back, so the item's own rotation
        ' and scale are followed.
        Dim transform As GeneralTransform = visual.TransformToVisual(Back)
        Dim topLeft As Point = transform.Transform(New Point(0, 0))
        Dim topRight As Point = transform.Transform(New Point(visual.ActualWidth, 0))
        Dim bottomLeft As Point = transform.Transform(New Point(0, visual.ActualHeight))
        Dim bottomRight As Point = transform.Transform(New Point(visual.ActualWidth, visual.ActualHeight))
        ' use the points to compute a world bounding box
        ' or build a Geometry value if you need a more precise
        ' hit testing result
        Dim geom As PathGeometry = New PathGeometry
        geom.Figures.Add(New PathFigure)
        geom.Figures(0).IsFilled = True
        geom.Figures(0).IsClosed = True
        geom.Figures(0).StartPoint = topLeft
        geom.Figures(0).Segments.Add(New PolyLineSegment({topRight, bottomRight, bottomLeft, topLeft}, True))
        Return geom.GetWidenedPathGeometry(Pen).GetOutlinedPathGeometry
    End Function
    Function GetCustomFrame(ByVal frame As CustomTransitionFrame) As AnimationFrame Implements IRunRenderer.GetCustomFrame
        ' Same fit-to-screen frame as FitItemToScreen, taken from a stored CustomTransitionFrame
        ' and returned instead of animated.
        Dim ITW As CustomTransitionFrame = frame
        Dim iW As Double = ITW.Size.Width * ITW.Scale
        Dim iH As Double = ITW.Size.Height * ITW.Scale
        Dim ScreenW As Double = Back.ActualWidth
        Dim ScreenH As Double = Back.ActualHeight
        Dim center As Windows.Point = ITW.Center
        Dim f As AnimationFrame
        If iW / ScreenW < iH / ScreenH Then
            f.Rotation = -ITW.Rotation
            f.Scale = (ScreenH - 20) / iH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -ITW.Rotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        Else
            f.Rotation = -ITW.Rotation
            f.Scale = (ScreenW - 20) / iW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -ITW.Rotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        End If
        Return f
    End Function
    Public Function GetItemFrame(ByVal item As RunItem) As AnimationFrame Implements IRunRenderer.GetItemFrame
        ' Same fit computation from an item's ESize, EScale, ECenter and ERotation, returned
        ' without moving the view.
        Dim iW As Double = item.ESize.Width * item.EScale
        Dim iH As Double = item.ESize.Height * item.EScale
        Dim ScreenW As Double = Back.ActualWidth
        Dim ScreenH As Double = Back.ActualHeight
        Dim center As Windows.Point = item.ECenter
        Dim f As AnimationFrame
        If iW / ScreenW < iH / ScreenH Then
            f.Rotation = -item.ERotation
            f.Scale = (ScreenH - 20) / iH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -item.ERotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        Else
            f.Rotation = -item.ERotation
            f.Scale = (ScreenW - 20) / iW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            center = New Point(-center.X * f.Scale, -center.Y * f.Scale)
            center = WPFControls.Math2D.GetPointAt(New Point(0, 0), center, -item.ERotation, 1)
            f.TransX = center.X
            f.TransY = center.Y
        End If
        Return f
    End Function

    Public Sub Add(ByVal obj As Windows.UIElement) Implements IRunRenderer.Add
        ' The item is given this runner before it joins Renderer; obj must be a RunItem or the
        ' conversion throws.
        CType(obj, RunItem).SetRunner(Me)
        Renderer.Children.Add(obj)
    End Sub

    Public Sub Remove(ByVal element As Windows.UIElement) Implements IRunRenderer.Remove
        ' Removes only when present, so a second removal does nothing.
        If Children.Contains(element) Then
            Children.Remove(element)
        End If
    End Sub

    Public ReadOnly Property Children As UIElementCollection Implements IRunRenderer.Children
        Get
            ' Renderer's own collection, so indices here match those used by StartCustomSequence
            ' and HideItemsWithEnteranceAtFirst.
            Return Renderer.Children
        End Get
    End Property

    Public Event Closed As EventHandler Implements IRunRenderer.Closed

    Public Sub OnClosed() Implements IRunRenderer.OnClosed
        RaiseEvent Closed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Transition animation driving the view; while it is set the wheel does not zoom.
    ''' </summary>
    Friend WithEvents _CurrentAnimation As TransitionAnimation
    Public ReadOnly Property CurrentAnimation As TransitionAnimation Implements IRunRenderer.CurrentAnimation
        Get
            Return _CurrentAnimation
        End Get
    End Property
    'do not set the current animation
    Friend Sub SetCurrentAnimation(ByVal anim As TransitionAnimation) Implements IRunRenderer.SetCurrentAnimation
        ' Swaps the active transition: passing an animation that is already active throws, the old
        ' one is marked inactive and the new one active. Clearing it restores hit testing and full
        ' visibility and opacity of BackRenderer and this control.
        If _CurrentAnimation Is anim Then
            Exit Sub 'no change
        End If
        If anim IsNot Nothing AndAlso anim.IsActive = True Then
            Throw New Exception
        End If
        If _CurrentAnimation IsNot Nothing Then
            _CurrentAnimation.SetIsActive(False)

        End If
        _CurrentAnimation = anim
        If _CurrentAnimation IsNot Nothing Then
            _CurrentAnimation.SetIsActive(True)
        Else
            IsHitTestVisible = True
            BackRenderer.Visibility = Windows.Visibility.Visible
            BackRenderer.Opacity = 1
            Opacity = 1
        End If
    End Sub

    Private Sub CurrentAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles _CurrentAnimation.OnEnded
        ' An ending transition clears itself, which runs the restore branch of
        ' SetCurrentAnimation.
        SetCurrentAnimation(Nothing)
    End Sub

    ''' <summary>
    ''' vb paints BackRenderer as currently shown; dv is reused for every capture.
    ''' </summary>
    Dim vb As VisualBrush
    Friend _LastCapturedImage As ImageSource
    Dim dv As DrawingVisual = New DrawingVisual
    Public Function CaptureCurrentRender() As ImageSource Implements IRunRenderer.CaptureCurrentRender
        ' When visible, paints white and then BackRenderer into a 96 dpi bitmap of this control's
        ' size and keeps it; otherwise returns the last capture, Nothing before the first one.
        If Me.Visibility = Windows.Visibility.Visible Then
            Dim dc As DrawingContext = dv.RenderOpen
            dc.DrawRectangle(Brushes.White, Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
            dc.DrawRectangle(vb, Nothing, New Rect(0, 0, ActualWidth, ActualHeight))
            dc.Close()
            Dim bm As RenderTargetBitmap = New RenderTargetBitmap(ActualWidth, ActualHeight, 96, 96, PixelFormats.Pbgra32)
            bm.Render(dv)
            _LastCapturedImage = bm
            Return bm
        End If
        Return _LastCapturedImage
    End Function
    ''' <summary>
    ''' Starts in path-editing mode.
    ''' </summary>
    Friend _IsEditingPath As Boolean = True
    Public ReadOnly Property IsEditingPath As Boolean
        Get
            Return _IsEditingPath
        End Get
    End Property
    Public Sub SetAsEditingPath()
        ' Sound and any pending completion stop even when already editing; the rest runs only on a
        ' real switch: editor input returns, the grid is drawn, the white back removed, AEditor
        ' placed in VFrame and preview effects undone.
        CloseBackSoundPlayer()
        CompleteDelay.Stop()
        If _IsEditingPath Then Exit Sub
        _IsEditingPath = True
        Editor.EnableEditorInput()
        ' The flag is set before DrawGrid, which draws only while editing.
        DrawGrid()
        DrawWhiteBack = False
        VFrame.Child = AEditor
        ResetAnimations()
    End Sub
    Public Sub SetAsPreview()
        ' Sound and any pending completion stop even when already previewing; a real switch
        ' disables editor input, hides the animation pane's AnimationTarget, clears the grid,
        ' shows the white back and empties VFrame.
        CloseBackSoundPlayer()
        CompleteDelay.Stop()
        If _IsEditingPath = False Then Exit Sub
        _IsEditingPath = False
        Editor.DisableEditorInput(Nothing)

        Editor.APane.AnimationTarget.Hide(True)
        DrawGrid()
        DrawWhiteBack = True
        VFrame.Child = Nothing
    End Sub
    ''' <summary>
    ''' Waits 500 ms after a sequence completes before leaving the preview; resets, mode switches
    ''' and visibility changes stop it, cancelling that exit.
    ''' </summary>
    Friend WithEvents CompleteDelay As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}

    Private Sub CompleteDelay_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CompleteDelay.Tick
        ' One-shot: stopped at once. With KeepPreviewOnComplete the effects are undone but the
        ' view returns to the saved frame and the flag is cleared for the next play; otherwise the
        ' editor returns to LastEditorState.
        CompleteDelay.Stop()
        If KeepPreviewOnComplete Then
            StopAnimationAndKeepPreview()
            SetCurrentFrame(LastEditorState.ActiveRenderFrame)
            KeepPreviewOnComplete = False
        Else
            Editor.SetEditorState(LastEditorState)
        End If
    End Sub

    Friend KeepPreviewOnComplete As Boolean

    Friend WithEvents AnimationStory As New AnimationStory
    ''' <summary>
    ''' Created with Repeat off and AutoClick on; StartCustomSequence places it as AnimationStory's
    ''' only child.
    ''' </summary>
    Friend WithEvents AnimationSeq As New AnimationClickSequence With {.Repeat = False, .AutoClick = True}
    Public Sub StartSequenceAnimation()
        ' Whole sequence, starting from the start frame with sound.
        StartSequenceAnimation(Editor.GetEditorState, False, True)
    End Sub
    Public Sub StartSelectedSequenceAnimation()
        ' Only the selected effects, from the current view and without sound.
        StartSequenceAnimation(Editor.GetEditorState, True, False)
    End Sub
    ''' <summary>
    ''' Plays the animation pane's effects, or only its selected ones; fromStart first shows the
    ''' start frame. state comes back when the play ends.
    ''' </summary>
    Public Sub StartSequenceAnimation(ByVal state As EditorState, ByVal selectedOnly As Boolean, ByVal fromStart As Boolean)
        ' Items come from the selection or from every animation panel item in panel order, and
        ' their data and targets are passed as two lists of equal length.
        Dim items As List(Of IAnimationPanelItem) = If(selectedOnly, Editor.APane.GetAllSelection, Editor.APane.Panel.Children.OfType(Of IAnimationPanelItem)().ToList)
        ' The start frame is stored before playing so LastStartFrame reports it.
        _LastStartFrame = Editor.Ribbon._Quicks.GetStartFrameAsCustom
        StartCustomSequence(items.Select(Function(i) i.Data).ToList, items.Select(Function(i) i.Target).ToList, state, False)
        If fromStart Then
            ' The jump to the start frame comes after StartCustomSequence has reset the preview,
            ' with no animation.
            SetCurrentFrame(GetCustomFrame(_LastStartFrame))
            ' A play from the start has the back sound, as in the player.
            OpenSoundPlayer(True)
        End If
    End Sub
    ''' <summary>
    ''' Plays data(i) on the preview item of the editor item targets(i), or on the frame it holds.
    ''' keepPreview leaves the preview shown when the play ends.
    ''' </summary>
    Public Sub StartCustomSequence(ByVal data As List(Of AnimationEffectData), ByVal targets As List(Of Object), ByVal state As EditorState, ByVal keepPreview As Boolean)
        ' Preview mode and the reset come before LastEditorState is stored and effects are built,
        ' so effects left from an earlier play are removed first.
        Editor.SetIsPreviewRendererActive(True)
        SetAsPreview()
        ResetAnimations()
        LastEditorState = state
        KeepPreviewOnComplete = keepPreview
        AnimationStory.Children.Clear()
        AnimationStory.Children.Add(AnimationSeq)
        ' data and targets are matched by index, so targets must hold at least as many entries as
        ' data.
        For i = 0 To data.Count - 1
            ' As in the player, a transition whose camera move is off is left out.
            If data(i).Getter.Type = EffectType.Transition AndAlso data(i)("EnableAnimation") = False Then Continue For
            Dim target As Object = targets(i)
            ' Editor items map to preview items by position: the target's index among the editor's
            ' children picks the same index here, so both collections must stay in step.
            If Not TypeOf target Is CustomTransitionFrame Then target = Children(Editor.Editor.Children.IndexOf(target))
            Dim effect As AnimationEffect
            ' Transition effects are built with the False flag and told to drive this renderer;
            ' other effects use the one-argument GetEffect.
            If data(i).Getter.Type = EffectType.Transition Then
                effect = data(i).Getter.GetEffect(data(i), False)
                CType(effect, TransitionAnimation).SetTransitionTarget(Me)
            Else
                effect = data(i).Getter.GetEffect(data(i))
            End If
            effect.SetTarget(target)
            AnimationSeq.Children.Add(effect)
        Next
        ' Entrance items are hidden and layout is updated before the story and the sequence start.
        HideItemsWithEnteranceAtFirst()
        UpdateLayout()
        AnimationStory.Start()
        AnimationSeq.Run()
    End Sub

    Friend Sub HideItemsWithEnteranceAtFirst()
        ' ef(i) holds the first effect of Children(i); walking effects from last to first lets
        ' earlier effects overwrite later ones. A child whose first effect is an entrance starts
        ' invisible.
        Dim ef(0 To Children.Count - 1) As AnimationEffect
        For i As Integer = AnimationSeq.Children.Count - 1 To 0 Step -1
            Dim item As RunItem = TryCast(AnimationSeq.Children(i).Target, RunItem)
            If item IsNot Nothing Then
                ef(Children.IndexOf(item)) = AnimationSeq.Children(i)
            End If
        Next
        For i As Integer = 0 To ef.Count - 1
            If ef(i) IsNot Nothing AndAlso ef(i).Getter.Type = EffectType.Enterance Then
                CType(Children(i), RunItem).ItemOpacity.VisibleProp.SetValue(False)
            End If
        Next
    End Sub
    Sub ResetAnimations() Implements IRunRenderer.ResetAnimations
        ' Stops the timer, story and sequence. With effects present each is removed from its
        ' target through its getter, every child is reset and the list is cleared; an empty
        ' sequence stops after the reset.
        CompleteDelay.Stop()
        AnimationStory.Stop()
        AnimationSeq.Reset()
        If AnimationSeq.Children.Count = 0 Then Exit Sub
        For i As Integer = 0 To AnimationSeq.Children.Count - 1
            AnimationSeq.Children(i).Getter.RemoveEffect(AnimationSeq.Children(i).Target, AnimationSeq.Children(i))
        Next
        For i As Integer = 0 To Renderer.Children.Count - 1
            CType(Children(i), RunItem).ResetItem()
        Next

        AnimationSeq.Children.Clear()
    End Sub
    Private Sub AnimationSeq_OnReachComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnimationSeq.OnReachComplete
        ' Reaching the end starts the 500 ms delay instead of leaving the preview at once.
        CompleteDelay.Start()
    End Sub
    Private Sub AEditor_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles AEditor.IsVisibleChanged
        ' AEditor showing or hiding cancels a pending completion.
        CompleteDelay.Stop()
    End Sub

    ''' <summary>
    ''' Editor state to return to after a preview; a saved frame with scale 0 counts as no state in
    ''' StopAnyAnimation.
    ''' </summary>
    Friend LastEditorState As EditorState
    Sub SetEditorState()
        Editor.SetEditorState(LastEditorState)
    End Sub

    Public Sub StopAnimationAndKeepPreview()
        ' Undoes the effects but stays in preview with the current view.
        CompleteDelay.Stop()
        ResetAnimations()
    End Sub
    ''' <summary>
    ''' The parameter shadows the field, so this overload restores the given state rather than the
    ''' saved one.
    ''' </summary>
    Public Sub StopAnyAnimation(ByVal LastEditorState As EditorState)
        CompleteDelay.Stop()
        ResetAnimations()
        Editor.SetEditorState(LastEditorState)
    End Sub
    Public Sub StopAnyAnimation() Implements IRunRenderer.StopAnyAnimation
        CompleteDelay.Stop()
        ResetAnimations()
        ' A default state has frame scale 0, so before any play nothing is restored.
        If LastEditorState.ActiveRenderFrame.Scale = 0 Then Exit Sub
        Editor.SetEditorState(LastEditorState)
    End Sub
    Friend _LastStartFrame As CustomTransitionFrame
    Public ReadOnly Property LastStartFrame As CustomTransitionFrame Implements IRunRenderer.LastStartFrame
        Get
            Return _LastStartFrame
        End Get
    End Property
    Private Sub _Editor_NotifyEditorInput(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Editor.NotifyEditorInput
        ' While visible in preview, any editor input ends the preview by restoring the saved
        ' editor state.
        If Me.IsVisible = False Then Exit Sub
        If IsEditingPath Then Exit Sub

        Editor.SetEditorState(LastEditorState)
    End Sub

    Private Sub PreviewRenderer_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Any key or mouse press during preview returns to the editor; in path editing these
        ' events pass through untouched.
        If IsEditingPath Then Exit Sub
        Editor.SetEditorState(LastEditorState)
    End Sub

    Private Sub PreviewRenderer_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If IsEditingPath Then Exit Sub
        Editor.SetEditorState(LastEditorState)
    End Sub

    Public Function GetBackAnim() As System.Windows.Controls.Border Implements IRunRenderer.GetBackAnim
        ' The accessors below expose inner parts and sizes through IRunRenderer.
        Return BackAnim
    End Function

    Public Function GetFrontAnim() As System.Windows.Controls.Border Implements IRunRenderer.GetFrontAnim
        Return FrontAnim
    End Function

    Public Function GetRenderer() As System.Windows.Controls.Grid Implements IRunRenderer.GetRenderer
        Return Renderer
    End Function

    Public Function GetBack() As System.Windows.Controls.Grid Implements IRunRenderer.GetBack
        Return Back
    End Function


    Public Function GetBackgroundDrawing() As System.Windows.Media.DrawingGroup Implements IRunRenderer.GetBackgroundDrawing
        Return BackgroundDrawing
    End Function

    Public Function GetMaxTrans() As Double Implements IRunRenderer.GetMaxTrans
        ' Returns the field's current value, 175000 unless it was changed.
        Return MaxTrans
    End Function

    Public Function GetHeight() As Double Implements IRunRenderer.GetHeight
        Return ActualHeight
    End Function

    Public Function GetWidth() As Double Implements IRunRenderer.GetWidth
        Return ActualWidth
    End Function

End Class
