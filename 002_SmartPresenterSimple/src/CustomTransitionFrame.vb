Imports System.Windows

''' <summary>
''' A value type, so assignment copies all four fields.
''' </summary>
Public Structure CustomTransitionFrame
    Dim Scale As Double
    Dim Rotation As Double
    Dim Size As Size
    Dim Center As Point
    Sub New(ByVal scale As Double, ByVal rotation As Double, ByVal center As Point, ByVal size As Size)
        Me.Scale = scale
        Me.Rotation = rotation
        Me.Center = center
        Me.Size = size
    End Sub
    ''' <summary>
    ''' Text form for display. The numbers are formatted with the current culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "S = " & Scale & ", R = " & Rotation & ", C = " & Center.ToString & ", SZ = " & Size.ToString
    End Function
End Structure
