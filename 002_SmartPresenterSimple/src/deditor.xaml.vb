' Implements the editor's zoomable canvas control: it keeps a view transform of scale, rotation
' and translation, draws a grid beneath the items in Renderer.Children, and moves the view through
' animated frames. Any change to Scale, Rotate or the translation goes through clamping setters
' that write VScale, VRotate and VTrans and raise Transformed. The Transformed handler then
' redraws the grid, refreshes mouse sensitivity, labels, children and indicators. GoToFrame
' records StartFrame, TargetFrame and a mode, and Anim's delegates run AProg, which hands each
' tick to one of Play0 to Play7 until it returns False. Mouse, wheel and drag-drop handlers drive
' panning, rotating, zooming, rubber-band selection and image insertion. Methods that change the
' item tree record EditorChange entries into a ChangeCollection that the caller commits.
Imports SmartPresenterSimple.Utility
Imports WPFControls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class RR
    Implements IVisual

    ''' <summary>
    ''' Declared WithEvents so handlers can bind to it; the Editor setter keeps it in step with the
    ''' assigned editor.
    ''' </summary>
    Friend WithEvents APane As AnimationPanel
    ''' <summary>
    ''' Declared WithEvents so Ed_SelectionChanged follows whichever selection was last taken from
    ''' an assigned editor.
    ''' </summary>
    Friend WithEvents _Editor_Selection As Selection
    Friend _Editor As Editor
    ''' <summary>
    ''' Setting the editor also rebinds APane and the selection that Ed_SelectionChanged listens to;
    ''' assigning Nothing clears APane but leaves _Editor_Selection on the previous selection.
    ''' </summary>
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
            APane = If(_Editor Is Nothing, Nothing, _Editor.APane)
            If Not _Editor Is Nothing Then _Editor_Selection = _Editor.Selection
        End Set
    End Property
    ''' <summary>
    ''' p is the last pointer position in this control, used as the base for each pan delta; Lp is
    ''' the position of the previous move, used as the start angle when Ctrl-dragging rotates the
    ''' view.
    ''' </summary>
    Friend p, Lp As Point
    ''' <summary>
    ''' Pointer position in Renderer coordinates, kept current by Back_PreviewMouseMove.
    ''' </summary>
    Dim RenderPoint As Point
    ''' <summary>
    ''' Tells a click from a drag: MouseMove sets it once the pointer leaves p, and MouseUp clears
    ''' the selection only when it is still False.
    ''' </summary>
    Friend moved As Boolean = False
    ''' <summary>
    ''' True while the last drag step rotated; the next panning step first resets p and Lp so the
    ''' pan does not jump by the distance covered while rotating.
    ''' </summary>
    Friend IsLastRotate As Boolean = False
    Friend _DisableSenseOfLargeItems As Boolean = True

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Focusable and a tab stop so that the Focus calls in PreviewMouseDown and
        ' IsVisibleChanged can give this control keyboard focus.
        Focusable = True
        IsTabStop = True
        ' Add any initialization after the InitializeComponent() call.
        TargetFrame = GetcurrentFrame()

        ' Hands the frame element the association grid it works against.
        VFrame.AssociationGrid = AssociationGrid
    End Sub

    ''' <summary>
    ''' Decides drag feedback: only data offering the "DragImageBits" or "FileName" formats is
    ''' accepted, other data gets None. The AllowedEffects tests use equality, so a single exact
    ''' value such as Copy gives Copy, while a combined value such as Copy Or Move matches no test
    ''' and leaves Effects unchanged.
    ''' </summary>
    Public Sub HandleDrag(e As DragEventArgs)
        ' if the image is being dragged in from the browser     
        Dim formats() As String = e.Data.GetFormats()

        ' Marked handled first so that no enclosing element also reacts to the same drag event,
        ' whichever branch runs.
        e.Handled = True

        If formats.Contains("DragImageBits") OrElse _
           formats.Contains("FileName") Then
            ' dragging is supported

            If e.AllowedEffects = DragDropEffects.Move Then
                ' Later tests on the same value overwrite this assignment, so the last matching If
                ' decides the effect.
                e.Effects = DragDropEffects.Copy
            End If
            If e.AllowedEffects = DragDropEffects.Copy Then
                e.Effects = DragDropEffects.Copy
            End If
            If e.AllowedEffects = DragDropEffects.Move Then
                e.Effects = DragDropEffects.Move
            End If
            If e.AllowedEffects = DragDropEffects.Move Then
                e.Effects = DragDropEffects.Link
            End If
            If e.AllowedEffects = DragDropEffects.None Then Exit Sub
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' DragEnter and DragOver both go through HandleDrag, so the effect is worked out again on
    ''' every move over the control.
    ''' </summary>
    Private Sub RR_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        HandleDrag(e) 'handle drag
    End Sub
    ''' <summary>
    ''' Handled only, so the leave event does not reach parents.
    ''' </summary>
    Private Sub RR_DragLeave(sender As Object, e As DragEventArgs) Handles Me.DragLeave
        e.Handled = True
    End Sub
    Private Sub RR_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
        HandleDrag(e) 'handle drag
    End Sub
    ''' <summary>
    ''' Two drop paths produce a frozen bitmap and add it as an image rectangle. The changes are
    ''' collected locally and handed to the ChangeManager once, and only when something was added,
    ''' so a failed drop leaves no empty undo step.
    ''' </summary>
    Private Sub RR_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        e.Handled = True

        Dim changes As New ChangeCollection

        ' get the bitmap from the drop event
        If e.Data.GetDataPresent("FileName") Then
            Try
                ' The FileName data is a string array and only its first entry is loaded; a bad
                ' path or a file that is not an image throws and is answered with a beep.
                Dim files() As String = DirectCast(e.Data.GetData("FileName"), String())
                Dim bit = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(files(0)))
                ' Freezing makes the bitmap immutable before it is stored in the brush data.
                bit.Freeze()
                Me.AddDragBitmap(bit, changes) 'Add the image
            Catch ex As System.Exception 'If there was any error, Beep
                Beep()
            End Try
        ElseIf e.Data.GetDataPresent("FileGroupDescriptorW") Then
            ' a virtual-file is being dragged out of ThunderBird or from IE, 
            ' an outlook attachment for example

            Dim memStream As IO.MemoryStream = e.Data.GetData("FileContents")

            ' retrive the actual image data from the drop object
            If memStream Is Nothing Then
                ' Without a FileContents stream there is nothing to decode, so the drop ends
                ' without changes.
                Exit Sub
            End If
            Try
                Dim bit As New BitmapImage
                bit.BeginInit()

                bit.StreamSource = memStream
                ' OnLoad makes EndInit read all pixels at once, which the Close two lines below
                ' requires, since the image must not read the stream after that.
                bit.CacheOption = BitmapCacheOption.OnLoad
                bit.EndInit()
                bit.Freeze()
                memStream.Close()

                Me.AddDragBitmap(bit, changes)
            Catch ex As System.Exception
                Beep()

            End Try
        Else
        End If
        ' Committing only a non-empty collection keeps failed drops out of the undo history.
        If changes.Count > 0 Then
            Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
    ''' <summary>
    ''' Builds an EditRect half the control's width and height. Its Scale is 1/Scale and its
    ''' Rotation is -Rotate, which cancel the current view transform so the image appears upright at
    ''' that size. It is offset a quarter of the control's size from the frame centre. Example: an
    ''' 800 by 600 control gives a 400 by 300 rect placed at centre minus (200, 150).
    ''' </summary>
    Public Sub AddDragBitmap(bitmap As BitmapSource, changes As ChangeCollection)
        Dim rect As New EditRect
        rect.Width = ActualWidth / 2
        rect.Height = ActualHeight / 2
        rect.Scale = 1 / Scale
        rect.Rotation = -Rotate
        Dim center As Point = Me.getFrameCenter(GetcurrentFrame)
        rect.Location = New Point(center.X - ActualWidth / 4, center.Y - ActualHeight / 4)
        rect.EditorFill = New ImageBrushData(bitmap)
        ' Add appends at the end of Children, so the new image is topmost, and it records an
        ' InsertObject change.
        Me.Add(rect, changes)
    End Sub

    Private Sub RR_IsKeyboardFocusedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsKeyboardFocusedChanged

    End Sub
    Private Sub RR_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown

    End Sub
    Private Sub RR_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Fills the scale and rotation labels once the template parts exist.
        UpdateTextValues()
    End Sub
    ''' <summary>
    ''' Left button only. A press over the current single or multiple selection starts a selection
    ''' move instead of a pan. Otherwise the pan state is reset, any running view animation is
    ''' stopped so it does not fight the drag, and the mouse is captured so MouseMove and MouseUp
    ''' keep arriving when the pointer leaves the control.
    ''' </summary>
    Private Sub RR_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton <> MouseButton.Left Then Exit Sub
        If Editor.Selection.IsMultiSelection Then
            If Editor.Selection.VSelect.IsPointOverSelection(e.GetPosition(Me)) Then
                Editor.Selection.BeginMove()
                e.Handled = True
                Exit Sub
            End If
        ElseIf Editor.Selection.VOnlySelect.IsVisible Then
            If Editor.Selection.VOnlySelect.IsPointOverSelection(e.GetPosition(Me)) Then
                Editor.Selection.BeginMove()
                e.Handled = True
                Exit Sub
            End If
        End If
        p = e.GetPosition(Me)
        Lp = p
        moved = False
        IsLastRotate = False
        ' Stopping here leaves the view where the animation had got to, and the pan continues from
        ' there.
        Me.Anim.Stop()
        Me.CaptureMouse()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The grid and the large-item test both depend on the control's actual size, so both are
    ''' redone on resize.
    ''' </summary>
    Private Sub RR_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        DrawGrid()
        UpdateMouseSense()
    End Sub
    ''' <summary>
    ''' Runs after every effective change of the view transform. The grid is redrawn, mouse
    ''' sensitivity rechecked and labels updated. Each child is told through
    ''' IChild.ParentTransformed, so every child must implement IChild or the cast throws. Finally
    ''' the indicators are laid out again for the new scale.
    ''' </summary>
    Private Sub RenderRect_Transformed(sender As Object, e As System.EventArgs) Handles Me.Transformed
        DrawGrid()
        Me.UpdateMouseSense()
        UpdateTextValues()

        For i = 0 To Children.Count - 1
            DirectCast(Children(i), IChild).ParentTransformed()
        Next
        RefreshIndicators()
    End Sub
    Private Sub Back_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Back.MouseDown
    End Sub
    Private Sub Back_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Back.MouseMove
    End Sub
    Private Sub Back_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Back.MouseUp
    End Sub

    Private Sub Back_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Back.IsMouseCapturedChanged
        If Not CBool(e.NewValue) Then

        End If
    End Sub

    Private Sub Back_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Back.PreviewMouseMove
        ' Tracks the pointer in Renderer coordinates before children see the move.
        RenderPoint = e.GetPosition(Renderer)
    End Sub
    ''' <summary>
    ''' Zooms about the pointer. Each notch divides or multiplies the target scale by 1 - ZoomSpeed:
    ''' with speed 0.2 a scale of 1 becomes 1.25 inward and 0.8 outward. The result is clamped to
    ''' 1/MaxScale to MaxScale and snapped to exactly 1 when it lands strictly between 0.9 and 1.1.
    ''' The translation is then chosen so the renderer point under the pointer stays under it.
    ''' </summary>
    Private Sub Me_MouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles Me.MouseWheel
        'Transform so dass der Wert x - 2*diff z wird. Wobei für x = 0 z =1
        'Für x= 2diff = z 1/dif
        Dim f As New AnimationFrame
        ' Outside an animation this takes the current view; during one it keeps the pending
        ' target, so several quick notches compound from the destination rather than from a
        ' half-finished frame.
        UpdateTargetFrame()
        Dim RP As Point = e.GetPosition(Renderer)
        Dim PointClicked As Point
        Dim full As Point = e.GetPosition(Back)
        If e.Delta > 0 Then
            f.Scale = TargetFrame.Scale / (1 - _ZoomSpeed)
        ElseIf e.Delta < 0 Then
            f.Scale = TargetFrame.Scale * (1 - _ZoomSpeed)
        End If
        f.Scale = Math.Max(Math.Min(f.Scale, MaxScale), 1 / MaxScale)
        If f.Scale < 1.1 AndAlso f.Scale > 0.9 Then f.Scale = 1
        ' The renderer point under the pointer, scaled by the new scale and rotated by the current
        ' rotation, gives its offset from the transform origin in Back.
        PointClicked = New Point(RP.X * f.Scale, RP.Y * f.Scale)
        PointClicked = WPFControls.Math2D.GetPointAt(New Point(0, 0), PointClicked, Rotate, 1)

        Dim RP2 As Point = PointClicked
        ' Adding half of Back's size converts that offset to Back coordinates, since the wheel
        ' code treats Back's centre as the origin of the view transform.
        PointClicked = RP2 + New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)

        ' Translation equals where the pointer is minus where the point would land untranslated,
        ' which pins that point under the pointer after the zoom.
        f.TransX = full.X - PointClicked.X
        f.TransY = full.Y - PointClicked.Y

        f.Rotation = TargetFrame.Rotation

        ' Mode 0 is the time-based Play0, where speed 400 means progress reaches 1 after about 400
        ' milliseconds of ticks.
        Me.GoToFrame(f, 0, 400)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Recomputes mouse sensitivity only when the value really changes.
    ''' </summary>
    Public Property DisableSenseOfLargeItems() As Boolean
        Get
            Return _DisableSenseOfLargeItems
        End Get
        Set(ByVal value As Boolean)
            If _DisableSenseOfLargeItems = value Then Exit Property
            _DisableSenseOfLargeItems = value
            Me.UpdateMouseSense()
        End Set
    End Property

    ''' <summary>
    ''' For each EditItem that is not selected, the four corners are mapped into Back and their
    ''' bounding box is taken. Items at least as wide as Back, or taller than it, lose mouse input
    ''' while the flag is set and the view is zoomed in past the minimum scale. At the minimum
    ''' scale, with the flag off, for small items and for selected items, mouse input is enabled.
    ''' Children that are not EditItems are skipped.
    ''' </summary>
    Public Sub UpdateMouseSense()
        For i = 0 To Children.Count - 1
            Dim Item As EditItem = TryCast(Children(i), EditItem)
            Dim p1, p2, p3, p4 As Point
            If Not Item Is Nothing Then
                If Not Editor.Selection.SelectedItems.Contains(Item) Then
                    Dim t = DirectCast(Item.TransformToVisual(Back), Transform)
                    p1 = t.Transform(New Point(0, 0))
                    p2 = t.Transform(New Point(Item.ActualWidth, 0))
                    p3 = t.Transform(New Point(0, Item.ActualHeight))
                    p4 = t.Transform(New Point(Item.ActualWidth, Item.ActualHeight))
                    Dim r = WPFControls.Math2D.GetRectfromPoints(New Point() {p1, p2, p3, p4})
                    If r.Width >= Me.Back.ActualWidth OrElse r.Height > Me.Back.ActualHeight Then
                        If _DisableSenseOfLargeItems Then
                            ' Scale equals 1/MaxScale only at the fully zoomed-out limit, so there
                            ' a large item stays clickable.
                            If Scale > 1 / MaxScale Then Item.DisableMouse() Else Item.EnableMouse()
                        Else
                            Item.EnableMouse()
                        End If
                    Else
                        Item.EnableMouse()
                    End If
                Else
                    Item.EnableMouse()
                End If
            End If
        Next
    End Sub

#Region "rendering"
    ''' <summary>
    ''' View state behind the properties below; the setters keep the visual transforms in step with
    ''' these fields.
    ''' </summary>
    Friend _Scale As Double = 1.0R
    Friend _Rotate As Double
    Friend _TransX, _TransY As Double
    ''' <summary>
    ''' With 250 the Scale setter limits scale to 0.004 through 250.
    ''' </summary>
    Public MaxScale As Double = 250
    ''' <summary>
    ''' Evaluated once when the instance is built, giving 175000 from the initial MaxScale;
    ''' assigning MaxScale later does not change it.
    ''' </summary>
    Public MaxTrans As Double = 700 * MaxScale
    ''' <summary>
    ''' Fraction used per wheel notch; the ZoomSpeed property keeps it between 0.01 and 1.
    ''' </summary>
    Friend _ZoomSpeed As Double = 0.2R

    ''' <summary>
    ''' Infinity and NaN become 0, which the lower clamp then turns into 1/MaxScale, so bad input
    ''' ends at the minimum zoom. An unchanged value exits without raising Transformed.
    ''' </summary>
    Public Property Scale As Double
        Get
            Return _Scale
        End Get
        Set(value As Double)
            If Double.IsInfinity(value) Then value = 0
            If Double.IsNaN(value) Then value = 0
            If value > MaxScale Then value = MaxScale
            If value < 1 / MaxScale Then value = 1 / MaxScale
            If _Scale = value Then Exit Property
            _Scale = value
            VScale.ScaleX = value
            VScale.ScaleY = value
            ' The translation limit in SetTrans grows with Scale, so the existing translation is
            ' clamped again for the new scale before listeners hear of the change.
            SetTrans(Trans)
            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Rotation is in degrees and is only bounded at plus or minus ten million, not wrapped to 0
    ''' through 360; UpdateTextValues applies Mod 360 for display.
    ''' </summary>
    Public Property Rotate As Double
        Get
            Return _Rotate
        End Get
        Set(value As Double)
            If Double.IsInfinity(value) Then value = 0
            If Double.IsNaN(value) Then value = 0
            If value > 10000000 Then value = 10000000
            If value < -10000000 Then value = -10000000
            If _Rotate = value Then Exit Property
            _Rotate = value
            VRotate.Angle = value
            RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Goes through SetTrans so the scale-dependent clamp applies; Transformed is raised only if
    ''' SetTrans reports a real change.
    ''' </summary>
    Public Property TransX As Double
        Get
            Return _TransX
        End Get
        Set(value As Double)
            If SetTrans(New Point(value, _TransY)) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    Public Property TransY As Double
        Get
            Return _TransY
        End Get
        Set(value As Double)
            If SetTrans(New Point(_TransX, value)) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Reading builds a new Point from both fields; assigning clamps both axes together and raises
    ''' Transformed at most once.
    ''' </summary>
    Public Property Trans As Point
        Get
            Return New Point(_TransX, _TransY)
        End Get
        Set(value As Point)
            If SetTrans(value) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Clamps a translation and writes it to the fields and VTrans. Non-finite components become 0.
    ''' Each axis is limited to plus or minus Scale times MaxTrans minus half the control's size on
    ''' that axis, and never below 0. Example: scale 1, width 800 gives an X limit of 175000 - 400 =
    ''' 174600. It returns True only when a component changed and leaves raising Transformed to the
    ''' caller.
    ''' </summary>
    Friend Function SetTrans(value As Point) As Boolean
        If Double.IsInfinity(value.X) Then value.X = 0
        If Double.IsNaN(value.X) Then value.X = 0
        If Double.IsInfinity(value.Y) Then value.Y = 0
        If Double.IsNaN(value.Y) Then value.Y = 0
        Dim limit As Double = Math.Max(0, Scale * MaxTrans - Me.ActualWidth / 2)
        If value.X > limit Then value.X = limit
        If value.X < -limit Then value.X = -limit
        limit = Math.Max(0, Scale * MaxTrans - Me.ActualHeight / 2)
        If value.Y > limit Then value.Y = limit
        If value.Y < -limit Then value.Y = -limit
        If _TransX = value.X AndAlso _TransY = value.Y Then Return False

        _TransX = value.X
        _TransY = value.Y

        VTrans.X = value.X
        VTrans.Y = value.Y

        Return True
    End Function

    ''' <summary>
    ''' Clamped to 0.01 through 1, with Infinity and NaN mapped to the 0.01 floor. At 1 a zoom-in
    ''' notch divides by zero, giving Infinity, which the wheel handler's Math.Min reduces to
    ''' MaxScale, and a zoom-out notch gives 0, which becomes 1/MaxScale.
    ''' </summary>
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
    Public Event Transformed As EventHandler Implements IVisual.Transformed
    ''' <summary>
    ''' Base spacing in pixels from which DrawGrid derives the on-screen spacing of the major grid
    ''' lines.
    ''' </summary>
    Private Normal As Double = 160 'Normale Distanz
    ''' <summary>
    ''' Rebuilt by DrawGrid and painted by OnRender above BackgroundDrawing.
    ''' </summary>
    Friend GridDrawing As New DrawingGroup
    Friend BackgroundDrawing As New DrawingGroup
    ''' <summary>
    ''' Redraws the grid for the current transform. The spacing is 160 times Scale, divided by 3
    ''' while above 480 and then multiplied by 3 while at most 160, so it always ends in the range
    ''' 160 to 480. For example, scale 10 gives 1600, then 533.3, then 177.8, and scale 0.5 gives
    ''' 80, then 240. Lines are laid out unrotated around the shifted origin, and the whole drawing
    ''' is then rotated by Rotate.
    ''' </summary>
    Friend Sub DrawGrid()
        Dim dc = GridDrawing.Open
        Dim PV As New Point(ActualWidth / 2, ActualHeight / 2)
        Dim c As Color = Color.FromArgb(255, 210, 210, 230)
        Dim localvisible As Integer = 0
        Dim factor As Integer = 3 'division factor
        Dim Pen As New Pen(New SolidColorBrush(Color.FromArgb(255, c.R, c.G, c.B)), 1)
        Dim Thickpen As Pen
        Dim Realdist, dist, max As Double
        Realdist = Normal
        dist = Normal
        max = dist * factor
        Realdist *= Scale

        Do While Realdist > max
            Realdist /= factor
        Loop
        Do While Realdist <= dist
            Realdist *= factor
        Loop

        ' fullG is a grid line crossing that the loops start from, and PV is where the thick axes
        ' cross; both begin at the translated centre.
        Dim fullG As Point = PV
        fullG.X += TransX
        fullG.Y += TransY
        PV.Y += TransY
        PV.X += TransX


        ' The unrotated bounds, in the grid's own space, of what the rotated view shows.
        Dim Rec = GetGridRect()
        If fullG.X > Rec.Right Then
            ' Shifts the start crossing by whole spacings so it sits at the edge of the visible
            ' bounds instead of far away. Fix truncates toward zero, so with fullG.X 2000, right
            ' edge 800 and spacing 200 it moves by 6 spacings to 800.
            fullG.X -= Fix((fullG.X - Rec.Right) / Realdist) * Realdist
        End If
        If fullG.Y > Rec.Bottom Then
            fullG.Y -= Fix((fullG.Y - Rec.Bottom) / Realdist) * Realdist
        End If
        If fullG.X < Rec.Left Then
            fullG.X -= Fix((fullG.X - Rec.Left) / Realdist) * Realdist
        End If
        If fullG.Y < Rec.Top Then
            fullG.Y -= Fix((fullG.Y - Rec.Top) / Realdist) * Realdist
        End If


        'Fügt entsprechend Unschärfe ein
        Rec = New Rect(Rec.Left - Realdist, Rec.Top - Realdist, Rec.Width + Realdist * 2, Rec.Height + Realdist * 2)
        ' The rectangle just above is widened by one spacing on every side, so lines still cover
        ' the corners after rotation.
        Dim linesT As Double = 0
        Thickpen = Nothing
        Dim maxopac As Double = 0.65

        ' The minor lines, at thirds of a spacing, fade in once the spacing has gone 65 percent of
        ' the way from 160 to 480. Example: spacing 400 gives (400 - 160) / 320 = 0.75, and alpha
        ' input ((0.35) - 80/480) / 0.35, about 0.52, before easing. Spacing 350 gives 0.59, so no
        ' minor pen is made.
        If (Realdist - dist) / (max - dist) >= maxopac Then
            Dim al As Double = ((1 - maxopac) - (max - Realdist) / (max)) * 1 / (1 - maxopac)
            al = WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.3, 1, al) * 255
            If al > 0 Then
                Thickpen = New Pen(Nothing, 1)
                Thickpen.Brush = New SolidColorBrush(Color.FromArgb(Math.Round(al), c.R, c.G, c.B))
            End If
        End If

        'COMPLETE RECT

        For y = fullG.Y To Rec.Bottom Step Realdist
            ' Rows are drawn from the start crossing down to the bottom edge, and the next loop
            ' goes upward starting one spacing above, so the start row is drawn once. Each row
            ' also gets factor - 1 minor lines below it when the fading pen exists.
            dc.DrawLine(Pen, New Point(Rec.Left, y), New Point(Rec.Right, y))
            If Not Thickpen Is Nothing Then
                For i = 1 To factor - 1
                    dc.DrawLine(Thickpen, New Point(Rec.Left, y + Realdist / factor * i), New Point(Rec.Right, y + Realdist / factor * i))
                Next
            End If
            linesT += 1
        Next
        For y = fullG.Y - Realdist To Rec.Top Step -Realdist
            dc.DrawLine(Pen, New Point(Rec.Left, y), New Point(Rec.Right, y))
            If Not Thickpen Is Nothing Then
                For i = 1 To factor - 1
                    dc.DrawLine(Thickpen, New Point(Rec.Left, y + Realdist / factor * i), New Point(Rec.Right, y + Realdist / factor * i))
                Next
            End If
            linesT += 1
        Next

        ' Columns use the same two-direction scheme as the rows: rightward from the start
        ' crossing, then leftward from one spacing before it.
        For x = fullG.X To Rec.Right Step Realdist
            dc.DrawLine(Pen, New Point(x, Rec.Top), New Point(x, Rec.Bottom))
            If Not Thickpen Is Nothing Then
                For i = 1 To factor - 1
                    dc.DrawLine(Thickpen, New Point(x + Realdist / factor * i, Rec.Top), New Point(x + Realdist / factor * i, Rec.Bottom))
                Next
            End If
            localvisible += 1
            linesT += 1
        Next
        For x = fullG.X - Realdist To Rec.Left Step -Realdist
            dc.DrawLine(Pen, New Point(x, Rec.Top), New Point(x, Rec.Bottom))
            If Not Thickpen Is Nothing Then
                For i = 1 To factor - 1
                    dc.DrawLine(Thickpen, New Point(x + Realdist / factor * i, Rec.Top), New Point(x + Realdist / factor * i, Rec.Bottom))
                Next
            End If
            linesT += 1
        Next

        ' The two axes through PV are drawn 2 pixels wide in a slightly darker tint than the grid.
        dc.DrawLine(New Pen(New SolidColorBrush(Color.FromArgb(255, 200, 200, 230)), 2), New Point(Rec.X, PV.Y), New Point(Rec.Right, PV.Y))
        dc.DrawLine(New Pen(New SolidColorBrush(Color.FromArgb(255, 200, 200, 230)), 2), New Point(PV.X, Rec.Y), New Point(PV.X, Rec.Bottom))
        ' The red square has side 2 times Scale times MaxTrans and is centred on Back's centre
        ' plus the translation, marking the area SetTrans lets the view reach.
        dc.DrawRectangle(Nothing, New Pen(Brushes.Red, 2), New Rect(Me.Back.ActualWidth / 2 - Scale * MaxTrans + TransX, Back.ActualHeight / 2 - Scale * MaxTrans + TransY, Scale * MaxTrans * 2 - 1, Scale * MaxTrans * 2 - 1))
        dc.Close()
        Dim g As New TransformGroup
        ' Rotating the finished drawing about PV makes the axis-aligned layout above turn with the
        ' content.
        g.Children.Add(New RotateTransform(Rotate, PV.X, PV.Y))
        GridDrawing.Transform = g
        ' Guidelines at half-pixel offsets snap the 1-pixel lines to device pixels, so they render
        ' sharp instead of spread over two pixels.
        GridDrawing.GuidelineSet = New GuidelineSet(New Double() {0.5, ActualWidth + 0.5}, New Double() {0.5, ActualHeight + 0.5})
    End Sub

    ''' <summary>
    ''' Rotates the control's four corners by -Rotate about the translated centre. It returns the
    ''' union of the box spanned by the two top corners and the box spanned by the two bottom
    ''' corners, which is the axis-aligned bounds of all four.
    ''' </summary>
    Function GetGridRect() As Rect
        Dim C As Point = New Point(ActualWidth / 2, ActualHeight / 2)
        C.X += TransX
        C.Y += TransY
        Dim P1, P2, P3, p4 As Point
        With New Rect(0, 0, ActualWidth, ActualHeight)
            P1 = .TopLeft
            P2 = .TopRight
            P3 = .BottomLeft
            p4 = .BottomRight
        End With

        P1 = WPFControls.Math2D.GetPointAt(C, P1, -Rotate, 1)
        P2 = WPFControls.Math2D.GetPointAt(C, P2, -Rotate, 1)
        P3 = WPFControls.Math2D.GetPointAt(C, P3, -Rotate, 1)
        p4 = WPFControls.Math2D.GetPointAt(C, p4, -Rotate, 1)

        Dim RL = New Rect(P1, P2)
        Dim RR = New Rect(P3, p4)
        Return Rect.Union(RL, RR)
    End Function
    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        ' The background is painted first so the grid lies on top of it.
        drawingContext.DrawDrawing(BackgroundDrawing)
        drawingContext.DrawDrawing(GridDrawing)
    End Sub
#End Region

#Region "animation"
    ''' <summary>
    ''' The delegates connect the animation to this class: AStarted resets progress and AProg
    ''' advances one step per tick. Speed has no single meaning: Play0 divides elapsed milliseconds
    ''' by it, Play1, Play2, Play3 and Play5 add it to progress each tick, and Play4, Play6 and
    ''' Play7 do not read it.
    ''' </summary>
    Public Anim As FreeAnimation = New FreeAnimation With {
        .AnimationStarted = AddressOf AStarted,
        .AnimationEnded = AddressOf AEnded,
        .Progress = AddressOf AProg,
        .AutoStop = True,
        .Interval = TimeSpan.FromMilliseconds(1),
        .Speed = CSng(0.1)
    }
    ''' <summary>
    ''' Chooses which Play method AProg runs; set by GoToFrame.
    ''' </summary>
    Dim AnimationMode As Integer = 0
    Public Sub AEnded()
    End Sub
    ''' <summary>
    ''' Each move starts from the view shown when the animation starts.
    ''' </summary>
    Public Sub AStarted()
        StartFrame = GetCurrentFrame()
        ' Progress restarts at zero for every run, and StartFrame is captured again here from the
        ' view shown at that moment.
        animProgress = 0
        ' Play0 counts elapsed time from here.
        _StartTime = Environment.TickCount
    End Sub
    ''' <summary>
    ''' Outside an animation the target is the view shown now.
    ''' </summary>
    Public Sub UpdateTargetFrame()
        ' During playback the target set by GoToFrame is kept, so callers like the wheel handler
        ' build on the pending destination.
        If Anim.State <> WPFControls.AnimationState.Play Then TargetFrame = GetCurrentFrame()
    End Sub
    ''' <summary>
    ''' Returns the chosen Play method's result, where True asks for another tick and False ends the
    ''' run; a mode outside 0 through 7 returns the default False.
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
        End If

    End Function

    ''' <summary>
    ''' Destination of the running or last animation, written by GoToFrame and UpdateTargetFrame.
    ''' </summary>
    Public TargetFrame As AnimationFrame
    Friend StartFrame As AnimationFrame
    Friend _StartTime As Integer

    ''' <summary>
    ''' Normalised position in the running animation; each Play method advances it and ends the run
    ''' when it reaches 1.
    ''' </summary>
    Friend animProgress As Double
    ''' <summary>
    ''' Path reused by Play7 and GetPGLength; built once on first use and reshaped on every tick.
    ''' </summary>
    Dim PG As PathGeometry

    ''' <summary>
    ''' Time-based interpolation from StartFrame to TargetFrame. Elapsed ticks since the last call
    ''' are divided by Speed; the And mask keeps the difference non-negative when
    ''' Environment.TickCount wraps. Example: Speed 400 and 40 ms elapsed add 0.1. Rotation,
    ''' translation and scale share one eased progress value.
    ''' </summary>
    Public Function Play0() As Boolean
        Dim f As AnimationFrame

        animProgress += ((CLng(Environment.TickCount) - _StartTime) And &H7FFFFFFFL) / Anim.Speed
        _StartTime = Environment.TickCount
        ' Capping at 1 makes the final call stop exactly at the end of the curve and return False.
        animProgress = Math.Min(animProgress, 1)
        Dim cProgress As Double = WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, animProgress)
        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * cProgress

        f.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * cProgress
        f.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * cProgress
        f.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * cProgress

        SetCurrentFrame(f)

        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Zoom then move: rotation and scale follow the eased progress fcp. The translation keeps the
    ''' target's centre point cp on a path: it starts where cp lies in the start frame and moves
    ''' toward the origin at twice-eased speed. At the end cp is at the origin, which is how the
    ''' target frame shows it.
    ''' </summary>
    Public Function Play1() As Boolean
        'Zoom then moving
        animProgress += Anim.Speed
        Dim f As AnimationFrame
        Dim fcp As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim zoomProgress As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, fcp)

        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * fcp

        'zoom
        f.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * fcp
        ' cp is the renderer point that the target frame puts at the transform origin.
        Dim cp As Point = GetRelativePointToFrame(TargetFrame, New Point(0, 0))
        Dim st As Point = GetAbsolutePointFromFrame(StartFrame, cp)
        Dim Ta As New Point(0, 0)

        Dim Mid As New Point(st.X + (Ta.X - st.X) * zoomProgress, st.Y + (Ta.Y - st.Y) * zoomProgress)
        ' Solves for the translation that puts cp at Mid under this tick's scale and rotation.
        Dim T = GetDirectTranslationPoint(Mid, cp, f.Scale, f.Rotation)
        f.TransX = T.X
        f.TransY = T.Y
        SetCurrentFrame(f)

        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Move then zoom: start and target translations are rotated back into a shared unrotated
    ''' space, interpolated, and rotated by the current rotation. On top of that, scale and
    ''' translation are both shrunk by a factor that rises to a peak at the middle of the run and
    ''' falls back to 0. Shrinking both by the same fraction keeps the same renderer point at the
    ''' origin, so the view pulls out without drifting.
    ''' </summary>
    Public Function Play2() As Boolean
        'Moving then zooming

        animProgress += Anim.Speed
        Dim f As AnimationFrame

        Dim fcp As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim MainProgress As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, fcp)
        Dim zoomProgress As Double = WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.9, 1, MainProgress)

        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * MainProgress
        f.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * zoomProgress


        Dim PA, PB, st, ta As Point
        PA = WPFControls.Math2D.GetPointAt(New Point(), New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, 1)
        PB = WPFControls.Math2D.GetPointAt(New Point(), New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, 1)
        Dim mpa As New Point(PA.X + (PB.X - PA.X) * zoomProgress, PA.Y + (PB.Y - PA.Y) * zoomProgress)
        mpa = WPFControls.Math2D.GetPointAt(New Point(), mpa, f.Rotation, 1)
        f.TransX = mpa.X
        f.TransY = mpa.Y

        Dim diffprogress As Double
        ' A triangle from 0 up to 1 at half-time and back down to 0, eased on the next line.
        If animProgress < 0.5 Then
            diffprogress = animProgress * 2
        Else
            diffprogress = (1 - animProgress) * 2
        End If
        diffprogress = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, diffprogress)

        st = New Point(PA.X / StartFrame.Scale, PA.Y / StartFrame.Scale)
        ta = New Point(PB.X / TargetFrame.Scale, PB.Y / TargetFrame.Scale)
        ' dist compares the two translations divided by their scales; MinDist is half the
        ' control's width measured in each frame's units, added together.
        Dim dist As Double = WPFControls.Math2D.GetDistance(st, ta)
        Dim MinDist As Double = (Me.ActualWidth * 0.5) / StartFrame.Scale + (Me.ActualWidth * 0.5) / TargetFrame.Scale
        Dim max As Double
        If dist = 0 Then
            max = 0
        Else
            ' The pull-out strength: 1 - MinDist / dist, clamped to 0 through 0.85. Example: width
            ' 800, both scales 1, dist 2000 gives 1 - 800/2000 = 0.6, so at mid-run scale and
            ' translation are cut by 60 percent; dist no larger than MinDist gives 0 and no
            ' pull-out.
            max = 1 - MinDist / dist
        End If
        If dist < 0.00002 Then
            max = 0
        End If
        max = Math.Min(Math.Max(0, max), 0.85)
        diffprogress *= max
        f.Scale -= f.Scale * diffprogress
        f.TransX -= f.TransX * diffprogress
        f.TransY -= f.TransY * diffprogress

        SetCurrentFrame(f)

        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Like Play2's path, but the translations are mapped into the shared space with their frames'
    ''' scales as GetPointAt factors and mapped back with 1/f.Scale. Rotation, scale and path all
    ''' use the same eased progress, with no pull-out.
    ''' </summary>
    Public Function Play3() As Boolean
        'Zoom then moving
        animProgress += Anim.Speed

        Dim f As New AnimationFrame

        Dim fcp As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)
        Dim zoomProgress As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, fcp)

        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * fcp

        'zoom
        f.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * fcp
        'transition


        Dim PA, PB As Point
        PA = WPFControls.Math2D.GetPointAt(New Point(), New Point(StartFrame.TransX, StartFrame.TransY), -StartFrame.Rotation, StartFrame.Scale)
        PB = WPFControls.Math2D.GetPointAt(New Point(), New Point(TargetFrame.TransX, TargetFrame.TransY), -TargetFrame.Rotation, TargetFrame.Scale)
        Dim mpa As New Point(PA.X + (PB.X - PA.X) * fcp, PA.Y + (PB.Y - PA.Y) * fcp)

        mpa = WPFControls.Math2D.GetPointAt(New Point(), mpa, f.Rotation, 1 / f.Scale)

        f.TransX = mpa.X
        f.TransY = mpa.Y

        SetCurrentFrame(f)

        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Progress grows by a fixed 0.005 per tick, so a run takes 200 ticks whatever Speed says.
    ''' Scale moves linearly with progress while rotation and translation use a twice-eased curve.
    ''' </summary>
    Public Function Play4() As Boolean
        animProgress += 0.005
        Dim f As AnimationFrame
        Dim fcp As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress))
        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * fcp
        f.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * fcp
        f.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * fcp
        f.Scale = StartFrame.Scale + (TargetFrame.Scale - StartFrame.Scale) * animProgress

        Dim w As Double = Me.Back.ActualWidth / StartFrame.Scale
        Dim fact As Double
        Dim dist As Double = WPFControls.Math2D.GetDistance(New Point(StartFrame.TransX * StartFrame.Scale, StartFrame.TransY * StartFrame.Scale), New Point(TargetFrame.TransX * TargetFrame.Scale, TargetFrame.TransY * TargetFrame.Scale))
        fact = w / dist
        Dim jumpScale As Double = f.Scale
        If animProgress > 0.5 Then
            jumpScale -= jumpScale * fact * (1 - animProgress) * 2
        Else
            jumpScale -= jumpScale * fact * (animProgress) * 2
        End If
        SetCurrentFrame(f)
        If animProgress >= 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Zooms out to an intermediate scale and back in while the view centre travels between the two
    ''' frames' centres. The phase split minTimePercent is the downward scale span divided by the
    ''' down plus up spans, measured in scale times MaxScale. Example: start and target scale 1 and
    ''' intermediate 0.25 give 187.5 / 375 = 0.5.
    ''' </summary>
    Public Function Play5() As Boolean 'Scale Rotation
        animProgress += Anim.Speed
        animProgress = Math.Min(1, animProgress)
        Dim f As AnimationFrame

        f.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, animProgress)

        Dim startcenter As Point = getFrameCenter(StartFrame)
        Dim targetcenter As Point = getFrameCenter(TargetFrame)
        'Scaleanimation

        Dim s1 As Double 'The Intermediate scale
        Dim t2 As Double
        Dim minTimePercent As Double

        Dim sstan = StartFrame.Scale
        Dim tstan = TargetFrame.Scale
        ' The intermediate scale is the smaller side of the control over the centres' distance in
        ' start-scale pixels. When that is infinite (same centre) or above 0.5 it becomes 1; it is
        ' then multiplied by the start scale and capped at the target scale. Example: 800 by 600
        ' with centres 4800 apart at scale 1 gives 0.125.
        Dim targetmaxscale = Math.Min(ActualWidth, ActualHeight) / (WPFControls.Math2D.GetDistance(startcenter, targetcenter) * StartFrame.Scale)
        If Double.IsInfinity(targetmaxscale) OrElse targetmaxscale > 0.5 Then targetmaxscale = 1
        targetmaxscale *= sstan
        targetmaxscale = Math.Min(tstan, targetmaxscale)

        Dim starttiming = sstan * MaxScale
        Dim targettiming = tstan * MaxScale
        Dim targetmaxscalediming = targetmaxscale * MaxScale
        minTimePercent = (starttiming - targetmaxscalediming) / (starttiming - targetmaxscalediming + (targettiming - targetmaxscalediming))
        ' Equal start, intermediate and target scales give 0/0, which falls back to an even split.
        If Double.IsInfinity(minTimePercent) OrElse Double.IsNaN(minTimePercent) Then minTimePercent = 0.5

        If animProgress < minTimePercent Then
            t2 = animProgress / minTimePercent
            s1 = sstan + (targetmaxscale - sstan) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.5, 0.8, 1, t2))
        Else
            t2 = 1 - (1 - animProgress) / (1 - minTimePercent)
            If Double.IsInfinity(t2) OrElse Double.IsNaN(t2) Then t2 = 1
            s1 = targetmaxscale + (tstan - targetmaxscale) * WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 0.2, 0.5, 1, t2))
        End If

        Dim mid As Point
        ' A split of 0 means no zoom-out phase, and 1 means no zoom-in phase, so the centre
        ' follows one eased curve over the whole run. Otherwise it reaches the matching fraction
        ' of the way at the split point and covers each leg with that phase's own progress t2.
        If minTimePercent = 0 Then
            mid = WPFControls.Math2D.GetPointAt(startcenter, targetcenter, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, WPFControls.Math2D.BezierInterPolate4(0, 1, 1, 1, t2)))
        ElseIf minTimePercent = 1 Then
            mid = WPFControls.Math2D.GetPointAt(startcenter, targetcenter, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, t2)))
        Else
            mid = WPFControls.Math2D.GetPointAt(startcenter, targetcenter, minTimePercent)

            If animProgress < minTimePercent Then
                mid = WPFControls.Math2D.GetPointAt(startcenter, mid, t2)
            Else
                mid = WPFControls.Math2D.GetPointAt(mid, targetcenter, t2)
            End If
        End If

        f.Scale = s1
        ' The translation that places the chosen centre at the origin under this tick's scale and
        ' rotation.
        mid = GetDirectTranslationPoint(New Point, mid, f.Scale, f.Rotation)
        f.TransX = mid.X
        f.TransY = mid.Y

        SetCurrentFrame(f)
        If animProgress >= 1 Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Zoom out to an overview scale, travel, and zoom back in, with scales handled as base-1.1
    ''' logarithms of scale times 250 so every zoom step takes equal time. targetTiming is taken
    ''' from the start scale and startTiming from the target scale, and the scale path runs from
    ''' targetTiming through maxScaleTiming to startTiming. The view therefore still goes from the
    ''' start scale through the overview to the target scale. Identical frames end at once without
    ''' setting a frame.
    ''' </summary>
    Public Function Play6() As Boolean
        If StartFrame = TargetFrame Then Return False
        Dim rotProgress, scaleProgress As Double
        Dim f As AnimationFrame
        Dim startCenter, targetCenter As Point 'Centers of Rotation
        startCenter = getFrameCenter(StartFrame)
        targetCenter = getFrameCenter(TargetFrame)
        Dim dist As Double = WPFControls.Math2D.GetDistance(startCenter, targetCenter)

        Dim diag As Double = Math.Sqrt(Math.Pow(Back.ActualWidth, 2) + Math.Pow(Back.ActualHeight, 2))

        Dim startScale As Double = StartFrame.Scale
        Dim targetScale As Double = TargetFrame.Scale

        ' The scale at which the distance between the centres fills three quarters of the diagonal
        ' of Back, never above either end scale. Example: diagonal 1000 and distance 3000 give
        ' 0.25. Equal centres make it infinite, so the Min picks the smaller end scale.
        Dim overviewScale As Double = diag * 0.75 / dist
        overviewScale = Math.Min(Math.Min(startScale, targetScale), overviewScale)

        Dim targetTiming As Double = startScale * 250
        Dim startTiming As Double = targetScale * 250
        Dim maxScaleTiming As Double = overviewScale * 250

        ' Scale 1 maps to log base 1.1 of 250, about 57.9, and scale 0.25 to about 43.4.
        targetTiming = Math.Log(targetTiming, 1.1)
        startTiming = Math.Log(startTiming, 1.1)
        maxScaleTiming = Math.Log(maxScaleTiming, 1.1)

        ' An overview less than 3.3 steps below an end is merged into that end, so that leg has no
        ' zoom.
        If maxScaleTiming + 1.1 * 3 > targetTiming Then
            maxScaleTiming = targetTiming
        ElseIf maxScaleTiming + 1.1 * 3 > startTiming Then
            maxScaleTiming = startTiming
        End If
        maxScaleTiming = Math.Min(Math.Min(targetTiming, startTiming), maxScaleTiming)



        ' 60 time units per step with at least 500; the 57.9 to 43.4 example gives 14.5 steps and
        ' about 872.
        Dim startScaleTime As Double = Math.Max(500, 60 * Math.Max(0, targetTiming - maxScaleTiming))
        Dim targetScaleTime As Double = Math.Max(500, 60 * Math.Max(0, startTiming - maxScaleTiming))

        ' The shorter leg is doubled when it is under half the other, which evens out very
        ' lopsided zooms.
        If startScaleTime * 2 < targetScaleTime Then
            startScaleTime *= 2
        End If
        If targetScaleTime * 2 < startScaleTime Then
            targetScaleTime *= 2
        End If

        ' A leg with no zoom left gets no time at all.
        If targetTiming = maxScaleTiming Then
            startScaleTime = 0
        End If
        If startTiming = maxScaleTiming Then
            targetScaleTime = 0
        End If

        Dim maxStartEndProportion As Double = 0.5


        Dim constantStart As Double = 0
        Dim EndStart As Double = 1
        Dim constantTarget As Double
        ' Travel time at the overview scale: overview scale times distance over 10, minus half of
        ' each zoom leg because travel overlaps them. Example: 0.25 times 3000 / 10 = 75, minus
        ' 436 twice, is below zero and becomes 0.
        constantTarget = overviewScale * dist / 10
        constantTarget -= startScaleTime * (1 - maxStartEndProportion)
        constantTarget -= targetScaleTime * (1 - maxStartEndProportion)
        If constantTarget < 0 Then constantTarget = 0


        ' Five time units per degree of rotation difference.
        Dim diffRot = (If((TargetFrame.Rotation - StartFrame.Rotation) > 0, TargetFrame.Rotation - StartFrame.Rotation, StartFrame.Rotation - TargetFrame.Rotation)) * 5


        ' The run lasts as long as the longest need: zooming plus travel, or the rotation. Any
        ' positive result is raised to at least 1000. The example's two 872 legs give 1744.
        Dim duration As Double = Math.Max(startScaleTime + targetScaleTime, constantTarget + (startScaleTime + targetScaleTime))
        duration = Math.Max(duration, diffRot)
        If duration > 0 Then duration = Math.Max(1000, duration)

        ' Each tick advances by 25 units of the duration, so 1744 takes about 70 ticks.
        animProgress += 25 / duration
        animProgress = Math.Min(Math.Max(0, animProgress), 1)

        ' st and tt are the fractions of the run spent zooming out at the start and zooming in at
        ' the end.
        Dim st As Double = startScaleTime / duration
        Dim tt As Double = targetScaleTime / duration

        '###########################################################################################################

        rotProgress = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * Math2D.Smooth(0.5, 0.5, animProgress, EndStart)

        Dim m As Double

        ' The three phases: during the first st of the run the log-scale moves from the start
        ' value to the overview, during the last tt it moves from the overview to the end, and in
        ' between it holds the overview. Converting back is 1.1 raised to the value over 250,
        ' clamped between the overview and that leg's end scale.
        If animProgress < st Then
            m = If(st > 0, animProgress / st, 1)
            scaleProgress = targetTiming + (maxScaleTiming - targetTiming) * Math2D.Smooth(maxStartEndProportion, (1 - maxStartEndProportion) + constantStart, m, EndStart)
            scaleProgress = Math.Pow(1.1, scaleProgress)
            scaleProgress /= 250
            scaleProgress = Math.Min(Math.Max(overviewScale, scaleProgress), startScale)
        ElseIf animProgress > 1 - tt Then
            constantTarget = 1 - tt
            m = If(tt > 0, (animProgress - constantTarget) / tt, 1)
            scaleProgress = maxScaleTiming + (startTiming - maxScaleTiming) * Math2D.Smooth((1 - maxStartEndProportion) + constantStart, maxStartEndProportion, m, EndStart)
            scaleProgress = Math.Pow(1.1, scaleProgress)
            scaleProgress /= 250
            scaleProgress = Math.Min(Math.Max(overviewScale, scaleProgress), targetScale)
        Else
            scaleProgress = maxScaleTiming
            scaleProgress = Math.Pow(1.1, scaleProgress)
            scaleProgress /= 250
        End If
        'not important vars
        Dim ta, tc As Double
        ' Travel runs in a window that starts halfway through the zoom-out and ends halfway
        ' through the zoom-in. tc and ta are the parts of that window that overlap the two zoom
        ' legs. They become the easing lengths of Smooth, each at least 0.1, and are scaled to sum
        ' to 1 when they overlap.
        tc = st
        ta = tt
        tt = 1 - Math.Min(1, tt * maxStartEndProportion)
        st = Math.Max(0, st * maxStartEndProportion)
        m = (animProgress - st) / (tt - st)
        Dim ma As Double = tt - st
        tc = (tc - st) / ma
        ta = (ta - (1 - tt)) / ma
        ma = tc + ta
        If ma > 1 Then
            tc /= (tc + ta)
            ta = 1 - tc
        End If
        Dim translationprogress As Point = startCenter + ((targetCenter - startCenter) * Math2D.Smooth(Math.Max(0.1, tc), Math.Max(0.1, ta), m, EndStart))

        ' Before the window the centre stays at the start centre and after it at the target
        ' centre.
        If animProgress > tt Then
            translationprogress = targetCenter
        ElseIf animProgress < st Then
            translationprogress = startCenter
        End If

        ' Negating the centre makes GetFrameAt return the translation that brings that centre to
        ' the origin.
        translationprogress.X = -translationprogress.X
        translationprogress.Y = -translationprogress.Y
        Dim fCPFrame As AnimationFrame = GetFrameAt(scaleProgress, rotProgress, translationprogress)
        f = fCPFrame

        SetCurrentFrame(f)
        If animProgress >= 1 Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Approximates the length of PG by sampling 61 points at equal fractions and summing the
    ''' distances between them. If the first sample throws, the path counts as unusable and 0.00001
    ''' is returned. A failing later sample uses the end of the last line segment instead. A zero
    ''' sum is also reported as 0.00001, which is the value Play7 tests against.
    ''' </summary>
    Private Function GetPGLength() As Double
        Const DETAIL As Integer = 60
        Dim P1 As Point
        Dim P2 As Point
        Dim r As Double = 0
        Try
            PG.GetPointAtFractionLength(0, P1, New Point(0.1, 0.1))
        Catch ex As System.Exception
            Return 0.00001
        End Try

        P2 = P1
        For i = 1 To DETAIL
            Try
                Call PG.GetPointAtFractionLength(i / DETAIL, P1, New Point(0.01, 0.01))
            Catch ex As Exception
                P1 = DirectCast(PG.Figures(0).Segments(4), LineSegment).Point
            End Try
            r += WPFControls.Math2D.GetDistance(P2, P1)
            P2 = P1
        Next
        If r = 0 Then r = 0.00001
        Return r
    End Function
    ''' <summary>
    ''' Plans the same zoom-out, travel, zoom-in move as Play6 as one path in a plane. X is distance
    ''' travelled (0 to constantPath) and Y is the scale in log units times 250. Walking the path at
    ''' uniform arc length makes zooming and travel share the run smoothly. Scale and position are
    ''' read back from each point on it.
    ''' </summary>
    Public Function Play7() As Boolean
        ' The figure is built once as line, curve, line, curve, line, and only its points are
        ' moved on later ticks.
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

        If StartFrame = TargetFrame Then Return False
        Dim rotProgress, scaleProgress As Double
        Dim f As AnimationFrame
        Dim startCenter, targetCenter As Point 'Centers of Rotation
        startCenter = getFrameCenter(StartFrame)
        targetCenter = getFrameCenter(TargetFrame)
        Dim dist As Double = WPFControls.Math2D.GetDistance(startCenter, targetCenter)

        Dim diag As Double = Math.Sqrt(Math.Pow(Back.ActualWidth, 2) + Math.Pow(Back.ActualHeight, 2))
        Dim diagtime As Double = 1.1

        Dim startScale As Double = StartFrame.Scale
        Dim targetScale As Double = TargetFrame.Scale

        Dim overviewScale As Double = diag * 0.75 / dist
        overviewScale = Math.Min(Math.Min(startScale, targetScale), overviewScale)

        ' Log-scale values as in Play6: targetTiming comes from the start scale and startTiming
        ' from the target scale, so the path starts at the start scale and ends at the target
        ' scale.
        Dim targetTiming As Double = startScale * 250
        Dim startTiming As Double = targetScale * 250
        Dim maxScaleTiming As Double = overviewScale * 250

        targetTiming = Math.Log(targetTiming, diagtime)
        startTiming = Math.Log(startTiming, diagtime)
        maxScaleTiming = Math.Log(maxScaleTiming, diagtime)

        ' Here the merge threshold is 2.2 steps instead of Play6's 3.3.
        If maxScaleTiming + diagtime * 2 > targetTiming Then
            maxScaleTiming = targetTiming
        ElseIf maxScaleTiming + diagtime * 2 > startTiming Then
            maxScaleTiming = startTiming
        End If
        maxScaleTiming = Math.Min(Math.Min(targetTiming, startTiming), maxScaleTiming)

        Dim onepxscaletiming As Double = 250

        Dim scaleTiming As Double = targetTiming * onepxscaletiming
        Dim targetTime As Double = startTiming * onepxscaletiming
        Dim maxscaleTime As Double = maxScaleTiming * onepxscaletiming

        Dim constantStart As Double = scaleTiming * 1
        Dim constantTarget As Double = targetTime * 1
        Dim maxScaleConstantScalePercent, targetConstantScalePercent As Double


        ' The horizontal extent of the path, ten times the overview-scale distance between
        ' centres.
        Dim constantPath As Double = dist * overviewScale * 10
        ' When the two end heights together exceed the path length, each corner curve gets half
        ' the width. A side that is already at the overview gets none, and the other side gets all
        ' of it.
        If constantStart + constantTarget > constantPath Then
            maxScaleConstantScalePercent = constantPath / 2
            targetConstantScalePercent = maxScaleConstantScalePercent
            If maxScaleTiming = targetTiming Then
                maxScaleConstantScalePercent = 0
                targetConstantScalePercent = constantPath
            End If
            If maxScaleTiming = startTiming Then
                targetConstantScalePercent = 0
                maxScaleConstantScalePercent = constantPath
            End If
        Else
            maxScaleConstantScalePercent = constantStart
            targetConstantScalePercent = constantTarget
        End If
        ' The straight vertical legs stop a corner's width above the overview level, but never
        ' above their own end height.
        constantStart = maxscaleTime + maxScaleConstantScalePercent
        constantTarget = maxscaleTime + targetConstantScalePercent

        constantStart = Math.Min(scaleTiming, constantStart)
        constantTarget = Math.Min(targetTime, constantTarget)

        If True Then
            ' The path drops from the start height to constantStart, curves into the overview
            ' level, runs flat, curves up at constantPath to constantTarget, and rises to the
            ' target height.
            PG.Figures(0).StartPoint = New Point(0, scaleTiming)

            DirectCast(PG.Figures(0).Segments(0), LineSegment).Point = New Point(0, constantStart)
            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point1 = New Point(0, constantStart)
            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point2 = New Point(0, maxscaleTime)
            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point3 = New Point(maxScaleConstantScalePercent, maxscaleTime)


            DirectCast(PG.Figures(0).Segments(2), LineSegment).Point = New Point(constantPath - targetConstantScalePercent, maxscaleTime)

            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point1 = New Point(constantPath, maxscaleTime)
            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point2 = New Point(constantPath, constantTarget)
            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point3 = New Point(constantPath, constantTarget)
            DirectCast(PG.Figures(0).Segments(4), LineSegment).Point = New Point(constantPath, targetTime)

        End If

        Dim diffRot = (If((TargetFrame.Rotation - StartFrame.Rotation) > 0, TargetFrame.Rotation - StartFrame.Rotation, StartFrame.Rotation - TargetFrame.Rotation)) * 5

        Dim l As Double = GetPGLength()
        ' Half the path length in tenths, or five units per degree of rotation, whichever is
        ' longer; any positive result is at least 500.
        Dim duration As Double = Math.Max(l / 10, diffRot)
        If duration > 0 Then duration = Math.Max(500, duration)

        ' Each tick moves 15 units of the duration along the run.
        animProgress += 15 / duration
        animProgress = Math.Min(Math.Max(0, animProgress), 1)

        '###########################################################################################################

        Dim slowProgress = Math2D.Smooth(0.35, 0.35, animProgress, 1)
        ' Rotation and the position along the path share the same eased progress, so turning and
        ' moving finish together.
        rotProgress = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * slowProgress

        Dim p As Point

        'we use the PG

        If l > 0.00001 Then
            ' Degenerate paths (length 0.00001) skip sampling and jump to the final point below.
            PG.GetPointAtFractionLength(slowProgress, p, New Point(5, 5))
        Else
            p = DirectCast(PG.Figures(0).Segments(4), LineSegment).Point
        End If


        'scaleprogress

        scaleProgress = p.Y / onepxscaletiming
        ' Undoes the encoding: Y / 250 is log base 1.1 of scale times 250, so 1.1 to that power
        ' over 250 is the scale.
        scaleProgress = Math.Pow(diagtime, scaleProgress)
        scaleProgress /= 250

        'transition
        Dim tp As Double
        ' X over constantPath is the fraction of travel between the two centres at this point.
        tp = p.X
        tp /= constantPath
        Dim fram As New AnimationFrame
        fram.Scale = scaleProgress
        ' The interpolated centre is negated so GetFrameAt returns the translation that shows it
        ' at the origin.
        Dim c = startCenter + ((targetCenter - startCenter) * tp)
        c.X = -c.X
        c.Y = -c.Y
        fram = GetFrameAt(scaleProgress, rotProgress, c)

        f = fram
        SetCurrentFrame(f)

        If animProgress >= 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Reads the item's centre, rotation, scale and size into a CustomTransitionFrame.
    ''' </summary>
    Public Function GetCustomFrameFromItem(it As EditItem) As CustomTransitionFrame
        Dim f As CustomTransitionFrame
        f.Center = it.GetCenter()
        f.Rotation = it.GetRotation()
        f.Scale = it.GetScale()
        f.Size = it.GetSize()
        Return f
    End Function
    ''' <summary>
    ''' The frame that shows every item.
    ''' </summary>
    Public Function GetOverViewFrame() As CustomTransitionFrame
        ' Only EditItem children are included.
        Return CustomTransitionFrame.Bounds(From item In Children.OfType(Of EditItem)() Select GetCustomFrameFromItem(item))
    End Function
    ''' <summary>
    ''' The inverse view of a frame: the visible area is Back's size divided by the frame's scale,
    ''' the rotation is negated and the frame centre becomes the rect centre. Example: Back 800 by
    ''' 600 at scale 2 gives 400 by 300.
    ''' </summary>
    Public Function GetCustomFrameFromAnimationFrame(item As AnimationFrame) As CustomTransitionFrame
        Return New CustomTransitionFrame(1, -item.Rotation, getFrameCenter(item), New Size(Editor.Editor.Back.ActualWidth / item.Scale, Editor.Editor.Back.ActualHeight / item.Scale))
    End Function
    ''' <summary>
    ''' A snapshot of the current view; later changes to the view do not alter it.
    ''' </summary>
    Public Function GetcurrentFrame() As AnimationFrame
        Dim f As New AnimationFrame(Scale, Rotate, TransX, TransY)
        Return f
    End Function
    Friend _Currentframe As AnimationFrame
    ''' <summary>
    ''' Scale is applied first, because its setter re-clamps the old translation; Trans is then
    ''' clamped against the new scale, and Rotate comes last. Each setter that changes something
    ''' raises Transformed, so one frame can raise it up to three times.
    ''' </summary>
    Friend Sub SetCurrentFrame(frame As AnimationFrame)
        _Currentframe = frame
        Scale = frame.Scale
        Me.Trans = New Point(frame.TransX, frame.TransY)
        Me.Rotate = frame.Rotation
    End Sub
    ''' <summary>
    ''' Keeps the current animation speed.
    ''' </summary>
    Public Sub GoToFrame(frame As AnimationFrame, animationMode As Integer)
        GoToFrame(frame, animationMode, CDbl(Anim.Speed))
    End Sub
    ''' <summary>
    ''' Stopping first lets a new move replace a running one, with StartFrame taken from wherever
    ''' the view currently is. While the control is not visible the target frame is applied at once
    ''' without animating.
    ''' </summary>
    Public Sub GoToFrame(frame As AnimationFrame, animationMode As Integer, speed As Double)
        Me.Anim.Speed = speed
        StartFrame = GetcurrentFrame()
        TargetFrame = frame
        Me.AnimationMode = animationMode
        Me.Anim.Stop()
        If Me.IsVisible Then
            Me.Anim.Start()
        Else
            SetCurrentFrame(frame)
        End If

    End Sub
    ''' <summary>
    ''' Animates the view to centre the item and fit its larger relative side inside Back with a
    ''' 10-pixel margin per side. Example: Back 800 by 600 and a 400 by 200 item give ratios 0.5 and
    ''' 0.33, so width decides and scale is 780/400 = 1.95. The scale is clamped to 0.004 through
    ''' 250, and the view rotation cancels the item's so it appears upright. Mode 7 does not read
    ''' the 0.005 speed.
    ''' </summary>
    Public Sub FitToScreen(item As IChild)
        Dim actW, actH As Double
        Dim ItemW As Double = item.GetSize().Width * item.GetScale()
        Dim ItemH As Double = item.GetSize().Height * item.GetScale()
        actW = Back.ActualWidth
        actH = Back.ActualHeight
        Dim itCenter As Point = item.GetCenter()

        'Type 1
        Dim f As AnimationFrame
        If ItemW / actW < ItemH / actH Then
            f.Rotation = -item.GetRotation()
            f.Scale = (actH - 20) / ItemH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            ' The translation is the item centre scaled and negated, then rotated by the view
            ' rotation, which brings that centre to the origin.
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -item.GetRotation(), 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        Else
            f.Rotation = -item.GetRotation()
            f.Scale = (actW - 20) / ItemW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -item.GetRotation(), 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        End If
        Me.GoToFrame(f, 7, 0.005)
    End Sub

    Public Function GetTranslationFromCenter(rendererPoint As System.Windows.Point, scale As Double, rotation As Double) As System.Windows.Point
        Return GetDirectTranslationPoint(New Point(), rendererPoint, scale, rotation)
    End Function
    ''' <summary>
    ''' Converts rendererPoint to polar form, adds rotation to its angle, scales the radius by
    ''' scale, and subtracts the result from absolutePoint. The result is the translation that puts
    ''' rendererPoint at absolutePoint under that scale and rotation.
    ''' </summary>
    Public Function GetDirectTranslationPoint(absolutePoint As System.Windows.Point, rendererPoint As System.Windows.Point, scale As Double, rotation As Double) As System.Windows.Point
        Dim pointToReach, zeroPoint As Point
        zeroPoint = New Point(0, 0)
        pointToReach = rendererPoint
        Dim Dist As Double = WPFControls.Math2D.GetDistance(zeroPoint, pointToReach)
        Dim y As Double = absolutePoint.Y
        Dim x As Double = absolutePoint.X
        Dim r As Double = rotation 'deg
        Dim angle As Double = WPFControls.Math2D.GetAngle(zeroPoint, pointToReach) ' deg
        Dim rangle As Double = r + angle
        Dim deltaY, deltaX As Double
        deltaY = Math.Sin(rangle * Math.PI / 180) * Dist
        deltaX = Math.Cos(rangle * Math.PI / 180) * Dist
        Dim p As New Point()
        p.Y = y - deltaY * scale
        p.X = x - deltaX * scale
        Return p
    End Function



    ''' <summary>
    ''' Applies scale, then rotate, then translate, the group that GetRelativePointToFrame inverts.
    ''' </summary>
    Public Function GetAbsolutePointFromFrame(frame As AnimationFrame, rendererPoint As Point) As Point
        Dim t As New TransformGroup
        t.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        t.Children.Add(New RotateTransform(frame.Rotation))
        t.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))
        rendererPoint = t.Transform(rendererPoint)
        Return rendererPoint
    End Function
    ''' <summary>
    ''' Builds the same group as GetAbsolutePointFromFrame and applies its inverse, giving the
    ''' renderer point that the frame shows at absPoint.
    ''' </summary>
    Public Function GetRelativePointToFrame(frame As AnimationFrame, absPoint As Point) As Point
        Dim t As New TransformGroup
        t.Children.Add(New ScaleTransform(frame.Scale, frame.Scale))
        t.Children.Add(New RotateTransform(frame.Rotation))
        t.Children.Add(New TranslateTransform(frame.TransX, frame.TransY))
        Return t.Inverse.Transform(absPoint)
    End Function
    ''' <summary>
    ''' The renderer point that the frame puts at the transform origin.
    ''' </summary>
    Public Function getFrameCenter(frame As AnimationFrame) As Point
        Return GetRelativePointToFrame(frame, New Point(0, 0))
    End Function

    ''' <summary>
    ''' Rotates and scales the renderer point into a translation; callers pass a negated centre to
    ''' get the frame that shows that centre at the origin.
    ''' </summary>
    Public Function GetFrameAt(scale As Double, rotation As Double, rendererPoint As Point) As AnimationFrame

        rendererPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        Dim f As New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
        Return f

    End Function
    ''' <summary>
    ''' Also shifts the translation by backPoint's offset from Back's centre, so the point lands at
    ''' backPoint instead of at the centre.
    ''' </summary>
    Public Function GetFrameAt(scale As Double, rotation As Double, rendererPoint As Point, backPoint As Point) As AnimationFrame
        rendererPoint = WPFControls.Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        Dim bVector = New Point(Back.ActualWidth / 2, Back.ActualHeight / 2)
        bVector = backPoint - bVector
        rendererPoint += bVector
        Dim f As New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
        Return f
    End Function
    ''' <summary>
    ''' Builds a rect from the element's own centre, scale, rotation and size; for an IChild it is
    ''' then passed up through each editor parent until it reaches this control.
    ''' </summary>
    Public Function TransformToBack(element As IVisual) As CRect
        'the size of crect is wrong it needs the scaled values
        Dim rect As New CRect(element.GetCenter(), element.GetScale(), element.GetRotation(), element.GetSize())
        If TypeOf element Is IChild Then
            Dim child As IChild = TryCast(element, IChild)
            Return TransformToBack(rect, child.GetEditorParent())
        Else
            Return rect
        End If
    End Function
    ''' <summary>
    ''' Maps a rect from element's space into its parent's. The centre is placed relative to
    ''' element's top-left corner and turned and scaled about element's centre. Rotations add and
    ''' scales multiply. The walk ends when element is this control; any other non-IChild throws.
    ''' </summary>
    Public Function TransformToBack(rect As CRect, element As IVisual) As CRect
        Dim e As FrameworkElement = element
        Dim crect As New CRect(element.GetCenter(), element.GetScale(), element.GetRotation(), rect.Size)
        Dim Z As Size = element.GetSize()
        'now the center should be rotated scaled and plused by the translation
        Dim child As IChild
        crect.Center = WPFControls.Math2D.GetPointAt(crect.Center, crect.Center - New Point(Z.Width / 2, Z.Height / 2) + rect.Center, crect.Rotation, crect.Scale)
        crect.Rotation += rect.Rotation
        crect.Scale *= rect.Scale
        If Not TypeOf element Is IChild Then
            If ReferenceEquals(element, Me) Then
                Return crect
            End If
            Throw New NullReferenceException("")
        Else
            child = TryCast(element, IChild)
            Return Me.TransformToBack(crect, child.GetEditorParent())
        End If
    End Function

    ''' <summary>
    ''' Detaches item from any previous friend parent first, so an item sits in at most one Friends
    ''' list. Only an IChild parent gains the item, and each step is logged so undo can reverse it.
    ''' </summary>
    Public Sub AddFriendToParent(item As IVisual, parent As IVisual, changes As ChangeCollection)
        RemoveFriendParent(item, changes)
        Dim c As IChild = TryCast(parent, IChild)
        If Not c Is Nothing Then
            c.Friends.Add(item)
            DirectCast(item, IChild).ParentFriend = parent
            If Not changes Is Nothing Then changes.Add(New EditorChange(Editor, New Object() {"Action", "SetFriendParent", "Obj", item, "Parent", c}))
        End If
    End Sub
    ''' <summary>
    ''' The item is treated as an EditItem; with no friend parent nothing happens and nothing is
    ''' recorded.
    ''' </summary>
    Public Sub RemoveFriendParent(item As IVisual, changes As ChangeCollection)
        Dim f As EditItem = item
        If Not f.ParentFriend Is Nothing Then
            Dim oldparent = f.ParentFriend
            f.ParentFriend.Friends.Remove(f)
            f.ParentFriend = Nothing
            If Not changes Is Nothing Then changes.Add(New EditorChange(Editor, New Object() {"Action", "RemoveFriendParent", "Obj", item, "Parent", oldparent}))
        End If
    End Sub

    ''' <summary>
    ''' Pairs of item and container geometry, ordered from topmost down, filled by CacheGeometries.
    ''' </summary>
    Friend _CachedGeometries As New List(Of Object())
    ''' <summary>
    ''' Caches the items below topItem, or all items when topItem is not in Children, from the top
    ''' down, skipping locked items and items with a locked parent. Lookups that pass cache False
    ''' reuse this list, so it must be filled first.
    ''' </summary>
    Public Sub CacheGeometries(topItem As IVisual)
        _CachedGeometries.Clear()
        Dim coll = Children
        Dim i As Integer = Children.IndexOf(topItem)

        If i = -1 Then
            i = Children.Count - 1
        Else
            i -= 1
        End If

        Dim last As IVisual = Nothing

        For j = i To 0 Step -1
            Dim item = DirectCast(coll(j), EditItem)
            If Not item.Locked AndAlso Not item.IsAnyParentLocked() Then
                Dim geo As Geometry = item.GetContainerGeometry(False)

                _CachedGeometries.Add(New Object() {item, geo})
            End If
        Next
    End Sub
    Public Function GetAvailableFriendAt(TopItem As IVisual) As IVisual
        ' Always rebuilds the cache; TopItem must implement IChild.
        Return GetAvailableFriendAt(DirectCast(TopItem, IChild), False)
    End Function
    Public Function GetAvailableFriendAt(TopItem As IChild, cache As Boolean) As IVisual

        Return Me.GetAvailableFriendAt(TopItem.GetContainerGeometry(True), TopItem, cache)
    End Function
    Public Function GetAvailableFriendAt(g As Geometry, cache As Boolean) As IVisual
        Return GetAvailableFriendAt(g, Nothing, cache)
    End Function
    ''' <summary>
    ''' Returns the topmost cached item whose container geometry fully contains g, or Nothing;
    ''' partial overlap does not count.
    ''' </summary>
    Public Function GetAvailableFriendAt(g As Geometry, topItem As IChild, cache As Boolean) As IVisual
        If cache Then CacheGeometries(topItem)
        For i = 0 To _CachedGeometries.Count - 1
            If DirectCast(_CachedGeometries(i)(1), Geometry).FillContainsWithDetail(g) = IntersectionDetail.FullyContains Then
                Return _CachedGeometries(i)(0)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the rect's centre: the topmost unlocked item whose bounds, shrunk by one pixel, contain
    ''' that centre wins. Failing that, an item whose own centre lies inside rect also qualifies.
    ''' </summary>
    Public Function GetAvailableFriendAt(rect As Rect, cache As Boolean) As IVisual
        Dim P As New Point(rect.X + rect.Width / 2, rect.Top + rect.Height / 2)
        Dim coll = Children
        Dim i As Integer = Children.Count - 1
        Dim last As IVisual = Nothing
        For j = i To 0 Step -1
            Dim Item As EditItem = coll(j)
            If Not (Item.Locked OrElse Item.IsAnyParentLocked) Then
                Dim t As GeneralTransform = Editor.Editor.Back.TransformToVisual(Item)
                Dim p1 As Point = t.Transform(P)
                If (p1.X < 0 OrElse p1.Y < 0) OrElse p1.X > Item.ActualWidth - 1 OrElse p1.Y > Item.ActualHeight - 1 Then
                    Dim t2 As Transform = Item.TransformToVisual(Back)
                    p1 = t2.Transform(Item.GetRelativeCenter)
                    If Not rect.Contains(p1) Then
                        last = Nothing
                    Else
                        Return Item
                    End If
                Else
                    Return Item
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Tests only items below TopItem against their bounds in their own coordinates. When none is
    ''' hit, or TopItem is not in Children (IndexOf gives -1, so the loop is empty), this control
    ''' itself is returned.
    ''' </summary>
    Public Function GetItemAt(p As Point, TopItem As IVisual) As IVisual
        Dim coll = Children
        Dim i As Integer = Children.IndexOf(TopItem)
        i -= 1
        Dim last As IVisual = Nothing
        For j = i To 0 Step -1
            Dim Item As FrameworkElement = coll(j)
            Dim t As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Item)
            Dim p1 As Point = t.Transform(p)
            If (p1.X < 0 OrElse p1.Y < 0) OrElse p1.X > Item.ActualWidth - 1 OrElse p1.Y > Item.ActualHeight - 1 Then
                last = Nothing
            Else
                Return Item
            End If
        Next
        Return Me
    End Function
    ''' <summary>
    ''' Uses real visual hit testing in each item's coordinates, topmost first, so transparent areas
    ''' of an item do not count; when nothing is hit the result is Nothing.
    ''' </summary>
    Public Function GetEditItemAt(p As Point) As FrameworkElement
        Dim coll = Children
        Dim last As IVisual = Nothing
        For j = coll.Count - 1 To 0 Step -1
            Dim Item As FrameworkElement = coll(j)
            Dim t As GeneralTransform = TransformToVisual(Item)
            Dim p1 As Point = t.Transform(p)
            Dim Result As HitTestResult = VisualTreeHelper.HitTest(Item, p1)
            If Result Is Nothing OrElse Result.VisualHit Is Nothing Then
                last = Nothing
            Else
                Return Item
            End If
        Next
    End Function

    ''' <summary>
    ''' Bounds test over all items from the top, falling back to this control.
    ''' </summary>
    Public Function GetItemAt(p As Point) As IVisual
        Dim coll = Children
        Dim last As IVisual = Nothing
        For j = coll.Count - 1 To 0 Step -1
            Dim Item As FrameworkElement = coll(j)
            Dim t As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Item)
            Dim p1 As Point = t.Transform(p)
            If (p1.X < 0 OrElse p1.Y < 0) OrElse p1.X > Item.ActualWidth - 1 OrElse p1.Y > Item.ActualHeight - 1 Then
                last = Nothing
            Else
                Return Item
            End If
        Next
        Return Me
    End Function
    ''' <summary>
    ''' Returns a 5-pixel-wide outline band. For this control or Nothing it is a rectangle inset 10
    ''' pixels, widened only when both sides exceed 50. An EditShape uses its container geometry.
    ''' Other visuals use their four corners mapped into Back, so rotation is reflected.
    ''' </summary>
    Public Function GetBoundGeometry(visual As IVisual) As PathGeometry
        Dim p As New Pen(Nothing, 5)

        If visual Is Nothing OrElse ReferenceEquals(visual, Me) Then
            If ActualWidth > 50 AndAlso ActualHeight > 50 Then
                Dim r As New Rect(10, 10, ActualWidth - 20, ActualHeight - 20)
                Dim re As New RectangleGeometry(r)
                Return re.GetWidenedPathGeometry(p, 0.1, ToleranceType.Absolute).GetOutlinedPathGeometry()
            Else
                Dim r As New Rect(10, 10, ActualWidth - 20, ActualHeight - 20)
                Dim re As New RectangleGeometry(r)
                Return re.GetFlattenedPathGeometry()
            End If


        Else
            If TypeOf visual Is EditShape Then
                Dim geo As Geometry = DirectCast(visual, EditShape).GetContainerGeometry(False)
                Return geo.GetWidenedPathGeometry(p).GetOutlinedPathGeometry()
            End If
            Dim t = DirectCast(visual, FrameworkElement).TransformToVisual(Back)
            Dim p1 As Point = t.Transform(New Point(0, 0))
            Dim p2 As Point = t.Transform(New Point(visual.GetSize.Width, 0))
            Dim p3 As Point = t.Transform(New Point(0, visual.GetSize.Height))
            Dim p4 As Point = t.Transform(New Point(visual.GetSize.Width, visual.GetSize.Height))
            Dim g As New PathGeometry
            g.Figures.Add(New PathFigure)
            g.Figures(0).IsFilled = True
            g.Figures(0).IsClosed = True
            g.Figures(0).StartPoint = p1
            g.Figures(0).Segments.Add(New PolyLineSegment(New Point() {p2, p4, p3, p1}, True))
            Return g.GetWidenedPathGeometry(p).GetOutlinedPathGeometry()
        End If
    End Function
#End Region


    ''' <summary>
    ''' Same fit rule as FitToScreen, applied to a CustomTransitionFrame, returning the frame
    ''' instead of animating to it.
    ''' </summary>
    Public Function GetCustomFrame(frame As CustomTransitionFrame) As AnimationFrame
        Dim f As AnimationFrame
        Dim ItemW As Double = frame.Size.Width * frame.Scale
        Dim ItemH As Double = frame.Size.Height * frame.Scale
        Dim actW As Double
        Dim actH As Double
        actW = Back.ActualWidth
        actH = Back.ActualHeight
        Dim itCenter As Point = frame.Center

        'Type 1

        If ItemW / actW < ItemH / actH Then
            f.Rotation = -frame.Rotation
            f.Scale = (actH - 20) / ItemH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -frame.Rotation, 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        Else
            f.Rotation = -frame.Rotation
            f.Scale = (actW - 20) / ItemW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -frame.Rotation, 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        End If
        Return f

    End Function
    ''' <summary>
    ''' Same fit rule as FitToScreen for an item, returned without animating.
    ''' </summary>
    Public Function GetItemFrame(item As IChild) As AnimationFrame
        Dim f As AnimationFrame
        Dim ItemW As Double = item.GetSize().Width * item.GetScale()
        Dim ItemH As Double = item.GetSize().Height * item.GetScale()
        Dim actW As Double
        Dim actH As Double
        actW = Back.ActualWidth
        actH = Back.ActualHeight
        Dim itCenter As Point = item.GetCenter()

        'Type 1

        If ItemW / actW < ItemH / actH Then
            f.Rotation = -item.GetRotation()
            f.Scale = (actH - 20) / ItemH
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -item.GetRotation(), 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        Else
            f.Rotation = -item.GetRotation()
            f.Scale = (actW - 20) / ItemW
            If f.Scale < 0.004 Then f.Scale = 0.004
            If f.Scale > 250 Then f.Scale = 250
            itCenter = New Point(-itCenter.X * f.Scale, -itCenter.Y * f.Scale)
            itCenter = WPFControls.Math2D.GetPointAt(New Point(0, 0), itCenter, -item.GetRotation(), 1)
            f.TransX = itCenter.X
            f.TransY = itCenter.Y
        End If
        Return f
    End Function

    ''' <summary>
    ''' Searches from the top, so with duplicate names the topmost child wins; every child must
    ''' implement IChild.
    ''' </summary>
    Public Function GetChildbyName(childName As String) As IChild

        For i As Integer = Children.Count - 1 To 0 Step -1
            If DirectCast(Children(i), IChild).Name = childName Then Return DirectCast(Children(i), IChild)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The IChild's editor parent, returned as this control type.
    ''' </summary>
    Public Shared Function GetRoot(child As IChild) As RR
        Return child.GetEditorParent()
    End Function
    Public Function IsValidFriendParentValue(value As EditItem) As Boolean
        If value Is Nothing Then Return True
        Return Not value.IsFinallyLocked()
    End Function
    Public Function CanChangeParent(value As EditItem) As Boolean
        Return Not value.HasLockedParent()
    End Function

    ''' <summary>
    ''' Appending at Children.Count makes the object topmost.
    ''' </summary>
    Public Shadows Sub Add(obj As UIElement, changes As ChangeCollection)
        Insert(obj, Children.Count, changes)
    End Sub

    ''' <summary>
    ''' Inserts into Renderer.Children and sets this control as the object's editor parent, so obj
    ''' must implement IChild. The index is logged so undo can put it back in place.
    ''' </summary>
    Public Shadows Sub Insert(obj As UIElement, index As Integer, changes As ChangeCollection)
        Renderer.Children.Insert(index, obj)
        Dim c As IChild = TryCast(obj, IChild)
        c.SetEditorParent(Me)
        'add changes
        If Not changes Is Nothing Then
            changes.Add(New EditorChange(Editor, New Object() {"Action", "InsertObject", "Obj", obj, "Index", index}))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the element is a child. With withChildren its friends are removed first,
    ''' recursively. Its animation targets are cleared and its index noted before removal. Its own
    ''' friends are detached one by one from a copied list, since detaching changes the list. The
    ''' RemoveObject change keeps that list for undo.
    ''' </summary>
    Public Shadows Sub Remove(element As UIElement, withChildren As Boolean, changes As ChangeCollection)
        If Children.Contains(element) Then
            If withChildren Then
                Dim friends As List(Of IChild) = DirectCast(element, IChild).Friends
                For i As Integer = 0 To friends.Count - 1
                    Remove(friends(i), True, changes)
                Next
            End If
            Editor.APane.RemoveTargets(DirectCast(element, EditItem), changes)
            Dim index As Integer = Editor.Editor.Children.IndexOf(element)
            Children.Remove(element)
            Dim c As IChild = TryCast(element, IChild)
            If Not c Is Nothing Then c.SetEditorParent(Nothing)
            Dim fruq As New List(Of IChild)
            fruq.AddRange(DirectCast(element, EditItem).Friends)
            For i As Integer = 0 To fruq.Count - 1
                RemoveFriendParent(fruq(i), changes)
            Next

            If Not changes Is Nothing Then
                changes.Add(New EditorChange(Editor, New Object() {"Action", "RemoveObject", "Obj", element, "Index", index, "Friends", fruq}))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items live in Renderer.Children, so every index and order used in this class refers to that
    ''' collection, where the last element is topmost.
    ''' </summary>
    Public Shadows ReadOnly Property Children As System.Windows.Controls.UIElementCollection
        Get
            Return Renderer.Children
        End Get
    End Property

    ''' <summary>
    ''' As the root of the tree this control reports a zero centre and size, its view rotation and
    ''' scale, and its margin as location.
    ''' </summary>
    Public Function GetCenter() As System.Windows.Point Implements IVisual.GetCenter
        Return New Point()
    End Function

    Public Function GetRotation() As Double Implements IVisual.GetRotation
        Return Rotate
    End Function

    Public Function GetScale() As Double Implements IVisual.GetScale
        Return Scale
    End Function

    Public Function GetSize() As System.Windows.Size Implements IVisual.GetSize
        Return New Size()
    End Function

    Public Function GetLocation() As System.Windows.Point Implements IVisual.GetLocation
        Return New Point(Margin.Left, Margin.Top)
    End Function

    Public Function GetRelativeCenter() As System.Windows.Point Implements IVisual.GetRelativeCenter
        Return New Point()
    End Function

    ''' <summary>
    ''' Left empty: the root is not an EditItem child, so UpdateMouseSense never reaches it.
    ''' </summary>
    Public Sub DisableMouse() Implements IVisual.DisableMouse

    End Sub

    Public Sub EnableMouse() Implements IVisual.EnableMouse

    End Sub
    Public Event NameChanged(sender As Object, oldName As String)
    Friend _Name As String
    Public Property Name As String Implements IVisual.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            ' Raised only on a real change, passing the previous name.
            If _Name = value Then Exit Property
            Dim oldName = _Name
            _Name = value
            RaiseEvent NameChanged(Me, oldName)
        End Set
    End Property

    Public Function IsParentOf(child As IChild) As Boolean
        Return True
    End Function

    Public Function AsFWElement() As System.Windows.FrameworkElement Implements IVisual.AsFWElement
        Return Me
    End Function

    Public Function AsVisual() As System.Windows.Media.Visual Implements IVisual.AsVisual
        Return Me
    End Function

    ''' <summary>
    ''' Scale is shown as a percentage truncated to one decimal. Below 100 percent more digits are
    ''' kept by working in MaxScale units: 1.2345 shows 123.4 percent, and 0.0123 gives Fix(3075) /
    ''' 2500 = 1.23 percent. Rotation keeps the sign of Mod 360 and two truncated decimals, so -370
    ''' shows -10.
    ''' </summary>
    Public Sub UpdateTextValues()
        VLScale.Content = "Scale: " & If(Scale >= 1, Fix(Scale * 1000) / 10, Fix(Scale * 1000 * MaxScale) / (10 * MaxScale)) & " %"
        VLRotate.Content = "Rotation: " & Fix((Rotate Mod 360) * 100) / 100 & " deg"
    End Sub

    ''' <summary>
    ''' Selected items must always take the mouse, so sensitivity is recomputed whenever the
    ''' selection changes.
    ''' </summary>
    Friend Sub Ed_SelectionChanged(sender As Object, e As EventArgs) Handles _Editor_Selection.SelectionChanged
        UpdateMouseSense()
    End Sub

    Public ReadOnly Property AnimationVisuals As WPFControls.Collection(Of PathEditor) Implements IVisual.AnimationVisuals
        Get
            Return _AniamtionVisuals
        End Get
    End Property
    Friend _AniamtionVisuals As New WPFControls.Collection(Of PathEditor)

    Public Function GetEditDataItem(type As String) As Object Implements IVisual.GetEditDataItem
    End Function

    Public Function GetEditData() As Object() Implements IVisual.GetEditData
    End Function
    Public Function GetRuntimeByteData() As Byte() Implements IVisual.GetRuntimeByteData
    End Function
    Public Function GetRuntimeData() As EditToRunData Implements IVisual.GetRuntimeData
    End Function
    Public Function SetEditData(data() As Object) As Object Implements IVisual.SetEditData
    End Function
    Public Function WriteEditData(s As System.IO.Stream) As Object Implements IVisual.WriteEditData
    End Function
    ''' <summary>
    ''' Peeks the type key at the stream's current position and rewinds. The returned empty item can
    ''' then read its full record from the start. An unknown key gives Nothing.
    ''' </summary>
    Public Shared Function GetEditItemFromByteData(s As IO.Stream) As EditItem
        Dim pos As Long = s.Position
        Dim key As String = BytesToString(ReadMountData(s))
        s.Position = pos
        Select Case key
            Case "OBJ_EditRect"
                Return New EditRect
            Case "OBJ_EditText"
                Return New EditText
            Case "OBJ_EditShape"
                Return New EditShape
            Case "OBJ_EditLine"
                Return New EditLine
            Case "OBJ_EditInv"
                Return New EditInvesible
            Case "OBJ_EditVideo"
                Return New EditVideo
            Case Else
                Return Nothing
        End Select
    End Function

    Friend _IndicatorsList As New List(Of IndexIndicator)
    ''' <summary>
    ''' For each item with indicators, its on-screen size w decides the spacing d and the opacity.
    ''' Above 150 the values are 22 and 1. From 100 to 150 d rises linearly from 10 to 22, so 125
    ''' gives 16. From 50 to 100 d is 10 and the opacity fades from 0 to 1. At 50 or below they are
    ''' hidden. The indicators are sorted by transition number and laid out along the item's left
    ''' edge, offset sideways by d and turned to the edge.
    ''' </summary>
    Public Sub RefreshIndicators()
        For i = 0 To Children.Count - 1
            Dim Item = DirectCast(Children(i), EditItem)
            If Item.IndicatorsList.Count > 0 Then
                Dim w = (Item.ActualWidth + Item.ActualHeight) * 0.5 * Item.Scale * Scale
                Dim d As Double = 22
                Dim opac As Double = 1
                If w > 150 Then
                    d = 22
                    opac = 1
                ElseIf w > 100 Then
                    d = (22) - (12) * (1 - (w - 100) / 50)
                    opac = 1
                ElseIf w > 50 Then
                    d = 10
                    opac = (w - 50) / 50
                Else
                    d = 10
                    opac = 0
                End If

                Dim t As Transform = Item.TransformToVisual(Indicators)
                Dim p1 As Point = t.Transform(New Point(0, 0))
                Dim p2 As Point = t.Transform(New Point(0, 100))
                Dim r = WPFControls.Math2D.GetDistance(p1, p2)
                ' bo and Lo are the two edge points moved d units sideways, perpendicular to the
                ' edge, which gives the line the indicators are placed along.
                Dim bo As Point = WPFControls.Math2D.GetPointAt(p1, p2, 90, d / r)
                Dim Lo As Point = WPFControls.Math2D.GetPointAt(p2, p1, -90, d / r)
                Dim arr As IndexIndicator() = Item.IndicatorsList.ToArray
                Array.Sort(arr, AddressOf CompareIndicators)


                For j = 0 To arr.Count - 1
                    arr(j).Location = WPFControls.Math2D.GetPointAt(bo, j * d, Lo)
                    arr(j).Rotation = WPFControls.Math2D.GetAngle(bo, Lo) - 90
                    arr(j).Opacity = opac
                    ' Scale d/22 shrinks each indicator in step with the spacing.
                    arr(j).Scale = d / 22
                    If opac > 0 Then
                        arr(j).Visibility = Windows.Visibility.Visible
                    Else
                        arr(j).Visibility = Windows.Visibility.Collapsed
                    End If
                    arr(j).Adder.Location = WPFControls.Math2D.GetPointAt(p1, j * d, p2)
                    arr(j).Adder.Opacity = opac
                    ' Adders sit on the edge itself and show only while the frame holds the
                    ' transition editor.
                    If opac > 0 AndAlso ReferenceEquals(VFrame.Child, Editor.TransitionEditor) Then
                        arr(j).Adder.Visibility = Windows.Visibility.Visible
                    Else
                        arr(j).Adder.Visibility = Windows.Visibility.Collapsed
                    End If
                Next
            End If
        Next
        ' While the inline changer holds the mouse, the indicator being changed and its adder stay
        ' hidden.
        If Editor.TransitionEditor.IsVisible Then
            If Editor.TransitionEditor.InlineChanger.IsMouseCaptured Then
                Editor.TransitionEditor.IndicatorToChange.Visibility = Windows.Visibility.Collapsed
                Editor.TransitionEditor.IndicatorToChange.Adder.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub
    Function CompareIndicators(s1 As IndexIndicator, s2 As IndexIndicator) As Integer
        Return s1.Transition.Number.CompareTo(s2.Transition.Number)
    End Function

    ''' <summary>
    ''' Runs in the preview phase so a Shift-press starts a rubber band before any item reacts. It
    ''' is skipped when the frame has a child and no selection is visible. The band takes capture,
    ''' so its own MouseMove and MouseUp handlers follow the drag.
    ''' </summary>
    Private Sub RR_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            If Not IsKeyboardFocusWithin Then Focus()
            If Utility.IsShiftPressed AndAlso _
            Not IsMouseCaptureWithin Then
                'add a new selection rectangle
                If VFrame.Child IsNot Nothing AndAlso Not _
                   Editor.Selection.IsSelectionVisible() Then Exit Sub

                BAddSelection.Visibility = Windows.Visibility.Visible
                BsP1 = e.GetPosition(Me)
                BsP2 = BsP1
                BAddSelection.CaptureMouse()
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ends a pan; a plain click that did not move and was made without Ctrl clears the selection.
    ''' </summary>
    Private Sub RR_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            e.Handled = True
            If Not moved AndAlso Not Utility.IsCtrlPressed Then Editor.Selection.ClearSelection()
            moved = False
        End If
    End Sub
    ''' <summary>
    ''' While dragging with capture, the first position different from p counts as a move. With Ctrl
    ''' held the view turns about the control's centre, otherwise it pans by the pointer delta from
    ''' p.
    ''' </summary>
    Private Sub RR_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            If Not moved Then
                If p <> e.GetPosition(Me) Then moved = True
            End If
            If moved Then
                If Keyboard.IsKeyDown(Key.RightCtrl) OrElse Keyboard.IsKeyDown(Key.LeftCtrl) Then
                    'rotate around the middle of the view
                    Dim center As New Point(ActualWidth / 2, ActualHeight / 2)
                    ' The renderer point at the view centre: minus the translation, divided by
                    ' scale and rotated back by -Rotate.
                    Dim offset As New Point(-TransX, -TransY)
                    offset.X /= Scale
                    offset.Y /= Scale
                    offset = WPFControls.Math2D.GetPointAt(New Point(), offset, -Rotate, 1)
                    Dim lastAngle As Double = WPFControls.Math2D.GetAngle(center, Lp)
                    Dim angle As Double = WPFControls.Math2D.GetAngle(center, e.GetPosition(Back))
                    ' The change of angle about the centre between Lp and the pointer; the extra
                    ' 360 degrees leaves the visual angle the same.
                    angle += 360
                    angle -= lastAngle
                    Rotate = Rotate + angle
                    Dim rotated As New Point(offset.X * Scale, offset.Y * Scale)
                    rotated = WPFControls.Math2D.GetPointAt(New Point(0, 0), rotated, Rotate, 1)
                    rotated = rotated + New Point(ActualWidth / 2, ActualHeight / 2)
                    ' The translation is recomputed so the renderer point that was at the centre
                    ' stays there after turning.
                    Me.Trans = New Point(center.X - rotated.X, center.Y - rotated.Y)
                    IsLastRotate = True
                Else
                    If IsLastRotate Then
                        p = e.GetPosition(Me)
                        Lp = p
                        IsLastRotate = False
                    End If
                    Me.TransX = TransX + (e.GetPosition(Me).X - p.X)
                    Me.TransY = TransY + (e.GetPosition(Me).Y - p.Y)
                    p = e.GetPosition(Me)
                End If
                Lp = e.GetPosition(Me)
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub RR_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged

    End Sub
    Private Sub UserControl1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles UserControl1.Loaded

    End Sub

    Public Function Supports(key As Object) As Boolean Implements IVisual.Supports
    End Function

    Public Function vGet(key As Object) As Object Implements IVisual.vGet
    End Function

    Public Function vSet(key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object Implements IVisual.vSet
    End Function

    ''' <summary>
    ''' Corners of the rubber band in this control's coordinates; BsP1 is fixed at the press, BsP2
    ''' follows the pointer.
    ''' </summary>
    Dim BsP1, BsP2 As Point
    ''' <summary>
    ''' When the band loses capture, every child whose container geometry minus the band rectangle
    ''' is empty lies fully inside it. Those children are added to the existing selection and the
    ''' band is hidden. Every child must be an EditItem.
    ''' </summary>
    Private Sub BAddSelection_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles BAddSelection.IsMouseCapturedChanged
        If e.NewValue = False Then
            Dim rect As New Rect(BsP1, BsP2)
            Dim g As New RectangleGeometry(rect)
            Dim list As New List(Of IChild)
            For i As Integer = 0 To Children.Count - 1
                Dim gg = DirectCast(Children(i), EditItem).GetContainerGeometry(True)
                Dim c = Geometry.Combine(gg, g, GeometryCombineMode.Exclude, Nothing, 0.1, ToleranceType.Relative)
                If c Is Nothing OrElse c.Figures Is Nothing OrElse c.Figures.Count = 0 Then
                    list.Add(DirectCast(Children(i), IChild))
                End If
            Next
            Editor.Selection.Add(list.ToArray())
            BAddSelection.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    Private Sub BAddSelection_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles BAddSelection.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso BAddSelection.IsMouseCaptured = True Then
            BsP2 = e.GetPosition(Me)

            ' Rect orders the corners, so dragging up or left still gives a positive size for the
            ' band.
            Dim rect As New Rect(BsP1, BsP2)
            BAddSelection.Margin = New Thickness(rect.Left, rect.Top, 0, 0)

            BAddSelection.Width = rect.Width
            BAddSelection.Height = rect.Height

            e.Handled = True
        End If
    End Sub

    Private Sub BAddSelection_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles BAddSelection.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso BAddSelection.IsMouseCaptured Then
            ' Releasing capture triggers the capture-changed handler above, which does the
            ' selecting.
            BAddSelection.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    Private Sub Renderer_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Renderer.PreviewMouseDown
    End Sub

    Public Function ReadEditData(stream As System.IO.Stream) As Object Implements IVisual.ReadEditData
    End Function

    Private Sub RR_IsStylusCaptureWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsStylusCaptureWithinChanged

    End Sub

    ''' <summary>
    ''' On becoming visible the control takes focus and lays the indicators out again for the
    ''' current view.
    ''' </summary>
    Private Sub RR_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            Me.Focus()
            RefreshIndicators()
        End If
    End Sub
End Class
