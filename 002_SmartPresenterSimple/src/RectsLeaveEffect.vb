' Describes the "Rects" leave effect and builds RectsLeaveAnimation instances from effect data. It
' carries no settings of its own, so loading and saving go through the base data only. Applying
' the effect attaches the animation's mask brush as the item's opacity mask. GoToStart and GoToEnd
' snap the item to its resting states.
Imports System.Windows

Public Class RectsLeaveEffect
    Inherits AnimationEffectGetter


    Public Sub New()
        MyBase.New("Rects", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim eff As New RectsLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As AnimationEffectData
        d = New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Starts from fresh data and lets it read the stream, so the bytes read must match what
    ''' SaveData wrote.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData
        d = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)

    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function
    ''' <summary>
    ''' Each RectsLeaveAnimation owns its own mask, so the item is tied to this animation's brush
    ''' rather than to a shared one.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            .OpacityMask = (CType(eff, RectsLeaveAnimation)).Mask.Brush
        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        With CType(obj, RunItem)
            ' The reference check leaves a mask that another effect attached in place.
            If Object.ReferenceEquals(.OpacityMask, (CType(eff, RectsLeaveAnimation)).Mask.Brush) = True Then
                .OpacityMask = Nothing
            End If
        End With
    End Sub
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        ' The end state of a leave effect is a hidden item with its mask removed.
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub
    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        ' Resets opacity, scale, rotation and translation to identity, so the item shows untouched
        ' before the leave plays.
        With item
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub
End Class
