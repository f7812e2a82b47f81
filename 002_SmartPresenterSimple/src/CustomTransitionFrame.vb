' Holds a frame as scale, rotation, centre and size, and can combine several frames into one
' upright frame that encloses them all.
Imports System.Windows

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
    Public Overrides Function ToString() As String
        Return "S = " & Scale & ", R = " & Rotation & ", C = " & Center.ToString & ", SZ = " & Size.ToString
    End Function
    ''' <summary>
    ''' The unturned frame around all the given frames, each turned about its centre.
    ''' </summary>
    Public Shared Function Bounds(ByVal frames As IEnumerable(Of CustomTransitionFrame)) As CustomTransitionFrame
        ' Each frame's corners are scaled, rotated about the origin and moved to the centre, then
        ' collected into one axis-aligned rectangle. Example: size 100×50, scale 2, rotation 90,
        ' centre (10,10) gives a frame of 100×200 with centre (10,10).
        Dim all As Rect = Rect.Empty
        For Each f In frames
            Dim m As New Media.Matrix
            m.Scale(f.Scale, f.Scale)
            m.Rotate(f.Rotation)
            m.Translate(f.Center.X, f.Center.Y)
            Dim corners() As Point = {New Point(-f.Size.Width / 2, -f.Size.Height / 2), New Point(f.Size.Width / 2, -f.Size.Height / 2), New Point(f.Size.Width / 2, f.Size.Height / 2), New Point(-f.Size.Width / 2, f.Size.Height / 2)}
            m.Transform(corners)
            For Each p In corners
                all.Union(p)
            Next
        Next
        ' With no frames, the result is scale 1, rotation 0, centre at the origin and zero size.
        If all.IsEmpty Then Return New CustomTransitionFrame(1, 0, New Point, New Size)
        Return New CustomTransitionFrame(1, 0, New Point(all.X + all.Width / 2, all.Y + all.Height / 2), all.Size)
    End Function
End Structure
