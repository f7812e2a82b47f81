' Defines entrance and leave animations for RunItem objects in pairs: a getter class that names
' the effect, builds and serializes its settings and attaches an effect to an item, and an
' animation class that recomputes the item's look on each frame from CurrentRatio. Mask effects
' (wipe, ellipse, random lines) put their own brush into the item's OpacityMask and move that
' brush's Position. Setter effects (grow and turn, fade, fade and move) register their Values
' entries in the ValueSetters lists of the item's opacity, scale, rotation or translation
' properties, then write into those entries each frame. The count passed to the AnimationEffect
' base constructor fixes how many Values entries exist, and the getter's ApplyFreeEffect indexes
' into them, so the two must agree. GoToStart and GoToEnd snap an item to its before or after
' state without playing the animation, and the leave animations hide the item in their OnComplete
' handlers.
Imports System.Windows

''' <summary>
''' Entrance effect that reveals an item through a LinearFadeOpacityMaslBrush whose direction comes
''' from the stored Direction setting.
''' </summary>
Public Class WipeEnteranceEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Wipe", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    ''' <summary>
    ''' Each call builds a new WipeOptions panel, so no editor state is shared between calls.
    ''' </summary>
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New WipeOptions
    End Function

    ''' <summary>
    ''' Builds a fresh animation and copies the settings into it; GetNewEffect calls this with
    ''' default data.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New WipeEnteranceAnimation
        eff.SetData(data)
        Return eff
    End Function

    ''' <summary>
    ''' The Direction key must exist, because SetData on the animation and SaveData both read it.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        d.Add("Direction", 0)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Starts from GetNewData so the Direction key already exists, lets the base data read its own
    ''' fields, then reads Direction as one byte; this order must match SaveData exactly, or every
    ''' later field in the stream is misread.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        d("Direction") = FileIO.ReadByte(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        ' Direction is stored as a single byte, so it must stay within 0..255; CByte throws an
        ' overflow error for values outside that range.
        FileIO.WriteByte(s, CByte(data("Direction")))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Shared, so an item can get the effect without a getter instance. It installs the animation's
    ''' own mask brush as the item's OpacityMask, replacing any current mask, and makes the item
    ''' visible; eff must be a WipeEnteranceAnimation or the cast throws.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .OpacityMask = CType(eff, WipeEnteranceAnimation).Mask.Brush
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    ''' <summary>
    ''' Clears the mask only while it is still this effect's brush, so a mask installed later by
    ''' another effect is left alone.
    ''' </summary>
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        If item.OpacityMask Is CType(eff, WipeEnteranceAnimation).Mask.Brush Then
            item.OpacityMask = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Final state of the entrance: mask detached and the item fully shown.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.VisibleProp.SetValue(True)
    End Sub

    ''' <summary>
    ''' Neutral pose with no mask, full opacity, unit scale, no rotation and no offset; visibility
    ''' is not changed here.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub
End Class

Public Class WipeEnteranceAnimation
    Inherits AnimationEffect
    ''' <summary>
    ''' The same brush is installed by ApplyFreeEffect and moved by ChangeValues; RemoveEffect
    ''' compares the item's mask to it by reference.
    ''' </summary>
    Public Mask As LinearFadeOpacityMaslBrush
    Sub New()
        ' Zero Values entries, since the wipe drives only its mask.
        MyBase.New(0)
        Mask = New LinearFadeOpacityMaslBrush
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
        ' Direction is copied to the mask only here, so later edits to the data reach an existing
        ' animation only through another SetData call.
        Mask.direction = CInt(data("Direction"))
    End Sub
    Public Overrides Sub ChangeValues()
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        ' Position follows the ratio directly: at CurrentRatio 0.25 the mask position is 0.25,
        ' rising to 1 at the end.
        Mask.Position = CurrentRatio
    End Sub

    ''' <summary>
    ''' Resets opacity and transforms so leftovers from earlier effects do not show through the
    ''' wipe, then draws the first frame at once.
    ''' </summary>
    Private Sub AppearEnteranceAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
        ChangeValues()
    End Sub
End Class
''' <summary>
''' Entrance effect that fades, scales and rotates an item into place; it keeps no settings beyond
''' the base data.
''' </summary>
Public Class GrowAndTurnEnteranceEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Grow And Turn", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New GrowAndTurnEnteranceAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)

        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)

        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)

    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Binds Values(0) to opacity, Values(1) to scale and Values(2) to rotation, the same indices
    ''' ChangeValues writes. Each setter is removed before it is added, so a repeated apply does not
    ''' register the same setter twice.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(0))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(0))

            .Transform.ScaleProp.ValueSetters.Remove(eff.Values(1))
            .Transform.ScaleProp.ValueSetters.Add(eff.Values(1))


            .Transform.RotationProp.ValueSetters.Remove(eff.Values(2))
            .Transform.RotationProp.ValueSetters.Add(eff.Values(2))

            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    ''' <summary>
    ''' Finished look: visible, full opacity, unit scale and no rotation.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)

        item.ItemOpacity.VisibleProp.SetValue(True)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)

    End Sub

    ''' <summary>
    ''' Matches the first frame of the animation: zero opacity and a turn of -180 degrees at unit
    ''' scale.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)

        item.ItemOpacity.OpacityProp.SetValue(0)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(-180)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
    End Function
End Class

Public Class GrowAndTurnEnteranceAnimation
    Inherits AnimationEffect
    Public Smoothness As Double
    Private ss As New SpeedCalculator
    Sub New()
        ' Three Values entries: opacity, scale and rotation, in that order.
        MyBase.New(3)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)

        If (Smoothness < 0.1) Then Smoothness = 0.1
        If (Smoothness > 1) Then Smoothness = 1
        Smoothness = 1

        ss.Acceleration = 0
        ss.Deceleration = Smoothness


        ' One eased ratio drives all three values. For example, r = 0.5 gives opacity 0.5, scale
        ' (0.5, 0.5) and rotation -90, and r = 1 gives opacity 1, scale 1 and rotation 0.
        Dim r = Ease.ElasticEase(CurrentRatio, 0.1)
        Values(0).SetValue(r)
        Values(1).SetValue(New Point(r, r))
        Values(2).SetValue(-180 * (1 - r))

    End Sub

    ''' <summary>
    ''' Writes the start pose straight onto the properties (opacity 0, rotation -180, no offset)
    ''' before the setters take over, then computes the first frame.
    ''' </summary>
    Private Sub AppearEnteranceAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        item.ItemOpacity.OpacityProp.SetValue(0)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(-180)

        item.Transform.TranslationProp.SetValue(New Point(0, 0))
        ChangeValues()
    End Sub
End Class

''' <summary>
''' Leave effect that only hides the item; it binds no values.
''' </summary>
Public Class DisappearLeaveEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Disappear", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, False, False, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New DisappearLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        ' A 1 ms default makes the hide practically instant while still going through the normal
        ' start and complete events.
        d.Duration = TimeSpan.FromMilliseconds(1)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Nothing needs binding, because ChangeValues writes visibility directly, so this always
    ''' returns True.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    ''' <summary>
    ''' The end state is just hidden; opacity and transforms are left as they are.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    ''' <summary>
    ''' Restores full opacity and an identity transform, the look before the item leaves; visibility
    ''' is left unchanged.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
    End Function
End Class

Public Class DisappearLeaveAnimation
    Inherits AnimationEffect

    Sub New()
        ' No Values entries: the effect acts only on VisibleProp.
        MyBase.New(0)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        ' Hides on every frame, including the first, so the item disappears as soon as the effect
        ' starts.
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    ''' <summary>
    ''' Repeats the hide on completion, so the item is also set hidden by this handler, not only by
    ''' ChangeValues.
    ''' </summary>
    Private Sub EllipseLeaveAnimation_OnComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnComplete
        Dim item = CType(Target, RunItem)
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class

''' <summary>
''' Leave effect that shrinks the visible part of the item through an EllipseFadeOpacityMaskBrush
''' and then hides it.
''' </summary>
Public Class EllipseLeaveEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Ellipse", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New EllipseLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Installs the animation's ellipse brush as the item's mask, replacing any current mask; eff
    ''' must be an EllipseLeaveAnimation.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .OpacityMask = CType(eff, EllipseLeaveAnimation).Mask.Brush
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    ''' <summary>
    ''' Detaches only this effect's own brush, checked by reference.
    ''' </summary>
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        If item.OpacityMask Is CType(eff, EllipseLeaveAnimation).Mask.Brush Then
            item.OpacityMask = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Takes the item from eff.Target instead of obj, so the effect must already have its target
    ''' set; it then removes the mask and hides the item.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(eff.Target, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    ''' <summary>
    ''' Also uses eff.Target; restores an unmasked item with full opacity and an identity transform.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(eff.Target, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub

End Class

Public Class EllipseLeaveAnimation
    Inherits AnimationEffect
    ''' <summary>
    ''' The brush installed on the item and moved each frame; the OnComplete handler compares
    ''' against it to decide whether to detach the mask.
    ''' </summary>
    Public Mask As EllipseFadeOpacityMaskBrush
    Sub New()
        MyBase.New(0)
        Mask = New EllipseFadeOpacityMaskBrush
    End Sub

    Public Overrides Sub ChangeValues()
        ' Runs the mask backwards: at CurrentRatio 0 the position is 1, and at 0.75 it is 0.25,
        ' falling to 0 at the end.
        Mask.Position = 1 - CurrentRatio
    End Sub

    ''' <summary>
    ''' Shows the item so the ellipse is seen shrinking from full size, then draws the first frame.
    ''' </summary>
    Private Sub FadeAndMoveLeaveAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(True)
        Mask.Position = 1 - CurrentRatio
        ChangeValues()
    End Sub

    ''' <summary>
    ''' Detaches the mask only while it is still this effect's brush, then hides the item so it
    ''' stays gone once no mask covers it.
    ''' </summary>
    Private Sub EllipseLeaveAnimation_OnComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnComplete
        Dim item = CType(Target, RunItem)

        If item.OpacityMask Is Mask.Brush Then
            item.OpacityMask = Nothing
        End If
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class

''' <summary>
''' Leave effect that fades the item's opacity through one value setter and then hides it.
''' </summary>
Public Class FadeLeaveEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Fade", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New FadeLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Binds Values(0) to opacity; it is removed first so a repeated apply does not register it
    ''' twice.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(0))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(0))
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    ''' <summary>
    ''' End state: fully transparent and hidden.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(0)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
    End Function
End Class

Public Class FadeLeaveAnimation
    Inherits AnimationEffect
    Private s As New SpeedCalculator
    Sub New()
        ' One Values entry, for opacity.
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        ' CurrentRatio is shaped by a Bezier interpolation with control values 0, 0, 1, 1; the
        ' result r is how far the fade has progressed.
        Dim r = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, CurrentRatio)

        ' Opacity is what remains of the fade, so r = 0.3 gives opacity 0.7.
        Values(0).SetValue(1 - r)
    End Sub

    Private Sub FadeAndMoveLeaveAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(True)
        ChangeValues()
    End Sub

    ''' <summary>
    ''' Restores opacity to 1 while hiding, so the item looks normal if it is shown again, and the
    ''' hide alone keeps it out of view.
    ''' </summary>
    Private Sub EllipseLeaveAnimation_OnComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnComplete
        Dim item = CType(Target, RunItem)
        CType(Target, RunItem).ItemOpacity.OpacityProp.SetValue(1)
        CType(Target, RunItem).ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class
''' <summary>
''' Leave effect that fades the item out while sliding it toward a stored offset.
''' </summary>
Public Class FadeAndMoveLeaveEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Fade And Move", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New FadeAndMoveOptions
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New FadeAndMoveLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    ''' <summary>
    ''' Defaults: a 1 s duration, GoReturnRatio 0.5, an offset Point of (0, -1) and a Smoothness of
    ''' 0, which ChangeValues raises to its 0.1 minimum.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        d.Duration = TimeSpan.FromMilliseconds(1000)
        d.GoReturnRatio = 0.5
        d.Add("Point", New Point(0, -1))
        d.Add("Smoothness", 0)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Reads the base data, then the Point, then the Smoothness double; SaveData writes them in
    ''' this same order, so the two must change together.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        d("Point") = FileIO.ReadPoint(s)
        d("Smoothness") = FileIO.ReadDouble(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        FileIO.WritePoint(s, CType(data("Point"), Point))
        FileIO.WriteDouble(s, CDbl(data("Smoothness")))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Values(1) drives opacity and Values(0) drives translation, matching the order ChangeValues
    ''' writes them; each is removed before it is added so it is registered once.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(1))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(1))
            .Transform.TranslationProp.ValueSetters.Remove(eff.Values(0))
            .Transform.TranslationProp.ValueSetters.Add(eff.Values(0))
        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    ''' <summary>
    ''' Finished state: transparent, moved by the full TranslationPoint and hidden; eff must be a
    ''' FadeAndMoveLeaveAnimation for the cast.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(CType(eff, FadeAndMoveLeaveAnimation).TranslationPoint)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
    End Function
End Class
Public Class FadeAndMoveLeaveAnimation
    Inherits AnimationEffect
    ''' <summary>
    ''' The offset the item ends at, copied from the Point setting in SetData.
    ''' </summary>
    Public TranslationPoint As Point
    ''' <summary>
    ''' Deceleration amount for the speed curve, clamped to 0.1..1 on each frame.
    ''' </summary>
    Public Smoothness As Double
    Private s As New SpeedCalculator
    Sub New()
        ' Two Values entries: Values(0) is translation and Values(1) is opacity.
        MyBase.New(2)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
        TranslationPoint = CType(data("Point"), Point)
        Smoothness = CDbl(data("Smoothness"))

    End Sub


    Public Overrides Sub ChangeValues()
        ' The clamp writes back to the field, so an out-of-range setting such as the default 0 is
        ' stored as 0.1 after the first frame.
        If (Smoothness < 0.1) Then Smoothness = 0.1
        If (Smoothness > 1) Then Smoothness = 1

        s.Acceleration = 0
        s.Deceleration = Smoothness

        ' r is the eased progress. Flipping it below turns r into the share still remaining, which
        ' is used both as opacity and as the fraction of the offset not yet covered.
        Dim r = s.GetRatioAt(CurrentRatio)

        r = 1 - r

        ' The offset works out to TranslationPoint times (1 - r). With the default (0, -1) and a
        ' remaining r of 0.25, the item sits at (0, -0.75) with opacity 0.25.
        Values(0).SetValue(New Point(TranslationPoint.X + (-TranslationPoint.X) * r, TranslationPoint.Y + (-TranslationPoint.Y) * r))
        Values(1).SetValue(r)
    End Sub

    ''' <summary>
    ''' Shows the item before the first frame is computed, so the fade starts from a visible item.
    ''' </summary>
    Private Sub FadeAndMoveLeaveAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        ChangeValues()
    End Sub

    ''' <summary>
    ''' Restores opacity to 1 but hides the item; the translation is left where the animation put
    ''' it.
    ''' </summary>
    Private Sub EllipseLeaveAnimation_OnComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnComplete
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class

''' <summary>
''' Leave effect that hides the item through a LinesOpacityBrush mask in the stored Direction.
''' </summary>
Public Class RandomLinesLeaveEffect
    Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Random Lines", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New RandomLinesOptions
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New RandomLinesLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    ''' <summary>
    ''' The Direction key must exist for SetData and SaveData to read it.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d = New AnimationEffectData(Me)
        d.Add("Direction", 0)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Reads the base data first and then one Direction byte, in the same order SaveData writes
    ''' them.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim d = GetNewData()
        d.LoadData(s)
        d("Direction") = FileIO.ReadByte(s)
        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        ' Stored as one byte, so Direction must stay within 0..255 or CByte throws.
        FileIO.WriteByte(s, CByte(data("Direction")))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' Installs the animation's lines brush as the item's mask, replacing any current mask; eff
    ''' must be a RandomLinesLeaveAnimation.
    ''' </summary>
    Public Shared Shadows Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .OpacityMask = CType(eff, RandomLinesLeaveAnimation).Mask.Brush

        End With
        Return True
    End Function


    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    ''' <summary>
    ''' Detaches only this effect's own brush, checked by reference, so a later mask from another
    ''' effect survives.
    ''' </summary>
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        If item.OpacityMask Is CType(eff, RandomLinesLeaveAnimation).Mask.Brush Then
            item.OpacityMask = Nothing
        End If
    End Sub

    ''' <summary>
    ''' End state: mask removed and item hidden.
    ''' </summary>
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

    ''' <summary>
    ''' Restores an unmasked item with full opacity and an identity transform.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub
End Class

Public Class RandomLinesLeaveAnimation
    Inherits AnimationEffect
    ''' <summary>
    ''' The brush placed on the item by ApplyFreeEffect and moved by ChangeValues.
    ''' </summary>
    Public Mask As LinesOpacityBrush
    Sub New()
        MyBase.New(0)
        Mask = New LinesOpacityBrush
    End Sub

    Public Overrides Sub ChangeValues()
        ' Reversed like the ellipse: CurrentRatio 0.4 gives position 0.6, reaching 0 at the end.
        Mask.Position = 1 - CurrentRatio
    End Sub

    ''' <summary>
    ''' Direction is copied to the mask here only.
    ''' </summary>
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
        Mask.direction = CInt(data("Direction"))
    End Sub

    ''' <summary>
    ''' Shows the item and sets the mask to its starting position before drawing the first frame.
    ''' </summary>
    Private Sub FadeAndMoveLeaveAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        Dim item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        Mask.Position = 1 - CurrentRatio
        ChangeValues()
    End Sub

    ''' <summary>
    ''' Removes the mask only if it is still this brush, then hides the item so it stays hidden
    ''' without the mask.
    ''' </summary>
    Private Sub EllipseLeaveAnimation_OnComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.OnComplete
        Dim item = CType(Target, RunItem)
        If item.OpacityMask Is Mask.Brush Then
            item.OpacityMask = Nothing
        End If
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class
