' Value types for a line-end cap: CapData records the cap type, position, angle, stroke thickness
' and size; CapMetrics holds the cap's out, in and side lengths.
Imports System.Windows

Public Structure CapData
    Public ReadOnly DataFilled As Boolean
    Public ReadOnly CapType As CapType
    Public ReadOnly Point As Point
    Public ReadOnly Angle As Double
    Public ReadOnly Thickness As Double
    Public ReadOnly Capsize As Double

    Public Sub New(capType As CapType, point As Point, angle As Double, thickness As Double, capsize As Double)
        ' Only this constructor sets DataFilled, so a default CapData reads False and can be told
        ' apart from a real cap.
        DataFilled = True
        Me.CapType = capType
        Me.Point = point
        Me.Angle = angle
        Me.Thickness = thickness
        Me.Capsize = capsize
    End Sub

End Structure

Public Structure CapMetrics
    Public OutLength As Double
    Public InLength As Double
    Public SideLength As Double

    Public Sub New(outLength As Double, inLength As Double, sideLength As Double)
        Me.OutLength = outLength
        Me.InLength = inLength
        Me.SideLength = sideLength
    End Sub

    ''' <summary>
    ''' Hypotenuse of OutLength and SideLength, so 3 and 4 give 5.
    ''' </summary>
    Public Function GetMaxRadius() As Double
        Return ((OutLength * OutLength) + (SideLength * SideLength)) ^ 0.5
    End Function

End Structure
