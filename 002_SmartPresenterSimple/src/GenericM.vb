' Builds filled cap shapes such as arrowheads, squares, diamonds and rounds as WPF StreamGeometry.
' Each shape is drawn in local coordinates with the end point at the origin and the cap pointing
' along +X. A transform group then scales it by the cap size, rotates it by the angle in degrees
' and moves it to the given point. GetCap dispatches from a cap type or a CapData to the matching
' builder, and GetCapMetrics gives three per-thickness lengths for each cap type. CRect is a
' separate value type holding a center, rotation, scale and size.
Imports System.Windows.Media
Imports System.Windows

Public Structure CRect
    Public Center As Point
    Public Rotation As Double
    Public Scale As Double
    Public Size As Size
    Public Sub New(ByVal center As Point, ByVal scale As Double, ByVal rotation As Double)
        ' Me.New() zeroes every field first, so this overload leaves Size at 0 by 0.
        Me.New()
        Me.Center = center
        Me.Rotation = rotation
        Me.Scale = scale
    End Sub
    Public Sub New(ByVal center As Point, ByVal scale As Double, ByVal rotation As Double, ByVal size As Size)
        Me.New()
        Me.Center = center
        Me.Rotation = rotation
        Me.Scale = scale
        Me.Size = size
    End Sub
End Structure
Public MustInherit Class CapsManager

    ''' <summary>
    ''' The private constructor and MustInherit mean no instance can be made; all members are
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Values are per unit of thickness; any type not listed falls to the all-zero case.
    ''' </summary>
    Public Shared Function GetCapMetrics(ByVal cap As CapType) As CapMetrics
        Select Case cap
            Case CapType.Arrow
                'Der Pfeil wird am Pfeilkopf wiedergegeben. 
                Return New CapMetrics(2, 0, 1)
            Case CapType.StealthArrow
                Return New CapMetrics(2, 0.5, 1.5)
            Case CapType.OpenArrow
                Return New CapMetrics(2.5, 0.25, 2)
            Case CapType.Round
                Return New CapMetrics(2, 0, 1.1)
            Case CapType.Rect
                Return New CapMetrics(2, 0, 1)
            Case CapType.Diamond
                Return New CapMetrics(2, 0, 1.25)
            Case CapType.HalfCircle
                Return New CapMetrics(1, 0, 1)
            Case CapType.Triangle
                Return New CapMetrics(1, 0, 1)
            Case Else
                Return New CapMetrics(0, 0, 0)
        End Select
    End Function
    ''' <summary>
    ''' Multiplies all three base values by thickness; StealthArrow at thickness 4 gives 8, 2 and 6.
    ''' </summary>
    Public Shared Function GetCapMetrics(ByVal cap As CapType, ByVal thickness As Double) As CapMetrics
        Dim tr = GetCapMetrics(cap)
        Return New CapMetrics(tr.OutLength * thickness, tr.InLength * thickness, tr.SideLength * thickness)
    End Function
    Public Shared Function GetCap(ByVal data As CapData) As StreamGeometry
        Return GetCap(data.CapType, data.Point, data.Angle, data.Thickness, data.Capsize)
    End Function
    ''' <summary>
    ''' Any type without a case here returns Nothing, so callers must check the result.
    ''' </summary>
    Public Shared Function GetCap(ByVal capType As CapType, ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal capsize As Double) As StreamGeometry
        Select Case capType
            Case CapType.Arrow
                Return GetArrow(pt, angle, thickness, capsize)
            Case CapType.StealthArrow
                Return GetStealthArrow(pt, angle, thickness, capsize)
            Case CapType.OpenArrow
                Return GetOpenArrow(pt, angle, thickness, capsize)
            Case CapType.Diamond
                Return GetDiamond(pt, angle, thickness, capsize)
            Case CapType.Rect
                Return GetRect(pt, angle, thickness, capsize)
            Case CapType.Round
                Return GetRound(pt, angle, thickness, capsize)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function GetArrow(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        ' Scaling and rotating happen about the local origin before the translation moves it to
        ' pt; translating first would swing the cap around the wrong center.
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        Dim Ctx = Geom.Open
        ' Triangle whose base crosses the end point from -thickness to +thickness, with the tip
        ' 2×thickness ahead; with thickness 1 and capsize 3 the tip lands 6 units from pt.
        Ctx.BeginFigure(New Point(0, 0), True, True)
        Ctx.LineTo(New Point(0, -thickness), False, True)
        Ctx.LineTo(New Point(thickness * 2, 0), False, True)
        Ctx.LineTo(New Point(0, thickness), False, True)
        Ctx.Close()
        Return Geom
    End Function
    Public Shared Function GetStealthArrow(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        Dim Ctx = Geom.Open
        Ctx.BeginFigure(New Point(0, 0), True, True)
        ' Dividing by Capsize cancels the later scale, so the neck at the origin stays exactly
        ' thickness wide at any cap size; the outer points at x = -thickness/2 sweep back behind
        ' the end point.
        Ctx.LineTo(New Point(0, -thickness / 2 / Capsize), True, True)
        Ctx.LineTo(New Point(-thickness / 2, -thickness * 1.5), True, True)
        Ctx.LineTo(New Point(thickness * 2, 0), True, True)
        Ctx.LineTo(New Point(-thickness / 2, thickness * 1.5), True, True)
        Ctx.LineTo(New Point(0, thickness / 2 / Capsize), True, True)
        Ctx.BeginFigure(New Point(0, 0), False, True)
        Ctx.Close()
        Return Geom
    End Function
    Public Shared Function GetOpenArrow(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        Dim Ctx = Geom.Open
        Ctx.BeginFigure(New Point(0, 0), True, True)
        ' Starts on the same Capsize-corrected half-thickness neck used by the stealth arrow.
        Ctx.LineTo(New Point(0, -thickness / 2 / Capsize), False, True)
        Ctx.LineTo(New Point(thickness * 0, -thickness / 2 / Capsize), False, True)

        Dim Pt0 As Point = New Point(thickness * 0, -thickness / 2 / Capsize)
        ' Upper barb: Pt2, ptN and the control points Pta and Ptb all come from Math2D.GetPointAt
        ' offsets at -135 and -45 from the neck point.
        Dim Pt2 As Point = WPFControls.Math2D.GetPointAt(Pt0, thickness, -135)
        Ctx.LineTo(Pt2, False, True)
        Dim ptN As Point = WPFControls.Math2D.GetPointAt(Pt2, thickness / Capsize, -45)
        Dim Pta As Point = WPFControls.Math2D.GetPointAt(Pt2, thickness / 2 / Capsize, -135)
        Dim Ptb As Point = WPFControls.Math2D.GetPointAt(ptN, thickness / 2 / Capsize, -135)
        Ctx.BezierTo(Pta, Ptb, ptn, False, True)

        ' Pt0n sits ahead on the upper edge; Pta2 is taken before Pt0n is mirrored, so the tip
        ' curve runs from the upper side across to the lower one.
        Dim Pt0n As Point = New Point(thickness * 0 + thickness * 1.293 / Capsize, -thickness / 2 / Capsize)
        Ctx.LineTo(Pt0n, False, True)
        Dim Pta2 As Point = WPFControls.Math2D.GetPointAt(Pt0n, thickness / 2 / Capsize, 45)
        Pt0n = New Point(Pt0n.X, -Pt0n.Y)
        Dim Ptb3 As Point = WPFControls.Math2D.GetPointAt(Pt0n, thickness / 2 / Capsize, -45)
        Ctx.BezierTo(Pta2, Ptb3, Pt0n, False, True)

        ' Mirrors the upper barb points across the X axis for the lower barb; the Bezier controls
        ' are then passed as Ptb, Pta because that barb is traced in the opposite direction.
        Pt2.Y = -Pt2.Y
        Ptn.Y = -Ptn.Y
        Pta.Y = -Pta.Y
        Ptb.Y = -Ptb.Y

        Ctx.LineTo(Ptn, False, True)
        Ctx.BezierTo(Ptb, Pta, Pt2, False, True)
        Ctx.LineTo(New Point(thickness * 0, thickness / 2 / Capsize), False, True)
        Ctx.LineTo(New Point(0, thickness / 2 / Capsize), False, True)
        Ctx.LineTo(New Point(0, 0), False, True)
        Ctx.Close()
        Return Geom
    End Function
    Public Shared Function GetRound(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        ' Sets the arc radius to 1.0645 × thickness.
        Dim Alp As Double = 645 / 10000
        Dim Ctx = Geom.Open
        Ctx.BeginFigure(New Point(0, 0), True, True)
        Ctx.LineTo(New Point(0, -thickness / 2 / Capsize), False, True)

        Dim Ang As Double = 360
        ' Berechnung hm^2 + 1/2Thickness ^2 = (thickness * 1 + Abstperc ) ^ 2
        Ang = Ang - Math.Acos(thickness / 2 / Capsize / (thickness * (1 + Alp * 0.5))) * 2 * 180 / Math.PI
        ' The large-arc flag makes the arc take the long way between the two neck points, so it
        ' closes most of a circle ahead of the end point.
        Ctx.ArcTo(New Point(0, thickness / 2 / Capsize), New Size(thickness * (1 + Alp), thickness * (1 + Alp)), Ang, True, SweepDirection.Clockwise, False, True)
        Ctx.LineTo(New Point(0, 0), False, True)
        Ctx.Close()
        Return Geom
    End Function
    Public Shared Function GetRect(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        Dim Ctx = Geom.Open
        ' Box from x 0 to 2×thickness and y ±thickness; with thickness 1 and capsize 2 it becomes
        ' 4 by 4 units.
        Ctx.BeginFigure(New Point(0, -thickness), True, True)
        Ctx.LineTo(New Point(thickness * 2, -thickness), True, True)
        Ctx.LineTo(New Point(thickness * 2, thickness), True, True)
        Ctx.LineTo(New Point(0, thickness), True, True)
        Ctx.Close()
        Return Geom
    End Function
    Public Shared Function GetDiamond(ByVal pt As Point, ByVal angle As Double, ByVal thickness As Double, ByVal Capsize As Double) As StreamGeometry
        Dim Group As New TransformGroup
        Group.Children.Add(New ScaleTransform(Capsize, Capsize))
        Group.Children.Add(New RotateTransform(angle))
        Group.Children.Add(New TranslateTransform(pt.X, pt.Y))
        Dim Geom As New StreamGeometry
        Geom.Transform = Group
        Dim Ctx = Geom.Open
        Ctx.BeginFigure(New Point(0, -thickness / 2 / Capsize), True, True)
        ' VT is the rear neck point on the axis; PtS comes from Math2D.GetPointAt with the tip, VT
        ' and 0.5.
        Dim VT As New Point(-thickness / 2 / Capsize, 0)

        Dim PtS As Point = WPFControls.Math2D.GetPointAt(New Point(thickness * 2, 0), VT, 0.5)

        ' sCh scales the side corners' half-height by how far PtS lies behind the tip; if PtS.X
        ' were thickness, sCh is 1 and the corners sit at ±thickness.
        Dim sCh As Double = (thickness * 2 - PtS.X) / thickness
        Ctx.LineTo(New Point(PtS.X, -thickness * sCh), False, True)
        Ctx.LineTo(New Point(thickness * 2, 0), True, True)
        Ctx.LineTo(New Point(PtS.X, thickness * sCh), False, True)
        Ctx.LineTo(New Point(0, thickness / 2 / Capsize), True, True)
        Ctx.Close()
        Return Geom
    End Function
End Class
