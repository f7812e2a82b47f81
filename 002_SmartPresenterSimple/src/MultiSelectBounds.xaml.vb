' Draws the editing bounds for a multi-item selection as a WPF overlay, with four corner handles
' that scale the selection evenly about its center, four edge handles that rotate it, and a drag
' of the control itself that moves it. Every gesture runs in the same order: mouse down loads the
' selection and captures the mouse, each move calls the selection's matching ByMouse method, and
' the capture-lost handler calls the matching End method and passes its ChangeCollection to the
' ChangeManager only when it holds changes. LastRect keeps the rectangle from the last SetRect and
' is the fixed reference for scaling and rotating, while SRotation and STrans hold live preview
' offsets that SetRect clears. During a drag near an edge, a 10 ms timer scrolls the view in one
' of eight directions picked in MouseMove. The EditorFunctions toolbar is moved after each change
' so it sits beside the rotated rectangle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports WPFControls

Public Class MultiSelectBounds
    ''' <summary>
    ''' Scroll direction shared between MouseMove, which sets it, and Tim_Tick, which reads it: 0
    ''' means none, then 1 top, 2 right-top, 3 right, 4 bottom-right, 5 bottom, 6 bottom-left, 7
    ''' left, 8 left-top.
    ''' </summary>
    Private TEDirection As Double
    Friend WithEvents Editor As Editor
    ''' <summary>
    ''' Enabled only by MouseMove while an edge zone is hit, and stopped on every capture change, so
    ''' scrolling never outlives a drag.
    ''' </summary>
    Friend WithEvents Tim As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}

    ''' <summary>
    ''' The three transforms are read from the Transform_Group resource by position (0 base
    ''' rotation, 1 rotation preview, 2 translation preview), so the resource's child order must
    ''' match.
    ''' </summary>
    Sub New(editorInstance As Editor)

        ' This call is required by the designer.
        InitializeComponent()
        Me.Editor = editorInstance

        AddHandler editorInstance.Editor.Transformed, AddressOf Editor_Transformed
        Dim Tgroup As Media.TransformGroup = Me.Resources.Item("Transform_Group")
        Rotate = Tgroup.Children(0)
        SRotation = Tgroup.Children(1)
        STrans = Tgroup.Children(2)

    End Sub

    ''' <summary>
    ''' SetRect zeroes SRotation, so during a rotation the preview angle is saved and put back after
    ''' the rectangle is rebuilt. During a body drag, Translate runs again so the items keep
    ''' following the mouse after the view moves.
    ''' </summary>
    Friend Sub Editor_Transformed(sender As Object, e As EventArgs)
        If Not IsVisible Then Exit Sub
        If IsRotationCaptured() Then
            Dim r = SRotation.Angle
            SetRect(Editor.Selection.GetBackSelectionRect(True))
            SRotation.Angle = r
            SetToolBarPosition()
        ElseIf Not IsMouseCaptured Then
            Editor.Selection.RefreshSelection()
            SetToolBarPosition()
        Else
            Translate()
        End If
    End Sub

    Public Sub SetRect(rect As CRect)
        SetRect(rect, True)
    End Sub

    ''' <summary>
    ''' VRect is placed by its top-left margin, taken from the center minus half the size: center
    ''' (100,50) and size 40x20 give a margin of (80,40).
    ''' </summary>
    Public Sub SetRect(rect As CRect, zeroValues As Boolean)
        If zeroValues Then
            SRotation.Angle = 0
            STrans.X = 0
            STrans.Y = 0
        End If
        LastRect = rect
        Rotate.Angle = rect.Rotation
        VRect.Margin = New Thickness(rect.Center.X - rect.Size.Width / 2, rect.Center.Y - rect.Size.Height / 2, 0, 0)
        VRect.Width = rect.Size.Width
        VRect.Height = rect.Size.Height
        ' Refreshes the toolbar's layout so SetToolBarPosition reads its current ActualWidth and
        ' ActualHeight.
        EditorFunctions.UpdateLayout()
        SetToolBarPosition()
    End Sub

    Private Sub SingleItemSelection_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The toolbar position is recomputed on showing because it is not kept current while
        ' hidden.
        If e.NewValue = True Then SetToolBarPosition()
    End Sub

    ''' <summary>
    ''' The mouse is clamped to the control, and an edge zone of 40 px is tested only on a side
    ''' longer than 80 px. A zone counts only when the mouse has gone past its drag-start position
    ''' RelativeP toward that edge, so a drag starting in the zone does not scroll at once. Example:
    ''' width 500, p.X 480 and RelativeP.X 300 give 3; then p.Y 10 with RelativeP.Y 200 turns it
    ''' into 2.
    ''' </summary>
    Private Sub SelectionRect_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Dim p = e.GetPosition(Me)
        If p.X > ActualWidth Then p.X = ActualWidth
        If p.Y > ActualHeight Then p.Y = ActualHeight
        If p.X < 0 Then p.X = 0
        If p.Y < 0 Then p.Y = 0

        If Me.IsMouseCaptured Then
            Dim timerTmp As Boolean = False
            If Me.ActualWidth > 80 Then
                If p.X > Me.ActualWidth - 40 Then
                    TEDirection = 3 'right
                    ' The timer is still enabled here when the direction is 0; its tick handler
                    ' stops it again for case 0.
                    If RelativeP.X >= p.X Then TEDirection = 0
                    timerTmp = True
                ElseIf p.X < 40 Then
                    TEDirection = 7 'left
                    If RelativeP.X <= p.X Then TEDirection = 0
                    timerTmp = True
                Else
                    TEDirection = 0
                End If
            End If
            If Me.ActualHeight > 80 Then
                If p.Y > Me.ActualHeight - 40 Then
                    If RelativeP.Y < p.Y Then
                        If TEDirection = 0 Then TEDirection = 5 'bottom
                        If TEDirection = 3 Then TEDirection = 4 'BottomRight
                        If TEDirection = 7 Then TEDirection = 6 'BottomLeft
                        timerTmp = True
                    End If
                ElseIf p.Y < 40 Then
                    If RelativeP.Y > p.Y Then
                        If TEDirection = 0 Then TEDirection = 1 'Top
                        If TEDirection = 3 Then TEDirection = 2 'RightTop
                        If TEDirection = 7 Then TEDirection = 8 'LeftTop
                        timerTmp = True
                    End If
                End If

            End If
            ' Runs the timer only while some edge zone was hit on this move.
            Tim.IsEnabled = timerTmp
        End If

        If IsMouseCaptured AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Translate()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Releasing capture raises IsMouseCapturedChanged, which commits the move.
    ''' </summary>
    Private Sub SelectionRect_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If IsMouseCaptured AndAlso e.ChangedButton = MouseButton.Left Then
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' CaptureP is in renderer coordinates and RelativeP in this control's coordinates, both taken
    ''' when the drag starts.
    ''' </summary>
    Public CaptureP, RelativeP As Point
    Public LastRect As CRect
    Private p As Point

    ''' <summary>
    ''' On capture, the outline and toolbar are hidden and CParent is shown for the drag. On
    ''' release, the move is ended, the visuals are restored and the changes are recorded. Both
    ''' paths clear marginTransform and stop the timer.
    ''' </summary>
    Private Sub SelectionRect_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue Then
            CaptureP = Mouse.GetPosition(Editor.Editor.Renderer)
            RelativeP = Mouse.GetPosition(Me)
            ORect.Opacity = 0
            EditorFunctions.Visibility = Windows.Visibility.Hidden
            CParent.Visibility = Windows.Visibility.Visible
        Else
            Dim tmpChangeCollection As New ChangeCollection
            Editor.Selection.EndTransByMouse(tmpChangeCollection)
            ORect.Opacity = 1
            EditorFunctions.Visibility = Windows.Visibility.Visible
            CParent.Visibility = Windows.Visibility.Collapsed
            If tmpChangeCollection.Count > 0 Then Editor.ChangeManager.AddDone(tmpChangeCollection)
        End If
        marginTransform = New Point()
        Tim.Stop()

    End Sub

    ''' <summary>
    ''' Maps p into VRect's coordinates and treats it as inside for 0 through ActualWidth-1: with a
    ''' width of 100, x 99 is inside and 99.5 is not.
    ''' </summary>
    Public Function IsPointOverSelection(p As Point) As Boolean
        'Check if the p is over (the movable part) of the selection markers
        Dim trans As GeneralTransform = TransformToVisual(VRect)
        p = trans.Transform(p)
        If p.X < 0 Or p.Y < 0 Or p.X > VRect.ActualWidth - 1 Or p.Y > VRect.ActualHeight - 1 Then Return False
        Return True
    End Function


    Private Sub MultiSelectBounds_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        If IsVisible Then Editor.Selection.RefreshSelection()

    End Sub

    ''' <summary>
    ''' The start point is stored in renderer coordinates and mapped back to this control on every
    ''' call, so when the view scrolls, the on-screen start moves and the displacement grows even
    ''' with a still mouse. Both points are then mapped back to the renderer, and the selection
    ''' receives the displacement since capture in renderer units.
    ''' </summary>
    Sub Translate()
        If Not IsVisible Then
            Editor.Selection.RefreshSelection()
            Exit Sub
        End If
        Dim t As Transform = Editor.Editor.Renderer.TransformToVisual(Me)
        Dim invT As Transform = TransformToVisual(Editor.Editor.Renderer)
        Dim pos = Mouse.GetPosition(Me)
        Dim startPos = t.Transform(CaptureP)
        If pos.X > Me.ActualWidth Then pos.X = Me.ActualWidth
        If pos.Y > Me.ActualHeight Then pos.Y = Me.ActualHeight
        If pos.X < 0 Then pos.X = 0
        If pos.Y < 0 Then pos.Y = 0
        ' With Shift held, the move is locked to the nearer axis: an angle within 45 degrees of 0
        ' or 180 pins Y to the start, and any other angle pins X.
        If (Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift)) Then 'strait line'
            Dim angle = Math2D.GetAngle(startPos, pos)
            If (angle > 315 OrElse angle < 45) OrElse (angle > 135 AndAlso angle < 225) Then
                pos.Y = startPos.Y
            Else
                pos.X = startPos.X
            End If
        End If

        Dim PT As Point = invT.Transform(pos)
        Dim STP As Point = invT.Transform(startPos)

        Dim NTr As Point = PT - STP
        Editor.Selection.TransByMouse(NTr)
    End Sub

    ''' <summary>
    ''' With a locked parent, the click beeps and captures nothing, but it is still marked handled
    ''' so the body drag does not start.
    ''' </summary>
    Private Sub Corner_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VTopLeft.MouseDown, VBottomLeft.MouseDown, _
        VBottomRight.MouseDown, VTopRight.MouseDown
        If Not e.ChangedButton = MouseButton.Left Then Exit Sub
        If Editor.Selection.IsAnyParentLocked Then
            Beep()
        Else
            p = e.GetPosition(sender)
            Editor.Selection.LoadSelection()
            sender.CaptureMouse()
        End If
        e.Handled = True
    End Sub

    Private Sub Corner_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VTopLeft.MouseUp, VBottomLeft.MouseUp, _
       VBottomRight.MouseUp, VTopRight.MouseUp
        If Not (e.ChangedButton = MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub 'cancel
        sender.ReleaseMouseCapture()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Scroll offset added up by Tim_Tick; cleared on each capture change and whenever the timer
    ''' stops.
    ''' </summary>
    Dim marginTransform As Point = New Point()
    Dim Rotate, SRotation As System.Windows.Media.RotateTransform, STrans As System.Windows.Media.TranslateTransform
    ''' <summary>
    ''' Release commits the scale; the reset below also runs on capture start.
    ''' </summary>
    Private Sub Corner_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles VTopLeft.IsMouseCapturedChanged, VBottomLeft.IsMouseCapturedChanged, _
        VBottomRight.IsMouseCapturedChanged, VTopRight.IsMouseCapturedChanged
        If Not e.NewValue Then
            Dim tmpLst As New ChangeCollection
            Editor.Selection.EndScaleByMouse(tmpLst)
            If tmpLst.Count > 0 Then Editor.ChangeManager.AddDone(tmpLst)
        End If
        marginTransform = New Point()
        Tim.Stop()
    End Sub

    ''' <summary>
    ''' The scale factor comes from projecting the mouse's distance from the center onto the grabbed
    ''' corner's diagonal. Ang is the mouse's direction relative to the rectangle's rotation, pAngle
    ''' the diagonal's direction, and the cosine of their difference gives the distance along the
    ''' diagonal.
    ''' </summary>
    Private Sub Corner_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles VTopLeft.MouseMove, VBottomLeft.MouseMove, _
        VBottomRight.MouseMove, VTopRight.MouseMove
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.IsMouseCaptured) Then Exit Sub 'cancel
        Dim PMSEO = e.GetPosition(sender)
        Dim PMSET = e.GetPosition(Me)
        Dim centerDistance = Math2D.GetDistance(LastRect.Center, PMSET)

        Dim Ang As Double, pAngle As Double
        If Object.ReferenceEquals(sender, VTopLeft) Then
            Ang = Math2D.GetAngle(LastRect.Center, PMSET) - LastRect.Rotation
            pAngle = System.Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / System.Math.PI + 180
        ElseIf Object.ReferenceEquals(sender, VTopRight) Then
            Ang = Math2D.GetAngle(LastRect.Center, PMSET) - LastRect.Rotation
            pAngle = -System.Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / System.Math.PI
        ElseIf Object.ReferenceEquals(sender, VBottomLeft) Then
            Ang = Math2D.GetAngle(LastRect.Center, PMSET) - LastRect.Rotation - 180
            pAngle = -System.Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / System.Math.PI
        ElseIf Object.ReferenceEquals(sender, VBottomRight) Then
            Ang = Math2D.GetAngle(LastRect.Center, PMSET) - LastRect.Rotation
            pAngle = System.Math.Atan2(LastRect.Size.Height, LastRect.Size.Width) * 180 / System.Math.PI
        End If
        Dim dAngle As Double = Ang - pAngle
        Dim cornerDistance = Math2D.GetDistance(New Point(), New Point(LastRect.Size.Width, LastRect.Size.Height)) / 2
        Dim tmpDistance = centerDistance * Math.Cos(dAngle * System.Math.PI / 180)

        ' Takes off 10 px and lifts values between -5 and 5 to 5, so the selection never shrinks
        ' to nothing. Example: for 200x100 the half diagonal is about 111.8, so 134 px along it
        ' becomes 124 and a scale of about 1.109, or 221.8x110.9.
        tmpDistance -= 10
        If tmpDistance < cornerDistance Then
            If tmpDistance < 5 And tmpDistance > -5 Then
                tmpDistance = 5
            End If
        End If
        Dim tScaleNum As Double = tmpDistance / cornerDistance
        ' The absolute value keeps a drag past the center from mirroring the selection.
        If tScaleNum < 0 Then tScaleNum = -tScaleNum

        Dim tmpRScale As New Size(LastRect.Size.Width * tScaleNum, LastRect.Size.Height * tScaleNum)


        VRect.Width = tmpRScale.Width
        VRect.Height = tmpRScale.Height
        ' The preview is resized about the unchanged LastRect center, matching the scale given to
        ' the selection.
        VRect.Location = New Point(LastRect.Center.X - tmpRScale.Width / 2, LastRect.Center.Y - tmpRScale.Height / 2)
        Editor.Selection.ScaleByMouse(LastRect.Center, tScaleNum)
        SetToolBarPosition()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' True while any of the four edge (rotation) handles holds the mouse.
    ''' </summary>
    Friend Function IsRotationCaptured() As Boolean
        Return VRight.IsMouseCaptured OrElse VLeft.IsMouseCaptured OrElse VBottom.IsMouseCaptured OrElse VTop.IsMouseCaptured
    End Function

    ''' <summary>
    ''' Same as the corner press, except that the event is marked handled only for the left button.
    ''' </summary>
    Private Sub VRight_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VBottom.MouseDown, VTop.MouseDown, VRight.MouseDown, VLeft.MouseDown

        If e.ChangedButton = MouseButton.Left Then
            If Not Editor.Selection.IsAnyParentLocked Then
                p = e.GetPosition(sender)
                Editor.Selection.LoadSelection()
                sender.CaptureMouse()
            Else
                Beep()
            End If
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Each handle's resting direction is subtracted so it reads 0 at rest: right 0, bottom 90,
    ''' left 180, top 270. Example: the top handle at 250 with rotation 0 gives -20, and +360 Mod
    ''' 360 turns that into 340.
    ''' </summary>
    Private Sub VRight_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles VLeft.MouseMove, VBottom.MouseMove, VTop.MouseMove, VRight.MouseMove
        If Not (e.LeftButton = MouseButtonState.Pressed AndAlso sender.IsMouseCaptured) Then Exit Sub 'cancel
        Dim PMSE As Point = e.GetPosition(Me)
        Dim Ang = Math2D.GetAngle(LastRect.Center, PMSE) - LastRect.Rotation
        If Object.ReferenceEquals(sender, VLeft) Then
            Ang -= 180
        ElseIf Object.ReferenceEquals(sender, VTop) Then
            Ang -= 270
        ElseIf Object.ReferenceEquals(sender, VBottom) Then
            Ang -= 90
        End If

        Ang += 360
        Ang = Ang Mod 360
        Editor.Selection.RotateByMouse(LastRect.Center, Ang)
        ' SRotation shows the live angle, and the release handler later commits that same value.
        SRotation.Angle = Ang
        SetToolBarPosition()
        e.Handled = True

    End Sub

    Private Sub VRight_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VTop.MouseUp, VLeft.MouseUp, _
    VRight.MouseUp, VBottom.MouseUp
        If Not (e.ChangedButton = MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub 'cancel
        sender.ReleaseMouseCapture()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The final preview angle in SRotation is what gets committed on release.
    ''' </summary>
    Private Sub VRight_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles VTop.IsMouseCapturedChanged, VRight.IsMouseCapturedChanged, _
        VLeft.IsMouseCapturedChanged, VBottom.IsMouseCapturedChanged
        If Not e.NewValue Then
            'mouse released
            Dim tmpLst As New ChangeCollection
            Editor.Selection.EndRotateByMouse(LastRect.Center, SRotation.Angle, tmpLst)
            If tmpLst.Count > 0 Then Editor.ChangeManager.AddDone(tmpLst)
        End If
        marginTransform = New Point()
        Tim.Stop()
    End Sub

    ''' <summary>
    ''' Keeps the ORect outline 30 px outside VRect on every side: VRect at (80,40) with size 40x20
    ''' puts ORect at (50,10) with size 100x80.
    ''' </summary>
    Private Sub VRect_LayoutRectChanged(sender As Object, e As EventArgs) Handles VRect.LayoutRectChanged
        Const PADDING As Double = 30
        ORect.Margin = New Thickness(VRect.Margin.Left - PADDING, VRect.Margin.Top - PADDING, 0, 0)
        ORect.Width = VRect.ActualWidth + (PADDING * 2)
        ORect.Height = VRect.ActualHeight + (PADDING * 2)
    End Sub

    ''' <summary>
    ''' Hover highlight for the left, right and bottom handles; leaving fades them back to 0.1.
    ''' </summary>
    Private Sub VBottom_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles VLeft.MouseEnter, _
           VRight.MouseEnter, VBottom.MouseEnter
        DirectCast(sender, Border).Opacity = 1
    End Sub

    Private Sub VBottom_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles VLeft.MouseLeave, _
           VRight.MouseLeave, VBottom.MouseLeave
        DirectCast(sender, Border).Opacity = 0.1
    End Sub
    ''' <summary>
    ''' Layout is forced first so the actual sizes and the transform to Content include the current
    ''' rotation. The summed angle is put into 0 to 360 (for -30: Mod leaves -30, +360 makes 330).
    ''' One corner is picked for each 90 degree range. Within 10 degrees of that range's diagonal
    ''' (45, 135, 225, 315), the toolbar is centered on the corner; otherwise it is moved half its
    ''' width to one side.
    ''' </summary>
    Public Sub SetToolBarPosition()
        UpdateLayout()
        VRect.UpdateLayout()
        Dim guard As Media.GeneralTransform = VRect.TransformToVisual(Content)
        Dim p(3) As Point
        p(0) = guard.Transform(New Point(0, 0)) 'Top-left
        p(1) = guard.Transform(New Point(VRect.ActualWidth, 0)) 'Top-Right
        p(2) = guard.Transform(New Point(VRect.ActualWidth, VRect.ActualHeight)) 'Bottom-Right
        p(3) = guard.Transform(New Point(0, VRect.ActualHeight)) 'bottom-Left
        Dim angle As Double = SRotation.Angle + Rotate.Angle
        angle = angle Mod 360
        angle += 360
        angle = angle Mod 360
        Dim temp = 10
        Dim tmp As Point

        If angle < 90 Then
            tmp = p(0)
            If angle < 45 - temp Then tmp.X += EditorFunctions.ActualWidth / 2
            If angle > 45 + temp Then tmp.X -= EditorFunctions.ActualWidth / 2

        ElseIf angle < 180 Then
            tmp = p(3)
            If angle < 135 - temp Then tmp.X += EditorFunctions.ActualWidth / 2
            If angle > 135 + temp Then tmp.X -= EditorFunctions.ActualWidth / 2

        ElseIf angle < 270 Then
            tmp = p(2)
            If angle < 225 - temp Then tmp.X += EditorFunctions.ActualWidth / 2
            If angle > 225 + temp Then tmp.X -= EditorFunctions.ActualWidth / 2

        Else
            tmp = p(1)
            If angle < 315 - temp Then tmp.X += EditorFunctions.ActualWidth / 2
            If angle > 315 + temp Then tmp.X -= EditorFunctions.ActualWidth / 2

        End If
        ' Centers the toolbar on the chosen X, puts it 30 px above the point, and keeps it inside
        ' this control.
        tmp = New Point(Math.Min(ActualWidth - EditorFunctions.ActualWidth, Math.Max(0, tmp.X - (EditorFunctions.ActualWidth / 2))), Math.Max(0, tmp.Y - EditorFunctions.ActualHeight - 30))
        ' Fix plus 0.5 puts the toolbar on pixel centers.
        EditorFunctions.Location = New Point(Fix(tmp.X) + 0.5, Fix(tmp.Y) + 0.5)
    End Sub

    ''' <summary>
    ''' Moves 2 px per tick in the chosen direction, changing the view's TransX or TransY and
    ''' marginTransform with the same signs. Being hidden, direction 0 or an unknown value clears
    ''' the offset and stops the timer.
    ''' </summary>
    Private Sub Tim_Tick(sender As Object, e As EventArgs) Handles Tim.Tick
        If Not Me.Visibility = Windows.Visibility.Visible Then
            marginTransform = New Point()
            Tim.Stop()
            Exit Sub
        End If
        Dim value As Double = 2
        Dim R As RR = Editor.Editor
        Select Case TEDirection
            Case 1
                marginTransform.Y = marginTransform.Y + value
                R.TransY += value
            Case 2
                marginTransform.Y = marginTransform.Y + value
                marginTransform.X = marginTransform.X - value
                R.TransY += value
                R.TransX -= value
            Case 3
                marginTransform.X = marginTransform.X - value
                R.TransX -= value
            Case 4
                marginTransform.Y = marginTransform.Y - value
                marginTransform.X = marginTransform.X - value
                R.TransY -= value
                R.TransX -= value
            Case 5
                marginTransform.Y = marginTransform.Y - value
                R.TransY -= value
            Case 6
                marginTransform.Y = marginTransform.Y - value
                marginTransform.X = marginTransform.X + value
                R.TransY -= value
                R.TransX += value
            Case 7
                marginTransform.X = marginTransform.X + value
                R.TransX += value
            Case 8
                marginTransform.Y = marginTransform.Y + value
                marginTransform.X = marginTransform.X + value
                R.TransY += value
                R.TransX += value
            Case 0
                marginTransform = New Point()
                Tim.Stop()
            Case Else
                marginTransform = New Point()
                Tim.Stop()
        End Select
    End Sub

    Private Sub UserControl1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Waits for Loaded to give the toolbar its editor.
        EditorFunctions.Editor = Editor
    End Sub

    ''' <summary>
    ''' Hides the outline and toolbar while any element inside ORect holds the mouse.
    ''' </summary>
    Private Sub ORect_IsMouseCaptureWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles ORect.IsMouseCaptureWithinChanged
        If e.NewValue = True Then
            ORect.Opacity = 0
            EditorFunctions.Opacity = 0
        Else
            ORect.Opacity = 1
            EditorFunctions.Opacity = 1
        End If
    End Sub

End Class
