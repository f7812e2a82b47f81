' Plays a card-flip transition by moving the four corner points of a TiltEffect on a Border on
' each frame. The first half pinches the old-frame image in B1 towards the vertical centre line.
' The second half opens the new-frame image in B2 back out, with the short edge on the other side.
' Rotate3DTransitionEffect.ApplyFreeEffect fills both brushes, and OnEnded releases them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports WPFControls

Public Class Rotate3DTransitionAnimation
    Inherits TransitionAnimation
    Friend B1 As New ImageBrush
    Friend B2 As New ImageBrush
    Friend PSEffect As TiltEffect
    Sub New(ByVal getter As AnimationEffectGetter, ByVal adjustForVideo As Boolean)
        MyBase.New(0, getter)
        PostVisual = New Border
        PSEffect = New TiltEffect()
        PSEffect.Black = 1
        ' For video output the effect is never attached, so moving the corners shows nothing and
        ' only the switch from B1 to B2 is visible.
        If adjustForVideo = False Then
            CType(PostVisual, Border).Effect = PSEffect
        End If
    End Sub

    Public Overrides Sub ChangeValues()
        Dim bez As Double = Math2D.BezierInterPolate4(0, 0, 1, 1, CurrentRatio)
        Dim curv As Double = 0.2
        Dim inv_curv As Double = curv * 2
        Dim tct As Double = bez
        ' tct runs from 0 to 1 over each half and sets how far the corners move towards the
        ' pinched shape, where the right edge is inset twice as much as the left (0.4 against
        ' 0.2). For example, bez 0.25 gives tct 0.5, Pt1 (0.25, 0.1) and Pt2 (0.75, 0.2).
        If bez < 0.5 Then
            tct *= 2
            PSEffect.Pt1 = (New Point(0, 0) + (New Point(0.5, curv) - New Point(0, 0)) * tct)
            PSEffect.Pt2 = (New Point(1, 0) + (New Point(0.5, inv_curv) - New Point(1, 0)) * tct)
            PSEffect.Pt3 = (New Point(0, 1) + (New Point(0.5, 1 - curv) - New Point(0, 1)) * tct)
            PSEffect.Pt4 = (New Point(1, 1) + (New Point(0.5, 1 - inv_curv) - New Point(1, 1)) * tct)

        Else
            ' Here tct falls from 1 at bez 0.5 to 0 at bez 1, and the insets swap sides. At bez
            ' 0.5 every corner lies on x 0.5, which hides the switch of images.
            tct = (1 - tct) * 2
            PSEffect.Pt1 = (New Point(0, 0) + (New Point(0.5, inv_curv) - New Point(0, 0)) * tct)
            PSEffect.Pt2 = (New Point(1, 0) + (New Point(0.5, curv) - New Point(1, 0)) * tct)
            PSEffect.Pt3 = (New Point(0, 1) + (New Point(0.5, 1 - inv_curv) - New Point(0, 1)) * tct)
            PSEffect.Pt4 = (New Point(1, 1) + (New Point(0.5, 1 - curv) - New Point(1, 1)) * tct)
            ' The reference check keeps the Background from being reassigned on every frame of the
            ' second half.
            If Not ReferenceEquals(CType(PostVisual, Border).Background, B2) Then
                CType(PostVisual, Border).Background = B2
            End If
        End If


    End Sub

    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)


    End Sub
    Private Sub TransitionAnimation_OnStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.OnStart

    End Sub
    Private Sub Me_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.OnEnded
        ' Clears the captured bitmap from each brush and forces a garbage collection, so that
        ' neither full-frame capture stays referenced after the run.
        Dim source As ImageSource = B1.ImageSource
        If Not source Is Nothing Then
            B1.ImageSource = Nothing
            GC.SuppressFinalize(source)
            source = Nothing
            GC.Collect()
        End If
        source = B2.ImageSource
        If Not source Is Nothing Then
            B2.ImageSource = Nothing
            GC.SuppressFinalize(source)
            source = Nothing
            GC.Collect()
        End If
    End Sub


End Class
