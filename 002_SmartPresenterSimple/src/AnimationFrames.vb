Imports WPFControls
''' <summary>
''' Holds the saved view frames and animates from the current view to whichever frame
''' CurrentFrameIndex selects. GetCurrentFrame and SetcurrentFrame must be assigned before the index
''' changes, because AStarted and AProg call them without a null check.
''' </summary>
Public Class AnimationFrames
    ''' <summary>
    ''' array holding the Frames to animate
    ''' </summary>
    Public Frames() As AnimationFrame

    ''' <summary>
    ''' animation to connect 2 frames
    ''' </summary>
    Public Anim As New FreeAnimation() With {.AnimationStarted = New WPFControls.GlobalDeleg.MethodInvoker(AddressOf AStarted),
                                             .AnimationEnded = New WPFControls.GlobalDeleg.MethodInvoker(AddressOf AEnded),
                                             .Progress = New WPFControls.FreeAnimation.Progressdeleg(AddressOf AProg),
                                             .AutoStop = True,
                                             .Interval = TimeSpan.FromMilliseconds(10),
                                             .Speed = 0.01
                                             }
    ''' <summary>
    ''' Progress from 0 to 1. Each tick adds Anim.Speed, so with Speed 0.01 one transition takes 100
    ''' ticks.
    ''' </summary>
    Friend _animProgress As Double
    ''' <summary>
    ''' Deleg to handle the current location of the Frame with its reference (eg image)
    ''' </summary>
    Delegate Function GetCurrentFrameDeleg() As AnimationFrame
    Public GetCurrentFrame As GetCurrentFrameDeleg

    ''' <summary>
    ''' start frame for the current animation
    ''' </summary>
    Public StartFrame As AnimationFrame
    ''' <summary>
    ''' target frame of the animation
    ''' </summary>
    Public TargetFrame As AnimationFrame
    Delegate Sub FrameSetterdeleg(ByVal frame As AnimationFrame)
    Public SetcurrentFrame As FrameSetterdeleg

    Public Sub New()

    End Sub
    ''' <summary>
    ''' initialises the animationframes with some frames
    ''' </summary>
    ''' <param name="frames">an array of AnimationFrame</param>
    Public Sub New(ByVal frames As AnimationFrame())

        Me.Frames = frames

    End Sub
    ''' <summary>
    ''' CurrentFrameIndex is not reset here, but it is pulled back to the last frame of a shorter new array.
    ''' </summary>
    Public Sub setFrames(ByVal frmaes As AnimationFrame())
        Anim.Stop()
        Frames = frmaes
        If Frames IsNot Nothing AndAlso _CurrentFrameIndex > Frames.Length - 1 Then
            _CurrentFrameIndex = Math.Max(0, Frames.Length - 1)
        End If
    End Sub
    Public Sub AStarted()

        ' Rotations are reduced Mod 360, then the smaller one is raised by 360 when the gap
        ' exceeds 180, so the view turns the short way. For example, 350 to 10 becomes 350 to 370,
        ' a turn of 20 degrees instead of 340.
        StartFrame = GetCurrentFrame.Invoke

        Dim R As Double = StartFrame.Rotation
        Dim R2 As Double = TargetFrame.Rotation

        R = R Mod 360
        R2 = R2 Mod 360
        If R > R2 Then

            If R - R2 > 180 Then
                R2 += 360
            End If
        ElseIf R2 > R Then
            If R2 - R > 180 Then
                R += 360
            End If
        End If

        ' AnimationFrame is a structure, so these writes change only the copies in StartFrame and
        ' TargetFrame, never the entries in Frames.
        StartFrame.Rotation = R
        TargetFrame.Rotation = R2
        _animProgress = 0
    End Sub
    Public Sub AEnded()

    End Sub
    Public Function AProg() As Boolean
        _animProgress += Anim.Speed
        ' The clamp makes the last tick land exactly on the target and lets the equality test
        ' below end the run.
        If _animProgress > 1 Then _animProgress = 1


        Dim P As Double
        Dim R As AnimationFrame
        P = WPFControls.Math2D.BezierInterPolate4(0, 0.2, 0.8, 1, _animProgress)
        R.TransX = StartFrame.TransX + (TargetFrame.TransX - StartFrame.TransX) * P

        R.TransY = StartFrame.TransY + (TargetFrame.TransY - StartFrame.TransY) * P
        ' Rotation is eased a second time on top of P, so it follows its own curve rather than the
        ' translation's.
        R.Rotation = StartFrame.Rotation + (TargetFrame.Rotation - StartFrame.Rotation) * WPFControls.Math2D.BezierInterPolate4(0, 0.6, 0.9, 1, P)

        ' Scale dips to 90% of the smaller scale and then rises to the target. M is where the dip
        ' sits: late (0.75) when shrinking, early (0.25) when growing. For example, 2 to 1 goes 2
        ' to 0.9 over P < 0.75, then 0.9 to 1.
        Dim S0 As Double = Math.Min(StartFrame.Scale, TargetFrame.Scale)
        S0 *= 0.9
        Dim M As Double = If(StartFrame.Scale > TargetFrame.Scale, 0.75, 0.25)
        If P < M Then
            ' P / M and (P - M) / (1 - M) each map their half onto 0..1. M is never 0 or 1, so
            ' neither divides by zero.
            R.Scale = StartFrame.Scale + (S0 - StartFrame.Scale) * WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.9, 1, P * 1 / M)
        Else
            R.Scale = S0 + (TargetFrame.Scale - S0) * WPFControls.Math2D.BezierInterPolate4(0, 0.1, 0.9, 1, (P - M) * 1 / (1 - M))
        End If

        SetcurrentFrame.Invoke(R)

        ' Returns False only after the clamped final step has been applied.
        If _animProgress = 1 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    '''  goes to the next frame
    ''' </summary>
    ''' <returns>true if succeded, false if last frame</returns>
    Public Function [Next]() As Boolean
        ' Moving through the property starts the transition animation.
        If CurrentFrameIndex < Frames.Length - 1 Then
            CurrentFrameIndex += 1
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' goes to the previous frame
    ''' </summary>
    ''' <returns>true if succeded, false if first frame</returns>
    Public Function Previous() As Boolean
        If CurrentFrameIndex > 0 Then
            CurrentFrameIndex -= 1
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' An out-of-range index returns False and changes nothing. The current index returns True but
    ''' starts no animation.
    ''' </summary>
    Public Function GoToFrame(ByVal index As Integer) As Boolean
        If index < 0 Then
            Return False
        ElseIf index > Frames.Length - 1 Then
            Return False
        Else
            CurrentFrameIndex = index
            Return True
        End If
    End Function
    Friend _CurrentFrameIndex As Integer = 0
    ''' <summary>
    ''' Negative, too-large or unchanged values are ignored. Otherwise the new frame becomes the
    ''' target and the animation is stopped and restarted, so a transition already running is
    ''' replaced.
    ''' </summary>
    Public Property CurrentFrameIndex() As Integer
        Get
            Return _CurrentFrameIndex
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                Exit Property
            ElseIf value > Frames.Length - 1 Then
                Exit Property
            ElseIf _CurrentFrameIndex = value Then
                Exit Property
            End If
            _CurrentFrameIndex = value
            TargetFrame = Frames(CurrentFrameIndex)
            Anim.Stop()
            Anim.Start()
        End Set
    End Property
End Class
