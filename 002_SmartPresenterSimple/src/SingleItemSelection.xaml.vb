' A WPF control that draws handles around the single selected item and turns mouse drags on them
' into moving, uniform scaling, rotating and one-sided resizing of that item through
' Editor.Selection. Each gesture follows the same path: a left press captures the mouse, each move
' updates the VRect preview and calls the matching *OneByMouse method, and losing capture calls
' the End* method. The End* method fills a ChangeCollection, which is passed to
' ChangeManager.AddDone only if it is not empty. LastRect, set by SetRect, is the baseline that
' scale, rotate and resize measure from. STrans and SRotation hold the in-progress translation and
' rotation, and Rotate holds the item's base rotation. A DispatcherTimer pans the editor while a
' move drag sits near an edge, and SetToolBarPosition keeps the EditorFunctions toolbar above the
' rotated rectangle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WPFControls

Public Class SingleItemSelection

    ''' <summary>
    ''' Used only for tracing: writes every changed dependency property's new value and the parent's
    ''' type to the debug output.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        Debug.WriteLine(If(GetValue(e.Property) IsNot Nothing, GetValue(e.Property).ToString, ""), e.Property.Name)
        Debug.WriteLine(If(Parent IsNot Nothing, Parent.GetType.ToString, ""))
    End Sub

    ''' <summary>
    ''' Tracing only: writes VRect's new size to the debug output.
    ''' </summary>
    Private Sub VRect_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles VRect.SizeChanged
        Debug.WriteLine(e.NewSize.ToString)
    End Sub

    ''' <summary>
    ''' Wrapper passed to the constructor; its inner Editor raises Transformed and pans, while
    ''' Selection and ChangeManager receive every gesture made here.
    ''' </summary>
    Friend WithEvents Editor As Editor

    ''' <summary>
    ''' Autoscroll timer: every 10 ms Tim_Tick pans the editor by 2 units, so a held edge drag
    ''' scrolls about 200 units per second.
    ''' </summary>
    Friend WithEvents Tim As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}

    ''' <summary>
    ''' Autoscroll direction set by SelectionRect_MouseMove and read by Tim_Tick: 0 stop, 1 top, 2
    ''' top-right, 3 right, 4 bottom-right, 5 bottom, 6 bottom-left, 7 left, 8 top-left.
    ''' </summary>
    Private TEDirection As Double

    Private STrans As TranslateTransform
    Private Rotate As RotateTransform           'Rotate the image
    Private SRotation As RotateTransform        'Rotate the controls

    ''' <summary>
    ''' The handler is attached to newEditor.Editor.Transformed here and is not detached anywhere in
    ''' this class.
    ''' </summary>
    Sub New(newEditor As Editor)
        MyBase.New()

        ' Dieser Aufruf ist für die Designerunterstützung erforderlich.
        InitializeComponent()
        Me.Editor = newEditor
        AddHandler newEditor.Editor.Transformed, AddressOf Editor_Transformed

        'References to the actual Transformobjects in the XAML
        Dim tg = DirectCast(Me.Resources("Transform_Group"), TransformGroup)
        ' Taken by index, so the XAML group must keep the order Rotate, SRotation, STrans or these
        ' casts fail.
        Rotate = DirectCast(tg.Children(0), RotateTransform)
        SRotation = DirectCast(tg.Children(1), RotateTransform)
        STrans = DirectCast(tg.Children(2), TranslateTransform)
    End Sub

    'Called when image is rotated, scaled etc outside, most used to ensure the selectionmirror is positioned correctly
    Friend Sub Editor_Transformed(sender As Object, e As EventArgs)
        ' A hidden selection ignores transformations; SingleItemSelection_IsVisibleChanged and
        ' Me_SizeChanged resync it later.
        If IsVisible = False Then Exit Sub

        ' Three cases: during a rotation drag the rectangle is rebuilt but the live angle is kept;
        ' with no drag it is simply refreshed; otherwise a move drag is active and its offset is
        ' recomputed from the current mouse position, as in SelectionRect_MouseMove.
        If IsRotationCaptured() Then
            ' SetRect(rect) zeroes SRotation, so the in-progress angle is saved and put back
            ' afterwards.
            Dim curAngle As Double = SRotation.Angle
            SetRect(Editor.Selection.GetBackSelectionRect(True))
            SRotation.Angle = curAngle
            SetToolBarPosition()
            Exit Sub
        ElseIf IsMouseCaptured = False Then
            'reloadselectionmirror
            Editor.Selection.RefreshSelection()
            SetToolBarPosition()
            Exit Sub
        End If


        'Calculate Position
        Dim mp = Mouse.GetPosition(Me)

        ' Clamp the mouse to this control so dragging outside it cannot push the item beyond the
        ' visible area.
        If mp.X > ActualWidth Then mp.X = ActualWidth
        If mp.Y > ActualHeight Then mp.Y = ActualHeight
        If mp.X < 0 Then mp.X = 0
        If mp.Y < 0 Then mp.Y = 0


        ' The translation is cleared and layout forced first, so TransformToVisual reports VRect's
        ' untranslated place; the new translation is then mouse minus grab point.
        STrans.X = 0
        STrans.Y = 0
        VRect.UpdateLayout()

        Dim trans As GeneralTransform = VRect.TransformToVisual(Me)

        ' RelativeP is the grab point as a fraction of VRect's size. For example, grabbing at
        ' (30,10) on a 120x40 rectangle gives (0.25,0.25), which finds the same spot even if the
        ' size has changed.
        Dim x = trans.Transform(New Point(RelativeP.X * VRect.ActualWidth, RelativeP.Y * VRect.ActualHeight))

        x = mp - x

        ' Shift locks the move to one axis. An offset within 45 degrees of horizontal (below 45,
        ' above 315, or between 135 and 225) keeps only X, otherwise only Y; an offset of (10,-3)
        ' lies near 0 degrees, so it moves 10 horizontally.
        If Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift) Then
            Dim angle = Math2D.GetAngle(New Point, New Point(x.X, x.Y))

            If angle > 315 OrElse angle < 45 OrElse (angle > 135 AndAlso angle < 225) Then
                STrans.X = x.X
                STrans.Y = 0
            Else
                STrans.X = 0
                STrans.Y = x.Y
            End If
        Else
            STrans.X = x.X
            STrans.Y = x.Y
        End If

        ' Measure again after translating; the moved VRect center in this control's coordinates is
        ' what TransOneByMouse receives.
        VRect.UpdateLayout()
        trans = VRect.TransformToVisual(Me)

        Dim c = trans.Transform(New Point(VRect.ActualWidth / 2, VRect.ActualHeight / 2))

        Editor.Selection.TransOneByMouse(c)
        ' Passes True as the cache flag to GetAvailableFriendAt, where the mouse-move path passes
        ' False.
        SetParentRectPosition(True)
        SetToolBarPosition()
    End Sub

    ''' <summary>
    ''' Rectangle given to the latest SetRect; its Center, Size and Rotation are the fixed baseline
    ''' for the scale, rotate and resize drags.
    ''' </summary>
    Public LastRect As CRect

    Public Sub SetRect(rect As CRect)
        SetRect(rect, True)
    End Sub

    ''' <summary>
    ''' With zeroValues True, any in-progress rotation and translation are cleared so VRect shows
    ''' rect exactly; False keeps them applied on top.
    ''' </summary>
    Public Sub SetRect(rect As CRect, zeroValues As Boolean)
        If zeroValues Then
            SRotation.Angle = 0
            STrans.X = 0
            STrans.Y = 0
        End If

        LastRect = rect

        'Set itemhandler rect
        Rotate.Angle = rect.Rotation

        ' VRect is placed by its top-left margin; center (100,50) with size 40x20 gives left 80
        ' and top 40, and the rotation is applied separately through Rotate.
        VRect.Margin = New Thickness(rect.Center.X - rect.Size.Width / 2, rect.Center.Y - rect.Size.Height / 2, 0, 0)
        VRect.Width = rect.Size.Width
        VRect.Height = rect.Size.Height

        ' Selection.SelectedItems must hold at least one item here.
        EditorFunctions.SetChild(Editor.Selection.SelectedItems(0))
        EditorFunctions.UpdateLayout()

        SetToolBarPosition()
        ' RefreshLock reads Selection.First, so it runs after the child and layout are set.
        RefreshLock()
    End Sub


    ''' <summary>
    ''' When the first selected item has a locked parent, the side rotation bars and G elements
    ''' collapse and the corner scale and edge resize handles stop taking hits, leaving only moving;
    ''' otherwise everything is restored. CType requires Selection.First to convert to EditItem.
    ''' </summary>
    Friend Sub RefreshLock()
        If CType(Editor.Selection.First, EditItem).HasLockedParent() Then
            VBottom.Visibility = Visibility.Collapsed
            VRight.Visibility = Visibility.Collapsed
            VLeft.Visibility = Visibility.Collapsed
            VTop.Visibility = Visibility.Collapsed

            GBottom.Visibility = Visibility.Collapsed
            GRight.Visibility = Visibility.Collapsed
            GLeft.Visibility = Visibility.Collapsed
            GTop.Visibility = Visibility.Collapsed

            VTopLeft.IsHitTestVisible = False
            VTopRight.IsHitTestVisible = False
            VBottomLeft.IsHitTestVisible = False
            VBottomRight.IsHitTestVisible = False

            TLeft.IsHitTestVisible = False
            TTop.IsHitTestVisible = False
            TRight.IsHitTestVisible = False
            TBottom.IsHitTestVisible = False
        Else
            VBottom.Visibility = Visibility.Visible
            VRight.Visibility = Visibility.Visible
            VLeft.Visibility = Visibility.Visible
            VTop.Visibility = Visibility.Visible

            GBottom.Visibility = Visibility.Visible
            GRight.Visibility = Visibility.Visible
            GLeft.Visibility = Visibility.Visible
            GTop.Visibility = Visibility.Visible

            VTopLeft.IsHitTestVisible = True
            VTopRight.IsHitTestVisible = True
            VBottomLeft.IsHitTestVisible = True
            VBottomRight.IsHitTestVisible = True

            TLeft.IsHitTestVisible = True
            TTop.IsHitTestVisible = True
            TRight.IsHitTestVisible = True
            TBottom.IsHitTestVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Maps p from this control's coordinates into SGrid's, then tests SGrid's bounds; the "- 1"
    ''' excludes the last pixel, so x = 99.5 on a 100-wide grid counts as outside.
    ''' </summary>
    Public Function IsPointOverSelection(p As Point) As Boolean
        Dim trans = TransformToVisual(SGrid)
        p = trans.Transform(p)

        If p.X < 0 Or p.Y < 0 Or p.X > SGrid.ActualWidth - 1 Or p.Y > SGrid.ActualHeight - 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub SingleItemSelection_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The toolbar is placed again on becoming visible, since its position depends on laid-out
        ' sizes.
        If e.NewValue = True Then SetToolBarPosition()
    End Sub

    ''' <summary>
    ''' Mouse position in this control when move capture begins; autoscroll compares it with the
    ''' current mouse to tell which way the drag is heading.
    ''' </summary>
    Public CaptureP As Point
    ''' <summary>
    ''' Grab point as a fraction of VRect's width and height, set when move capture begins.
    ''' </summary>
    Public RelativeP As Point

#Region "Selectionnetangle"


    ''' <summary>
    ''' Move-drag handler. Autoscroll applies only to a control wider or taller than 80, because
    ''' otherwise the two 40-pixel edge bands would cover all of it.
    ''' </summary>
    Private Sub SelectionRect_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Dim mp = e.GetPosition(Me)

        If mp.X > ActualWidth Then mp.X = ActualWidth
        If mp.Y > ActualHeight Then mp.Y = ActualHeight
        If mp.X < 0 Then mp.X = 0
        If mp.Y < 0 Then mp.Y = 0

        If IsMouseCaptured Then
            Dim runTimer = False

            ' Horizontal band: right sets 3 and left sets 7, reset to 0 unless the mouse is
            ' further toward that edge than the capture point.
            If ActualWidth > 80 Then
                If mp.X > ActualWidth - 40 Then
                    TEDirection = 3

                    If CaptureP.X >= mp.X Then TEDirection = 0

                    runTimer = True
                ElseIf mp.X < 40 Then
                    TEDirection = 7

                    If CaptureP.X <= mp.X Then TEDirection = 0

                    runTimer = True
                Else
                    TEDirection = 0
                End If
            End If


            ' A vertical band counts only when moving toward it and merges with the horizontal
            ' code. For example, capture at (200,200) and mouse at (390,385) in a 400x400 control
            ' gives 3, then 4, so Tim_Tick pans diagonally.
            If ActualHeight > 80 Then
                If mp.Y > ActualHeight - 40 Then
                    If CaptureP.Y < mp.Y Then
                        If TEDirection = 0 Then TEDirection = 5
                        If TEDirection = 3 Then TEDirection = 4
                        If TEDirection = 7 Then TEDirection = 6

                        runTimer = True
                    End If
                ElseIf mp.Y < 40 Then
                    If CaptureP.Y > mp.Y Then
                        If TEDirection = 0 Then TEDirection = 1
                        If TEDirection = 3 Then TEDirection = 2
                        If TEDirection = 7 Then TEDirection = 8

                        runTimer = True
                    End If
                End If
            End If

            ' Every move re-decides whether the timer runs, so leaving the bands stops it.
            Tim.IsEnabled = runTimer
        End If

        ' Same offset computation as in Editor_Transformed; both must stay in step, or a timer pan
        ' and a mouse move would place the item differently.
        If IsMouseCaptured AndAlso e.LeftButton = MouseButtonState.Pressed Then
            STrans.X = 0
            STrans.Y = 0
            VRect.UpdateLayout()
            Dim trans As GeneralTransform = VRect.TransformToVisual(Me)


            Dim x = trans.Transform(New Point(RelativeP.X * VRect.ActualWidth, RelativeP.Y * VRect.ActualHeight))
            x = mp - x

            If Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift) Then
                Dim angle = Math2D.GetAngle(New Point, New Point(x.X, x.Y))

                If angle > 315 OrElse angle < 45 OrElse (angle > 135 AndAlso angle < 225) Then
                    STrans.X = x.X
                    STrans.Y = 0
                Else
                    STrans.X = 0
                    STrans.Y = x.Y
                End If
            Else
                STrans.X = x.X
                STrans.Y = x.Y
            End If

            VRect.UpdateLayout()

            trans = VRect.TransformToVisual(Me)

            Dim c = trans.Transform(New Point(VRect.ActualWidth / 2, VRect.ActualHeight / 2))

            Editor.Selection.TransOneByMouse(c)
            SetParentRectPosition(False)
            SetToolBarPosition()
            e.Handled = True

        End If
    End Sub

    Private Sub SelectionRect_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If IsMouseCaptured AndAlso e.ChangedButton = MouseButton.Left Then
            ' Releasing capture raises IsMouseCapturedChanged, where the move is committed.
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Last parent target found by SetParentRectPosition during a move; on release the item is
    ''' added to it if the editor accepts it.
    ''' </summary>
    Friend _LastAvailableFriend As IVisual

    ''' <summary>
    ''' Fires on both gaining and losing capture. Gaining records the grab data, hides the outer
    ''' rectangle and toolbar, and shows the CParent outline; losing commits the move.
    ''' </summary>
    Private Sub SelectionRect_IsMouseCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue Then
            If Editor.Selection.SelectedItems.Count > 0 Then Editor.Editor.CacheGeometries(Editor.Selection.First)
            CaptureP = Mouse.GetPosition(Me)
            RelativeP = Mouse.GetPosition(VRect)
            RelativeP.X /= VRect.ActualWidth
            RelativeP.Y /= VRect.ActualHeight
            ORect.Opacity = 0
            EditorFunctions.Visibility = Visibility.Hidden
            CParent.Visibility = Visibility.Visible
        Else
            ' The move and any reparenting share one ChangeCollection, so AddDone records them as
            ' a single change.
            Dim cc As New ChangeCollection

            Editor.Selection.EndTransOneByMouse(cc)

            Dim it = Editor.Selection.SelectedItems(0)
            If Editor.Editor.CanChangeParent(it) AndAlso Editor.Editor.IsValidFriendParentValue(_LastAvailableFriend) Then Editor.Editor.AddFriendToParent(it, _LastAvailableFriend, cc)

            ORect.Opacity = 1
            EditorFunctions.Visibility = Visibility.Visible
            CParent.Visibility = Visibility.Collapsed

            If cc.Count > 0 Then Editor.ChangeManager.AddDone(cc)
        End If

        ' The timer stops on both gaining and losing capture, so autoscroll never outlives a drag.
        Tim.Stop()
    End Sub
#End Region

    Private Sub Me_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Rebuilds the selection when the control is resized while shown.
        If IsVisible Then Editor.Selection.RefreshSelection()
    End Sub

    ''' <summary>
    ''' With Ctrl held, the item's current ParentFriend is outlined and kept as the target;
    ''' otherwise the friend found at the item is outlined and becomes the target used on release.
    ''' </summary>
    Friend Sub SetParentRectPosition(cache As Boolean)
        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            CParent.Data = Editor.Editor.GetBoundGeometry(Editor.Selection.First.ParentFriend)
            _LastAvailableFriend = Editor.Selection.First.ParentFriend
        Else
            Dim cp = Editor.Selection.SelectedItems(0).GetCenter
            Dim availableFriend As Visual = Editor.Editor.GetAvailableFriendAt(Editor.Selection.SelectedItems(0), cache)
            _LastAvailableFriend = availableFriend

            Dim geo = Editor.Editor.GetBoundGeometry(availableFriend)
            CParent.Data = geo
        End If
    End Sub

    ''' <summary>
    ''' Press position in the pressed handle's own coordinates, shared by the corner, rotation and
    ''' resize handlers; the resize drags measure mouse travel from it.
    ''' </summary>
    Private p As Point

    Private Sub Corner_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VTopLeft.MouseDown, VTopRight.MouseDown, _
                                                                    VBottomLeft.MouseDown, VBottomRight.MouseDown

        ' Only the left button starts a corner drag; capture goes to the handle itself, so its own
        ' MouseMove and MouseUp receive the drag.
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(sender)
            Editor.Selection.LoadOnlySelection()
            sender.CaptureMouse()
            e.Handled = True
        End If
    End Sub

#Region "RotationCorners"




    Private Sub Corner_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VTopLeft.MouseUp, VTopRight.MouseUp, _
                                                                    VBottomLeft.MouseUp, VBottomRight.MouseUp

        If Not (e.ChangedButton = MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub
        sender.ReleaseMouseCapture()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only losing capture commits the scale through EndScaleOneByMouse; gaining it does nothing
    ''' but stop the timer.
    ''' </summary>
    Private Sub Corner_IsMouseCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles VTopLeft.IsMouseCapturedChanged, VTopRight.IsMouseCapturedChanged, _
                                                                    VBottomLeft.IsMouseCapturedChanged, VBottomRight.IsMouseCapturedChanged
        If Not e.NewValue Then
            Dim cc As New ChangeCollection
            Editor.Selection.EndScaleOneByMouse(cc)
            If cc.Count > 0 Then Editor.ChangeManager.AddDone(cc)
        End If
        Tim.Stop()
    End Sub


    ''' <summary>
    ''' Uniform scale about LastRect.Center. The mouse distance from the center is projected onto
    ''' the dragged corner's diagonal: angleMX is the mouse direction in the unrotated frame,
    ''' anglePX is the corner's diagonal direction, and the cosine of their difference gives the
    ''' projected length.
    ''' </summary>
    Private Sub Corner_MouseMove(sender As Object, e As MouseEventArgs) Handles VTopLeft.MouseMove, VTopRight.MouseMove, _
                                                                    VBottomLeft.MouseMove, VBottomRight.MouseMove

        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.IsMouseCaptured) Then Exit Sub

        'Calc origin position
        Dim ap = e.GetPosition(sender)
        Dim mp = e.GetPosition(Me)

        Dim dist = Math2D.GetDistance(LastRect.Center, mp)
        Dim angleMX As Double
        Dim anglePX As Double

        If sender Is VTopLeft Then
            angleMX = Math2D.GetAngle(LastRect.Center, mp) - LastRect.Rotation
            anglePX = Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / Math.PI + 180
        ElseIf sender Is VTopRight Then
            angleMX = Math2D.GetAngle(LastRect.Center, mp) - LastRect.Rotation
            anglePX = -Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / Math.PI
        ElseIf sender Is VBottomLeft Then
            angleMX = Math2D.GetAngle(LastRect.Center, mp) - LastRect.Rotation - 180
            anglePX = -Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / Math.PI
        ElseIf sender Is VBottomRight Then
            angleMX = Math2D.GetAngle(LastRect.Center, mp) - LastRect.Rotation
            anglePX = Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / Math.PI
        End If

        Dim angle = angleMX - anglePX

        Dim diagonal = Math2D.GetDistance(New Point, New Point(LastRect.Size.Width, LastRect.Size.Height)) / 2
        Dim length = dist * Math.Cos(angle * Math.PI / 180)

        ' The 10 offset means a mouse on the diagonal 60 from the center of an 80x60 rectangle
        ' (half-diagonal 50) gives length 50 and scale 1, so the size is unchanged.
        length -= 10

        If length < diagonal Then
            ' A projection between -5 and 5 becomes 5, so the scale never reaches zero.
            If length < 5 And length > -5 Then length = 5
        End If

        Dim sx = length / diagonal

        ' A negative projection means the mouse passed the center; taking its absolute value makes
        ' the item grow again instead of flipping.
        If sx < 0 Then sx = -sx

        Dim ns As New Size(LastRect.Size.Width * sx, LastRect.Size.Height * sx)

        VRect.Width = ns.Width
        VRect.Height = ns.Height
        ' Keeps the center fixed: 80x60 at scale 1.5 becomes 120x90 with its top-left at the
        ' center minus (60,45).
        VRect.Location = New Point(LastRect.Center.X - ns.Width / 2, LastRect.Center.Y - ns.Height / 2)
        Editor.Selection.ScaleOneByMouse(LastRect.Center, sx)

        SetToolBarPosition()
        e.Handled = True
    End Sub


#End Region

#Region "VRectCorners"

    ''' <summary>
    ''' A rotation is in progress while any of the four side bars holds capture; Editor_Transformed
    ''' uses this to keep the live angle.
    ''' </summary>
    Friend Function IsRotationCaptured() As Boolean
        If VRight.IsMouseCaptured OrElse VLeft.IsMouseCaptured OrElse VBottom.IsMouseCaptured OrElse VTop.IsMouseCaptured Then Return True
        Return False
    End Function

    Private Sub VRight_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VRight.MouseDown, VLeft.MouseDown, VBottom.MouseDown, VTop.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(sender)
            Editor.Selection.LoadOnlySelection()
            sender.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rotation drag: the angle is the mouse direction from the center minus the base rotation,
    ''' less each bar's resting direction (right 0, bottom 90, left 180, top 270), so pressing
    ''' without moving gives about 0.
    ''' </summary>
    Private Sub VRight_MouseMove(sender As Object, e As MouseEventArgs) Handles VRight.MouseMove, VLeft.MouseMove, VBottom.MouseMove, VTop.MouseMove
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.IsMouseCaptured) Then Exit Sub
        Dim mp = e.GetPosition(Me)
        Dim angle = Math2D.GetAngle(LastRect.Center, mp) - LastRect.Rotation

        If sender Is VLeft Then
            angle -= 180
        ElseIf sender Is VTop Then
            angle -= 270
        ElseIf sender Is VBottom Then
            angle -= 90
        End If

        ' VB Mod keeps the dividend's sign, so -30 stays -30 and then becomes 330, keeping the
        ' angle in [0,360).
        angle = angle Mod 360
        If angle < 0 Then angle += 360
        Editor.Selection.RotateOneByMouse(LastRect.Center, angle)
        ' Only the preview rotation changes here; Rotate keeps the base angle until the commit.
        SRotation.Angle = angle
        SetToolBarPosition()

        e.Handled = True
    End Sub

    Private Sub VRight_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VRight.MouseUp, VLeft.MouseUp, VTop.MouseUp, VBottom.MouseUp
        If Not (e.ChangedButton = MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub
        sender.ReleaseMouseCapture()
        e.Handled = True
    End Sub

    Private Sub VRight_IsMouseCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles VRight.IsMouseCapturedChanged,
        VTop.IsMouseCapturedChanged, VLeft.IsMouseCapturedChanged, VBottom.IsMouseCapturedChanged
        If Not e.NewValue Then
            Dim cc As New ChangeCollection
            ' Commits using the final preview angle still held in SRotation, around the same
            ' LastRect center.
            Editor.Selection.EndRotateOneByMouse(LastRect.Center, SRotation.Angle, cc)
            If cc.Count > 0 Then Editor.ChangeManager.AddDone(cc)
        End If
        Tim.Stop()
    End Sub

#End Region


    ''' <summary>
    ''' ORect follows VRect with a 30 margin on every side; VRect at (80,40) sized 40x20 gives ORect
    ''' at (50,10) sized 100x80.
    ''' </summary>
    Private Sub VRect_LayoutRectChanged(sender As Object, e As System.EventArgs) Handles VRect.LayoutRectChanged
        Dim sf As Double = 30

        ORect.Margin = New Thickness(VRect.Margin.Left - sf, VRect.Margin.Top - sf, 0, 0)
        ORect.Width = VRect.ActualWidth + sf * 2
        ORect.Height = VRect.ActualHeight + sf * 2
    End Sub

    Private Sub VBottom_MouseEnter(sender As Object, e As MouseEventArgs) Handles VBottom.MouseEnter, VLeft.MouseEnter, VRight.MouseEnter, VTop.MouseEnter
        ' Side rotation bars stay faint at 0.1 opacity until hovered.
        DirectCast(sender, Border).Opacity = 1
    End Sub

    Private Sub VBottom_MouseLeave(sender As Object, e As MouseEventArgs) Handles VBottom.MouseLeave, VLeft.MouseLeave, VRight.MouseLeave, VTop.MouseLeave
        DirectCast(sender, Border).Opacity = 0.1
    End Sub

    Private Sub T_IsMouseCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles TTop.IsMouseCapturedChanged, TRight.IsMouseCapturedChanged, TLeft.IsMouseCapturedChanged, TBottom.IsMouseCapturedChanged

        ' Only losing capture commits the resize through EndSizeOneByMouse.
        If Not e.NewValue Then
            Dim cc As New ChangeCollection
            Editor.Selection.EndSizeOneByMouse(cc)
            If cc.Count > 0 Then Editor.ChangeManager.AddDone(cc)
        End If
        Tim.Stop()
    End Sub

    ''' <summary>
    ''' An edge on a locked axis (height for top and bottom, width for left and right) swallows the
    ''' press without capturing, so no resize starts.
    ''' </summary>
    Private Sub T_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TTop.MouseDown, TRight.MouseDown, TLeft.MouseDown, TBottom.MouseDown
        If Editor.Selection.First.CanChangeHeight() = False AndAlso _
            ((sender Is TTop OrElse TBottom Is sender)) Then
            e.Handled = True
        ElseIf Editor.Selection.First.CanChangeWidth() = False AndAlso
               ((sender Is TLeft OrElse TRight Is sender)) Then
            e.Handled = True
        ElseIf e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(sender)
            Editor.Selection.LoadOnlySelection()
            sender.CaptureMouse()
            e.Handled = True
        End If
    End Sub

#Region "TRectEdges"

    ''' <summary>
    ''' Right-edge resize. Mouse travel in the handle's coordinates is added to the current
    ''' VRect.Width, never below 0.
    ''' </summary>
    Private Sub TRight_MouseMove(sender As Object, e As MouseEventArgs) Handles TRight.MouseMove

        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.ismousecaptured) Then Exit Sub

        'Calc origin position
        Dim mp = e.GetPosition(sender)

        Dim dist = mp.X - p.X
        Dim newWidth = Math.Max(0, VRect.Width + dist)
        VRect.Width = newWidth
        Dim sx = newWidth - LastRect.Size.Width
        ' The center moves by half the growth along the rotated width axis, keeping the left edge
        ' in place; 100 growing to 140 moves the center 20 along Rotation.
        Dim c = Math2D.GetPointAt(LastRect.Center, sx / 2, LastRect.Rotation)
        VRect.Location = New Point(c.X - newWidth / 2, c.Y - LastRect.Size.Height / 2)
        ' The factor is new width over LastRect width; a zero-width LastRect gives 0 instead of
        ' dividing by zero.
        Editor.Selection.SizeOneByMouse(c, New Size(If(LastRect.Size.Width = 0, 0, newWidth / LastRect.Size.Width), 1))

        SetToolBarPosition()
        e.Handled = True

    End Sub

    Private Sub T_MouseEnter(sender As Object, e As MouseEventArgs) Handles TTop.MouseEnter, TLeft.MouseEnter, TRight.MouseEnter, TBottom.MouseEnter

        If Editor.Selection.First.CanChangeHeight() = False AndAlso _
            ((sender Is TTop OrElse TBottom Is sender)) Then
            e.Handled = True
            sender.Cursor = Cursors.Arrow
        ElseIf Editor.Selection.First.CanChangeWidth() = False AndAlso
              ((sender Is TLeft OrElse TRight Is sender)) Then
            e.Handled = True
            sender.Cursor = Cursors.Arrow
        Else
            ' Allowed edges get a resize cursor: vertical for top and bottom, horizontal for left
            ' and right; locked edges show an arrow.
            sender.Cursor = If(sender Is TTop OrElse TBottom Is sender, Cursors.SizeNS, Cursors.SizeWE)
        End If
    End Sub

    ''' <summary>
    ''' Bottom-edge resize: the same method as the right edge, with the center moving along Rotation
    ''' + 90 and only the height factor changing.
    ''' </summary>
    Private Sub TBottom_MouseMove(sender As Object, e As MouseEventArgs) Handles TBottom.MouseMove
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.ismousecaptured) Then Exit Sub

        Dim dist = e.GetPosition(sender).Y - p.Y
        Dim hight = Math.Max(0, VRect.Height + dist)
        VRect.Height = hight
        Dim sX = hight - LastRect.Size.Height
        Dim c = Math2D.GetPointAt(LastRect.Center, sX / 2, LastRect.Rotation + 90)
        VRect.Location = New Point(c.X - LastRect.Size.Width / 2, c.Y - hight / 2)
        Editor.Selection.SizeOneByMouse(c, New Size(1, hight / LastRect.Size.Height))

        SetToolBarPosition()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Left-edge resize: moving right shrinks the width, so travel is subtracted, and the center
    ''' moves along Rotation + 180 to keep the right edge in place.
    ''' </summary>
    Private Sub TLeft_MouseMove(sender As Object, e As MouseEventArgs) Handles TLeft.MouseMove
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.ismousecaptured) Then Exit Sub
        Dim mp = e.GetPosition(sender)

        Dim dist = mp.X - p.X
        Dim newWidth = Math.Max(0, VRect.Width - dist)
        VRect.Width = newWidth
        Dim sX = newWidth - LastRect.Size.Width
        Dim c = Math2D.GetPointAt(LastRect.Center, sX / 2, LastRect.Rotation + 180)
        VRect.Location = New Point(c.X - newWidth / 2, c.Y - LastRect.Size.Height / 2)
        Editor.Selection.SizeOneByMouse(c, New Size(newWidth / LastRect.Size.Width, 1))

        SetToolBarPosition()

        e.Handled = True
    End Sub


    ''' <summary>
    ''' Top-edge resize also re-checks the height lock on each move, and its center moves along
    ''' Rotation + 270.
    ''' </summary>
    Private Sub TTop_MouseMove(sender As Object, e As MouseEventArgs) Handles TTop.MouseMove

        If Not Editor.Selection.First.CanChangeHeight Then Exit Sub
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.ismousecaptured) Then Exit Sub

        Dim mp = e.GetPosition(sender)

        Dim dist = mp.Y - p.Y
        Dim hight = Math.Max(0, VRect.Height - dist)
        VRect.Height = hight
        Dim sX = hight - LastRect.Size.Height
        Dim c = Math2D.GetPointAt(LastRect.Center, sX / 2, LastRect.Rotation + 270)
        VRect.Location = New Point(c.X - LastRect.Size.Width / 2, c.Y - hight / 2)
        Editor.Selection.SizeOneByMouse(c, New Size(1, hight / LastRect.Size.Height))

        SetToolBarPosition()

        e.Handled = True
    End Sub

    Private Sub T_MouseUp(sender As System.Object, e As MouseButtonEventArgs) Handles TBottom.MouseUp, TRight.MouseUp, TTop.MouseUp, TLeft.MouseUp
        If Not (e.ChangedButton = MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub
        sender.ReleaseMouseCapture()
        e.Handled = True
    End Sub

#End Region


    ''' <summary>
    ''' Forces layout, then takes VRect's four corners in Content's coordinates, so the preview
    ''' translation, scale and rotation are included.
    ''' </summary>
    Public Sub SetToolBarPosition()
        Me.UpdateLayout()
        VRect.UpdateLayout()
        Dim trans = VRect.TransformToVisual(Content)
        Dim points(3) As Point


        points(0) = trans.Transform(New Point(0, 0))
        points(1) = trans.Transform(New Point(VRect.ActualWidth, 0))
        points(2) = trans.Transform(New Point(VRect.ActualWidth, VRect.ActualHeight))
        points(3) = trans.Transform(New Point(0, VRect.ActualHeight))

        ' Total angle normalized to [0,360); adding 360 between the two Mods handles negatives, so
        ' -30 becomes 330.
        Dim an As Double = SRotation.Angle + Rotate.Angle
        an = an Mod 360
        an += 360
        an = an Mod 360
        Dim tolerance As Double = 10
        Dim p As Point

        ' Each quadrant picks the corner that currently lies uppermost, then shifts half the
        ' toolbar width toward one side of that quadrant's diagonal, with a 10-degree dead zone
        ' around it.
        If an < 90 Then
            p = points(0)

            If an < 45 - tolerance Then p.X += (EditorFunctions.ActualWidth / 2)
            If an > 45 + tolerance Then p.X -= (EditorFunctions.ActualWidth / 2)

        ElseIf an < 180 Then
            p = points(3)

            If an < 135 - tolerance Then p.X += (EditorFunctions.ActualWidth / 2)
            If an > 135 + tolerance Then p.X -= (EditorFunctions.ActualWidth / 2)

        ElseIf an < 270 Then
            p = points(2)

            If an < 225 - tolerance Then p.X += (EditorFunctions.ActualWidth / 2)
            If an > 225 + tolerance Then p.X -= (EditorFunctions.ActualWidth / 2)
        Else
            p = points(1)

            If an < 315 - tolerance Then p.X += (EditorFunctions.ActualWidth / 2)
            If an > 315 + tolerance Then p.X -= (EditorFunctions.ActualWidth / 2)
        End If

        ' Centers the toolbar on p, lifts it by its own height plus 30, and clamps it into the
        ' control. At angle 20 with a 100-wide toolbar, p.X gains 50 and then loses 50, so the
        ' left edge sits on the corner.
        p = New Point(Math.Min(ActualWidth - EditorFunctions.ActualWidth, Math.Max(0, p.X - (EditorFunctions.ActualWidth / 2))),
                      Math.Max(0, p.Y - EditorFunctions.ActualHeight - 30))

        ' Whole coordinates plus 0.5 put the toolbar on half-pixel positions; this local p shadows
        ' the field p used by the handle drags.
        EditorFunctions.Location = New Point(Fix(p.X) + 0.5, Fix(p.Y) + 0.5)
    End Sub

#Region "DispatcherTimer"

    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles Tim.Tick
        ' Stops as soon as the control is no longer visible, so a hidden selection never keeps
        ' panning.
        If Visibility <> Windows.Visibility.Visible Then
            Tim.Stop()
            Exit Sub
        End If

        Dim t As Double = 2


        Dim ta = Editor.Editor

        ' Pans the editor 2 units per tick in the TEDirection code; 0 or an unknown value stops
        ' the timer.
        Select Case TEDirection
            Case 1
                ta.TransY += t
            Case 2
                ta.TransY += t
                ta.TransX -= t
            Case 3
                ta.TransX -= t
            Case 4
                ta.TransY -= t
                ta.TransX -= t
            Case 5
                ta.TransY -= t
            Case 6
                ta.TransY -= t
                ta.TransX += t
            Case 7
                ta.TransX += t
            Case 8
                ta.TransY += t
                ta.TransX += t
            Case 0
                Tim.Stop()
            Case Else
                Tim.Stop()
        End Select


    End Sub

#End Region

    Private Sub UserControl1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles UserControl1.Loaded
        ' The toolbar receives the Editor only once loaded, after the constructor has set it.
        EditorFunctions.Editor = Editor
    End Sub

    Private Sub ORect_IsMouseCaptureWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles ORect.IsMouseCaptureWithinChanged

        ' While anything inside ORect holds capture, ORect and the toolbar are hidden and then
        ' restored afterwards.
        If e.NewValue = True Then
            ORect.Opacity = 0
            EditorFunctions.Opacity = 0
        Else
            ORect.Opacity = 1
            EditorFunctions.Opacity = 1
        End If
    End Sub

End Class
