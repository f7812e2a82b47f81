''' <summary>
''' Hides its RunItem by driving a rectangle-pattern opacity mask whose position runs from 1 down to
''' 0 as the ratio advances. On start the item is made visible. On completion the mask is detached
''' only if the item still holds this mask's brush, then the item is hidden.
''' </summary>
Public Class RectsLeaveAnimation
    Inherits AnimationEffect

    Public Mask As New RectsOpacityMask

    Public Sub New()
        MyBase.New(0)
    End Sub

    Public Overrides Sub ChangeValues()
        Dim item As RunItem
        item = CType(Target, RunItem)
        Mask.Position = 1 - CurrentRatio

    End Sub
    Private Sub FadeAndMoveLeaveAnimation_OnStart(sender As Object, e As EventArgs) Handles Me.OnStart
        Dim item As RunItem
        item = CType(Target, RunItem)
        Mask.Position = 1 - CurrentRatio

        item.ItemOpacity.VisibleProp.SetValue(True)
        ChangeValues()
    End Sub

    Private Sub EllipseLeaveAnimation_OnComplete(sender As Object, e As EventArgs) Handles Me.OnComplete
        Dim item As RunItem
        item = CType(Target, RunItem)
        If Object.ReferenceEquals(item.OpacityMask, Mask.Brush) = True Then item.OpacityMask = Nothing
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

End Class
