''' <summary>
''' Holds the timing a play works from, copied from the effect at its start, plus values worked out
''' once in the constructor. DurationTicks and BeginTimeTicks are whole milliseconds rounded by
''' CInt, so 2.6 ms becomes 3. FirstCompleteTicks, the time after which OnFirstComplete fires, is
''' one cycle for a single or endless play and Count + 1 cycles for a counted one. Cycles are
''' doubled with AutoReverse and the begin delay is added: 400 ms, AutoReverse, Count 2 and a 100 ms
''' delay give 400 × 2 × 3 + 100 = 2500. RepeateBehavior is kept as its Clone.
''' </summary>
Public Structure AnimationPlayProperties
    Public Sub New(ByVal RepeateBehavior As RepeateBehavior, ByVal DesiredFrameRate As Integer, ByVal AutoReverse As Boolean, ByVal GoReturnRatio As Single, ByVal BeginTime As TimeSpan, ByVal Duration As TimeSpan)
        Me.New()

        Me.RepeateBehavior = If(RepeateBehavior Is Nothing, Nothing, RepeateBehavior.Clone)
        Me.DesiredFrameRate = DesiredFrameRate
        Me.BeginTime = BeginTime
        Me.AutoReverse = AutoReverse
        Me.GoReturnRatio = GoReturnRatio
        Me.Duration = Duration
        Me.DurationTicks = CInt(Duration.TotalMilliseconds)
        Me.BeginTimeTicks = CInt(BeginTime.TotalMilliseconds)

        Calculate_FirstCompleteTicks()
    End Sub
    Private Sub Calculate_FirstCompleteTicks()
        If RepeateBehavior Is Nothing Then
            If Not AutoReverse Then
                FirstCompleteTicks = DurationTicks
            Else
                FirstCompleteTicks = DurationTicks * 2
            End If
        Else
            If Me.RepeateBehavior.IsForever Then
                If Not AutoReverse Then
                    FirstCompleteTicks = DurationTicks
                Else
                    FirstCompleteTicks = DurationTicks * 2
                End If
            Else
                If Not AutoReverse Then
                    FirstCompleteTicks = DurationTicks * (RepeateBehavior.Count + 1)
                Else
                    FirstCompleteTicks = DurationTicks * 2 * (RepeateBehavior.Count + 1)
                End If
            End If
        End If

        FirstCompleteTicks += BeginTimeTicks
    End Sub
    Public RepeateBehavior As RepeateBehavior
    Public DesiredFrameRate As Integer
    Public BeginTime As TimeSpan
    Public AutoReverse As Boolean
    Public GoReturnRatio As Single
    Public Duration As TimeSpan
    Public DurationTicks, BeginTimeTicks, FirstCompleteTicks As Integer
    Public FirstcompleteRaised As Boolean
End Structure
