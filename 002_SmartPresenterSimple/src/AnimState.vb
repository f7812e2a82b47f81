''' <summary>
''' Names the four states an animation can be in.
''' </summary>
Public Enum AnimState
    Stopped
    Running
    Paused
    Delay
End Enum
