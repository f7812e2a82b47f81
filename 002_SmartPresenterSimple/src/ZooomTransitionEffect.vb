' Registers a transition named "Zooom" and animates it as a zoom-out, pan, zoom-in move of the
' view from its current frame to a target frame. ZooomTransitionEffect creates and persists the
' effect data. It attaches the pre and post visuals to the transition target's back and front
' holders, and clears them again on removal. Before the animation runs,
' ZooomTransitionAnimation.PreLock captures the start and target frames and sets Duration from
' GetTransitionTime. On each tick, ChangeValues rebuilds a path in a logarithmic zoom-versus-pan
' plane and reads the current scale and center from the point at the eased progress.
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports System.IO
Imports SmartPresenterSimple.WPFControls
Imports System.Windows.Shapes

Public Class ZooomTransitionEffect
    Inherits AnimationEffectGetter


    Sub New()
        MyBase.New("Zooom",
                   EffectType.Transition,
                   False, Nothing, New AnimationSettingsPermissions(False, False, True, True))

    End Sub

    Public Overrides Function GetEditor() As FrameworkElement
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim eff = New ZooomTransitionAnimation(data.Getter)
        eff.SetData(data)
        Return eff
    End Function
    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    ''' <summary>
    ''' The only effect-specific key is "EnableAnimation", and it defaults to True.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data = New AnimationEffectData(Me)
        data.Add("EnableAnimation", True)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function
    ''' <summary>
    ''' Reads the base data first and then one Boolean, which is the same order SaveData writes them
    ''' in. Changing either method without the other breaks saved streams.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim data = GetNewData()
        data.LoadData(s)
        data("EnableAnimation") = FileIO.ReadBool(s)
        Return data
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteBool(s, data("EnableAnimation"))
    End Function
    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function

    ''' <summary>
    ''' Stops any canvas animation that is running before swapping the children. The DirectCast
    ''' throws if eff is not a ZooomTransitionAnimation.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim Trans = DirectCast(eff, ZooomTransitionAnimation)
        Trans.TransitionTarget.StopCanvasAnimation()

        Trans.TransitionTarget.GetBackAnim.Child = Trans.PreVisual
        Trans.TransitionTarget.GetFrontAnim.Child = Trans.PostVisual

        Return True
    End Function


    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim Trans = DirectCast(eff, TransitionAnimation)
    End Sub
    ''' <summary>
    ''' Undoes ApplyFreeEffect by detaching both children.
    ''' </summary>
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim Trans = DirectCast(eff, TransitionAnimation)
        Trans.TransitionTarget.GetBackAnim.Child = Nothing
        Trans.TransitionTarget.GetFrontAnim.Child = Nothing
    End Sub
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
    End Sub
    
End Class




''' <summary>
''' Drives the view along a path whose x axis is the pan progress (0 to MDX) and whose y axis is 250
''' × log base 1.1 of (scale × 250). Equal steps along y therefore mean equal zoom ratios.
''' </summary>
Public Class ZooomTransitionAnimation
    Inherits TransitionAnimation

    ''' <summary>
    ''' StartFrame and TargetFrame are set in PreLock and read by both ChangeValues and
    ''' GetTransitionTime.
    ''' </summary>
    Friend TargetFrame As AnimationFrame
    Friend StartFrame As AnimationFrame
    Public Sub New(getter As AnimationEffectGetter)
        MyBase.New(0, getter)

        ' The figure is prebuilt as Line, Bezier, Line, Bezier, Line. ChangeValues and
        ' GetTransitionTime cast the segments by index, so this order must be kept.
        PG = New PathGeometry
        PG.Figures = New PathFigureCollection()
        PG.Figures.Add(New PathFigure())

        PG.Figures(0).StartPoint = New Point(0, 0)
        PG.Figures(0).Segments.Add(New LineSegment(New Point(0, 0), True))
        PG.Figures(0).Segments.Add(New BezierSegment(New Point(0, 0), New Point(0, 0), New Point(0, 0), True))
        PG.Figures(0).Segments.Add(New LineSegment(New Point(1, 0), True))
        PG.Figures(0).Segments.Add(New BezierSegment(New Point(1, 0), New Point(1, 0), New Point(1, 0), True))
        PG.Figures(0).Segments.Add(New LineSegment(New Point(0, 0), True))
    End Sub
    Private PG As PathGeometry
    ''' <summary>
    ''' Estimates the path length by sampling 61 points at fractions n/60 and summing the straight
    ''' distances between neighbours. If the first sample throws, it returns 0.00001, which
    ''' ChangeValues treats as "no usable length".
    ''' </summary>
    Private Function GetPGLength() As Double
        Dim ln As Double = 0.0F
        Dim MP, OP As Point
        Try
            PG.GetPointAtFractionLength(0, MP, New Point(0.1, 0.1))
        Catch ex As Exception
            Return 0.00001
        End Try
        OP = MP
        Dim ctr = 60
        For n = 1 To ctr
            PG.GetPointAtFractionLength(n / ctr, MP, New Point(0.01, 0.01))
            ln += WPFControls.Math2D.GetDistance(OP, MP)
            OP = MP
        Next
        Return ln
    End Function
    ''' <summary>
    ''' Runs only while IsActive, and rebuilds the whole path on every call from the current frames
    ''' and the back element's size.
    ''' </summary>
    Public Overrides Sub ChangeValues()
        Dim BT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, CurrentRatio)
        If IsActive Then
            Dim STA = StartFrame.Rotation
            Dim EndAngle = TargetFrame.Rotation
            ' VB Mod keeps the sign, so -30 Mod 360 = -30. Adding 360 and taking Mod again maps it
            ' to 330, putting both angles in [0, 360).
            STA = STA Mod 360
            EndAngle = EndAngle Mod 360

            'rotating negative to positive
            STA = (STA + 360) Mod 360
            EndAngle = (EndAngle + 360) Mod 360

            If STA = EndAngle Then

            ElseIf STA > EndAngle Then
                'if rotating negative and diff > 180
                If STA - EndAngle > 180 Then
                    EndAngle += 360
                End If
            Else
                If EndAngle > STA Then
                    'if rotating positive and  diff > 180
                    If EndAngle - STA > 180 Then
                        STA += 360
                    End If
                End If
            End If

            Dim p = CurrentRatio

            ' When the frames are identical there is nothing to animate, so the current frame is
            ' left unchanged.
            If StartFrame = TargetFrame Then Return
            Dim AF As AnimationFrame
            Dim c, ctrop As Point
            ctrop = TransitionTarget.getFrameCenter(StartFrame)
            c = TransitionTarget.getFrameCenter(TargetFrame)
            Dim dist = WPFControls.Math2D.GetDistance(ctrop, c)

            Dim Dp = Math.Sqrt(TransitionTarget.GetBack.ActualWidth ^ 2.0F + TransitionTarget.GetBack.ActualHeight ^ 2.0F)
            ' lim is the scale at which the two centers would sit 0.75 of the back element's
            ' diagonal apart. It is then capped by both frame scales. If dist is 0, the division
            ' gives infinity and the cap takes over.
            Dim lim = Dp * 0.75 / dist
            Dim Smin = StartFrame.Scale
            Dim Smax = TargetFrame.Scale
            lim = Math.Min(Math.Min(Smin, Smax), lim)

            Dim ZIN = Smin * 250
            Dim ZOUT = Smax * 250
            Dim MD = lim * 250

            ' Scale 1 gives log base 1.1 of 250 ≈ 57.9, and scale 2 gives ≈ 65.2. Each unit is
            ' therefore a zoom factor of 1.1.
            ZIN = Math.Log(ZIN, 1.1)
            ZOUT = Math.Log(ZOUT, 1.1)
            MD = Math.Log(MD, 1.1)

            ' If the middle zoom level is within 3.3 log steps of the start level (or otherwise of
            ' the end level), it snaps to that level. This avoids a small dip out and back.
            If MD + 3.3 > ZIN Then
                MD = ZIN
            ElseIf MD + 3.3 > ZOUT Then
                MD = ZOUT
            End If
            MD = Math.Min(Math.Min(ZIN, ZOUT), MD)


            Dim FACTOR As Double = 250

            Dim INY, OUTY, MDY As Double
            INY = ZIN * FACTOR
            OUTY = ZOUT * FACTOR
            MDY = MD * FACTOR

            Dim INX, OUTX, MDX As Double
            INX = INY * 1
            OUTX = OUTY * 1
            ' The pan width grows with the center distance and the middle scale.
            MDX = dist * lim * 10

            ' If the two corner curves do not fit in the pan width, it is split evenly between
            ' them. A side with no zoom-out (its level equals MD) gets zero width and the other
            ' side gets all of it.
            If INX + OUTX > MDX Then
                Dim guys = MDX / 2
                Dim ch1 = guys
                Dim ch2 = guys
                If ZIN = MD Then
                    ch1 = 0
                    ch2 = MDX

                End If
                If ZOUT = MD Then
                    ch2 = 0
                    ch1 = MDX
                End If
                INX = ch1
                OUTX = ch2
            End If

            ' The vertical legs stop no closer to MDY than the corner widths, but never go past
            ' the endpoints' own levels.
            Dim INL = MDY + INX
            Dim OUTL = MDY + OUTX
            INL = Math.Min(INY, INL)
            OUTL = Math.Min(OUTY, OUTL)

            'setting data to rendering path
            PG.Figures(0).StartPoint = New Point(0, INY)
            DirectCast(PG.Figures(0).Segments(0), LineSegment).Point = New Point(0, INL)

            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point1 = New Point(0, INL)
            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point2 = New Point(0, MDY)
            DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point3 = New Point(INX, MDY)

            DirectCast(PG.Figures(0).Segments(2), LineSegment).Point = New Point(MDX - OUTX, MDY)

            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point1 = New Point(MDX, MDY)
            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point2 = New Point(MDX, OUTL)
            DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point3 = New Point(MDX, OUTL)

            DirectCast(PG.Figures(0).Segments(4), LineSegment).Point = New Point(MDX, OUTY)

            'calculating maximum time
            Dim DA = If(EndAngle - STA > 0, EndAngle - STA, STA - EndAngle)
            DA = DA * 5
            ' pgw is also used below to tell whether the path can be sampled.
            Dim pgw = GetPGLength()
            Dim maxim = Math.Max(pgw / 10, DA)
            If maxim > 0 Then maxim = Math.Max(1000, maxim)

            'accordingly changing
            p = Math2D.Smooth(0.35, 0.35, p, 1)
            Dim ang = STA + (EndAngle - STA) * p
            Dim CP As Point
            If pgw > 0.00001 Then
                PG.GetPointAtFractionLength(p, CP, New Point(0.01, 0.01))
            Else
                ' For a path of near-zero length, the end point is used, which gives the target
                ' scale directly.
                CP = DirectCast(PG.Figures(0).Segments(4), LineSegment).Point
            End If
            ' This reverses the y mapping: 1.1^(INY/250)/250 returns Smin exactly, so the start
            ' and end of the path reproduce the frame scales.
            Dim s = CP.Y / FACTOR
            s = 1.1 ^ s
            s = s / 250
            Dim ZZP = CP.X
            ' ZZP is the pan fraction from 0 to 1. The guard avoids dividing by zero when the
            ' centers coincide.
            If MDX <> 0 Then ZZP /= MDX

            AF.Scale = s
            ' The center is interpolated linearly between the two frame centers by ZZP, then
            ' negated before being passed to GetFrameAt.
            Dim FF = ctrop + (c - ctrop) * ZZP
            FF.X = -FF.X
            FF.Y = -FF.Y
            AF = TransitionTarget.GetFrameAt(s, ang, FF)
            TransitionTarget.SetCurrentFrame(AF)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the same path as ChangeValues and returns a duration in milliseconds. StartFrame
    ''' and TargetFrame must already be set.
    ''' </summary>
    Friend Function GetTransitionTime() As Double
        Dim BT = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, CurrentRatio)
        Dim STA = StartFrame.Rotation
        Dim EndAngle = TargetFrame.Rotation
        STA = STA Mod 360
        EndAngle = EndAngle Mod 360
        'rotating negative to positive
        STA = (STA + 360) Mod 360
        EndAngle = (EndAngle + 360) Mod 360

        If STA = EndAngle Then

        ElseIf STA > EndAngle Then
            'if rotating negative and diff > 180
            If STA - EndAngle > 180 Then
                EndAngle += 360
            End If
        Else
            If EndAngle > STA Then
                'if rotating positive and  diff > 180
                If EndAngle - STA > 180 Then
                    STA += 360
                End If
            End If
        End If

        Dim p = CurrentRatio

        If StartFrame = TargetFrame Then Return 0
        Dim AF As AnimationFrame
        Dim c, ctrop As Point
        ctrop = TransitionTarget.getFrameCenter(StartFrame)
        c = TransitionTarget.getFrameCenter(TargetFrame)
        Dim dist = WPFControls.Math2D.GetDistance(ctrop, c)

        Dim Dp = Math.Sqrt(TransitionTarget.GetBack.ActualWidth ^ 2.0F + TransitionTarget.GetBack.ActualHeight ^ 2.0F)
        Dim lim = Dp * 0.75 / dist
        Dim Smin = StartFrame.Scale
        Dim Smax = TargetFrame.Scale
        lim = Math.Min(Math.Min(Smin, Smax), lim)

        Dim ZIN = Smin * 250
        Dim ZOUT = Smax * 250
        Dim MD = lim * 250

        ZIN = Math.Log(ZIN, 1.1)
        ZOUT = Math.Log(ZOUT, 1.1)
        MD = Math.Log(MD, 1.1)

        If MD + 3.3 > ZIN Then
            MD = ZIN
        ElseIf MD + 3.3 > ZOUT Then
            MD = ZOUT
        End If
        MD = Math.Min(Math.Min(ZIN, ZOUT), MD)


        Dim FACTOR As Double = 250

        Dim INY, OUTY, MDY As Double
        INY = ZIN * FACTOR
        OUTY = ZOUT * FACTOR
        MDY = MD * FACTOR

        Dim INX, OUTX, MDX As Double
        INX = INY * 1
        OUTX = OUTY * 1
        MDX = dist * lim * 10

        If INX + OUTX > MDX Then
            Dim guys = MDX / 2
            Dim ch1 = guys
            Dim ch2 = guys
            If ZIN = MD Then
                ch1 = 0
                ch2 = MDX

            End If
            If ZOUT = MD Then
                ch2 = 0
                ch1 = MDX
            End If
            INX = ch1
            OUTX = ch2
        End If

        Dim INL = MDY + INX
        Dim OUTL = MDY + OUTX
        INL = Math.Min(INY, INL)
        OUTL = Math.Min(OUTY, OUTL)

        'setting data to rendering path
        PG.Figures(0).StartPoint = New Point(0, INY)
        DirectCast(PG.Figures(0).Segments(0), LineSegment).Point = New Point(0, INL)

        DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point1 = New Point(0, INL)
        DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point2 = New Point(0, MDY)
        DirectCast(PG.Figures(0).Segments(1), BezierSegment).Point3 = New Point(INX, MDY)

        DirectCast(PG.Figures(0).Segments(2), LineSegment).Point = New Point(MDX - OUTX, MDY)

        DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point1 = New Point(MDX, MDY)
        DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point2 = New Point(MDX, OUTL)
        DirectCast(PG.Figures(0).Segments(3), BezierSegment).Point3 = New Point(MDX, OUTL)

        DirectCast(PG.Figures(0).Segments(4), LineSegment).Point = New Point(MDX, OUTY)

        'calculating maximum time
        Dim DA = If(EndAngle - STA > 0, EndAngle - STA, STA - EndAngle)
        DA = DA * 5
        Dim pgw = GetPGLength()
        Dim predic = Math.Max(pgw / 10, DA)
        ' Any nonzero result is raised to at least 1000 ms, so a 20° turn on a short path (100 ms)
        ' becomes 1000 ms. Zero stays zero.
        If predic > 0 Then predic = Math.Max(1000, predic)
        Dim Pred = predic / 1
        Return Pred
    End Function
    Private Sub CanvasZooomInTransitionAnimation_OnStart(sender As Object, e As EventArgs) Handles Me.OnStart

    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub


    ''' <summary>
    ''' The frames must be captured before GetTransitionTime runs, because it reads both of them.
    ''' </summary>
    Public Overrides Sub PreLock()
        StartFrame = TransitionTarget.GetCurrentFrame()
        TargetFrame = GetTrargetFrame()
        Duration = TimeSpan.FromMilliseconds(GetTransitionTime)

    End Sub
    
End Class
