''' <summary>
''' Names the three ways an animation can be set to start.
''' </summary>
Public Enum AnimationStartMode
    OnClick
    WithPrevious
    AfterPrevious
End Enum
