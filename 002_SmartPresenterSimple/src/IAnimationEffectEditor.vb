''' <summary>
''' Contract shared by effect editors: accept settings, expose them, refresh, signal changes.
''' </summary>
Public Interface IAnimationEffectEditor
    Sub Update()

    Sub SetSettings(value As AnimationSettings)

    ReadOnly Property Settings() As AnimationSettings

    Event Changed As EventHandler
End Interface
