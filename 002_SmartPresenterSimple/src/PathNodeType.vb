''' <summary>
''' Classifies path nodes as smooth, straight, corner or break points, numbered from 0.
''' </summary>
Public Enum PathNodeType
    SmoothPoint
    StraightPoint
    Corner
    BreakPoint
End Enum
