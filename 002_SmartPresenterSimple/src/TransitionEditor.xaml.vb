' Provides the transition-editing overlay: the pointer hovers over items of the main editor
' surface (`Editor.Editor`), and clicking one appends a new transition effect built from
' `CurrentEffect` to the animation pane (`Editor.APane`). The overlay also supports inserting a
' transition after an existing one, and retargeting or removing one, by dragging from its
' indicators. Hover state lives in `CurrentItem` and the `ItemBoundsOuter` outline, and
' `RefreshSelection` recomputes both whenever the pointer, capture, visibility or editor transform
' changes. A press that moves more than 3 pixels hands the drag to the main editor instead of
' adding an effect. Every edit gathers its changes in a `ChangeCollection` and commits them
' through `ChangeManager.AddDone` as one batch, and only when the batch is not empty.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Partial Public Class TransitionEditor
    Implements EditAssociation

    ''' <summary>
    ''' Transparent rather than null background so the grid receives mouse events over its whole
    ''' area; it is the element exposed through `EditAssociation.Association`.
    ''' </summary>
    Public WithEvents AssociationGrid As New Grid With {.Background = Brushes.Transparent}
    ''' <summary>
    ''' Assigned from the `Editor` property setter; because of `WithEvents`, reassigning it moves
    ''' the `Transformed` subscription to the new surface.
    ''' </summary>
    Friend WithEvents Play As RR
    ''' <summary>
    ''' One-shot 10 ms delay: `TransFormEnded` starts it and the tick stops it, so the selection is
    ''' refreshed once, shortly after a transform finishes.
    ''' </summary>
    Friend WithEvents timm As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}

    Public Sub New()
        InitializeComponent()
        Try
            BAddCurrent.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/sts.png"))
        Catch ex As Exception
        End Try
        ' Alpha 128 makes the outline fill half transparent.
        OutlinePath.Fill = New SolidColorBrush(Color.FromArgb(128, 0, 112, 192))
        ' The stroke and fill get their own brushes because `BeginAddAnimation` animates the color
        ' of these exact brush instances.
        ItemBoundsOuter.Stroke = New SolidColorBrush(Colors.White)
        ItemBoundsOuter.Fill = New SolidColorBrush(Colors.Black)
        ' The inner inserter path draws the same geometry object as the outer one.
        InserterPathInner.Data = InserterPathOuter.Data
    End Sub

    Private Sub Play_Transformed(sender As Object, e As EventArgs) Handles Play.Transformed
        If Not IsVisible Then Return
        RefreshSelection()
    End Sub
    Private Sub timm_Tick(sender As Object, e As EventArgs) Handles timm.Tick
        timm.Stop()
        If IsVisible Then RefreshSelection()
    End Sub
    Public Sub TransFormEnded()
        timm.Start()
    End Sub

    Friend WithEvents _Editor As Editor

    Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            ' Setting `Play` here re-wires the `Transformed` handler; when an editor is assigned,
            ' the transition effect registered under "Zooom" becomes the default current effect.
            _Editor = value
            If _Editor IsNot Nothing Then
                Play = _Editor.Editor
            Else
                Play = Nothing
            End If
            If _Editor IsNot Nothing Then CurrentEffect = _Editor.EffectsManager.TransitionEffects("Zooom")
        End Set
    End Property
    Public Property CurrentEffect As AnimationEffectGetter
        Get
            Return _CurrentEffect
        End Get
        Set(ByVal value As AnimationEffectGetter)
            ' Nothing and the already-current instance are ignored, so the button caption only
            ' changes on a real switch.
            If value Is Nothing Then Return
            If Object.ReferenceEquals(_CurrentEffect, value) Then Return
            _CurrentEffect = value
            If _CurrentEffect IsNot Nothing Then BAnimation.Text = _CurrentEffect.Name
        End Set
    End Property
    Friend _CurrentEffect As AnimationEffectGetter = Nothing
    Friend CurrentItem As Visual
    Friend moved As Boolean = False
    Dim P As Point

    Public NextIndicator As IndexIndicator
    Public InserterIndicator As IndexIndicator
    Public IndicatorToChange As IndexIndicator

    Public Function ClearSelection()
        CurrentItem = Nothing
        ItemBoundsOuter.Data = Nothing
    End Function
    Public Sub RefreshSelection()
        If Editor Is Nothing Then Return
        If Not IsVisible Then Return
        Dim item As Visual
        ' No hover target during a drag that has already moved, or while the editor animation
        ' plays; otherwise the pointer position is mapped into the editor surface's coordinates
        ' and hit-tested there.
        If (IsMouseCaptured AndAlso moved) OrElse Editor.Editor.Anim.State = WPFControls.AnimationState.Play Then
            item = Nothing
        Else
            Dim TR As Transform = TransformToVisual(Editor.Editor)
            item = Editor.Editor.GetEditItemAt(TR.Transform(Mouse.GetPosition(Me)))
        End If
        ' A hit on the editor surface itself counts as empty space.
        If item Is Nothing OrElse Object.ReferenceEquals(item, Editor.Editor) Then
            CurrentItem = Nothing
            ItemBoundsOuter.Data = Nothing
        Else
            CurrentItem = item
            ' The outline shows the bounds geometry that the editor reports for the hovered item.
            ItemBoundsOuter.Data = Editor.Editor.GetBoundGeometry(item)
        End If
    End Sub
    Public Sub AddEffectTo(target As EditItem, changes As ChangeCollection)
        AddEffectTo(target, -1, changes)
    End Sub
    ''' <summary>
    ''' A negative `InsertIndex` appends to the pane; any other value inserts at that position. The
    ''' effect's data comes from a fresh `GetNewData` call on the current effect, so each added
    ''' transition gets its own data object.
    ''' </summary>
    Public Sub AddEffectTo(target As EditItem, InsertIndex As Integer, changes As ChangeCollection)
        Editor.DropDown.IsOpen = False
        Dim T As IChild
        If TypeOf target Is EditItem Then
            T = target
            If T Is Nothing Then Return
        Else
            Return
        End If
        Dim data As AnimationEffectData = _CurrentEffect.GetNewData()
        Dim NewEffect As New VTransitionEffect
        NewEffect.SetTarget(target, Editor)
        NewEffect.SetData(data)
        If InsertIndex < 0 Then
            Editor.APane.Add(NewEffect, changes)
        Else
            Editor.APane.Insert(InsertIndex, NewEffect, changes)
        End If

        ' Scrolls the animation pane to its last entry after either an append or an insert.
        Editor.Editor.APane.ShowLast()
    End Sub
    Private Sub AnimationEditor_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        RefreshSelection()
    End Sub
    Private Sub AnimationEditor_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Indicator corner shapes depend on whether this editor is visible.
        RefreshAdders()
    End Sub

    Private Sub TransitionEditor_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
    End Sub

    Private Sub AssociationGrid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles AssociationGrid.MouseDown
        ' Capture starts only when an item is hovered; `P` records the press point for the drag
        ' threshold in `MouseMove`.
        If e.ChangedButton = Input.MouseButton.Left AndAlso CurrentItem IsNot Nothing Then
            P = e.GetPosition(AssociationGrid)
            moved = False
            AssociationGrid.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub AssociationGrid_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles AssociationGrid.MouseLeave
        ClearSelection()
    End Sub

    Private Sub AssociationGrid_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles AssociationGrid.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso AssociationGrid.IsMouseCaptured Then
            Dim T As Point = e.GetPosition(AssociationGrid)
            ' Drag threshold is more than 3 px on either axis, e.g. press at (100,100) and move to
            ' (104,100): 104 > 103, so it is a drag.
            If T.X > P.X + 3 OrElse T.X < P.X - 3 OrElse T.Y > P.Y + 3 OrElse T.Y < P.Y - 3 Then
                moved = True
                ' Hand-off: the grid releases capture and the editor surface receives the original
                ' press point, a moved flag and the mouse capture, with its animation stopped, so
                ' it continues the drag itself.
                AssociationGrid.ReleaseMouseCapture()
                Editor.Editor.p = P
                Editor.Editor.Lp = P
                Editor.Editor.moved = True
                Editor.Editor.IsLastRotate = False
                Editor.Editor.Anim.Stop()
                Editor.Editor.CaptureMouse()
            End If
            e.Handled = True
        Else
            ' Without a button drag, movement only updates the hover highlight.
            RefreshSelection()
            e.Handled = True
        End If
    End Sub

    Private Sub AssociationGrid_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles AssociationGrid.MouseUp
        Dim changes As New ChangeCollection
        If e.ChangedButton = Input.MouseButton.Left AndAlso AssociationGrid.IsMouseCaptured Then
            AssociationGrid.ReleaseMouseCapture()
            ' Only a click that never crossed the threshold adds an effect to the hovered item,
            ' followed by the confirmation flash.
            If Not moved AndAlso CurrentItem IsNot Nothing Then
                AddEffectTo(CurrentItem, changes)
                BeginAddAnimation()
            End If
            e.Handled = True
        End If
        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)
    End Sub

    Private Sub TransitionEditor_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Try
            Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AnimationEditor_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Outer rectangle is inset by one pixel and the inner one leaves a 15 px margin plus 30
        ' extra at the bottom, e.g. a 200x150 control gives outer 199x149 and inner 170x105 at
        ' (15,15); `Math.Max` keeps sizes from going negative on tiny controls.
        OuterRect.Rect = New Rect(0, 0, Math.Max(0, ActualWidth - 1), Math.Max(0, ActualHeight - 1))
        InnerRect.Rect = New Rect(15, 15, Math.Max(0, ActualWidth - 30), Math.Max(0, ActualHeight - 45))
    End Sub
    Public Sub BeginAddAnimation()
        ' Brief flash: the stroke goes white to black and the fill black to white over 200 ms,
        ' then reverses; `FillBehavior.Stop` then drops the animation so the base colors return.
        CType(ItemBoundsOuter.Stroke, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, New ColorAnimation(Colors.White, Colors.Black, New Duration(TimeSpan.FromMilliseconds(200)), FillBehavior.Stop) With {.AutoReverse = True})
        CType(ItemBoundsOuter.Fill, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, New ColorAnimation(Colors.Black, Colors.White, New Duration(TimeSpan.FromMilliseconds(200)), FillBehavior.Stop) With {.AutoReverse = True})
    End Sub

    Private Sub BOK_Click(sender As System.Object, e As System.EventArgs) Handles BOK.Click
        ' Closes the editor by clearing the frame's child and the editor selection.
        Editor.Editor.VFrame.Child = Nothing
        Editor.Selection.ClearSelection()
    End Sub

    ''' <summary>
    ''' Marking the upper bar's mouse events handled stops them from bubbling further up the tree.
    ''' </summary>
    Private Sub UpperBar_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles UpperBar.MouseDown
        e.Handled = True
    End Sub
    Private Sub UpperBar_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles UpperBar.MouseMove
        e.Handled = True
    End Sub
    Private Sub UpperBar_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles UpperBar.MouseUp
        e.Handled = True
    End Sub

    Private Sub BAnimation_Click(sender As System.Object, e As System.EventArgs) Handles BAnimation.Click
        ' The shared effects selector opens without a target transition and is limited to
        ' transitions while this editor is visible; it drops down below the button, offset by
        ' (-4,-1).
        Editor.Ribbon.CommonEffectsSelector.SetTargetTransition(Nothing)
        Editor.Ribbon.CommonEffectsSelector.SetOnlyTransition(Editor.TransitionEditor.IsVisible)
        Editor.DropDown.Show(Editor.Ribbon.CommonEffectsSelector, BAnimation, Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(-4, -1))
    End Sub

    ''' <summary>
    ''' Adds an invisible item that covers the current view and gives it a transition, so the effect
    ''' applies to the current camera frame.
    ''' </summary>
    Private Sub BAddCurrent_Click(sender As System.Object, e As System.EventArgs) Handles BAddCurrent.Click
        Dim changes As New ChangeCollection
        Dim frame As AnimationFrame = Editor.Editor.GetcurrentFrame
        Dim NL As Point, center As Point
        Dim MyTest As New EditInvesible()
        ' Size is the editor background minus 50 on each axis, e.g. 850x650 gives 800x600.
        Dim NS As New Size(Editor.Editor.Back.ActualWidth - 50, Editor.Editor.Back.ActualHeight - 50)
        MyTest.Width = NS.Width
        MyTest.Height = NS.Height

        ' The frame's scale and rotation are inverted, so a frame scale of 2 gives the item a
        ' scale of 0.5, matching the view.
        MyTest.Scale = 1 / (frame.Scale)
        MyTest.Rotation = -frame.Rotation


        center = Editor.Editor.getFrameCenter(frame)
        ' The item is centered on the frame center, e.g. center (1000,500) with size 800x600 gives
        ' location (600,200).
        NL.X = center.X - NS.Width / 2
        NL.Y = center.Y - NS.Height / 2
        MyTest.Location = NL
        Editor.Editor.Add(MyTest, changes)
        AddEffectTo(MyTest, changes)

        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)


    End Sub

#Region "Acosociation"
    ReadOnly Property Association As System.Windows.FrameworkElement Implements EditAssociation.Association
        Get
            Association = AssociationGrid
        End Get
    End Property
#End Region


#Region "Inline inset"
    ''' <summary>
    ''' Starts an insert drag from `item`: it finds the following indicator, shows the inserter and
    ''' captures the mouse; `UpdateLayout` runs first so `InserterTick` can transform coordinates
    ''' against a laid-out overlay.
    ''' </summary>
    Public Sub StartInsert(ByVal item As IndexIndicator)
        InserterIndicator = item
        NextIndicator = GetNextIndicator(InserterIndicator)
        InlineInserter.Visibility = Windows.Visibility.Visible
        InlineInserter.UpdateLayout()
        InlineInserter.CaptureMouse()
        InserterTick()
    End Sub
    Private Sub InlineInserter_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles InlineInserter.IsMouseCapturedChanged
        Editor.Editor.RefreshIndicators()
        ' Gaining capture draws the first frame; losing it, for any reason, hides the inserter.
        If e.NewValue = True Then
            InserterTick()
        Else
            InlineInserter.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub InlineInserter_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles InlineInserter.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso InlineInserter.IsMouseCaptured Then
            InserterTick()
            e.Handled = True
        End If
    End Sub

    Private Sub InlineInserter_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles InlineInserter.MouseUp
        Dim changes As New ChangeCollection
        If e.ChangedButton = Input.MouseButton.Left AndAlso InlineInserter.IsMouseCaptured Then
            InlineInserter.ReleaseMouseCapture()
            If CurrentItem Is Nothing Then
            Else
                ' The new transition goes right after the one that owns the indicator, e.g. index
                ' 3 becomes 4; if that transition is not in the panel, -1 stays and `AddEffectTo`
                ' appends.
                Dim InserterLocation As Integer = Editor.APane.Panel.Children.IndexOf(InserterIndicator.Transition)
                If InserterLocation >= 0 Then InserterLocation += 1
                AddEffectTo(CurrentItem, InserterLocation, changes)
                BeginAddAnimation()
            End If
            e.Handled = True
        End If
        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)
    End Sub

    Public Sub InserterTick()
        Dim MP As Point = Mouse.GetPosition(InlineInserter)
        ' Offset of 11 puts the point (11,11) of the border under the pointer.
        InserterBorder.Margin = New Thickness(MP.X - 11, MP.Y - 11, 0, 0)
        ' Draws a line from the point (11,11) of the source indicator's adder, through the
        ' pointer, to the same point on the next indicator's adder, or ending at the pointer when
        ' there is no next one.
        Dim StartPoint As Point = InserterIndicator.Adder.TransformToVisual(InlineInserter).Transform(New Point(11, 11))
        Dim EndPoint As Point
        If NextIndicator IsNot Nothing Then
            EndPoint = NextIndicator.Adder.TransformToVisual(InlineInserter).Transform(New Point(11, 11))
        Else
            EndPoint = MP
        End If
        F1.StartPoint = StartPoint
        L1.Point = MP
        L2.Point = EndPoint

        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Walks the panel backwards, remembering the last transition indicator seen, so on reaching
    ''' `current` it returns the indicator of the next transition effect in forward order;
    ''' non-transition children are skipped. For children [A, X, B] with X not a transition,
    ''' `current` = A returns B. The result is Nothing when `current` is last or absent.
    ''' </summary>
    Public Function GetNextIndicator(current As IndexIndicator) As IndexIndicator
        Dim NextOne As IndexIndicator = Nothing
        With Editor.APane.Panel.Children
            For I As Integer = .Count - 1 To 0 Step -1
                If TypeOf .Item(I) Is VTransitionEffect Then
                    If Object.ReferenceEquals(current, CType(.Item(I), VTransitionEffect).Indicator) Then Return NextOne
                    NextOne = CType(.Item(I), VTransitionEffect).Indicator
                End If
            Next
        End With
        Return Nothing
    End Function
#End Region

#Region "Inline change"
    ''' <summary>
    ''' Starts a drag to retarget an existing transition; the changer shows the indicator's text and
    ''' follows the pointer until release.
    ''' </summary>
    Public Sub StartChange(ByVal item As IndexIndicator)
        IndicatorToChange = item
        InlineChanger.Visibility = Windows.Visibility.Visible
        ChangerText.Text = item.Text
        InlineChanger.UpdateLayout()
        InlineChanger.CaptureMouse()
        ChangerTick()
    End Sub
    Private Sub InlineChanger_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles InlineChanger.IsMouseCapturedChanged
        Editor.Editor.RefreshIndicators()
        If e.NewValue = True Then
            ChangerTick()
        Else
            InlineChanger.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    Private Sub InlineChanger_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles InlineChanger.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso InlineChanger.IsMouseCaptured Then
            ChangerTick()
            e.Handled = True
        End If
    End Sub

    Private Sub InlineChanger_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles InlineChanger.MouseUp
        Dim changes As New ChangeCollection
        If e.ChangedButton = Input.MouseButton.Left AndAlso InlineChanger.IsMouseCaptured Then
            InlineChanger.ReleaseMouseCapture()
            ' Releasing over empty space removes the transition; releasing over an item retargets
            ' it to that item.
            If CurrentItem Is Nothing Then
                Editor.APane.Remove(IndicatorToChange.Transition, changes)
            Else
                Editor.APane.ChangeTransitionTarget(IndicatorToChange.Transition, CurrentItem, changes)
                BeginAddAnimation()
            End If
            e.Handled = True
        End If
        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)
    End Sub

    Public Sub ChangerTick()
        Dim MP As Point = Mouse.GetPosition(InlineChanger)
        ' Offset of 22 puts the point (22,22) of the changer border under the pointer.
        ChangerBorder.Margin = New Thickness(MP.X - 22, MP.Y - 22, 0, 0)
        ' Hides the dragged indicator and its adder during the drag; capture changes call
        ' `RefreshIndicators` on the editor.
        IndicatorToChange.Visibility = Windows.Visibility.Collapsed
        IndicatorToChange.Adder.Visibility = Windows.Visibility.Collapsed
        RefreshSelection()
    End Sub
#End Region


    ''' <summary>
    ''' While this editor is visible, each transition indicator is rounded on its left and its adder
    ''' on its right, so the two read as one joined shape; when hidden, the indicator is fully
    ''' rounded with radius 11 and the adder is square.
    ''' </summary>
    Public Sub RefreshAdders()
        Dim CR5L As New CornerRadius(5, 0, 0, 5)
        Dim CR11R As New CornerRadius(0, 11, 11, 0)
        Dim R5 As New CornerRadius(11)
        Dim R0 As New CornerRadius(0)
        With Editor.APane.Panel.Children
            For I As Integer = 0 To .Count - 1
                If TypeOf .Item(I) Is VTransitionEffect Then
                    Dim T As VTransitionEffect = .Item(I)
                    If IsVisible Then
                        T.Indicator.CornerRadius = CR5L
                        T.Indicator.Adder.CornerRadius = CR11R
                    Else
                        T.Indicator.CornerRadius = R5
                        T.Indicator.Adder.CornerRadius = R0
                    End If
                End If
            Next
        End With
        ' Re-applies indicator state on the editor surface after the corners change.
        Editor.Editor.RefreshIndicators()
    End Sub
End Class
