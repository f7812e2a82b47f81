Imports System.Reflection

''' <summary>Play timing of an effect: repeat counts, progress over time, and the timing settings.</summary>
Public Class AnimationTimingTests
    ''' <summary>
    ''' The smallest concrete effect; only the timing of the base class is under test.
    ''' </summary>
    Private Class PlainEffect
        Inherits AnimationEffect
        Public Sub New()
            MyBase.New(0)
        End Sub
        Public Overrides Sub ChangeValues()
        End Sub
    End Class

    ' CurrentTime and MustStop are Friend fields that the player's Tick drives.
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Attributes can only hold constants, so InlineData passes a code and this maps it to a
    ''' behaviour: 0 gives Nothing, any negative value gives Forever, and a positive n gives
    ''' FromNumber(n).
    ''' </summary>
    Private Shared Function Repeat(code As Integer) As RepeateBehavior
        If code = 0 Then Return Nothing
        If code < 0 Then Return RepeateBehavior.Forever
        Return RepeateBehavior.FromNumber(code)
    End Function

    <Fact>
    Public Sub RepeatCountMustBePositiveAndForeverHasNoCount()
        ' A count of zero or below is refused when the behaviour is built, and reading Count from
        ' Forever throws rather than returning a placeholder number.
        Assert.ThrowsAny(Of Exception)(Function() New RepeateBehavior(0))
        Assert.ThrowsAny(Of Exception)(Function() New RepeateBehavior(-2))
        Assert.ThrowsAny(Of Exception)(Function() RepeateBehavior.Forever.Count)
        Dim three = RepeateBehavior.FromNumber(3)
        ' Clone must return a separate object that keeps the count, and cloning Forever must keep
        ' it forever.
        Dim copy = three.Clone()
        Assert.NotSame(three, copy)
        Assert.Equal(3, copy.Count)
        Assert.True(RepeateBehavior.Forever.Clone().IsForever())
    End Sub

    ' Codes: 0 = no repeat (Nothing), -1 = forever, n = n times.
    <Theory>
    <InlineData(0, 0, True)>
    <InlineData(0, 2, False)>
    <InlineData(-1, -1, True)>
    <InlineData(-1, 1, False)>
    <InlineData(2, 2, True)>
    <InlineData(2, 3, False)>
    Public Sub RepeatEqualityAndItsNegationAgree(x As Integer, y As Integer, equal As Boolean)
        ' The operators must accept Nothing on either side, and swapping the operands must give
        ' the same answer, so the (0, 0) row needs Nothing = Nothing to be True.
        Assert.Equal(equal, Repeat(x) = Repeat(y))
        Assert.Equal(Not equal, Repeat(x) <> Repeat(y))
        Assert.Equal(equal, Repeat(y) = Repeat(x))
    End Sub

    <Theory>
    <InlineData(0, False, 1200)>
    <InlineData(0, True, 2200)>
    <InlineData(-1, True, 2200)>
    Public Sub FirstCompleteComesAfterOneCycleAndTheDelay(repeatCode As Integer, autoReverse As Boolean, expected As Integer)
        ' The arguments are repeat, frame rate, auto-reverse, go-return ratio, begin and duration,
        ' and ticks count milliseconds here. Without reverse the first completion is 200 + 1000 =
        ' 1200. With reverse one cycle runs out and back, giving 200 + 2000 = 2200, and Forever
        ' gives the same first completion.
        Dim p As New AnimationPlayProperties(Repeat(repeatCode), 0, autoReverse, 0.5F, TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(1000))
        Assert.Equal(200, p.BeginTimeTicks)
        Assert.Equal(expected, p.FirstCompleteTicks)
    End Sub

    ' Progress at a time since play start for a 1000 ms effect (unless durationMs says otherwise).
    <Theory>
    <InlineData(0, False, 0.5F, 0, 500, 1000, 400, 0.0, False)>
    <InlineData(0, False, 0.5F, 0, 0, 1000, 250, 0.25, False)>
    <InlineData(0, False, 0.5F, 0, 0, 1000, 1000, 1.0, False)>
    <InlineData(0, False, 0.5F, 0, 0, 1000, 1001, 1.0, True)>
    <InlineData(0, True, 0.25F, 0, 0, 1000, 250, 0.5, False)>
    <InlineData(0, True, 0.25F, 0, 0, 1000, 1250, 0.5, False)>
    <InlineData(0, True, 0.25F, 0, 0, 1000, 2001, 0.0, True)>
    <InlineData(-1, False, 0.5F, 0, 0, 1000, 2500, 0.5, False)>
    <InlineData(-1, True, 0.5F, 0, 0, 1000, 3500, 0.5, False)>
    <InlineData(3, False, 0.5F, 0, 0, 1000, 2500, 0.5, False)>
    <InlineData(3, False, 0.5F, 0, 0, 1000, 3000, 1.0, True)>
    <InlineData(2, True, 0.5F, 0, 0, 1000, 2500, 0.5, False)>
    <InlineData(2, True, 0.5F, 0, 0, 1000, 4000, 0.0, True)>
    <InlineData(0, False, 0.5F, 10, 0, 1000, 237, 0.2, False)>
    <InlineData(0, False, 0.5F, 0, 0, 0, 5, 1.0, True)>
    <InlineData(-1, False, 0.5F, 0, 0, 0, 5, 1.0, False)>
    Public Sub ProgressFollowsRepeatReverseAndFrameRate(repeatCode As Integer, autoReverse As Boolean, goReturn As Single, frameRate As Integer,
                                                       beginMs As Integer, durationMs As Integer, timeMs As Integer, expected As Double, stops As Boolean)
        ' Some rows worth tracing: before a 500 ms begin, progress stays 0. Three plain repeats
        ' give 0.5 at 2500 ms and stop at 3000 ms at 1.0. Two reversed repeats stop at 4000 ms
        ' back at 0. Forever never stops. A frame rate of 10 turns 237 ms into 0.2, the value at
        ' the last 100 ms frame. A zero duration jumps straight to 1.0.
        Dim e As New PlainEffect With {.RepeateBehavior = Repeat(repeatCode)}
        e.AnimationPlayProperties = New AnimationPlayProperties(Repeat(repeatCode), frameRate, autoReverse, goReturn,
                                                                TimeSpan.FromMilliseconds(beginMs), TimeSpan.FromMilliseconds(durationMs))
        ' The time is counted from play start and written directly, so no player Tick has to run.
        GetType(AnimationEffect).GetField("CurrentTime", Hidden).SetValue(e, timeMs)

        ' Progress is a Single, so it is compared only to five decimal places.
        Assert.Equal(expected, CDbl(e.getValue01()), 5)
        Assert.Equal(stops, CBool(GetType(AnimationEffect).GetField("MustStop", Hidden).GetValue(e)))
    End Sub

    ''' <summary>
    ''' Like the camera zoom transition, it fixes its duration from the renderer only as it starts.
    ''' </summary>
    Private Class LockingEffect
        Inherits PlainEffect
        Public Overrides Sub PreLock()
            ' PreLock runs when the effect starts, so a duration set here replaces whatever was
            ' set before.
            Duration = TimeSpan.FromMilliseconds(2000)
        End Sub
    End Class

    <Fact>
    Public Sub AStartedGroupPlaysTheDurationEachEffectFixesAsItStarts()
        Dim e As New LockingEffect
        Dim group As New AnimationGroup From {e}
        ' Start must call PreLock before it fixes the play properties, and it leaves the effect in
        ' Delay, waiting out its begin time.
        group.Start()
        Assert.Equal(AnimState.Delay, e.State)
        Assert.Equal(2000, e.AnimationPlayProperties.DurationTicks)
    End Sub

    <Fact>
    Public Sub AnEffectJoinsOnlyOneSequence()
        Dim e As New PlainEffect
        Dim first As New AnimationClickSequence
        first.Children.Add(e)
        Assert.Same(first, e.Parent)
        ' An effect that already has a parent can't be added to a second sequence's Children.
        Assert.ThrowsAny(Of Exception)(Sub() Call New AnimationClickSequence().Children.Add(e))
        Dim second As New AnimationClickSequence
        ' Setting Parent moves the effect: it leaves the first sequence's Children and joins the
        ' second.
        e.Parent = second
        Assert.Same(second, e.Parent)
        Assert.Empty(first.Children)
    End Sub

    <Fact>
    Public Sub NewEffectSettingsGiveAOneSecondSinglePlay()
        Dim data As New AnimationEffectData(Nothing)
        Dim e As New PlainEffect
        ' New settings data gives a 1 s duration, no delay, a 0.5 go-return ratio, no reverse,
        ' start on click and no repeat.
        e.SetData(data)
        Assert.Equal(TimeSpan.FromSeconds(1), e.Duration)
        Assert.Equal(TimeSpan.Zero, e.BeginTime)
        Assert.Equal(0.5F, e.GoReturnRatio)
        Assert.False(e.AutoReverse)
        Assert.Equal(AnimationStartMode.OnClick, e.StartMode)
        Assert.Null(e.RepeateBehavior)

        ' A missing BeginTime becomes zero, and GoReturnRatio is clamped into 0..1, so 3 becomes 1
        ' and -1 becomes 0.
        data.BeginTime = Nothing
        data.GoReturnRatio = 3
        e.SetData(data)
        Assert.Equal(TimeSpan.Zero, e.BeginTime)
        Assert.Equal(1.0F, e.GoReturnRatio)
        data.GoReturnRatio = -1
        e.SetData(data)
        Assert.Equal(0.0F, e.GoReturnRatio)
    End Sub

    ' Expected codes as in Repeat: 0 = plays once, -1 = forever, n = n times.
    <Theory>
    <InlineData(Double.NaN, -1)>
    <InlineData(Double.NegativeInfinity, -1)>
    <InlineData(1.9, 0)>
    <InlineData(2.0, 2)>
    <InlineData(3.7, 3)>
    Public Sub RepeatModeSettingBecomesARepeatBehaviour(repeatMode As Double, expected As Integer)
        Dim data As New AnimationEffectData(Nothing)
        data.RepeatMode = repeatMode
        Dim e As New PlainEffect
        e.SetData(data)
        ' NaN and negative infinity mean forever. Finite values are cut down to a whole count, so
        ' 3.7 repeats 3 times, while 1.9 becomes 1 and plays once with no repeat behaviour.
        ' RepeatMode itself keeps the raw value.
        Assert.True(e.RepeateBehavior = Repeat(expected))
        Assert.Equal(repeatMode, e.RepeatMode)
    End Sub

    <Fact>
    Public Sub CombinedPermissionsAllowOnlyWhatEveryEffectAllows()
        Dim p As New AnimationSettingsPermissions(True, True, True, False)
        ' Plus keeps a permission only if both sides allow it: (T,T,T,F) with (T,F,T,T) leaves
        ' (T,F,T,F).
        p.Plus(New AnimationSettingsPermissions(True, False, True, True))
        Assert.True(p.CanStartWithPrevious)
        Assert.False(p.CanRepeat)
        Assert.True(p.CanDuration)
        Assert.False(p.CanEnableAnimation)
    End Sub
End Class
