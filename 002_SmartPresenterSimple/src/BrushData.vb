' Holds the stops of a linear or radial gradient, plus an angle or a centre, and turns them into a
' WPF brush or into SVG gradient markup. Both structures work out the gradient geometry from their
' fields on every call rather than storing it. For the same data, the linear GetBrush and
' GetSVGString therefore use identical start and end points, and the radial pair use the same
' scale. Equality compares the angle or centre exactly, and compares the stops through
' Utility.GradientStopsEqual.
Imports System.Windows
Imports WPFControls
Imports System.Windows.Media

Public Structure LinearBrushData
    Public Sub New(stops As GradientStopCollection, angle As Double)
        Me.Stops = stops
        Me.Angle = angle

    End Sub
    ''' <summary>
    ''' If either point lies off all four edge lines of the unit box, the angle comes from
    ''' Math2D.GetAngle. Otherwise p1's position along the edge it sits on is mapped linearly onto a
    ''' 90 degree span. The X = 0 and X = 1 tests come first, so a corner point is handled by the
    ''' left or right edge rule.
    ''' </summary>
    Public Shared Function GetAngleFrombrush(p1 As Point, p2 As Point) As Double
        If p1.X <> 0 AndAlso p1.X <> 1 AndAlso p1.Y <> 0 AndAlso p1.Y <> 1 Then
            Return Math2D.GetAngle(p1, p2)
        End If
        If p2.X <> 0 AndAlso p2.X <> 1 AndAlso p2.Y <> 0 AndAlso p2.Y <> 1 Then
            Return Math2D.GetAngle(p1, p2)
        End If
        ' Example: p1 = (0, 0.5) gives 225 + 90 * 0.5 = 270.
        If p1.X = 0 Then
            Return 225 + 90 * (1 - p1.Y) '(225 to 315)
        ElseIf p1.X = 1 Then
            Return 45 + 90 * (p1.Y)  '45 to 135
        ElseIf p1.Y = 0 Then
            ' The top edge spans the 0/360 wrap, so it is split at its midpoint: (0.25, 0) gives
            ' 337.5 and (0.75, 0) gives 22.5.
            If p1.X < 0.5 Then
                Return 315 + 90 * p1.X '(315 to 360)
            Else
                Return -45 + 90 * p1.X
            End If
        ElseIf p1.Y = 1 Then
            Return 135 + 90 * (1 - p1.X) '(135 to 225)
        End If
        Return Math2D.GetAngle(p1, p2)
    End Function
    Public Function GetSVGString(prop As String, t As String, id As String) As String()
        If t Is Nothing Then t = ""
        Dim str As String

        Dim angle As Double = Me.Angle

        If Double.IsInfinity(angle) Or Double.IsNaN(angle) Then
            angle = 0
        End If

        ' VB Mod keeps the sign of the dividend, so adding 360 and taking Mod again brings any
        ' finite angle into [0, 360): -90 becomes 270.
        angle = angle Mod 360

        angle += 360
        angle = angle Mod 360
        Dim p1, p2 As Point
        ' Each 90 degree span slides p1 along one edge and p2 along the opposite edge, with p2
        ' always the mirror of p1 through (0.5, 0.5). Example: angle 0 becomes 45 after the shift,
        ' so p1 = (0, 0.5) and p2 = (1, 0.5), a left-to-right gradient. Angle 90 gives
        ' top-to-bottom, and angle 45 gives the diagonal (0,0) to (1,1).
        If angle >= 315 OrElse angle < 45 Then
            'left to right
            If angle < 45 Then
                angle += 360
            End If
            angle -= 315
            p1 = New Point(0, 1 - (angle / 90))
            p2 = New Point(1, (angle / 90))
        ElseIf angle < 135 Then
            angle -= 45
            p1 = New Point(angle / 90, 0)
            p2 = New Point(1 - (angle / 90), 1)
        ElseIf angle < 225 Then
            angle -= 135
            p1 = New Point(1, angle / 90)
            p2 = New Point(0, 1 - (angle / 90))
        ElseIf angle < 315 Then
            angle -= 225
            p1 = New Point(1 - (angle / 90), 1)
            p2 = New Point(angle / 90, 0)

        End If

        ' Points are written as percentages of the bounding box. The transform text is added only
        ' when t is non-empty, and a null t was turned into an empty string above.
        str = "<linearGradient  id='" & id & "' x1='" & CStr(p1.X * 100) & "%' y1='" & CStr(p1.Y * 100) & "%' x2='" & CStr(p2.X * 100) & "%' y2='" & CStr(p2.Y * 100) & "%'" & If(t.Length > 0, " gradientTransform=" & t & "'", "") & ">"


        Dim l As List(Of GradientStop)
        l = New List(Of GradientStop)
        l.AddRange(Stops)
        ' The stops are sorted on a copy, so the order of the Stops collection itself is left
        ' unchanged.
        l.Sort(AddressOf BrushDataHelper.compareStops)

        For i = 0 To l.Count - 1
            ' The offset becomes a percentage, and alpha becomes an opacity from 0 to 1: a stop at
            ' offset 0.25 with A = 128 writes 25% and about 0.502.
            str &= "<stop offset='" & CStr(CSng(l(i).Offset * 100)) & "%' style='stop-color:rgb(" & l(i).Color.R & "," & l(i).Color.G & "," & l(i).Color.B & ");stop-opacity:" & CStr(l(i).Color.A / 255) & "' />"

        Next
        str &= "</linearGradient>"

        Dim prop1 As String = " " & prop & "='url(#" & id & ")'"

        Dim prop2 As String = "fill='url(#" & id & ")'"
        ' Returns the gradient definition, the attribute referencing it under the caller's
        ' property name (with a leading space), and a fixed fill attribute.
        Return {str, prop1, prop2}
    End Function
    Public Function GetBrush() As LinearGradientBrush
        Dim angle As Double = Me.Angle

        If Double.IsInfinity(angle) Or Double.IsNaN(angle) Then
            angle = 0
        End If

        angle = angle Mod 360

        angle += 360
        angle = angle Mod 360
        Dim p1, p2 As Point
        If angle >= 315 OrElse angle < 45 Then
            'left to right
            If angle < 45 Then
                angle += 360
            End If
            angle -= 315
            p1 = New Point(0, 1 - (angle / 90))
            p2 = New Point(1, (angle / 90))
        ElseIf angle < 135 Then
            angle -= 45
            p1 = New Point(angle / 90, 0)
            p2 = New Point(1 - (angle / 90), 1)
        ElseIf angle < 225 Then
            angle -= 135
            p1 = New Point(1, angle / 90)
            p2 = New Point(0, 1 - (angle / 90))
        ElseIf angle < 315 Then
            angle -= 225
            p1 = New Point(1 - (angle / 90), 1)
            p2 = New Point(angle / 90, 0)
        End If
        Dim brush As New LinearGradientBrush(Colors.Transparent, Colors.Transparent, p1, p2)
        ' The two transparent colours only satisfy the constructor and are replaced at once. The
        ' brush gets a cloned collection, so later edits to it do not reach this structure's
        ' Stops.
        brush.GradientStops = Stops.Clone
        Return brush
    End Function
    Public Stops As GradientStopCollection
    Public Angle As Double
    Public Shared Operator =(obj1 As LinearBrushData, obj2 As LinearBrushData) As Boolean
        If obj1.Angle <> obj2.Angle Then Return False
        If Utility.GradientStopsEqual(obj1.Stops, obj2.Stops) = False Then Return False
        Return True
    End Operator
    Public Shared Operator <>(obj1 As LinearBrushData, obj2 As LinearBrushData) As Boolean
        Return Not (obj1 = obj2)
    End Operator
   
End Structure

Public Structure RadialBrushData
    Public Sub New(stops As GradientStopCollection, center As Point)
        Me.Stops = stops
        Me.Center = center

    End Sub
    Public Function GetSVGString(prop As String, t As String, premultiply As Boolean, id As String) As String()
        Dim gcenter As Point = Me.Center
        ' Per axis, the scale is 1.4 times twice the distance from the centre to the far edge. A
        ' centre of (0.5, 0.5) gives 1.4 on both axes; (0.8, 0.3) gives 2.24 on X and 1.96 on Y.
        Dim scale As New Point(1.4 * If(gcenter.X > 0.5, gcenter.X, 1 - gcenter.X) * 2, 1.4 * If(gcenter.Y > 0.5, gcenter.Y, 1 - gcenter.Y) * 2)
        ' When premultiply is false, t goes inside gradientTransform ahead of the translate, scale
        ' and translate-back that scale about the centre. When it is true, t is appended after
        ' that attribute instead.
        Dim str As String = "<radialGradient   id='" & id & "' cx='" & CStr(gcenter.X * 100) & "%' cy='" & CStr(gcenter.Y * 100) & "%' fx='" & CStr(gcenter.X * 100) & "%' fy='" & CStr(gcenter.Y * 100) & "%'gradientTransform = '" & If(premultiply, "", t) & "translate(" & CStr(gcenter.X) & "," & CStr(gcenter.Y) & ") scale(" & CStr(scale.X) & "," & CStr(scale.Y) & ") translate(" & CStr(-gcenter.X) & "," & CStr(-gcenter.Y) & ")'" & If(premultiply, t, "") & " > """


        Dim l As List(Of GradientStop)
        l = New List(Of GradientStop)
        l.AddRange(Stops)
        l.Sort(AddressOf BrushDataHelper.compareStops)

        For i = 0 To l.Count - 1
            str &= "<stop offset='" & CStr(CSng(l(i).Offset * 100)) & "%' style='stop-color:rgb(" & l(i).Color.R & "," & l(i).Color.G & "," & l(i).Color.B & ");stop-opacity:" & CStr(l(i).Color.A / 255) & "' />"

        Next
        str &= "</radialGradient >"

        Dim prop1 As String = "" & prop & "='url(#" & id & ")'"

        Dim prop2 As String = "fill='url(#" & id & ")'"
        Return {str, prop1, prop2}
    End Function
    Public Function GetBrush() As RadialGradientBrush
        Dim brush As New RadialGradientBrush
        Dim gcenter As Point = Me.Center
        brush.GradientStops = Stops.Clone
        Dim transgroup As New TransformGroup
        Dim scale As New Point(1.4 * If(gcenter.X > 0.5, gcenter.X, 1 - gcenter.X) * 2, 1.4 * If(gcenter.Y > 0.5, gcenter.Y, 1 - gcenter.Y) * 2)
        ' The scale is applied about the centre through RelativeTransform, so the centre stays in
        ' the same place. The numbers are in the 0 to 1 box units, matching the SVG
        ' gradientTransform.
        transgroup.Children.Add(New ScaleTransform(scale.X, scale.Y, gcenter.X, gcenter.Y))

        brush.Center = gcenter
        brush.GradientOrigin = gcenter
        brush.RelativeTransform = transgroup
        Return brush

    End Function
    Public Stops As GradientStopCollection
    Public Center As Point
    Public Shared Operator =(obj1 As RadialBrushData, obj2 As RadialBrushData) As Boolean
        If obj1.Center <> obj2.Center Then Return False
        If Utility.GradientStopsEqual(obj1.Stops, obj2.Stops) = False Then Return False
        Return True
    End Operator
    Public Shared Operator <>(obj1 As RadialBrushData, obj2 As RadialBrushData) As Boolean
        Return Not (obj1 = obj2)
    End Operator

End Structure
