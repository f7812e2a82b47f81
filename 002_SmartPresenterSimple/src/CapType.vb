''' <summary>
''' Names the shapes available for the end caps of a line.
''' </summary>
Public Enum CapType
    None
    Arrow
    StealthArrow
    OpenArrow
    Round
    Rect
    Diamond
    HalfCircle
    Triangle
End Enum
