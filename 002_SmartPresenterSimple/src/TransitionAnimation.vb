' Base for transitions that hold a renderer target plus the visuals placed behind and in front of
' it. Activation goes through the getter: SetIsActive(True) calls ApplyEffect, False calls
' RemoveEffect, and either one then raises IsAvtiveChanged. When the animation starts, it
' registers itself as the renderer's current animation.
Imports System.Windows.Media

Public MustInherit Class TransitionAnimation
    Inherits AnimationEffect

    Public PreVisual As Visual
    Public PostVisual As Visual

    Public RendererVisible As Boolean = True
    Public Event IsAvtiveChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal valuesCount As Integer)
        MyBase.New(valuesCount)
    End Sub

    Public Sub New(ByVal valuesCount As Integer, ByVal getter As AnimationEffectGetter)
        Me.New(valuesCount)
        Me._Getter = getter
    End Sub

    Friend _IsActive As Boolean
    Public ReadOnly Property IsActive
        Get
            Return _IsActive
        End Get
    End Property
    Public Sub SetIsActive(ByVal value)
        ' Only a second activation throws; repeated deactivation is allowed and calls RemoveEffect
        ' each time.
        If _IsActive = True AndAlso value = True Then Throw New Exception()
        _IsActive = value
        If _IsActive = True Then
            Me.Getter.ApplyEffect(Me._Target, Me)
        Else
            Me.Getter.RemoveEffect(Me._Target, Me)
        End If
        RaiseEvent IsAvtiveChanged(Me, Nothing)
    End Sub

    Friend _TransitionTarget As IRunRenderer
    Public ReadOnly Property TransitionTarget() As IRunRenderer
        Get
            Return _TransitionTarget
        End Get
    End Property
    Public Sub SetTransitionTarget(ByVal value As IRunRenderer)
        ' Assigning the same renderer instance again does nothing.
        If AnimationEffect.ReferenceEquals(Me._TransitionTarget, value) Then Return
        Me._TransitionTarget = value
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Function GetTrargetFrame() As AnimationFrame
        If TypeOf Target Is RunItem Then
            Return TransitionTarget.GetItemFrame(Target)
        ElseIf TypeOf Target Is CustomTransitionFrame Then
            Return TransitionTarget.GetCustomFrame(Target)
        End If
        Return Nothing
    End Function
    Private Sub TransitionAnimation_OnStart(ByVal sender As Object, ByVal e As EventArgs) Handles Me.OnStart
        ' TransitionTarget must be set before the animation starts, because it is dereferenced
        ' here without a check.
        Me.TransitionTarget.SetCurrentAnimation(Me)
    End Sub
End Class
