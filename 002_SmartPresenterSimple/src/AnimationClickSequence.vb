' Plays an ordered list of animation effects one click step at a time. A step is the effect at the
' current index plus the WithPrevious effects that follow it; AfterPrevious effects chain on when
' a step finishes. Click moves forward, ClickBack rewinds, and an outside caller drives time
' through Tick, which also runs an optional auto-click countdown. After Reset the sequence is
' PreRunning: most methods do nothing, Click throws, and only Run moves it to Running. RepeatMode
' sets how long a looping effect lives: NaN until the next click, negative infinity until the next
' transition, and finite values complete normally.
Imports WPFControls
Imports System.Windows.Media.Animation

Public Class AnimationClickSequence
    Public Event OnReachComplete As EventHandler
    ''' <summary>
    ''' Paired with the parent's Children collection: the Parent setter edits that collection, while
    ''' SetParent only stores the reference so the parent's own collection handlers can call it
    ''' without recursing.
    ''' </summary>
    Friend WithEvents _Parent As AnimationStory
    Public Property Parent() As AnimationStory
        Get
            Return _Parent
        End Get
        Set(ByVal value As AnimationStory)
            If _Parent Is value Then Exit Property
            If _Parent IsNot Nothing Then _Parent.Children.Remove(Me)
            _Parent = value
            If _Parent IsNot Nothing Then _Parent.Children.Add(Me)
        End Set
    End Property
    Friend Sub SetParent(ByVal value As AnimationStory)
        If _Parent Is value Then Exit Sub
        _Parent = value
    End Sub
    Friend WithEvents _Children As New Collection(Of AnimationEffect)
    Public ReadOnly Property Children() As Collection(Of AnimationEffect)
        Get
            Return _Children
        End Get
    End Property
    ''' <summary>
    ''' Undoes what PreInsertItem did, so a removed effect no longer reports completion here and can
    ''' be inserted into another sequence.
    ''' </summary>
    Private Sub _Children_ItemRemoved(ByVal sender As Object, ByVal index As Integer, ByVal item As AnimationEffect) Handles _Children.ItemRemoved
        item.SetParent(Nothing)
        RemoveHandler item.OnFirstComplete, AddressOf FirstComplete
    End Sub
    ''' <summary>
    ''' Rejects an effect that already belongs to another sequence, then subscribes to its first
    ''' completion, which is what FirstComplete uses to chain AfterPrevious steps.
    ''' </summary>
    Private Sub _Children_PreInsertItem(ByVal sender As Object, ByVal index As Integer, ByVal item As AnimationEffect, ByRef insert As Boolean) Handles _Children.PreInsertItem
        If item.Parent IsNot Nothing AndAlso item.Parent IsNot Me Then
            insert = False
            Throw New Exception("Unable to set 'Parent'.")
        End If
        AddHandler item.OnFirstComplete, AddressOf FirstComplete
        item.SetParent(Me)
    End Sub
    ''' <summary>
    ''' Runs each time a step member finishes for the first time, and only while moving forward. It
    ''' acts once every member of GroupAnimation has finished. For example, with children [A
    ''' OnClick, B WithPrevious, C AfterPrevious, D OnClick] and step [A,B], the index moves to 2
    ''' and C starts. When C finishes, the index becomes 3, D is not AfterPrevious, and the step is
    ''' left empty to wait for a click.
    ''' </summary>
    Friend Sub FirstComplete(ByVal sender As Object, ByVal e As EventArgs)
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        Dim AniObj As AnimationEffect = CType(sender, AnimationEffect)
        If _IsClickNext Then
            For i As Integer = 0 To GroupAnimation.Count - 1
                If Not GroupAnimation(i)._OnFirstCompleteRaised Then Exit Sub
            Next
            _CurrentIndex += GroupAnimation.Count
            ' Completion needs the index to land exactly on Count; PushGroupAnimationAfter only
            ' builds steps inside the list.
            If _CurrentIndex = Children.Count Then
                SetState(SequenceAnimationState.Completed)
                RaiseEvent OnReachComplete(Me, Nothing)
            Else
                PushGroupAnimationAfter()
                StartCurrentGroup()
            End If
        End If
    End Sub
    Friend _State As SequenceAnimationState
    Public ReadOnly Property State() As SequenceAnimationState
        Get
            Return _State
        End Get
    End Property
    Friend Sub SetState(ByVal value As SequenceAnimationState)
        If _State = value Then Exit Sub
        _State = value
    End Sub
    Friend _CurrentIndex As Integer = 0
    Public ReadOnly Property CurrentIndex() As Integer
        Get
            Return _CurrentIndex
        End Get
    End Property
    Friend GroupAnimation As New List(Of AnimationEffect)
    Public Function IsCurrentGroupCompleted() As Boolean
        ' An empty step counts as completed, so a Click made while waiting for the first click
        ' goes straight to advancing.
        If GroupAnimation.Count = 0 Then Return True
        Dim Result As Boolean = True
        For i As Integer = 0 To GroupAnimation.Count - 1
            If Not GroupAnimation(i)._OnFirstCompleteRaised Then Result = False
        Next
        Return Result
    End Function
    Public Sub StartCurrentGroup()
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        If GroupAnimation.Count = 0 Then Exit Sub
        For i As Integer = 0 To GroupAnimation.Count - 1
            GroupAnimation(i).StartOrReStart()
            ' Starting a transition ends every effect set to repeat until the next transition
            ' (RepeatMode negative infinity).
            If GroupAnimation(i).Getter.Type = EffectType.Transition Then
                Abort_TillNextTransition()
            End If
        Next
        ' Stamps the parent with the time this step started.
        If _Parent IsNot Nothing Then
            _Parent._LastTime = Environment.TickCount
        End If
    End Sub
    Public Sub CompleteCurrentGroup()
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        If GroupAnimation.Count = 0 Then Exit Sub
        For i As Integer = 0 To GroupAnimation.Count - 1
            ' Effects with NaN or infinite RepeatMode are left running. Only effects that end are
            ' forced to their final frame, and they are flagged as completed so
            ' IsCurrentGroupCompleted then returns True.
            If Not Double.IsNaN(GroupAnimation(i).RepeatMode) AndAlso Not Double.IsInfinity(GroupAnimation(i).RepeatMode) Then
                GroupAnimation(i)._OnFirstCompleteRaised = True
                GroupAnimation(i).Stop()
                GroupAnimation(i).GoToEnd()
            End If
        Next
    End Sub
    Friend Sub SetToStart(ByVal index As Integer)
        ' Clamps the target into 0..Count-1. With no children the clamp gives -1 and nothing
        ' happens.
        index = Math.Max(0, index)
        index = Math.Min(_Children.Count - 1, index)
        If index <= -1 Then Exit Sub
        If _CurrentIndex = index Then
            For j As Integer = _CurrentIndex To index Step -1
                _Children(j).Abort()
                _Children(j).GoToStart()
            Next
        ElseIf _CurrentIndex > index Then
            For i As Integer = GroupAnimation.Count - 1 To 0 Step -1
                GroupAnimation(i).Abort()
                GroupAnimation(i).GoToStart()
            Next
            For j As Integer = Math.Min(_CurrentIndex, _Children.Count - 1) To index Step -1
                _Children(j).Abort()
                _Children(j).GoToStart()
            Next
        ElseIf _CurrentIndex < index Then
            For j As Integer = Math.Max(0, _CurrentIndex) To index
                _Children(j).Abort()
                _Children(j).GoToEnd()
            Next
            For i As Integer = 0 To GroupAnimation.Count - 1
                GroupAnimation(i).Abort()
                GroupAnimation(i).GoToEnd()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the first OnClick index at or after currentIndex, or Count when there is none.
    ''' </summary>
    Friend Function GetNextClickStart(ByVal currentIndex As Integer) As Integer
        If State = SequenceAnimationState.PreRunning Then Return -1
        For i As Integer = currentIndex To _Children.Count - 1
            If _Children(i).StartMode = AnimationStartMode.OnClick Then
                Return i
            End If
        Next
        'Exit for: that mean cant find it , it's at the end
        Return _Children.Count
    End Function
    ''' <summary>
    ''' Rebuilds the step at _CurrentIndex. The first child is taken whatever its StartMode, then
    ''' following WithPrevious children are added until any other mode appears. With modes [OnClick,
    ''' WithPrevious, WithPrevious, AfterPrevious] from 0, the step holds three effects.
    ''' </summary>
    Friend Function PushGroupAnimation() As Integer
        If State = SequenceAnimationState.PreRunning Then Return -1
        GroupAnimation.Clear()
        If _Children.Count = 0 Then Return -1
        ' The index -1 means "before the first effect", so the step starts at 0.
        If _CurrentIndex = -1 Then _CurrentIndex = 0
        For i As Integer = _CurrentIndex To _Children.Count - 1
            If GroupAnimation.Count = 0 Then
                GroupAnimation.Add(_Children(i))
                Continue For
            End If
            If _Children(i).StartMode = AnimationStartMode.WithPrevious Then
                GroupAnimation.Add(_Children(i))
                Continue For
            End If
            If GroupAnimation.Count > 0 Then Exit For
            If AutoClick Then PendClick()
        Next
    End Function
    ''' <summary>
    ''' Builds the step that chains after a finished one. It exists only if the child at
    ''' _CurrentIndex is AfterPrevious; otherwise the step stays empty and, with AutoClick, a click
    ''' is queued.
    ''' </summary>
    Friend Function PushGroupAnimationAfter() As Integer
        If State = SequenceAnimationState.PreRunning Then Return -1
        GroupAnimation.Clear()
        For i As Integer = _CurrentIndex To _Children.Count - 1
            If GroupAnimation.Count = 0 Then
                If _Children(i).StartMode = AnimationStartMode.AfterPrevious Then
                    GroupAnimation.Add(_Children(i))
                    Continue For
                Else
                    If AutoClick Then PendClick()
                    Exit For
                End If
            Else
                If _Children(i).StartMode = AnimationStartMode.WithPrevious Then
                    GroupAnimation.Add(_Children(i))
                    Continue For
                End If
            End If
            If GroupAnimation.Count > 0 Then Exit For
            If AutoClick Then PendClick()
        Next
    End Function
    ''' <summary>
    ''' Fast-forwards every non-OnClick child from the current index to its end and returns the
    ''' index of the next OnClick child, or Count. The check on i skips the -1 "before start" index.
    ''' </summary>
    Friend Function GoTillNextClick() As Integer
        If State = SequenceAnimationState.PreRunning Then Return -1
        For i As Integer = _CurrentIndex To _Children.Count - 1
            If i > -1 Then
                If _Children(i).StartMode = AnimationStartMode.OnClick Then
                    Return i
                Else
                    _Children(i).GoToEnd()
                End If
            End If

        Next
        Return _Children.Count
    End Function
    ''' <summary>
    ''' Ends every child set to last only until the next click (RepeatMode NaN), whether or not it
    ''' is in the current step.
    ''' </summary>
    Friend Sub Abort_TillNextClick()
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        For i As Integer = 0 To _Children.Count - 1
            If Double.IsNaN(_Children(i).RepeatMode) Then
                _Children(i).Abort()
            End If
        Next
    End Sub
    Friend Sub Abort_TillNextTransition()
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        For i As Integer = 0 To _Children.Count - 1
            If Double.IsNegativeInfinity(_Children(i).RepeatMode) Then
                _Children(i).Abort()
            End If
        Next
    End Sub

    Friend _Repeat As Boolean = True
    Public Property Repeat() As Boolean
        Get
            Return _Repeat
        End Get
        Set(ByVal value As Boolean)
            If _Repeat = value Then Exit Property
            _Repeat = value
        End Set
    End Property
    Friend _AutoClick As Boolean
    Public Property AutoClick() As Boolean
        Get
            Return _AutoClick
        End Get
        Set(ByVal value As Boolean)
            If _AutoClick = value Then Exit Property
            _AutoClick = value
        End Set
    End Property
    Friend _AdjustForVideo As Boolean
    Public Property AdjustForVideo() As Boolean
        Get
            Return _AdjustForVideo
        End Get
        Set(ByVal value As Boolean)
            If _AdjustForVideo = value Then Exit Property
            _AdjustForVideo = value
        End Set
    End Property
    ''' <summary>
    ''' Decides whether item should be visible before the effect at index plays, by looking back for
    ''' earlier effects on the same target. The nearest Entrance gives visible and the nearest Leave
    ''' gives hidden; Transition and Emphasis are skipped but imply the item was shown. With no
    ''' earlier effect, the item starts hidden only if this animation is itself an Entrance.
    ''' </summary>
    Public Function GetItemVisibleStateStartAt(ByVal item As RunItem, ByVal index As Integer, ByVal animation As AnimationEffect) As Boolean
        Dim PopToSelf As Boolean = False
        For i As Integer = index - 1 To 0 Step -1
            If item Is Children(i).Target Then
                If Children(i).Getter.Type = EffectType.Transition Then
                    PopToSelf = True
                    Continue For
                End If
                If Children(i).Getter.Type = EffectType.Enterance Then
                    Return True
                End If
                If Children(i).Getter.Type = EffectType.Emphasis Then
                    PopToSelf = True
                    Continue For
                End If
                If Children(i).Getter.Type = EffectType.Leave Then
                    Return False
                End If
                Return True
            End If
        Next
        If PopToSelf Then Return True
        Return animation.Getter.Type <> EffectType.Enterance
    End Function
    ''' <summary>
    ''' Finds the frame the renderer should show before index. The nearest earlier transition gives
    ''' its target's frame, an earlier OnClick effect gives the current frame, and with neither the
    ''' renderer's last start frame is used.
    ''' </summary>
    Public Function GetPreviousframe(ByVal index As Integer) As AnimationFrame
        For i As Integer = index - 1 To 0 Step -1
            If _Children(i).Getter.Type = EffectType.Transition Then
                If TypeOf _Children(i).Target Is RunItem Then
                    Return Parent.Renderer.GetItemFrame(_Children(i).Target)
                End If
                If TypeOf _Children(i).Target Is CustomTransitionFrame Then
                    Return Parent.Renderer.GetCustomFrame(_Children(i).Target)
                End If
            ElseIf _Children(i).StartMode = AnimationStartMode.OnClick Then
                Return Parent.Renderer.GetCurrentFrame
            End If
        Next
        Return Parent.Renderer.GetCustomFrame(Parent.Renderer.LastStartFrame)
    End Function
    ''' <summary>
    ''' Looks back from _CurrentIndex - 1 for the nearest OnClick or Transition effect. An index
    ''' past the end yields Count - 1. With an empty list the bound is -1, which returns -1. If the
    ''' loop finds nothing it ends without Return, so the caller gets 0.
    ''' </summary>
    Public Function GetPreviousClickOrTransition() As Integer
        For i As Integer = _CurrentIndex - 1 To Math.Min(0, _Children.Count - 1) Step -1
            If i = -1 Then Return -1
            If i > -1 AndAlso i < _Children.Count Then
                If _Children(i).StartMode = AnimationStartMode.OnClick OrElse _Children(i).Getter.Type = EffectType.Transition Then
                    Return i
                End If
            Else
                Return _Children.Count - 1
            End If
        Next
    End Function
    Public Sub Click()
        If State = SequenceAnimationState.PreRunning Then Throw New Exception
        ' With Repeat on, a click after the end reports completion and rewinds to -1. The click
        ' then goes on with an empty step, so it replays from the first effect.
        If _CurrentIndex > _Children.Count - 1 AndAlso _Repeat Then
            RaiseEvent OnReachComplete(Me, Nothing)
            SetState(SequenceAnimationState.Completed)
            _CurrentIndex = -1
            GroupAnimation.Clear()
        End If
        If _IsClickNext Then
            ' The first click on an unfinished step only forces it to the end; the next click
            ' advances.
            If Not IsCurrentGroupCompleted() Then
                CompleteCurrentGroup()
                Exit Sub
            End If
            Abort_TillNextClick()
            ' The step is skipped as a whole, then any non-click effects up to the next OnClick
            ' are snapped to their end.
            _CurrentIndex += GroupAnimation.Count
            _CurrentIndex = GoTillNextClick()
            If _CurrentIndex > Children.Count - 1 Then
                SetState(SequenceAnimationState.Completed)
                RaiseEvent OnReachComplete(Me, Nothing)
            Else
                PushGroupAnimation()
                StartCurrentGroup()
            End If
        Else
            _IsClickNext = True
            If _CurrentIndex > Children.Count - 1 Then
                SetState(SequenceAnimationState.Completed)
                RaiseEvent OnReachComplete(Me, Nothing)
            Else
                PushGroupAnimation()
                StartCurrentGroup()
            End If
        End If
    End Sub
    Friend _IsClickNext As Boolean = True
    Public Sub ClickBack()
        ' Clicking back during an unfinished step only completes it. The following Click rebuilds
        ' and replays that same step.
        If _IsClickNext Then
            If Not IsCurrentGroupCompleted() Then
                CompleteCurrentGroup()
                _IsClickNext = False
                Exit Sub
            End If
        End If
        Dim Prev As Integer = GetPreviousClickOrTransition() 'could be -1
        ' Every child from the current index down to the previous click or transition point is
        ' reset. Each RunItem target's visibility is set to what the earlier effects imply,
        ' because resetting alone does not restore whether the item is shown.
        For i As Integer = _CurrentIndex To Prev Step -1
            If i < Children.Count AndAlso i > -1 Then
                _Children(i).GoToStart()
                If Children(i).Target IsNot Nothing AndAlso TypeOf Children(i).Target Is RunItem Then
                    CType(Children(i).Target, RunItem).ItemOpacity.VisibleProp.SetValue(GetItemVisibleStateStartAt(Children(i).Target, i, Children(i)))
                End If
            End If
        Next
        _CurrentIndex = Prev
        ' Cleanup for looping effects runs only when Prev is neither -1 nor the last child.
        If Prev > -1 AndAlso Prev < Children.Count - 1 Then
            Abort_TillNextClick()
            If Children(Prev).Getter.Type = EffectType.Transition Then Abort_TillNextTransition()
        End If
        _IsClickNext = False
        ' The renderer is moved to the frame that came before the rewound step.
        Parent.Renderer.GoToFrame(GetPreviousframe(_CurrentIndex), GoToFrameSource.ClickBack)
    End Sub
    ''' <summary>
    ''' Starts playback. An empty sequence passes through Running to Completed at once. A first
    ''' OnClick effect leaves the index at -1 to wait for a click, optionally auto-queued; otherwise
    ''' the first step plays straight away.
    ''' </summary>
    Public Sub Run()
        If _Children.Count = 0 Then
            SetState(SequenceAnimationState.Running)
            SetState(SequenceAnimationState.Completed)
            RaiseEvent OnReachComplete(Me, Nothing)
        Else
            GroupAnimation.Clear()
            If Children(0).StartMode = AnimationStartMode.OnClick Then
                _CurrentIndex = -1
                SetState(SequenceAnimationState.Running)
                If _AutoClick Then PendClick()
            Else
                _CurrentIndex = 0
                SetState(SequenceAnimationState.Running)
                PushGroupAnimation()
                StartCurrentGroup()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Auto-click state: while a click is pending, Tick adds the elapsed time to _PendClickTime and
    ''' fires Click once it exceeds MaxPendingTime.
    ''' </summary>
    Public _PendingClick As Boolean
    Public _PendClickTime As Integer = 0
    Public MaxPendingTime As Integer = 1000
    Public Sub PendClick()
        _PendingClick = True
        _PendClickTime = 0
    End Sub
    Public Sub UnPendClick()
        _PendClickTime = 0
        _PendingClick = False
        Click()
    End Sub
    Public Sub Tick(ByVal time As Integer)
        If State = SequenceAnimationState.PreRunning Then Exit Sub
        If _PendingClick Then
            _PendClickTime += time
            If _PendClickTime > MaxPendingTime Then UnPendClick()
            ' While a click is pending, no child is ticked.
            Exit Sub
        End If
        For i As Integer = 0 To _Children.Count - 1
            ' Only running or delayed effects get time.
            If _Children(i)._State = AnimState.Running OrElse _Children(i)._State = AnimState.Delay Then _Children(i).Tick(time)
        Next
    End Sub
    ''' <summary>
    ''' Returns to PreRunning at index -1. Clearing every first-complete flag matters, because
    ''' FirstComplete and IsCurrentGroupCompleted read those flags.
    ''' </summary>
    Public Sub Reset()
        GroupAnimation.Clear()
        _CurrentIndex = -1
        SetState(SequenceAnimationState.PreRunning)
        For i As Integer = 0 To _Children.Count - 1
            _Children(i).Abort()
            _Children(i)._OnFirstCompleteRaised = False
        Next
    End Sub
    ''' <summary>
    ''' Jumps to index without playing anything. Children 0..index are placed in their end state: a
    ''' transition sets its target's current frame directly, and other effects stop and go to end.
    ''' State is left as it is.
    ''' </summary>
    Public Sub SetStartIndex(ByVal index As Integer)
        Dim Goals As Integer = index
        For i As Integer = 0 To Goals
            If i < Children.Count Then
                If TypeOf Children(i) Is TransitionAnimation Then
                    Dim i2 As TransitionAnimation = Children(i)
                    i2.TransitionTarget.SetCurrentFrame(i2.GetTrargetFrame)
                Else
                    Children(i).Stop()
                    Children(i).GoToEnd()
                End If
            Else
                Exit For
            End If
        Next
        GroupAnimation.Clear()
        _CurrentIndex = index
    End Sub
End Class
''' <summary>
''' A plain list of effects with bulk playback calls; the Abort variants stop only members with the
''' matching RepeatMode.
''' </summary>
Public Class AnimationGroup : Inherits List(Of AnimationEffect)
    Public Sub Start()
        For i As Integer = 0 To Me.Count - 1
            Me(i).StartOrReStart()
        Next
    End Sub
    Public Sub [Stop]()
        For i As Integer = 0 To Me.Count - 1
            Me(i).Stop()
        Next
    End Sub
    Public Sub AbortTillNextClick()
        For i As Integer = 0 To Me.Count - 1
            If Double.IsNaN(Me(i).RepeatMode) Then
                Me(i).Stop()
            End If
        Next
    End Sub
    Public Sub AbortTillNextTransition()
        For i As Integer = 0 To Me.Count - 1
            If Me(i).RepeatMode = Double.NegativeInfinity Then
                Me(i).Stop()
            End If
        Next
    End Sub
    Public Sub AbortTillEnd()
        For i As Integer = 0 To Me.Count - 1
            If Me(i).RepeatMode = Double.PositiveInfinity Then
                Me(i).Stop()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Falls off the end when no member is a transition, which returns False.
    ''' </summary>
    Public Function HasTransition() As Boolean
        For i As Integer = 0 To Me.Count - 1
            If Me(i).Getter.Type = EffectType.Transition Then
                Return True
            End If
        Next
    End Function
    Public Sub GoToStart()
        For i As Integer = 0 To Me.Count - 1
            Me(i).GoToStart()
        Next
    End Sub
    Public Sub GoToEnd()
        For i As Integer = 0 To Me.Count - 1
            Me(i).GoToEnd()
        Next
    End Sub
End Class
