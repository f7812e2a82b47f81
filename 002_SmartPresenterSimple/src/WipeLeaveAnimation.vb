''' <summary>
''' Hides its RunItem with a linear fade opacity mask whose direction comes from the "Direction"
''' entry of the effect data. Each frame sets the mask position to 1 minus the current ratio. On
''' start the item is made visible, and on completion the mask is cleared only if still attached,
''' then the item is hidden.
''' </summary>
Public Class WipeLeaveAnimation
    Inherits AnimationEffect


    Public Mask As New LinearFadeOpacityMaslBrush

    Public Sub New()
        MyBase.New(0)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
        Mask.direction = CInt(data.Item("Direction"))
    End Sub
    Public Overrides Sub ChangeValues()
        Mask.Position = 1 - CurrentRatio
    End Sub
    Private Sub FadeAndMoveLeaveAnimation_OnStart(sender As Object, e As EventArgs) Handles Me.OnStart
        Dim item As RunItem
        item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        Mask.Position = 1 - CurrentRatio

        ChangeValues()

    End Sub

    Private Sub EllipseLeaveAnimation_OnComplete(sender As Object, e As EventArgs) Handles Me.OnComplete
        Dim item As RunItem
        item = CType(Target, RunItem)
        If Object.ReferenceEquals(item.OpacityMask, Mask.Brush) = True Then item.OpacityMask = Nothing
        item.ItemOpacity.VisibleProp.SetValue(False)

    End Sub

End Class
