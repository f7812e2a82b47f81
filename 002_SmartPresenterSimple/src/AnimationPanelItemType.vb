''' <summary>
''' Names the three kinds of item an animation panel can list.
''' </summary>
Public Enum AnimationPanelItemType
    Transition
    Animation
    Trigger
End Enum
