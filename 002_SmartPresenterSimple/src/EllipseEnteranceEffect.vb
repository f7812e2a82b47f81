' Builds EllipseEnteranceAnimation instances from AnimationEffectData and loads or saves that data
' through the data object's stream methods. ApplyEffect installs the animation's mask brush as the
' RunItem's OpacityMask and makes the item visible. RemoveEffect, which GoToStart and GoToEnd also
' call, clears the mask only if it is still that same brush. The effect passed in must be an
' EllipseEnteranceAnimation, because its Mask is read through a cast.
Imports System.Windows

Public Class EllipseEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Ellipse", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New EllipseEnteranceAnimation
        e.SetData(data)
        Return e
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(s As IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        Return Nothing
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item

            .OpacityMask = DirectCast(DirectCast(eff, EllipseEnteranceAnimation).Mask.Brush, Media.Brush)
            .ItemOpacity.VisibleProp.SetValue(True)
        End With

        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        With CType(obj, RunItem)
            ' The reference check leaves a mask installed by another effect in place; for example,
            ' if a later effect replaced OpacityMask, this call changes nothing.
            If Object.ReferenceEquals(.OpacityMask, DirectCast(eff, EllipseEnteranceAnimation).Mask.Brush) Then .OpacityMask = Nothing

        End With
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            ' Ending drops the mask, so the item is no longer limited by the mask's last position.
            RemoveEffect(obj, eff)
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)

            RemoveEffect(obj, eff)
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub


End Class
