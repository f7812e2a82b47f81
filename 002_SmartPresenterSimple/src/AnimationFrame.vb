''' <summary>
''' Holds one pose of an animated element as translation, scale and rotation. Two frames are equal
''' only when all four Double fields match exactly, so a NaN in any field makes = False, and
''' &lt;&gt; is simply the negation of =.
''' </summary>
Public Structure AnimationFrame
    Public TransX As Double
    Public TransY As Double
    Public Scale As Double
    Public Rotation As Double
    Public Sub New(ByVal scale As Double, ByVal rotation As Double, ByVal transX As Double, ByVal transY As Double)
        Me.TransX = transX
        Me.TransY = transY
        Me.Scale = scale
        Me.Rotation = rotation
    End Sub
    Public Shared Operator =(ByVal f1 As AnimationFrame, ByVal f2 As AnimationFrame) As Boolean
        Return f1.TransX = f2.TransX AndAlso f1.TransY = f2.TransY AndAlso f1.Scale = f2.Scale AndAlso f1.Rotation = f2.Rotation
    End Operator

    Public Shared Operator <>(ByVal f1 As AnimationFrame, ByVal f2 As AnimationFrame) As Boolean
        Return Not (f1 = f2)
    End Operator

End Structure
