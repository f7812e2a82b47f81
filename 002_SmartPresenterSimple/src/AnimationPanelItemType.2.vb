' Names the three panel item kinds; Exit is bracketed because it is a keyword.
Imports System.Windows
Imports System.Windows.Controls

Public Enum AnimationPanelItemType
    Animation
    Emphasis
    [Exit]
End Enum
