' Rotates 3D points in degrees about a center point, one axis at a time. Each Rotate method
' projects the point onto the plane across its axis and gets its radius and current angle from
' WPFControls.Math2D. It adds Ang to that angle and rebuilds the two plane coordinates with cosine
' and sine, keeping the axis coordinate. Rotate3D applies X, then Y, then Z, and changing that
' order changes the result.
Imports System.Windows
Imports System.Windows.Media.Media3D

Public Class Math3D

    Public Shared Function RotateX(ByVal CenterPt As Point3D, ByVal Pt As Point3D, ByVal Ang As Double) As Point3D
        Dim r As Double = WPFControls.Math2D.GetDistance(New Point(CenterPt.Y, CenterPt.Z), New Point(Pt.Y, Pt.Z))
        Dim a0 As Double = WPFControls.Math2D.GetAngle(New Point(Pt.Y, Pt.Z), New Point(CenterPt.Y, CenterPt.Z))
        ' VB Mod keeps the sign of the dividend, so -30 stays -30. This does not affect the cosine
        ' and sine below.
        Dim a As Double = (Ang + a0) Mod 360
        Pt = Pt
        ' If a0 came out as 0 and Ang is 90, the new Y equals CenterPt.Y and the new Z is
        ' CenterPt.Z plus r.
        Pt = New Point3D(Pt.X, CenterPt.Y + r * Math.Cos(a * Math.PI / 180), CenterPt.Z + r * Math.Sin(a * Math.PI / 180))
        Return Pt
    End Function

    Public Shared Function RotateY(ByVal CenterPt As Point3D, ByVal Pt As Point3D, ByVal Ang As Double) As Point3D
        Dim r As Double = WPFControls.Math2D.GetDistance(New Point(CenterPt.X, CenterPt.Z), New Point(Pt.X, Pt.Z))
        Dim a0 As Double = WPFControls.Math2D.GetAngle(New Point(Pt.X, Pt.Z), New Point(CenterPt.X, CenterPt.Z))
        Dim a As Double = (Ang + a0) Mod 360
        Pt = Pt
        Pt = New Point3D(CenterPt.X + r * Math.Cos(a * Math.PI / 180), Pt.Y, CenterPt.Z + r * Math.Sin(a * Math.PI / 180))
        Return Pt
    End Function
    Public Shared Function RotateZ(ByVal CenterPt As Point3D, ByVal Pt As Point3D, ByVal Ang As Double) As Point3D

        Dim r As Double = WPFControls.Math2D.GetDistance(New Point(CenterPt.X, CenterPt.Y), New Point(Pt.X, Pt.Y))
        Dim a0 As Double = WPFControls.Math2D.GetAngle(New Point(Pt.X, Pt.Y), New Point(CenterPt.X, CenterPt.Y))
        Dim a As Double = (Ang + a0) Mod 360
        Pt = Pt
        Pt = New Point3D(CenterPt.X + r * Math.Cos(a * Math.PI / 180), CenterPt.Y + r * Math.Sin(a * Math.PI / 180), Pt.Z)
        Return Pt

    End Function
    ''' <summary>
    ''' Returns a new array of the same length, and an empty input gives an empty array. Because
    ''' Point3D is a structure, the input points are not changed.
    ''' </summary>
    Public Shared Function Rotate3D(ByVal Cpt As Point3D, ByVal P3d() As Point3D, ByVal R As Point3D) As Point3D()
        Dim p2d(P3d.Length - 1) As Point3D
        For y As Integer = 0 To P3d.Length - 1
            p2d(y) = RotateX(Cpt, P3d(y), R.X)
            p2d(y) = RotateY(Cpt, p2d(y), R.Y)
            p2d(y) = RotateZ(Cpt, p2d(y), R.Z)
        Next
        Return p2d
    End Function
    Public Shared Function Rotate3D(ByVal Cpt As Point3D, ByVal P3d As Point3D, ByVal R As Point3D) As Point3D
        Dim p2d As Point3D = P3d
        p2d = RotateX(Cpt, p2d, R.X)
        p2d = RotateY(Cpt, p2d, R.Y)
        p2d = RotateZ(Cpt, p2d, R.Z)
        Return p2d
    End Function

End Class
