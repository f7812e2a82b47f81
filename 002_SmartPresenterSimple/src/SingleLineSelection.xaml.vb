' Overlays a selected line with three draggable handles (both ends and a control point) and a
' toolbar, and turns mouse drags into edits of that line. Dragging a handle starts a line edit,
' sends new end and control points through Selection.EditLine on each move, and commits the
' collected changes when mouse capture is lost. Dragging the control itself moves the whole line
' through TransLine in the same way. During either drag SetParentRectPosition keeps choosing a
' candidate parent under the line and outlines it in CParent; on release the line is attached to
' that candidate when the editor allows it. RefreshPositions maps the line's stored points back
' onto the handles whenever the view transforms or the overlay becomes visible.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SingleLineSelection
    Friend WithEvents Editor As Editor
    ''' <summary>
    ''' Drag anchor. For handle drags it is the grab offset inside the handle. For whole-line drags
    ''' it is the cursor position relative to this control when capture starts.
    ''' </summary>
    Friend p As Point ' Mouse click position at mouse down
    ''' <summary>
    ''' Handle centres in Renderer coordinates, taken at handle mouse down; the circular-line branch
    ''' of the move handler measures the original control point's offset from the chord with them.
    ''' </summary>
    Private pp1, pp2, ppc As Point ' Original point position are at mouse down
    ''' <summary>
    ''' Candidate parent found by SetParentRectPosition during a drag. When capture is released, the
    ''' line is added to it if the editor accepts it.
    ''' </summary>
    Friend _LastAvailableFriend As IVisual
    ''' <summary>
    ''' The handle's centre, read from its top-left Margin plus half its size; the setter is the
    ''' exact inverse. For example, a 10-wide handle with Margin.Left 95 has centre X 100.
    ''' </summary>
    Public Property Point1 As Point
        Get
            Return New Point(Me.VP1.Margin.Left + Me.VP1.ActualWidth / 2, Me.VP1.Margin.Top + Me.VP1.ActualHeight / 2)
        End Get
        Set(value As Point)
            Me.VP1.Margin = New Thickness(value.X - Me.VP1.ActualWidth / 2, value.Y - Me.VP1.ActualHeight / 2, 0, 0)
        End Set
    End Property
    Public Property Point2 As Point
        Get
            Return New Point(Me.VP2.Margin.Left + Me.VP2.ActualWidth / 2, Me.VP2.Margin.Top + Me.VP2.ActualHeight / 2)
        End Get
        Set(value As Point)
            Me.VP2.Margin = New Thickness(value.X - Me.VP2.ActualWidth / 2, value.Y - Me.VP2.ActualHeight / 2, 0, 0)
        End Set
    End Property
    Public Property ControlPoint As Point
        Get
            Return New Point(Me.VPC.Margin.Left + Me.VPC.ActualWidth / 2, Me.VPC.Margin.Top + Me.VPC.ActualHeight / 2)
        End Get
        Set(value As Point)
            Me.VPC.Margin = New Thickness(value.X - Me.VPC.ActualWidth / 2, value.Y - Me.VPC.ActualHeight / 2, 0, 0)
        End Set
    End Property

    ''' <summary>
    ''' The Transformed subscription is made before InitializeComponent, which is safe because the
    ''' handler exits while the control is not visible. EditorFunctions can only be wired after
    ''' InitializeComponent has created it.
    ''' </summary>
    Sub New(ByVal parentEditor As Editor)
        Me.Editor = parentEditor
        AddHandler Editor.Editor.Transformed, AddressOf Editor_Transformed
        'This call is required by the designer.
        InitializeComponent()

        Me.EditorFunctions.Editor = Me.Editor
    End Sub

#Region "Base functions"

    ''' <summary>
    ''' Called when the editor view changes. It recomputes the parent candidate with caching enabled
    ''' and repositions the handles, but only while shown.
    ''' </summary>
    Friend Sub Editor_Transformed(sender As Object, e As EventArgs)
        If Me.IsVisible = False Then Exit Sub
        SetParentRectPosition(True)
        RefreshPositions()
    End Sub


    Private Sub SingleItemSelection_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            RefreshPositions()
        End If
    End Sub

    ''' <summary>
    ''' A resize changes the coordinate space the handles live in, so the whole selection is
    ''' refreshed.
    ''' </summary>
    Private Sub SingleLineSelection_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        If Me.IsVisible Then Editor.Selection.RefreshSelection()
    End Sub

#End Region

#Region "Points Functions"

    ''' <summary>
    ''' Shared by all three handles. Gaining capture caches geometries for the drag; losing capture
    ''' ends the line edit, applies any reparenting, and hands a non-empty change set to the
    ''' ChangeManager.
    ''' </summary>
    Private Sub VP1_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles VP1.IsMouseCapturedChanged, VP2.IsMouseCapturedChanged, VPC.IsMouseCapturedChanged
        If e.NewValue = True Then
            ' Cache Geometries
            If Me.Editor.Selection.SelectedItems.Count > 0 Then
                Editor.Editor.CacheGeometries(Me.Editor.Selection.First)
            End If
        Else
            Dim ch As New ChangeCollection
            Editor.Selection.EndLineEdit(ch)

            Dim line As IChild = Me.Editor.Selection.First
            If Me.Editor.Editor.CanChangeParent(line) AndAlso Me.Editor.Editor.IsValidFriendParentValue(_LastAvailableFriend) Then
                Me.Editor.Editor.AddFriendToParent(line, Me._LastAvailableFriend, ch)
            End If

            If ch.Count > 0 Then
                Me.Editor.ChangeManager.AddDone(ch)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Capture is taken only if BeginLineEdit succeeds, so the move handler, which requires
    ''' capture, does nothing for an edit that was refused.
    ''' </summary>
    Private Sub VP1_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VP1.MouseDown, VP2.MouseDown, VPC.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            p = e.GetPosition(sender)
            e.Handled = True

            ' Transform Points
            Dim trans As Transform = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            pp1 = trans.Transform(Point1)
            pp2 = trans.Transform(Point2)
            ppc = trans.Transform(ControlPoint)

            ' Nudging pp1 off pp2 keeps the chord-ratio divisions in the move handler from
            ' dividing by zero on vertical or horizontal lines.
            If pp1.X = pp2.X Then pp1.X = pp1.X + 0.00001
            If pp1.Y = pp2.Y Then pp1.Y = pp1.Y + 0.00001

            If Me.Editor.Selection.BeginLineEdit Then
                sender.CaptureMouse()
            End If
        End If
    End Sub
    Private Sub VP1_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles VP1.MouseMove, VP2.MouseMove, VPC.MouseMove
        If Not (e.LeftButton = System.Windows.Input.MouseButtonState.Pressed AndAlso sender.IsMouseCaptured) Then Exit Sub

        e.Handled = True

        ' Because the handle itself moves, this position minus the grab offset is the movement
        ' since the last event, so adding it keeps the grab point under the cursor.
        Dim pnt As Point = e.GetPosition(sender)
        pnt -= p

        If sender Is VP1 Then
            Point1 += pnt
        ElseIf sender Is VP2 Then
            Point2 += pnt
        ElseIf sender Is VPC Then
            ControlPoint += pnt
        End If

#Region "Calculate Points"
        Dim t As Transform = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
        Dim p1 As Point = t.Transform(Point1)
        Dim p2 As Point = t.Transform(Point2)
        Dim pC As Point = t.Transform(ControlPoint)


        ' For circular lines, dragging an end recomputes the control point instead of leaving it
        ' in place. The chord line pp1–pp2 is intersected with a line through ppc at 90 degrees to
        ' the chord; d is ppc's distance from that intersection, and isRight records its side.
        If sender IsNot VPC AndAlso CType(Editor.Selection.First, EditLine).IsCircular Then
            Dim rpc As Point = WPFControls.Math2D.RightIntersectLines(pp1, pp2, ppc, WPFControls.Math2D.GetPointAt(ppc, WPFControls.Math2D.GetDistance(pp1, pp2), WPFControls.Math2D.GetAngle(pp1, pp2) + 90))
            Dim isRight As Boolean = WPFControls.Math2D.PointOnRight(pp1, pp2, ppc)

            Dim d As Double = WPFControls.Math2D.GetDistance(ppc, rpc)

            Dim rdx As Double = (rpc.X - pp1.X) / (pp2.X - pp1.X)
            Dim rdy As Double = (rpc.Y - pp1.Y) / (pp2.Y - pp1.Y)
            Dim dpc As Double = (rdx + rdy) / 2

            ' With dpc at 0.5, the new control point sits at the midpoint of the new chord, offset
            ' by d at 90 degrees toward the original side (-90 when not on the right).
            If CType(Editor.Selection.First, EditLine).IsCircular Then
                dpc = 0.5
            End If

            Dim hPC As Point = WPFControls.Math2D.GetPointAt(p1, p2, dpc)
            Dim returnedValue As Point = WPFControls.Math2D.GetPointAt(hPC, d, WPFControls.Math2D.GetAngle(p1, p2) + If(isRight = False, -90, 90))
            pC = returnedValue
        End If
#End Region


        ' The parent candidate is recomputed without the cache on every move, since the line's
        ' container geometry changes while dragging.
        SetParentRectPosition(False)

        Editor.Selection.EditLine(p1, p2, pC)

        SetToolBarPosition()
    End Sub
    Private Sub VP1_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles VP1.MouseUp, VP2.MouseUp, VPC.MouseUp
        If Not (e.ChangedButton = Input.MouseButton.Left AndAlso sender.IsMouseCaptured) Then Exit Sub
        e.Handled = True
        sender.ReleaseMouseCapture()
    End Sub

#End Region

#Region "Rotation Functions"

    ''' <summary>
    ''' Line points are stored in a unit box inset by half the stroke overhang. They are scaled by
    ''' the size minus the overhang, shifted by half of it, then mapped into Back. For example,
    ''' width 110 and overhang 10 put X 0.5 at 55.
    ''' </summary>
    Sub RefreshPositions()
        Dim l As EditLine = Editor.Selection.First

        ' Refresh points
        Dim g As New TransformGroup
        Dim strokeOut = l.CalculateStrokeOuts
        g.Children.Add(New ScaleTransform(Math.Max(0, l.ActualWidth - strokeOut), Math.Max(0, l.ActualHeight - strokeOut)))
        g.Children.Add(New TranslateTransform(strokeOut / 2, strokeOut / 2))
        g.Children.Add(l.TransformToVisual(Editor.Editor.Back))

        Dim op1 As Point = g.Transform(l.Point1)
        Dim op2 As Point = g.Transform(l.Point2)
        Dim opC As Point = g.Transform(l.ControlPoint)

        ' A handle that is being dragged is not overwritten, so the refresh does not fight the
        ' cursor.
        If Not VP1.IsMouseCaptureWithin Then Me.Point1 = op1
        If Not VP2.IsMouseCaptureWithin Then Me.Point2 = op2
        If Not VPC.IsMouseCaptureWithin Then Me.ControlPoint = opC


        SetToolBarPosition()

        EditorFunctions.SetChild(Editor.Selection.First)
    End Sub

#End Region

#Region "Translate Functions"

    ''' <summary>
    ''' Whole-line drag. On capture the handles and toolbar are hidden, the parent outline is shown,
    ''' and the cursor is recorded. On release the handles are restored, the translation is ended,
    ''' any reparenting is applied, and the changes are recorded.
    ''' </summary>
    Private Sub SingleLineSelection_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged

        Dim ch As New ChangeCollection
        If e.NewValue = True Then
            ' Cache Geometries
            If Me.Editor.Selection.SelectedItems.Count > 0 Then
                Editor.Editor.CacheGeometries(Me.Editor.Selection.First)
            End If

            VP1.Visibility = Windows.Visibility.Hidden
            VP2.Visibility = Windows.Visibility.Hidden
            VPC.Visibility = Windows.Visibility.Hidden
            p = Mouse.GetPosition(Me)
            CParent.Visibility = Windows.Visibility.Visible

            EditorFunctions.Opacity = 0
        Else
            VP1.Visibility = Windows.Visibility.Visible
            VP2.Visibility = Windows.Visibility.Visible
            VPC.Visibility = Windows.Visibility.Visible
            CParent.Visibility = Windows.Visibility.Collapsed
            Editor.Selection.EndLineTrans(ch)

            Dim line As IChild = Me.Editor.Selection.First
            If Me.Editor.Editor.CanChangeParent(line) AndAlso Me.Editor.Editor.IsValidFriendParentValue(_LastAvailableFriend) Then
                Me.Editor.Editor.AddFriendToParent(line, Me._LastAvailableFriend, ch)
            End If

            EditorFunctions.Opacity = 1
        End If

        If ch.Count > 0 Then
            Me.Editor.ChangeManager.AddDone(ch)
        End If
    End Sub
    Private Sub SingleLineSelection_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
    End Sub
    Private Sub SingleLineSelection_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If Not (e.LeftButton = System.Windows.Input.MouseButtonState.Pressed AndAlso Me.IsMouseCaptured = True) Then Exit Sub

        ' The control does not move, so the offset passed to TransLine is the total offset since
        ' capture, not an increment.
        Dim pnt As Point = e.GetPosition(Me)
        pnt -= p

        Me.Editor.Selection.TransLine(pnt)

        SetParentRectPosition(False)
        SetToolBarPosition()
        e.Handled = True
    End Sub
    Private Sub SingleLineSelection_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If Not (e.ChangedButton = Input.MouseButton.Left AndAlso Me.IsMouseCaptured) Then Exit Sub
        Me.ReleaseMouseCapture()
        e.Handled = True
    End Sub


#End Region

#Region "Adjust Toolbar and editing items position"

    Private Sub Pts_IsMouseCaptureWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Pts.IsMouseCaptureWithinChanged
        If e.NewValue = True Then
            Me.Pts.Opacity = 0
            EditorFunctions.Opacity = 0
        Else
            Me.Pts.Opacity = 1
            EditorFunctions.Opacity = 1
        End If
    End Sub
    ''' <summary>
    ''' Places the toolbar above the topmost of the three points, centred on it horizontally and 30
    ''' units above its own height. X is capped at the width minus the toolbar width, and both axes
    ''' are floored at 0. For example, with the top point at (200,100), a 120x40 toolbar and width
    ''' 800, Location becomes (140.5,30.5).
    ''' </summary>
    Sub SetToolBarPosition()
        ' Layout is updated first so that the ActualWidth and ActualHeight values read below are
        ' current.
        Me.UpdateLayout()
        Me.UpdateLayout()

        Dim po As Point
        Dim p1 As Point = Point1
        Dim p2 As Point = Point2
        Dim pc As Point = ControlPoint
        If p1.Y < p2.Y Then
            po = p1
        Else
            po = p2
        End If
        If pc.Y < po.Y Then po = pc
        po = New Point(Math.Min(Me.ActualWidth - EditorFunctions.ActualWidth, Math.Max(0, po.X - EditorFunctions.ActualWidth / 2)), Math.Max(0, po.Y - EditorFunctions.ActualHeight - 30))
        ' The coordinates are truncated to whole units and then offset by half a unit, which
        ' places the toolbar on pixel centres.
        EditorFunctions.Location = New Point(Fix(po.X) + 0.5, Fix(po.Y) + 0.5)
    End Sub

    ''' <summary>
    ''' While Ctrl is held, the line's current parent is kept as the target; otherwise the candidate
    ''' is looked up from the line's container geometry, using the cache when cache is True. In both
    ''' cases CParent ends up outlining the chosen candidate.
    ''' </summary>
    Friend Sub SetParentRectPosition(cache As Boolean)
        Dim l As EditLine = Editor.Selection.First

        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            CParent.Data = Editor.Editor.GetBoundGeometry(Editor.Selection.First.ParentFriend)
            _LastAvailableFriend = Editor.Selection.First.ParentFriend
        Else
            Dim g As Geometry = l.GetContainerGeometry(False)
            Dim f As Visual = Editor.Editor.GetAvailableFriendAt(g, cache)
            _LastAvailableFriend = f
        End If
        Dim geo As Geometry = Editor.Editor.GetBoundGeometry(_LastAvailableFriend)
        CParent.Data = geo
    End Sub

#End Region

End Class
