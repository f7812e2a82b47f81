' Describes the "Split" leave effect and builds SplitLeaveAnimation instances. Its data carries
' AllowZoom and Direction, each persisted as one byte after the base data. Applying the effect
' hooks the animation's scale setter into the item and installs the animation's gradient as
' opacity mask. Removal undoes both, and GoToEnd also hides the item.
Imports System.Windows

Public Class SplitLeaveEffect
    Inherits AnimationEffectGetter


    Public Sub New()
        MyBase.New("Split", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim eff As New SplitLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    ''' <summary>
    ''' The defaults set here also define the keys that LoadData overwrites, so both keys always
    ''' exist on loaded data.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As AnimationEffectData
        d = New AnimationEffectData(Me)
        d.Add("AllowZoom", True)
        d.Add("Direction", 0)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' The two bytes are read in the same order SaveData writes them, after the base data.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData
        d = GetNewData()
        d.LoadData(s)
        d.Item("AllowZoom") = FileIO.ReadByte(s)
        d.Item("Direction") = FileIO.ReadByte(s)
        Return d
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        ' AllowZoom is a Boolean stored through CByte, so it comes back from LoadData as a byte
        ' value rather than a Boolean.
        FileIO.WriteByte(s, CByte(data.Item("AllowZoom")))
        FileIO.WriteByte(s, CByte(data.Item("Direction")))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function
    ''' <summary>
    ''' Only slot 1 (scale) is bound to the item, using remove-then-add so repeated application
    ''' leaves a single setter.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            .Transform.ScaleProp.ValueSetters.Remove(eff.Values(1))
            .Transform.ScaleProp.ValueSetters.Add(eff.Values(1))
            .OpacityMask = CType(eff, SplitLeaveAnimation).Mask

        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        With CType(obj, RunItem)
            ' Scale is reset unconditionally, while the mask is cleared only when it is still this
            ' animation's gradient.
            .Transform.ScaleProp.SetValue(New Point(1, 1))

            If Object.ReferenceEquals(.OpacityMask, CType(eff, SplitLeaveAnimation).Mask) = True Then
                .OpacityMask = Nothing
            End If
        End With
    End Sub
    ''' <summary>
    ''' Ends with unit scale and the item hidden, with no mask left behind.
    ''' </summary>
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.ItemOpacity.VisibleProp.SetValue(False)

    End Sub
    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        With item
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))

            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub
End Class
