' Runs one timed effect that an outside clock drives through Tick, with time in milliseconds to
' match the tick values of AnimationPlayProperties. StartOrReStart copies the timing settings into
' AnimationPlayProperties and enters Delay. Each Tick advances CurrentTime, switches to Running
' once the begin delay has passed, and computes a progress ratio in getValue01. While Running, the
' subclass applies that ratio through ChangeValues, and the play ends once getValue01 has set
' MustStop. Stop, Skip and Abort end a play early with different events; each end path raises
' OnEnded and clears the copied properties. The OnStart and OnEnded handlers have the Getter apply
' the effect to Target and remove it again, except for transition effects.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Linq.Expressions

Public MustInherit Class AnimationEffect


    Public Event OnBegin As EventHandler
    Public Event OnStart As EventHandler
    Public Event OnComplete As EventHandler
    Public Event OnStop As EventHandler
    Public Event OnAbort As EventHandler
    Public Event OnEnded As EventHandler
    Public Event OnPause As EventHandler
    Public Event OnResume As EventHandler
    Public Event OnFirstComplete As EventHandler
    Public Event StateChanged As EventHandler

    Public Overridable Sub PreLock()

    End Sub
    ''' <summary>
    ''' Creates valuesCount PropertyValue objects owned by this effect; Values is read-only, so
    ''' their number is fixed from here on.
    ''' </summary>
    Public Sub New(ByVal valuesCount As Integer)
        Dim vlist As New List(Of PropertyValue)(valuesCount)
        For i = 0 To valuesCount - 1
            vlist.Add(New PropertyValue(Me))
        Next
        _Values = New ObjectModel.ReadOnlyCollection(Of PropertyValue)(vlist)
    End Sub
    Friend WithEvents _Parent As AnimationClickSequence
    Public Property Parent As AnimationClickSequence
        Get
            Return _Parent
        End Get
        Set(value As AnimationClickSequence)
            ' Assigning the same reference exits early without touching Children. Otherwise the
            ' effect leaves the old parent's Children before it joins the new one.
            If Object.ReferenceEquals(_Parent, value) Then
                Exit Property
            End If
            If Not _Parent Is Nothing Then
                _Parent.Children.Remove(Me)
            End If
            _Parent = value
            If Not _Parent Is Nothing Then
                _Parent.Children.Add(Me)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets only the field and leaves both sequences' Children untouched, unlike the Parent setter.
    ''' </summary>
    Friend Sub SetParent(ByVal value As AnimationClickSequence)
        If Object.ReferenceEquals(_Parent, value) Then
            Exit Sub
        End If
        _Parent = value
    End Sub
    Public Sub [Stop]()
        If State = AnimState.Stopped Then
            Exit Sub
        End If
        ' Jumps past all cycles and evaluates once with Tick(0), so the target gets its final
        ' value before the stop events. If that tick completes the effect, its completion events
        ' take the place of the stop events. A paused effect skips that evaluation because Tick
        ' ignores Paused.
        CurrentTime = Calculate_CompleteTicks()
        Tick(0)
        If State = AnimState.Stopped Then
            Exit Sub
        End If
        Set_State(AnimState.Stopped)
        RaiseEvent OnStop(Me, Nothing)
        ' AnimationPlayProperties is a structure, so assigning Nothing resets it to default field
        ' values with all ticks zero, not to a null reference.
        AnimationPlayProperties = Nothing
        RaiseEvent OnEnded(Me, Nothing)

    End Sub
    ''' <summary>
    ''' Ends the play without a final Tick, so ChangeValues never sees the end ratio.
    ''' OnFirstComplete is still raised if it had not fired, and then the stop events follow.
    ''' </summary>
    Public Sub Skip()
        If State = AnimState.Stopped Then
            Exit Sub
        End If
        If Not _OnFirstCompleteRaised Then
            RaiseEvent OnFirstComplete(Me, Nothing)
        End If
        Set_State(AnimState.Stopped)
        RaiseEvent OnStop(Me, Nothing)

        AnimationPlayProperties = Nothing
        RaiseEvent OnEnded(Me, Nothing)

    End Sub
    ''' <summary>
    ''' Ends the play with no final evaluation and no OnFirstComplete, raising OnAbort instead of
    ''' OnStop. StartOrReStart calls it in any state, and a stopped effect is left as it is.
    ''' </summary>
    Public Sub Abort()
        If State = AnimState.Stopped Then
            Exit Sub
        End If
        Set_State(AnimState.Stopped)
        RaiseEvent OnAbort(Me, Nothing)
        AnimationPlayProperties = Nothing
        RaiseEvent OnEnded(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Both hand the target to the Getter, which must already be set, normally through SetData.
    ''' </summary>
    Public Sub GoToEnd()
        Me.Getter.GoToEnd(_Target, Me)
    End Sub
    Public Sub GoToStart()
        Me.Getter.GoToStart(_Target, Me)
    End Sub
    ''' <summary>
    ''' Plays the effect from its beginning with its current timing; a running play is aborted
    ''' first, so its effect leaves the target before it is applied again.
    ''' </summary>
    Public Sub StartOrReStart()
        Abort()
        ' Effects that take their frames and duration from the renderer fix them here, before the
        ' play properties are copied.
        PreLock()
        ' Tick and getValue01 take their tick counts from this copy, so a Duration or BeginTime
        ' changed during a play applies only from the next start.
        AnimationPlayProperties = New AnimationPlayProperties(RepeateBehavior, DesiredFrameRate, AutoReverse, GoReturnRatio, BeginTime, Duration)
        CurrentTime = 0
        MustStop = False
        _OnStartRaised = False
        _OnFirstCompleteRaised = False
        ' The effect always starts in Delay, even with a zero BeginTime; Running comes from the
        ' first Tick that passes the begin time.
        Set_State(AnimState.Delay)
        RaiseEvent OnBegin(Me, Nothing)
    End Sub
    Friend _State As AnimState = AnimState.Stopped
    ''' <summary>
    ''' Gives the time at the end of all cycles, and Stop jumps there. One cycle lasts
    ''' DurationTicks, doubled with AutoReverse. A counted repeat takes Count + 1 cycles and an
    ''' endless one a single cycle, plus BeginTimeTicks. Repeat and reverse settings come from the
    ''' effect's own properties, and the ticks come from the copy. Example: 500 ms, AutoReverse,
    ''' Count 2 and a 100 ms begin give 500 × 2 × 3 + 100 = 3100.
    ''' </summary>
    Private Function Calculate_CompleteTicks() As Integer
        Dim x = 0
        If RepeateBehavior Is Nothing Then
            If Not AutoReverse Then
                x = Me.AnimationPlayProperties.DurationTicks + Me.AnimationPlayProperties.BeginTimeTicks
            Else
                x = Me.AnimationPlayProperties.DurationTicks * 2 + Me.AnimationPlayProperties.BeginTimeTicks
            End If
        Else
            If Me.RepeateBehavior.IsForever Then
                If Not AutoReverse Then
                    x = Me.AnimationPlayProperties.DurationTicks + Me.AnimationPlayProperties.BeginTimeTicks
                Else
                    x = Me.AnimationPlayProperties.DurationTicks * 2 + Me.AnimationPlayProperties.BeginTimeTicks
                End If
            Else
                If Not AutoReverse Then
                    x = Me.AnimationPlayProperties.DurationTicks * (RepeateBehavior.Count + 1) + Me.AnimationPlayProperties.BeginTimeTicks
                Else
                    x = Me.AnimationPlayProperties.DurationTicks * 2 * (RepeateBehavior.Count + 1) + Me.AnimationPlayProperties.BeginTimeTicks
                End If
            End If
        End If
        Return CInt(x)
    End Function
    Public Function IsDelayPeriod() As Boolean
        If State = AnimState.Stopped Then
            Return False
        End If
        If State = AnimState.Delay Then
            Return True
        ElseIf State = AnimState.Running Then
            Return False
        ElseIf State = AnimState.Paused Then
            ' A paused effect counts as delayed only while it is paused at or before BeginTimeTicks.
            If CurrentTime <= Me.AnimationPlayProperties.BeginTimeTicks Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' StateChanged fires only on a real change, so setting the current state again is silent.
    ''' </summary>
    Friend Sub Set_State(ByVal value As AnimState)
        If _State = value Then
            Exit Sub
        End If
        _State = value
        RaiseEvent StateChanged(Me, Nothing)
    End Sub
    Public ReadOnly Property State As AnimState
        Get
            Return _State
        End Get
    End Property
    ''' <summary>
    ''' Delay and Paused also count as running, so an effect that is waiting for its begin time or
    ''' held paused is not treated as finished.
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return (State = AnimState.Delay OrElse State = AnimState.Paused OrElse State = AnimState.Running)
        End Get
    End Property
    Friend _Values As ObjectModel.ReadOnlyCollection(Of PropertyValue)
    Public ReadOnly Property Values As ObjectModel.ReadOnlyCollection(Of PropertyValue)
        Get
            Return _Values
        End Get
    End Property
    ''' <summary>
    ''' StartOrReStart clears these flags, so OnStart and OnFirstComplete fire at most once per
    ''' play.
    ''' </summary>
    Friend _OnFirstCompleteRaised, _OnStartRaised As Boolean
    ''' <summary>
    ''' Advances the play by time milliseconds. The comparisons are strict: with BeginTimeTicks 100,
    ''' reaching exactly 100 stays in Delay and 101 switches to Running. OnStart, and with it the
    ''' Getter applying the effect, comes before the first ChangeValues. During Delay the ratio is
    ''' still computed but not applied. Ticks while Stopped or Paused change nothing, so a paused
    ''' play keeps its CurrentTime.
    ''' </summary>
    Friend Sub Tick(ByVal time As Integer)
        If State = AnimState.Stopped Then
            Exit Sub
        End If
        If State = AnimState.Paused Then
            Exit Sub
        End If
        CurrentTime += time
        If CurrentTime > Me.AnimationPlayProperties.BeginTimeTicks Then
            If Not _OnStartRaised Then
                _OnStartRaised = True
                Set_State(AnimState.Running)
                RaiseEvent OnStart(Me, Nothing)
            End If
        End If
        ' FirstCompleteTicks already includes the begin delay, so this compares against the total
        ' time of the play.
        If CurrentTime > Me.AnimationPlayProperties.FirstCompleteTicks Then
            If Not _OnFirstCompleteRaised Then
                _OnFirstCompleteRaised = True
                RaiseEvent OnFirstComplete(Me, Nothing)
            End If
        End If
        ' getValue01 also sets MustStop, and CheckStop reads it right after ChangeValues has
        ' applied the final ratio.
        _CurrentRatio = getValue01()
        If State = AnimState.Running Then
            ChangeValues()
        End If
        CheckStop()
    End Sub
    Friend CurrentTime As Integer
    Friend MustStop As Boolean = False


    ''' <summary>
    ''' This is the natural completion path. It raises OnFirstComplete if that is still pending,
    ''' then sets Stopped, raises OnComplete, clears the play properties and raises OnEnded, with no
    ''' OnStop.
    ''' </summary>
    Private Sub CheckStop()
        If MustStop Then
            If Not _OnFirstCompleteRaised Then
                _OnFirstCompleteRaised = True
                RaiseEvent OnFirstComplete(Me, Nothing)
            End If
            Set_State(AnimState.Stopped)
            RaiseEvent OnComplete(Me, Nothing)
            AnimationPlayProperties = Nothing
            RaiseEvent OnEnded(Me, Nothing)
        End If
    End Sub
    Friend _CurrentRatio As Single
    Public ReadOnly Property CurrentRatio As Single
        Get
            Return _CurrentRatio
        End Get
    End Property
    ''' <summary>
    ''' Turns elapsed time into a ratio. Before the begin time it returns 0. With no positive
    ''' duration it returns 1 and asks to stop, unless repeating forever. Otherwise progress p
    ''' counts cycles since the begin. When DesiredFrameRate is positive, p is rounded to that many
    ''' steps per cycle: 130 ms of 500 at 10 steps gives 0.26 × 10 = 2.6, rounded to 3, so p = 0.3.
    ''' Math.Round rounds exact halves to even.
    ''' </summary>
    Public Function getValue01() As Single

        Dim duration As Double

        Dim DurationDouble = Me.AnimationPlayProperties.DurationTicks
        Dim ForwardCompleted As Boolean = False
        Dim CurrentTickx2 = Me.CurrentTime - Me.AnimationPlayProperties.BeginTimeTicks

        If CurrentTickx2 < 0 Then Return 0
        If DurationDouble <= 0 Then
            If Me.RepeateBehavior Is Nothing OrElse Me.RepeateBehavior <> RepeateBehavior.Forever Then
                MustStop = True
            End If
            Return 1
        End If

        If Me.AnimationPlayProperties.DesiredFrameRate > 0 Then
            duration = Math.Round(CDbl(CurrentTickx2) / CDbl(DurationDouble) * CDbl(Me.AnimationPlayProperties.DesiredFrameRate)) / Me.AnimationPlayProperties.DesiredFrameRate
        Else
            duration = CDbl(CurrentTickx2) / CDbl(DurationDouble)
        End If


        ' Plain plays clamp p at 1 and endless ones wrap it with Mod. Counted plays wrap until
        ' Count full cycles have passed, then hold the end value and complete. A reversed play
        ' ends at 0 instead of 1.
        Select Case True
            Case Me.AnimationPlayProperties.RepeateBehavior Is Nothing
                Select Case True
                    Case Not Me.AnimationPlayProperties.AutoReverse

                        If duration > 1 Then
                            duration = 1
                            ForwardCompleted = True
                        End If

                    ' With AutoReverse, one cycle spans p from 0 to 2. The go leg covers the first
                    ' 2 × GoReturnRatio and rises to 1, and the return leg falls back to 0. With
                    ' GoReturnRatio 0.25 the go leg ends at p = 0.5, and p = 1.25 gives (2 − 1.25)
                    ' / 1.5 = 0.5.
                    Case Me.AnimationPlayProperties.AutoReverse
                        If duration > 2 Then
                            duration = 0
                            ForwardCompleted = True
                        ElseIf duration > (2 * Me.AnimationPlayProperties.GoReturnRatio) Then
                            duration = (2 - duration) / (2 - (2 * Me.AnimationPlayProperties.GoReturnRatio))
                        Else
                            duration /= (2 * Me.AnimationPlayProperties.GoReturnRatio)
                        End If
                End Select
            Case Me.AnimationPlayProperties.RepeateBehavior.IsForever
                Select Case True
                    Case Not Me.AnimationPlayProperties.AutoReverse
                        duration = duration Mod 1
                    Case Me.AnimationPlayProperties.AutoReverse
                        If duration > 2 Then
                            duration = duration Mod 2
                        End If
                        If duration > (2 * Me.AnimationPlayProperties.GoReturnRatio) Then
                            duration = (2 - duration) / (2 - (2 * Me.AnimationPlayProperties.GoReturnRatio))
                        Else
                            duration /= (2 * Me.AnimationPlayProperties.GoReturnRatio)
                        End If
                End Select
            Case Else
                Select Case True
                    Case Not Me.AnimationPlayProperties.AutoReverse
                        ' Example with Count 3: p = 2.3 gives mod1 0.3 and div1 2, still below 3,
                        ' so the ratio is 0.3. p = 3.1 gives div1 3, so the ratio stays 1 and the
                        ' play completes.
                        Dim mod1 = (duration) Mod 1
                        Dim div1 = CInt(duration - mod1)
                        If div1 < Me.AnimationPlayProperties.RepeateBehavior.Count Then
                            duration = (duration) Mod 1
                        Else
                            duration = 1
                            ForwardCompleted = True
                        End If
                    Case Me.AnimationPlayProperties.AutoReverse
                        Dim mod2 = (duration) Mod 2
                        ' div2 counts finished go-and-return cycles, each 2 units of p long.
                        Dim div2 = CInt((duration - mod2) / 2)
                        If div2 < Me.AnimationPlayProperties.RepeateBehavior.Count Then
                            duration = duration Mod 2
                            If duration > (2 * Me.AnimationPlayProperties.GoReturnRatio) Then
                                duration = (2 - duration) / (2 - (2 * Me.AnimationPlayProperties.GoReturnRatio))
                            Else
                                duration /= (2 * Me.AnimationPlayProperties.GoReturnRatio)
                            End If
                        Else
                            duration = 0
                            ForwardCompleted = True
                        End If
                End Select
        End Select
        Dim result = duration

        ' MustStop is recomputed on each call, so an endless play never requests a stop from here.
        If ForwardCompleted Then MustStop = True Else MustStop = False

        Return CSng(result)
    End Function
    Public AnimationPlayProperties As AnimationPlayProperties
    Private _RepeateBehavior As RepeateBehavior
    Public Property RepeateBehavior As RepeateBehavior
        Get
            Return _RepeateBehavior
        End Get
        Set(value As RepeateBehavior)
            If Me.RepeateBehavior = value Then Exit Property
            _RepeateBehavior = value
        End Set
    End Property
    Private _DesiredFrameRate As Integer
    Public Property DesiredFrameRate As Integer
        Get
            Return _DesiredFrameRate
        End Get
        Set(value As Integer)
            If _DesiredFrameRate = value Then Exit Property
            _DesiredFrameRate = value
        End Set
    End Property
    Private _BeginTime As TimeSpan
    Public Property BeginTime As TimeSpan
        Get
            Return _BeginTime
        End Get
        Set(value As TimeSpan)
            If _BeginTime = value Then Exit Property
            _BeginTime = value
        End Set
    End Property
    Private _AutoReverse As Boolean
    Public Property AutoReverse As Boolean
        Get
            Return _AutoReverse
        End Get
        Set(value As Boolean)
            If _AutoReverse = value Then Exit Property
            _AutoReverse = value
        End Set
    End Property
    Private _GoReturnRatio As Single = 0.5F
    Public Property GoReturnRatio As Single
        Get
            Return _GoReturnRatio
        End Get
        Set(ByVal value As Single)
            ' NaN and both infinities become 1, and then the value is clamped to 0..1: 1.7 gives 1
            ' and −0.2 gives 0.
            If Single.IsInfinity(value) Or Single.IsNaN(value) Then value = 1
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            If _GoReturnRatio = value Then Exit Property
            _GoReturnRatio = value
        End Set
    End Property
    Private _Duration As TimeSpan
    Public Property Duration As TimeSpan
        Get
            Return _Duration
        End Get
        Set(value As TimeSpan)
            If _Duration = value Then Exit Property
            _Duration = value
        End Set
    End Property
    Private _StartMode As AnimationStartMode
    Public Property StartMode As AnimationStartMode
        Get
            Return _StartMode
        End Get
        Set(value As AnimationStartMode)
            If _StartMode = value Then Exit Property
            _StartMode = value
        End Set
    End Property
    Private _RepeatMode As Double
    Public Property RepeatMode As Double
        Get
            Return _RepeatMode
        End Get
        Set(value As Double)
            If _RepeatMode = value Then Exit Property
            _RepeatMode = value
        End Set
    End Property
    ''' <summary>
    ''' Copies settings from data, and a missing BeginTime or Duration becomes a zero TimeSpan. The
    ''' repeat number maps to RepeateBehavior: NaN or infinity means Forever, and anything below 2
    ''' means a single play with no RepeateBehavior. Larger values are truncated, so 3.8 passes 3 to
    ''' FromNumber. RepeatMode keeps the unconverted number.
    ''' </summary>
    Public Overridable Sub SetData(ByVal data As AnimationEffectData)
        _Getter = data.Getter
        DesiredFrameRate = CInt(data.DesiredFrameRate)
        BeginTime = If(data.BeginTime Is Nothing, Nothing, DirectCast(data.BeginTime, TimeSpan))
        AutoReverse = CBool(data.AutoReverse)
        GoReturnRatio = CSng(data.GoReturnRatio)
        Duration = If(data.Duration Is Nothing, Nothing, DirectCast(data.Duration, TimeSpan))
        StartMode = CType(CInt(data.StartMode), AnimationStartMode)
        RepeatMode = CDbl(data.RepeatMode)
        Dim repeatNumber As Double = CDbl(data.RepeatMode)
        If Double.IsNaN(repeatNumber) OrElse Double.IsInfinity(repeatNumber) Then
            Me.RepeateBehavior = RepeateBehavior.Forever
            Exit Sub
        End If
        If repeatNumber < 2 Then
            Me.RepeateBehavior = Nothing
            Exit Sub
        End If
        repeatNumber = Fix(repeatNumber)
        Me.RepeateBehavior = RepeateBehavior.FromNumber(CInt(repeatNumber))
    End Sub

    Friend _Getter As AnimationEffectGetter
    Public ReadOnly Property Getter As AnimationEffectGetter
        Get
            Return _Getter
        End Get
    End Property
    Friend _Target As Object
    ''' <summary>
    ''' Applies CurrentRatio to the target; Tick calls it only while Running.
    ''' </summary>
    Public MustOverride Sub ChangeValues()

    Public ReadOnly Property Target As Object
        Get
            Return _Target
        End Get
    End Property
    ''' <summary>
    ''' Nothing detaches: the Getter first removes this effect from the current target. A non-null
    ''' target is accepted only when none is set, and otherwise an exception is thrown, so switching
    ''' targets needs SetTarget(Nothing) first.
    ''' </summary>
    Public Sub SetTarget(target As Object)
        If target Is Nothing Then
            Me.Getter.RemoveEffect(_Target, Me)
            _Target = target
        Else
            If Not _Target Is Nothing Then Throw New Exception
            _Target = target
        End If
    End Sub

    ''' <summary>
    ''' Runs when this instance raises OnStart, so the effect is applied to Target at the first Tick
    ''' past the begin time. A missing Getter or a transition effect skips it.
    ''' </summary>
    Private Sub AnimationEffect_OnStart(sender As Object, e As EventArgs) Handles MyClass.OnStart
        If Me.Getter Is Nothing OrElse Me.Getter.Type = EffectType.Transition Then Exit Sub
        Me.Getter.ApplyEffect(_Target, Me)
    End Sub
    ''' <summary>
    ''' Stop, Skip, Abort and completion each raise OnEnded, so each of them removes the effect from
    ''' Target here.
    ''' </summary>
    Private Sub AnimationEffect_OnEnded(sender As Object, e As EventArgs) Handles MyClass.OnEnded
        If Me.Getter Is Nothing OrElse Me.Getter.Type = EffectType.Transition Then Exit Sub
        Me.Getter.RemoveEffect(_Target, Me)
    End Sub
End Class
