' Shows a panel of effect buttons that apply an entrance, emphasis, leave or transition effect
' either to the editor's selected items or to one target transition in the editor's APane panel.
' Hovering a button calls StartPreview, which arms a 500 ms timer; on its tick PreviewAnimation
' builds one AnimationEffectData per target and plays it in the editor's preview renderer. Leaving
' a button calls StopPreview, which rewinds the renderer to the frame saved in LastEditorState.
' Clicking calls SelectAnimation, which either swaps the target transition's data, hands the
' effect to the transition editor, or raises Click for the owner to apply. LastEditorState is
' captured in IsVisibleChanged, so the panel must have been shown before any preview or selection
' runs.
Imports WPFControls

Public Class CommonEffectsSelector
    ''' <summary>
    ''' Raised only when there is no valid target transition, the preview renderer was not active
    ''' when the panel opened, the transition editor is hidden and at least one item is selected; it
    ''' carries the selected items and the effect data array, one element per item in selection
    ''' order.
    ''' </summary>
    Event Click(sender As Object, Items() As IChild, animationEffectData() As AnimationEffectData)

    ''' <summary>
    ''' Editor is assigned right after InitializeComponent so every later member can reach it; the
    ''' remaining lines set the option controls to a 1000 ms duration, zero delay, OnClick start and
    ''' additive delay on.
    ''' </summary>
    Public Sub New(ownerEditor As Editor)
        InitializeComponent()
        Editor = ownerEditor
        List.SB.StyleIndex = 1
        ' Every child of PTranstion is cast to a WPFControls Button, so adding any other control
        ' type there throws InvalidCastException when the panel is built.
        For i = 0 To PTranstion.Children.Count - 1
            CType(PTranstion.Children(i), WPFControls.Controls.Button).Lab.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Next
        ADelay.StartFromZero()
        ADuration.SetDuration(TimeSpan.FromMilliseconds(1000))
        ADelay.SetDuration(TimeSpan.Zero)
        AStartMode.SetAnimationStartMode(AnimationStartMode.OnClick)
        AAdditive.SetChecked(True)
    End Sub

    ''' <summary>
    ''' Acts as a hover delay: StartPreview restarts it, so moving quickly across several buttons
    ''' only previews the one the pointer rests on for 500 ms.
    ''' </summary>
    Public WithEvents HoverTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
    ''' <summary>
    ''' Picks the overload by whether StartPreview was given ready-made data; with none, fresh data
    ''' is built from the current option controls at the moment the preview plays.
    ''' </summary>
    Private Sub HoverTimer_Tick(sender As Object, e As EventArgs) Handles HoverTimer.Tick
        If PreviewEffect IsNot Nothing Then
            If data IsNot Nothing Then
                PreviewAnimation(PreviewEffect, data)
            Else
                PreviewAnimation(PreviewEffect)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared between StartPreview and HoverTimer_Tick; holds the effect waiting for the timer to
    ''' fire.
    ''' </summary>
    Friend PreviewEffect As AnimationEffectGetter
    ''' <summary>
    ''' Nothing means the tick builds its own data; a list means that exact list is played
    ''' unchanged.
    ''' </summary>
    Friend data As List(Of AnimationEffectData)
    ''' <summary>
    ''' The timer is stopped before the checks, so a hover with previews switched off also cancels
    ''' any preview still pending from an earlier button.
    ''' </summary>
    Public Sub StartPreview(getter As AnimationEffectGetter)
        HoverTimer.Stop()
        ' Previews run only when the preview check box is not cleared and the editor's
        ' PreviewAnimationBeforeApply setting is on.
        If CAllowPreview.Checked = CheckValue.None Then Return
        If Editor.PreviewAnimationBeforeApply = False Then Return
        PreviewEffect = getter
        ' Clearing data here keeps a list left by the other overload from being replayed for a
        ' different effect.
        data = Nothing
        HoverTimer.Start()
    End Sub
    ''' <summary>
    ''' Same gating as the single-argument overload, but the caller's list is kept and later played
    ''' as-is, without SetDataProperties.
    ''' </summary>
    Public Sub StartPreview(getter As AnimationEffectGetter, data As List(Of AnimationEffectData))
        HoverTimer.Stop()
        If CAllowPreview.Checked = CheckValue.None Then Return
        If Editor.PreviewAnimationBeforeApply = False Then Return
        PreviewEffect = getter
        Me.data = data
        HoverTimer.Start()
    End Sub
    ''' <summary>
    ''' Halts the running preview and jumps back to the render frame saved when the panel opened;
    ''' LastEditorState is Nothing until the panel has been shown once.
    ''' </summary>
    Public Sub StopPreview()
        HoverTimer.Stop()
        Editor.PRenderer.StopAnimationAndKeepPreview()
        Editor.PRenderer.SetCurrentFrame(LastEditorState.ActiveRenderFrame)
    End Sub
    ''' <summary>
    ''' Used when the panel hides, to end the preview entirely using the saved editor state rather
    ''' than only rewinding the frame.
    ''' </summary>
    Public Sub EndPreview()
        HoverTimer.Stop()
        Editor.PRenderer.StopAnyAnimation(LastEditorState)
    End Sub

    ''' <summary>
    ''' Public backing field for Editor; the property adds no logic, so assigning either has the
    ''' same effect.
    ''' </summary>
    Public WithEvents _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
        End Set
    End Property
    ''' <summary>
    ''' Set to True by SetSidebarMode and by SetOnlyTransition(False), and to False by
    ''' SetOnlyTransition(True).
    ''' </summary>
    Friend _AllowPreview As Boolean
    Public Property AllowPreview As Boolean
        Get
            Return _AllowPreview
        End Get
        Set(value As Boolean)
            _AllowPreview = value
        End Set
    End Property
    ''' <summary>
    ''' Full layout: every group and side element is visible at 690 by 333, and the list's 243-unit
    ''' right margin keeps it clear of the elements shown here; RequireSelection turns on the
    ''' no-selection notice.
    ''' </summary>
    Public Sub ShowAll()
        GEn.Visibility = Windows.Visibility.Visible
        GEm.Visibility = Windows.Visibility.Visible
        GEx.Visibility = Windows.Visibility.Visible
        R1.Visibility = Windows.Visibility.Visible
        R2.Visibility = Windows.Visibility.Visible
        R3.Visibility = Windows.Visibility.Visible
        Grid1.Visibility = Windows.Visibility.Visible
        Rectangle1.Visibility = Windows.Visibility.Visible
        Width = 690
        Height = 333
        List.Margin = New Thickness(0, 0, 243, 0)
        RequireSelection = True
    End Sub

    ''' <summary>
    ''' Transition-only layout: the GEn, GEm and GEx groups and rows R2 and R3 collapse while R1
    ''' stays, the list scrolls back to the top and fills a 447 by 175 panel, and no selection is
    ''' required because a transition target can stand in for it.
    ''' </summary>
    Public Sub SetOnlyTransition()
        GEn.Visibility = Windows.Visibility.Collapsed
        GEm.Visibility = Windows.Visibility.Collapsed
        GEx.Visibility = Windows.Visibility.Collapsed
        R1.Visibility = Windows.Visibility.Visible
        R2.Visibility = Windows.Visibility.Collapsed
        R3.Visibility = Windows.Visibility.Collapsed

        Grid1.Visibility = Windows.Visibility.Collapsed
        Rectangle1.Visibility = Windows.Visibility.Collapsed
        List.SB.Value = 0

        Width = 447
        List.Margin = New Thickness(0)
        Height = 175
        RequireSelection = False
    End Sub

    ''' <summary>
    ''' Used by SetTargetTransition; the same compact layout as transition-only mode but with
    ''' AllowPreview left on.
    ''' </summary>
    Sub SetSidebarMode()
        SetOnlyTransition()
        AllowPreview = True
    End Sub
    ''' <summary>
    ''' True gives the compact layout with AllowPreview off; False restores the full layout with
    ''' AllowPreview on.
    ''' </summary>
    Public Sub SetOnlyTransition(value As Boolean)
        If value = True Then
            SetOnlyTransition()
            AllowPreview = False
        Else
            ShowAll()
            AllowPreview = True
        End If
    End Sub
    ''' <summary>
    ''' Copies the option controls into one item's data, where index is that item's position in the
    ''' selection and scales the delay when additive delay is on.
    ''' </summary>
    Public Sub SetDataProperties(index As Integer, data As AnimationEffectData)
        ' Non-transition effects take the chosen start mode as-is; a transition given WithPrevious
        ' is switched to AfterPrevious, and its other modes pass through.
        data.StartMode = If(data.Getter.Type <> EffectType.Transition, AStartMode.AnimationStartMode, If(AStartMode.AnimationStartMode = AnimationStartMode.WithPrevious, AnimationStartMode.AfterPrevious, AStartMode.AnimationStartMode))
        data.Duration = ADuration.GetDuration
        ' With a 200 ms delay and additive on, items 0, 1 and 2 begin at 200, 400 and 600 ms; with
        ' additive off all three begin at 200 ms. The first item always gets one full delay, not
        ' zero.
        data.BeginTime = TimeSpan.FromMilliseconds(ADelay.GetDuration.TotalMilliseconds * If(AAdditive.Checked, index + 1, 1))
    End Sub
    ''' <summary>
    ''' Builds data the same way SelectAnimation does for the selection, so the preview matches what
    ''' a click would apply, then plays it through the list overload.
    ''' </summary>
    Public Sub PreviewAnimation(getter As AnimationEffectGetter)
        Dim datas As New List(Of AnimationEffectData)

        Dim itmes = Editor.Selection.SelectedItems.ToArray
        ' A valid target transition replaces the selection with its single Target, so exactly one
        ' data item is built.
        If HasValidTargetTransition() Then itmes = {_targetTransition.Target}
        For i = 0 To itmes.Count - 1
            datas.Add(getter.GetNewData)
            SetDataProperties(i, datas.Last)
        Next

        PreviewAnimation(getter, datas)
    End Sub
    ''' <summary>
    ''' Plays the given data on the current targets; it is reached from the hover timer and does
    ''' nothing when the renderer was already in preview mode when the panel opened.
    ''' </summary>
    Public Sub PreviewAnimation(getter As AnimationEffectGetter, data As List(Of AnimationEffectData))
        ' Returning here leaves HoverTimer running, so the tick repeats every 500 ms until a leave
        ' or new hover stops it; otherwise StopPreview below stops the timer, and the effect plays
        ' once.
        If LastEditorState.PreviewRendererActive Then Return

        StopPreview()

        ' Makes the panel almost invisible so the preview on the canvas behind it can be seen;
        ' PreviewMouseMove sets it back to 1 when the pointer moves over the panel.
        Opacity = 0.01
        If Not LastEditorState.PreviewRendererActive Then


            Dim itmes = Editor.Selection.SelectedItems.ToArray
            ' Targets are chosen exactly as in the single-argument overload, so the element count
            ' of data lines up with them when that overload built it.
            If HasValidTargetTransition() Then itmes = {_targetTransition.Target}

            Dim l As New List(Of Object)(itmes.Count)
            For i = 0 To itmes.Count - 1
                l.Add(itmes(i))
            Next
            Dim c = l.Count
            ' With nothing selected and no target transition there is nothing to animate; the
            ' panel stays at 0.01 opacity until the mouse moves over it.
            If c = 0 Then Return

            Editor.PRenderer.StartCustomSequence(data, l, LastEditorState, True)

        End If
    End Sub


    ''' <summary>
    ''' A target transition gets a single data item with the effect's own defaults, since
    ''' SetDataProperties is not applied there; otherwise each selected item gets data shaped by the
    ''' option controls.
    ''' </summary>
    Public Sub SelectAnimation(getter As AnimationEffectGetter)
        If HasValidTargetTransition() Then
            SelectAnimation(getter, {getter.GetNewData})
        Else
            Dim datas As New List(Of AnimationEffectData)
            Dim itmes = Editor.Selection.SelectedItems.ToArray
            For i = 0 To itmes.Count - 1
                datas.Add(getter.GetNewData)
                SetDataProperties(i, datas.Last)
            Next
            SelectAnimation(getter, datas.ToArray)
        End If
    End Sub
    ''' <summary>
    ''' Read by UpdateNoSelectionGrid; ShowAll sets it True and SetOnlyTransition sets it False.
    ''' </summary>
    Public RequireSelection As Boolean
    ''' <summary>
    ''' Closes the editor's drop-down and ends any preview first, so the preview never stays on
    ''' screen once a choice is made.
    ''' </summary>
    Public Sub SelectAnimation(getter As AnimationEffectGetter, data As AnimationEffectData())
        Editor.DropDown.IsOpen = False
        StopPreview()
        If HasValidTargetTransition() Then
            ' Only data(0) is used on this path; the old data is kept so the recorded change holds
            ' both the before and after values.
            Dim old = _targetTransition.Data
            _targetTransition.SetData(data(0))
            Editor.ChangeManager.AddDone(New EditorChange(Editor, "Action", "ChangeTransitionEffect", "OldData", old, "NewData", data(0), "Transition", _targetTransition))
            Editor.APane.ChangeListner.OnChanged()
        Else
            ' Tested against the snapshot taken when the panel opened: if the renderer was in
            ' preview mode then, the renderer is switched to path editing and the effect goes to
            ' the transition editor, and data is not used.
            If LastEditorState.PreviewRendererActive Then
                Editor.PRenderer.SetAsEditingPath()
                Editor.TransitionEditor.CurrentEffect = getter
            ElseIf Editor.TransitionEditor.IsVisible Then
                ' The transition editor's own button: the choice is the effect it adds next.
                Editor.TransitionEditor.CurrentEffect = getter
            Else

                ' The selection is read again here rather than reusing the array the data was
                ' built from; with an empty selection the method returns before ShowLast.
                Dim itmes = Editor.Selection.SelectedItems.ToArray
                Dim c = itmes.Count
                If c = 0 Then Return
                RaiseEvent Click(Me, itmes, data)
            End If

            ' Runs after each non-target branch except the empty-selection return above.
            Editor.APane.ShowLast()
        End If
    End Sub


    ''' <summary>
    ''' Set only through SetTargetTransition and checked on every use through
    ''' HasValidTargetTransition, because the transition may have left the APane panel since it was
    ''' set.
    ''' </summary>
    Friend _targetTransition As VTransitionEffect
    ''' <summary>
    ''' Passing Nothing makes later calls fall back to the selected items, though the layout stays
    ''' in sidebar mode.
    ''' </summary>
    Public Sub SetTargetTransition(targetTransition As VTransitionEffect)
        _targetTransition = targetTransition
        SetSidebarMode()
    End Sub
    ''' <summary>
    ''' False when no target was set or the target is no longer a child of the APane panel, so a
    ''' stale reference quietly falls back to the selection.
    ''' </summary>
    Public Function HasValidTargetTransition() As Boolean
        Return _targetTransition IsNot Nothing AndAlso Editor.APane.Panel.Children.Contains(_targetTransition)
    End Function

    ''' <summary>
    ''' Snapshot of the editor taken each time the panel becomes visible; the preview rewind, the
    ''' preview-active checks and EndPreview all read it.
    ''' </summary>
    Friend LastEditorState As EditorState
    Private Sub CommonEffectsSelector_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' On show: a duration under 100 ms has its text replaced with "1", the editor state is
        ' captured, the no-selection notice is refreshed and opacity is reset in case a preview
        ' left it at 0.01.
        If e.NewValue = True Then

            If ADuration.GetDuration.TotalMilliseconds < 100 Then ADuration.Txt.Text = "1"
            LastEditorState = Editor.GetEditorState

            UpdateNoSelectionGrid()
            Me.Opacity = 1

        Else
            ' On hide, a checked preview box is cleared, so previews stay off the next time the
            ' panel opens until the user checks it again.
            If CAllowPreview.Checked = CheckValue.Checked Then CAllowPreview.Checked = CheckValue.None
            ' A renderer switched to path editing by SelectAnimation is left running; any other
            ' active preview is ended.
            If Editor.IsPreviewRendererActive AndAlso Editor.PRenderer.IsEditingPath = False Then EndPreview()
        End If
    End Sub


    ''' <summary>
    ''' Runs only when the panel becomes visible, so a selection change while the panel is open does
    ''' not update the notice.
    ''' </summary>
    Sub UpdateNoSelectionGrid()
        If RequireSelection AndAlso Editor.Selection.SelectedItems.Count = 0 Then
            NoSelectionGrid.Visibility = Windows.Visibility.Visible
        Else
            NoSelectionGrid.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
#Region "Effect select handlers"

    ''' <summary>
    ''' Every button below has a Click and a MouseEnter handler that look up the same string key: E
    ''' buttons in EnteranceEffects, P buttons in LeaveEffects, T buttons in TransitionEffects and F
    ''' buttons in EmphasisEffects. Each key must match the collection's key exactly, and each pair
    ''' must use the same key so the preview matches what is applied.
    ''' </summary>
    Private Sub EFadeAndMove_Click(sender As Object, e As System.EventArgs) Handles EFadeAndMove.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Fade And Move")
        SelectAnimation(ef)
    End Sub

    Private Sub EFadeAndMove_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EFadeAndMove.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Fade And Move")
        StartPreview(ef)
    End Sub

    ''' <summary>
    ''' The handler names differ from the button, but the Handles clause binds them to EGrowAndTurn
    ''' and the "Grow And Turn" key.
    ''' </summary>
    Private Sub ERotateZoom_Click(sender As Object, e As System.EventArgs) Handles EGrowAndTurn.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Grow And Turn")
        SelectAnimation(ef)
    End Sub

    Private Sub ERotateZoom_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EGrowAndTurn.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Grow And Turn")
        StartPreview(ef)
    End Sub

    Private Sub ESplit_Click(sender As Object, e As System.EventArgs) Handles ESplit.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Split")
        SelectAnimation(ef)
    End Sub

    Private Sub ESplit_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ESplit.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Split")
        StartPreview(ef)
    End Sub

    Private Sub ERandomLines_Click(sender As Object, e As System.EventArgs) Handles ERandomLines.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Random Lines")
        SelectAnimation(ef)
    End Sub

    Private Sub ERandomLines_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ERandomLines.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Random Lines")
        StartPreview(ef)
    End Sub

    Private Sub ERects_Click(sender As Object, e As System.EventArgs) Handles ERects.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Rects")
        SelectAnimation(ef)
    End Sub

    Private Sub ERects_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ERects.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Rects")
        StartPreview(ef)
    End Sub

    Private Sub EAppear_Click(sender As Object, e As System.EventArgs) Handles EAppear.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Appear")
        SelectAnimation(ef)
    End Sub

    Private Sub EAppear_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EAppear.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Appear")
        StartPreview(ef)
    End Sub

    Private Sub EEllipse_Click(sender As Object, e As System.EventArgs) Handles EEllipse.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Ellipse")
        SelectAnimation(ef)
    End Sub

    Private Sub EEllipse_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EEllipse.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Ellipse")
        StartPreview(ef)
    End Sub

    Private Sub EFade_Click(sender As Object, e As System.EventArgs) Handles EFade.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Fade")
        SelectAnimation(ef)
    End Sub

    Private Sub EFade_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EFade.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Fade")
        StartPreview(ef)
    End Sub

    Private Sub EWipe_Click(sender As Object, e As System.EventArgs) Handles EWipe.Click
        Dim ef = Editor.EffectsManager.EnteranceEffects("Wipe")
        SelectAnimation(ef)
    End Sub

    Private Sub EWipe_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles EWipe.MouseEnter
        Dim ef = Editor.EffectsManager.EnteranceEffects("Wipe")
        StartPreview(ef)
    End Sub

    Private Sub PFadeAndMove_Click(sender As Object, e As System.EventArgs) Handles PFadeAndMove.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Fade And Move")
        SelectAnimation(ef)
    End Sub

    Private Sub PFadeAndMove_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PFadeAndMove.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Fade And Move")
        StartPreview(ef)
    End Sub

    Private Sub PShrinkAndTurn_Click(sender As Object, e As System.EventArgs) Handles PShrinkAndTurn.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Shrink And Turn")
        SelectAnimation(ef)
    End Sub

    Private Sub PShrinkAndTurn_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PShrinkAndTurn.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Shrink And Turn")
        StartPreview(ef)
    End Sub

    Private Sub PSplit_Click(sender As Object, e As System.EventArgs) Handles PSplit.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Split")
        SelectAnimation(ef)
    End Sub

    Private Sub PSplit_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PSplit.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Split")
        StartPreview(ef)
    End Sub

    Private Sub PRandomLines_Click(sender As Object, e As System.EventArgs) Handles PRandomLines.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Random Lines")
        SelectAnimation(ef)
    End Sub

    Private Sub PRandomLines_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PRandomLines.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Random Lines")
        StartPreview(ef)
    End Sub

    Private Sub PRects_Click(sender As Object, e As System.EventArgs) Handles PRects.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Rects")
        SelectAnimation(ef)
    End Sub

    Private Sub PRects_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PRects.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Rects")
        StartPreview(ef)
    End Sub

    Private Sub PDisappear_Click(sender As Object, e As System.EventArgs) Handles PDisappear.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Disappear")
        SelectAnimation(ef)
    End Sub

    Private Sub PDisappear_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PDisappear.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Disappear")
        StartPreview(ef)
    End Sub

    Private Sub PEllipse_Click(sender As Object, e As System.EventArgs) Handles PEllipse.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Ellipse")
        SelectAnimation(ef)
    End Sub

    Private Sub PEllipse_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PEllipse.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Ellipse")
        StartPreview(ef)
    End Sub

    Private Sub PFade_Click(sender As Object, e As System.EventArgs) Handles PFade.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Fade")
        SelectAnimation(ef)
    End Sub

    Private Sub PFade_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PFade.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Fade")
        StartPreview(ef)
    End Sub

    Private Sub PWipe_Click(sender As Object, e As System.EventArgs) Handles PWipe.Click
        Dim ef = Editor.EffectsManager.LeaveEffects("Wipe")
        SelectAnimation(ef)
    End Sub

    Private Sub PWipe_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles PWipe.MouseEnter
        Dim ef = Editor.EffectsManager.LeaveEffects("Wipe")
        StartPreview(ef)
    End Sub

    Private Sub TZoom_Click(sender As Object, e As System.EventArgs) Handles TZoom.Click
        ' This key is spelled the same way in both TZoom handlers; changing it in one only would
        ' make preview and selection disagree.
        Dim ef = Editor.EffectsManager.TransitionEffects("Zooom")
        SelectAnimation(ef)

    End Sub

    Private Sub TZoom_Mouseenter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TZoom.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Zooom")
        StartPreview(ef)
    End Sub

    Private Sub TFadeZoom_Click(sender As Object, e As System.EventArgs) Handles TFadeZoom.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Fade And Zoom")
        SelectAnimation(ef)
    End Sub

    Private Sub TFadeZoom_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TFadeZoom.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Fade And Zoom")
        StartPreview(ef)
    End Sub

    Private Sub TNoise_Click(sender As Object, e As System.EventArgs) Handles TNoise.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Noise")
        SelectAnimation(ef)
    End Sub

    Private Sub TNoise_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TNoise.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Noise")
        StartPreview(ef)
    End Sub

    Private Sub TFadeRotateZoom_Click(sender As Object, e As System.EventArgs) Handles TFadeRotateZoom.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Rotate And Zoom")
        SelectAnimation(ef)
    End Sub

    Private Sub TFadeRotateZoom_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TFadeRotateZoom.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Rotate And Zoom")
        StartPreview(ef)
    End Sub

    Private Sub TShapeZoom_Click(sender As Object, e As System.EventArgs) Handles TShapeZoom.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Shape Zoom")
        SelectAnimation(ef)
    End Sub

    Private Sub TShapeZoom_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TShapeZoom.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Shape Zoom")
        StartPreview(ef)
    End Sub

    Private Sub TBasicF_Click(sender As Object, e As System.EventArgs) Handles TBasicF.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Basic Float")
        SelectAnimation(ef)
    End Sub

    Private Sub TBasicF_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TBasicF.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Basic Float")
        StartPreview(ef)
    End Sub

    Private Sub TBasicP_Click(sender As Object, e As System.EventArgs) Handles TBasicP.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Basic Push")
        SelectAnimation(ef)
    End Sub

    Private Sub TBasicP_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TBasicP.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Basic Push")
        StartPreview(ef)
    End Sub

    Private Sub TZoomBlur_Click(sender As Object, e As System.EventArgs) Handles TZoomBlur.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Zoom Blur")
        SelectAnimation(ef)
    End Sub

    Private Sub TZoomBlur_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TZoomBlur.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Zoom Blur")
        StartPreview(ef)
    End Sub

    Private Sub TSplitTilt_Click(sender As Object, e As System.EventArgs) Handles TSplitTilt.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Split Tilt")
        SelectAnimation(ef)
    End Sub

    Private Sub TSplitTilt_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TSplitTilt.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Split Tilt")
        StartPreview(ef)
    End Sub

    Private Sub T3DRotate_Click(sender As Object, e As System.EventArgs) Handles T3DRotate.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Rotate 3D")
        SelectAnimation(ef)
    End Sub

    Private Sub T3DRotate_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles T3DRotate.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Rotate 3D")
        StartPreview(ef)
    End Sub

    Private Sub TTransitionColor_Click(sender As Object, e As System.EventArgs) Handles TTransitionColor.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Transition Color")
        SelectAnimation(ef)
    End Sub

    Private Sub TTransitionColor_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TTransitionColor.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Transition Color")
        StartPreview(ef)
    End Sub

    Private Sub TAppear_Click(sender As Object, e As System.EventArgs) Handles TAppear.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Appear")
        SelectAnimation(ef)
    End Sub

    Private Sub TAppear_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TAppear.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Appear")
        StartPreview(ef)
    End Sub

    Private Sub TFade_Click(sender As Object, e As System.EventArgs) Handles TFade.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("Fade")
        SelectAnimation(ef)
    End Sub

    Private Sub TFade_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TFade.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("Fade")
        StartPreview(ef)
    End Sub

    ''' <summary>
    ''' Bound to TGrayScale by the Handles clause, whatever the method name says, using the
    ''' "GrayScale" key.
    ''' </summary>
    Private Sub TGrayScaleBlink_Click(sender As Object, e As System.EventArgs) Handles TGrayScale.Click
        Dim ef = Editor.EffectsManager.TransitionEffects("GrayScale")
        SelectAnimation(ef)
    End Sub

    Private Sub TGrayScaleBlink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TGrayScale.MouseEnter
        Dim ef = Editor.EffectsManager.TransitionEffects("GrayScale")
        StartPreview(ef)
    End Sub


    ''' <summary>
    ''' One shared leave handler for every effect button; a new button must also be added to this
    ''' list, or leaving it will not stop its pending or running preview.
    ''' </summary>
    Private Sub Buttons_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TNoise.MouseLeave, TZoomBlur.MouseLeave, TShapeZoom.MouseLeave, T3DRotate.MouseLeave, TSplitTilt.MouseLeave,
        TBasicF.MouseLeave, TBasicP.MouseLeave, TTransitionColor.MouseLeave, TAppear.MouseLeave, TFade.MouseLeave,
         ERects.MouseLeave, EFade.MouseLeave, EGrowAndTurn.MouseLeave, ESplit.MouseLeave, ERandomLines.MouseLeave, EAppear.MouseLeave,
         EEllipse.MouseLeave, EFadeAndMove.MouseLeave, EWipe.MouseLeave,
         FGrowShrink.MouseLeave, FRotate.MouseLeave, FFade.MouseLeave, FTeeter.MouseLeave, FBlink.MouseLeave,
         PRects.MouseLeave, PFade.MouseLeave, PShrinkAndTurn.MouseLeave, PSplit.MouseLeave, PRandomLines.MouseLeave, PDisappear.MouseLeave,
         PEllipse.MouseLeave, PFadeAndMove.MouseLeave, PWipe.MouseLeave, TGrayScale.MouseLeave, TZoom.MouseLeave, TFadeRotateZoom.MouseLeave, TFadeZoom.MouseLeave

        StopPreview()
    End Sub

    Private Sub FGrowShrink_Click(sender As Object, e As System.EventArgs) Handles FGrowShrink.Click
        Dim ef = Editor.EffectsManager.EmphasisEffects("Grow And Shrink")
        SelectAnimation(ef)
    End Sub

    Private Sub FGrowShrink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles FGrowShrink.MouseEnter
        Dim ef = Editor.EffectsManager.EmphasisEffects("Grow And Shrink")
        StartPreview(ef)
    End Sub

    Private Sub FRotate_Click(sender As Object, e As System.EventArgs) Handles FRotate.Click
        Dim ef = Editor.EffectsManager.EmphasisEffects("Rotate")
        SelectAnimation(ef)
    End Sub

    Private Sub FRotate_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles FRotate.MouseEnter
        Dim ef = Editor.EffectsManager.EmphasisEffects("Rotate")
        StartPreview(ef)
    End Sub

    Private Sub FFade_Click(sender As Object, e As System.EventArgs) Handles FFade.Click
        Dim ef = Editor.EffectsManager.EmphasisEffects("Fade")
        SelectAnimation(ef)
    End Sub

    Private Sub FFade_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles FFade.MouseEnter
        Dim ef = Editor.EffectsManager.EmphasisEffects("Fade")
        StartPreview(ef)
    End Sub

    Private Sub FTeeter_Click(sender As Object, e As System.EventArgs) Handles FTeeter.Click
        Dim ef = Editor.EffectsManager.EmphasisEffects("Teeter")
        SelectAnimation(ef)
    End Sub

    Private Sub FTeeter_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles FTeeter.MouseEnter
        Dim ef = Editor.EffectsManager.EmphasisEffects("Teeter")
        StartPreview(ef)
    End Sub

    Private Sub FBlink_Click(sender As Object, e As System.EventArgs) Handles FBlink.Click
        Dim ef = Editor.EffectsManager.EmphasisEffects("Blink")
        SelectAnimation(ef)
    End Sub

    Private Sub FBlink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles FBlink.MouseEnter
        Dim ef = Editor.EffectsManager.EmphasisEffects("Blink")
        StartPreview(ef)
    End Sub

#End Region

    ''' <summary>
    ''' Reset values differ from the constructor's: additive delay is turned off here although the
    ''' constructor turns it on, and the repeat count is set to 0, which the constructor leaves as
    ''' it is.
    ''' </summary>
    Private Sub BDefault_Click(sender As Object, e As System.EventArgs) Handles BDefault.Click
        AAdditive.Checked = False
        ADelay.SetDuration(TimeSpan.FromMilliseconds(0))
        ADuration.SetDuration(TimeSpan.FromMilliseconds(1000))
        ARepeat.SetRepeat(0)
        AStartMode.SetAnimationStartMode(AnimationStartMode.OnClick)
    End Sub

    ''' <summary>
    ''' Undoes the 0.01 opacity set by PreviewAnimation as soon as the pointer moves anywhere over
    ''' the panel, so the buttons become readable again.
    ''' </summary>
    Private Sub CommonEffectsSelector_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.PreviewMouseMove
        Opacity = 1
    End Sub
End Class
