' Extension methods that report the rotation angle and scale of a WPF GeneralTransform by mapping
' a unit vector from the origin and measuring it with Math2D.
Imports System.Windows
Imports System.Windows.Media
Imports WPFControls

Module Extensions

    <System.Runtime.CompilerServices.Extension>
    Function GetAngle(transform As GeneralTransform) As Double
        ' The origin and the point one unit along X are mapped; a uniform scale of 2 sends them to
        ' (0,0) and (2,0).
        Dim ptMiddle As New Point(0, 0)
        Dim ptEdge As New Point(1, 0)
        ptMiddle = transform.Transform(ptMiddle)
        ptEdge = transform.Transform(ptEdge)
        Return Math2D.GetAngle(ptMiddle, ptEdge)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Function GetScale(transform As GeneralTransform) As Double
        Dim ptMiddle As New Point(0, 0)
        Dim ptEdge As New Point(1, 0)
        ptMiddle = transform.Transform(ptMiddle)
        ptEdge = transform.Transform(ptEdge)
        Return Math2D.GetDistance(ptMiddle, ptEdge)
    End Function

End Module
