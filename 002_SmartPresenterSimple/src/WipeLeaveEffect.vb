' Describes the "Wipe" leave effect and builds WipeLeaveAnimation instances. It supplies a
' WipeOptions editor and keeps one setting, Direction, written as one byte after the base data.
' Applying the effect installs the animation's fade-mask brush on the item. Removal detaches that
' brush only if the item still holds it.
Imports System.Windows

Public Class WipeLeaveEffect
    Inherits AnimationEffectGetter


    Public Sub New()
        MyBase.New("Wipe", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New WipeOptions
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim eff As New WipeLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    ''' <summary>
    ''' The Direction key must exist because WipeLeaveAnimation.SetData reads it unconditionally.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As AnimationEffectData
        d = New AnimationEffectData(Me)
        d.Add("Direction", 0)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData
        d = GetNewData()
        d.LoadData(s)
        ' Read after the base data, matching the order SaveData writes.
        d.Item("Direction") = FileIO.ReadByte(s)

        Return d
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteByte(s, CByte(data.Item("Direction")))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function
    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            ' Each WipeLeaveAnimation owns its mask, so the item is tied to this animation's
            ' brush.
            .OpacityMask = (CType(eff, WipeLeaveAnimation)).Mask.Brush
        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        With CType(obj, RunItem)
            If Object.ReferenceEquals(.OpacityMask, (CType(eff, WipeLeaveAnimation)).Mask.Brush) = True Then
                .OpacityMask = Nothing
            End If
        End With
    End Sub
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        ' A finished leave leaves the item hidden with its mask removed.
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub
    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        ' Resets opacity and all transforms to identity so the item is fully shown before the wipe
        ' plays.
        With item
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub
End Class
