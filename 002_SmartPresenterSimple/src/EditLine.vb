' Draws and edits a stroked line from Point1 through ControlPoint to Point2. The line is either
' two Bezier curves that meet at the control point or a circular arc through all three points. The
' points are kept in a unit box, and Refresh maps them into the item's size minus the cap outset.
' Refresh rebuilds the retained DrawingGroup that OnRender draws, and property setters and size or
' visibility changes call it. Mouse handlers turn a press into a click-select or a drag, and the
' edit data is saved and loaded as an array, as a stream, or through dotted keys in vGet and vSet.
Imports System.Windows.Media.Effects
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Imports WPFControls
Partial Public Class EditLine
    Inherits EditItem
    ''' <summary>
    ''' Refresh reassigns this pen's Brush and caps every time it runs, but its Thickness is kept
    ''' state that is saved and loaded and that feeds CalculateStrokeOuts.
    ''' </summary>
    Friend _Pen As New Pen
    ''' <summary>
    ''' The points are in unit coordinates: with stroke outset sw, (0,0) maps to (sw/2, sw/2) and
    ''' (1,1) maps to (ActualWidth - sw/2, ActualHeight - sw/2). Writing these public fields
    ''' directly does not redraw; SetPoints does.
    ''' </summary>
    Public _Point1 As Point
    Public _Point2 As Point
    Public _ControlPoint As Point
    ''' <summary>
    ''' Selects the arc shape in GetPoints; when False the line is the two-curve shape.
    ''' </summary>
    Friend _IsCircular As Boolean = True

    Public Sub New()
        Me.Locked = True
    End Sub
    ''' <summary>
    ''' The setter redraws because the pen brush is rebuilt from this value on each Refresh.
    ''' </summary>
    Public Overrides Property EditorStroke As Object
        Get
            Return _EditorStroke
        End Get
        Set(value As Object)
            _EditorStroke = value
            Me.Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Builds a new brush from the stored stroke data on each call: a Color becomes a
    ''' SolidColorBrush, gradient data supplies its own brush, and image data becomes an ImageBrush.
    ''' Any other value, or Nothing, gives Nothing, so the line and the filled caps are drawn with
    ''' no brush.
    ''' </summary>
    Friend Function GetStrokeBrush() As Brush
        If _EditorStroke Is Nothing Then
            Return Nothing
        ElseIf TypeOf (_EditorStroke) Is Color Then
            Return New SolidColorBrush(CType(_EditorStroke, Color))
        ElseIf TypeOf (_EditorStroke) Is LinearBrushData Then
            Dim lb As LinearBrushData = CType(_EditorStroke, LinearBrushData)
            Return lb.GetBrush
        ElseIf TypeOf (_EditorStroke) Is RadialBrushData Then
            Dim rb As RadialBrushData = CType(_EditorStroke, RadialBrushData)
            Return rb.GetBrush
        ElseIf TypeOf (_EditorStroke) Is ImageBrushData Then
            Dim ibd As ImageBrushData = CType(_EditorStroke, ImageBrushData)
            Dim ib As New ImageBrush(ibd.GetEditedImage)

            ' Opacity is stored as a percentage, so 50 becomes 0.5.
            ib.Opacity = CType(_EditorStroke, ImageBrushData).Opacity / 100
            Return ib
        Else
            Return Nothing
        End If

    End Function
    Public ReadOnly Property Point1 As Point
        Get
            Return _Point1
        End Get
    End Property
    Public ReadOnly Property Point2 As Point
        Get
            Return _Point2
        End Get
    End Property
    Public ReadOnly Property ControlPoint As Point
        Get
            Return _ControlPoint
        End Get
    End Property
    Public Property IsCircular As Boolean
        Get
            Return _IsCircular
        End Get
        Set(value As Boolean)
            _IsCircular = value
            Me.Refresh()
        End Set
    End Property
    ''' <summary>
    ''' The drawing depends on ActualWidth and ActualHeight, so visibility and size changes both
    ''' rebuild it.
    ''' </summary>
    Private Sub EditRect_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Me.Refresh()
    End Sub

    Private Sub EditRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' A retained drawing that Refresh repopulates through Open and OnRender draws. Reopening it
    ''' replaces its previous contents.
    ''' </summary>
    Dim DG As New DrawingGroup
    Public Sub Refresh()
        ' sw is how far the caps or the pen can reach past the path. The path is inset by sw/2 on
        ' every side so the caps stay inside the item.
        Dim sw As Double = Me.CalculateStrokeOuts

        _Pen.Brush = Me.GetStrokeBrush
        ' A gradient is mapped in absolute units over the full item size, not the inset box, so it
        ' spans the whole item. A radial brush's RelativeTransform is moved to the front of the
        ' group, so it still acts in unit space before the scale.
        If TypeOf _Pen.Brush Is GradientBrush Then
            Dim tg1 As New Media.TransformGroup
            tg1.Children.Add(New ScaleTransform(Math.Max(0, Me.ActualWidth), Math.Max(0, Me.ActualHeight)))
            Dim gb As GradientBrush = _Pen.Brush
            gb.MappingMode = System.Windows.Media.BrushMappingMode.Absolute
            gb.Transform = tg1.Clone
            If TypeOf gb Is RadialGradientBrush Then
                CType(gb.Transform, TransformGroup).Children.Insert(0, gb.RelativeTransform)
                gb.RelativeTransform = Nothing
            End If
        End If
        ' This maps unit points into the inset box. With width 100, height 50 and sw 10, the scale
        ' is 90 by 40 and the shift is 5, so (0,0) goes to (5,5) and (1,1) goes to (95,45).
        Dim tg As New Media.TransformGroup
        tg.Children.Add(New ScaleTransform(Math.Max(0, Me.ActualWidth - sw), Math.Max(0, Me.ActualHeight - sw)))
        tg.Children.Add(New TranslateTransform(sw / 2, sw / 2))
        Dim dc As DrawingContext = DG.Open
        Dim g As StreamGeometry = Nothing
        ' GetPoints shapes the curve in box coordinates but returns unit points, so the geometry
        ' needs tg as its transform to land in the box.
        Dim pts() As Point = Me.GetPoints(tg)
        g = Me.GetGeometry(pts)
        ' The pen draws round and triangle ends itself. For any other cap type the pen ends are
        ' flat and a separate filled cap is drawn below.
        If _StartCap = CapType.HalfCircle OrElse _StartCap = CapType.Triangle Then
            _Pen.StartLineCap = If(_StartCap = CapType.Triangle, PenLineCap.Triangle, PenLineCap.Round)
        Else
            _Pen.StartLineCap = PenLineCap.Flat
        End If
        If _EndCap = CapType.HalfCircle OrElse _EndCap = CapType.Triangle Then
            _Pen.EndLineCap = If(_EndCap = CapType.Triangle, PenLineCap.Triangle, PenLineCap.Round)
        Else
            _Pen.EndLineCap = PenLineCap.Flat
        End If
        g.Transform = tg
        dc.DrawGeometry(Nothing, Me._Pen, g)

        Dim startCap As StreamGeometry = Nothing
        ' The direction comes from the first inner Bezier point towards Point1. Both are mapped
        ' into item space, so the angle follows the shape as it is stretched on screen.
        If _StartCap <> CapType.HalfCircle AndAlso _StartCap <> CapType.Triangle Then
            Dim p2 As Point = Me.Point1
            Dim p3 As Point = pts(1)
            p3 = g.Transform.Transform(p3)
            p2 = g.Transform.Transform(p2)

            Dim a = Math2D.GetAngle(p3, p2)
            startCap = CapsManager.GetCap(_StartCap, p2, a, Me._Pen.Thickness, _StartCapSize)
            dc.DrawGeometry(_Pen.Brush, Nothing, startCap)
        End If

        Dim endCap As StreamGeometry = Nothing
        If _EndCap <> CapType.HalfCircle AndAlso _EndCap <> CapType.Triangle Then
            ' The second-to-last point is the last control handle, so the line from it to Point2
            ' gives the end tangent.
            Dim p3 As Point = pts(pts.Count - 2)
            Dim p2 As Point = Me.Point2
            p3 = g.Transform.Transform(p3)
            p2 = g.Transform.Transform(p2)
            Dim a = Math2D.GetAngle(p3, p2)

            endCap = CapsManager.GetCap(_EndCap, p2, a, Me._Pen.Thickness, _EndCapSize)

            dc.DrawGeometry(_Pen.Brush, Nothing, endCap)
        End If
        ' Closing the context commits the drawing into DG.
        dc.Close()
    End Sub
    ''' <summary>
    ''' pts must have the GetPoints layout: a start point, then groups of three for each Bezier. The
    ''' arc branch handles any count of 1 + 3n points. The other branch reads exactly seven, which
    ''' the two-curve case of GetPoints always returns. The figure is open and unfilled.
    ''' </summary>
    Friend Function GetGeometry(ByVal pts() As Point) As StreamGeometry
        Dim g As New StreamGeometry
        Dim sgc As StreamGeometryContext = g.Open
        If _IsCircular Then
            sgc.BeginFigure(pts(0), False, False)
            For n = 1 To pts.Count - 1 Step 3
                sgc.BezierTo(pts(n), pts(n + 1), pts(n + 2), True, True)
            Next
        Else
            sgc.BeginFigure(pts(0), False, False)
            sgc.BezierTo(pts(1), pts(2), pts(3), True, True)
            sgc.BezierTo(pts(4), pts(5), pts(6), True, True)
        End If
        sgc.Close()
        Return g
    End Function
    Public Function GetPoints(ByVal t As System.Windows.Media.Transform) As Point()
        Return GetPoints(Me.Point1, Me.Point2, Me.ControlPoint, _IsCircular, t)
    End Function
    ''' <summary>
    ''' The Bezier points of a line from p1 through cp to p2, as GetGeometry draws them: two curves
    ''' that meet at cp, or for a circular line the arc of the circle through the three points. The
    ''' shape is worked out where t puts the points, so an arc stays round in a stretched box, and
    ''' the points are given back in the coordinates of p1, p2 and cp.
    ''' </summary>
    Public Shared Function GetPoints(ByVal p1 As Point, ByVal p2 As Point, ByVal cp As Point, ByVal circular As Boolean, ByVal t As System.Windows.Media.Transform) As Point()
        ' A transform with no inverse, such as a zero scale when the item has no size, is swapped
        ' for identity, so the shape is then worked out in unit space.
        If t.Inverse Is Nothing Then t = Transform.Identity
        Dim a As Point = t.Transform(p1), b As Point = t.Transform(p2), c As Point = t.Transform(cp)
        Dim pts As New List(Of Point)
        ' Twice the signed area of the triangle; zero when the three points are in one line.
        Dim d As Double = 2 * ((a.X - c.X) * (b.Y - c.Y) - (b.X - c.X) * (a.Y - c.Y))
        ' The near-zero test sends almost collinear points to the two-curve shape instead of a
        ' huge arc. The centre o is the circumcentre: for a=(0,0), b=(2,0), c=(1,1), d is 4 and o
        ' is (1,0), with r=1.
        If circular AndAlso Math.Abs(d) > 0.000001 Then
            Dim aa As Double = (a - c).LengthSquared, bb As Double = (b - c).LengthSquared
            Dim o As New Point(c.X + (aa * (b.Y - c.Y) - bb * (a.Y - c.Y)) / d, c.Y + (bb * (a.X - c.X) - aa * (b.X - c.X)) / d)
            Dim r As Double = (a - o).Length
            Dim startAngle As Double = Math.Atan2(a.Y - o.Y, a.X - o.X)
            ' Adding 4π keeps the dividend positive, because VB's Mod keeps the sign of the
            ' dividend. Both offsets end up in [0, 2π) measured from startAngle.
            Dim toB As Double = (Math.Atan2(b.Y - o.Y, b.X - o.X) - startAngle + 4 * Math.PI) Mod (2 * Math.PI)
            Dim toC As Double = (Math.Atan2(c.Y - o.Y, c.X - o.X) - startAngle + 4 * Math.PI) Mod (2 * Math.PI)
            ' The arc turns the way that passes cp.
            Dim sweep As Double = If(toC < toB, toB, toB - 2 * Math.PI)
            ' The arc is split into pieces of at most 90°; the example gives n=2 pieces of -π/2
            ' each.
            Dim n As Integer = CInt(Math.Ceiling(Math.Abs(sweep) / (Math.PI / 2)))
            ' The handle length is 4/3·tan(da/4)·r, the usual Bezier fit for a circular piece. It
            ' is signed by da, so the handles point along the sweep; the example gives about
            ' -0.552.
            Dim da As Double = sweep / n, k As Double = 4 / 3 * Math.Tan(da / 4) * r
            pts.Add(a)
            For i = 0 To n - 1
                Dim s0 As Double = startAngle + i * da, s1 As Double = s0 + da
                Dim q0 As New Point(o.X + r * Math.Cos(s0), o.Y + r * Math.Sin(s0))
                Dim q1 As New Point(o.X + r * Math.Cos(s1), o.Y + r * Math.Sin(s1))
                ' (-sin, cos) is the tangent at each piece end. The handles sit k along it from
                ' the start point and back from the end point.
                pts.Add(q0 + New Vector(-Math.Sin(s0), Math.Cos(s0)) * k)
                pts.Add(q1 - New Vector(-Math.Sin(s1), Math.Cos(s1)) * k)
                pts.Add(q1)
            Next
            ' The computed end point is replaced by b exactly, so trigonometry round-off cannot
            ' leave a gap at Point2.
            pts(pts.Count - 1) = b
        Else
            ' At cp the curve runs parallel to p1-p2.
            Dim tangent As Vector = (b - a) / 6
            pts.AddRange({a, a + (c - a) / 3, c - tangent, c, c + tangent, b + (c - b) / 3, b})
        End If
        ' This maps the points back to the callers' unit coordinates; with the identity fallback
        ' they come back unchanged.
        Dim back As GeneralTransform = t.Inverse
        Return pts.Select(Function(p) back.Transform(p)).ToArray
    End Function
    ''' <summary>
    ''' Returns the line's outline in the coordinates of the editor parent's Back element, or
    ''' Nothing when there is no editor parent. The box transform is rebuilt with TransformToVisual
    ''' added, because the first one only positions the points.
    ''' </summary>
    Public Overrides Function GetContainerGeometry(ByVal small As Boolean) As System.Windows.Media.Geometry
        Dim e As RR = Me.GetEditorParent
        If e Is Nothing Then Return Nothing
        Dim tg1 As New Media.TransformGroup
        Dim sw As Double = Me.CalculateStrokeOuts
        Dim tg As New Media.TransformGroup
        tg.Children.Add(New ScaleTransform(Math.Max(0, Me.ActualWidth - sw), Math.Max(0, Me.ActualHeight - sw)))
        tg.Children.Add(New TranslateTransform(sw / 2, sw / 2))
        Dim g As Geometry = Me.GetGeometry(Me.GetPoints(tg))
        tg = New Media.TransformGroup
        tg.Children.Add(New ScaleTransform(Math.Max(0, Me.ActualWidth - sw), Math.Max(0, Me.ActualHeight - sw)))
        tg.Children.Add(New TranslateTransform(sw / 2, sw / 2))
        tg.Children.Add(Me.TransformToVisual(e.Back))
        g.Transform = tg
        ' Widening with a fixed 5-wide pen gives a band 2.5 units to each side of the path,
        ' whatever the stroke thickness or caps are.
        g = g.GetWidenedPathGeometry(New Pen(Brushes.Red, 5))
        Return g
    End Function
    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        ' DG is the drawing that Refresh fills; drawing it here shows its current contents.
        drawingContext.DrawDrawing(DG)
    End Sub

    ''' <summary>
    ''' data must be a dictionary with every key used here, or the lookup throws. Values are
    ''' converted by late binding. SetPoints draws once with the old caps and thickness, and the
    ''' Refresh at the end draws again with every new value. Width and Height are set after that, so
    ''' the size events draw once more.
    ''' </summary>
    Public Function SetData(ByVal data As Object) As Boolean
        Dim d As Dictionary(Of String, Object) = data
        Me.SetPoints(data("Point1"), data("Point2"), data("ControlPoint"))
        _StartCap = d("StartCap")
        _EndCap = d("EndCap")
        _StartCapSize = d("StartCapSize")
        _EndCapSize = d("EndCapSize")
        _Pen.Thickness = d("Thickness")
        _IsCircular = d("IsCircular")
        Dim s As Size = d("Size")
        Me.Width = s.Width : Me.Height = s.Height

        Me.Refresh()
        Return True
    End Function
    ''' <summary>
    ''' Takes unit-box points, as the fields hold them, and redraws.
    ''' </summary>
    Public Sub SetPoints(ByVal point1 As Point, ByVal point2 As Point, ByVal controlPoint As Point)
        _Point1 = point1
        _Point2 = point2
        _ControlPoint = controlPoint
        Me.Refresh()
    End Sub
    Public Overrides Function GetRuntimeData() As EditToRunData
        Dim tg As New TransformGroup
        Dim center As Point = Me.GetCenter
        Dim itemSize As Size = Me.GetSize
        Dim itemScale As Double = Me.GetScale
        Dim itemRotation As Double = Me.GetRotation
        ' The line data goes out in unit-box coordinates, together with the pen, the caps and the
        ' arc flag.
        Dim ret As New EditToRunData(center, itemSize, itemScale, itemRotation, Nothing, Nothing, _Pen, Me.Point1, Me.Point2, Me.ControlPoint, _IsCircular, _StartCap, _EndCap, _StartCapSize, _EndCapSize)
        ret.EditFriends = Me.Friends
        ret.EditParentFriend = Me.ParentFriend

        Return ret
    End Function
    ''' <summary>
    ''' The order of this array is the contract SetEditData reads by index: tag, name, scale,
    ''' rotation, location, size, fill, stroke, start cap and size, end cap and size, thickness, the
    ''' three points, then the arc flag.
    ''' </summary>
    Public Overrides Function GetEditData() As Object()
        Dim ret As New List(Of Object)
        ret.Add("OBJ_EditLine")
        ret.Add(Me.Name)
        ret.Add(Me.Scale)
        ret.Add(Me.Rotation)
        ret.Add(Me.GetLocation)
        ret.Add(Me.GetSize)

        ret.Add(Me.EditorFill)
        ret.Add(Me.EditorStroke)

        ret.Add(Me._StartCap)
        ret.Add(Me._StartCapSize)
        ret.Add(Me._EndCap)
        ret.Add(Me._EndCapSize)

        ret.Add(Me._Pen.Thickness)
        ret.Add(Me.Point1)
        ret.Add(Me.Point2)
        ret.Add(Me.ControlPoint)
        ret.Add(Me._IsCircular)

        Return ret.ToArray
    End Function
    ''' <summary>
    ''' Rejects arrays whose tag is not this type's. The caps and thickness are stored without
    ''' drawing, so the later SetPoints and IsCircular setters are what redraw with all the values
    ''' in place.
    ''' </summary>
    Public Overrides Function SetEditData(ByVal data() As Object) As Object
        If Not (data(0) = "OBJ_EditLine") Then
            Throw New Exception("An error found!!")
        End If
        Me._Name = data(1)

        Me.SetScale(data(2))
        Me.SetRotation(data(3))
        Me.Location = data(4)
        Dim sz As Size = data(5)
        Me.Width = sz.Width
        Me.Height = sz.Height
        Me.EditorFill = data(6)
        Me.EditorStroke = data(7)
        Me._StartCap = data(8)
        Me._StartCapSize = data(9)
        Me._EndCap = data(10)
        Me._EndCapSize = data(11)
        Me._Pen.Thickness = data(12)
        Me.SetPoints(data(13), data(14), data(15))
        Me.IsCircular = data(16)

        Return Nothing
    End Function

    ''' <summary>
    ''' This stream layout differs from the array: size comes before location, and Locked is
    ''' included. ReadEditData must read in exactly this order. Cap sizes are written as Single, so
    ''' they come back at single precision.
    ''' </summary>
    Public Overrides Function WriteEditData(s As System.IO.Stream) As Object
        FileIO.WriteString(s, "OBJ_EditLine")
        FileIO.WriteString(s, Me.Name)

        FileIO.WriteDouble(s, Me.Scale)
        FileIO.WriteDouble(s, Me.Rotation)
        FileIO.WriteSize(s, Me.GetSize)
        FileIO.WritePoint(s, Me.GetLocation)

        FileIO.WriteByte(s, Me.Locked)

        FileIO.WriteEditBrushData(s, Me.EditorFill)
        FileIO.WriteEditBrushData(s, Me.EditorStroke)

        ' Caps are written as one byte each, so a CapType value must fit in 0–255.
        FileIO.WriteByte(s, CByte(Me._StartCap))
        FileIO.WriteSingle(s, Me._StartCapSize)
        FileIO.WriteByte(s, CByte(Me._EndCap))
        FileIO.WriteSingle(s, Me._EndCapSize)
        FileIO.WriteDouble(s, Me._Pen.Thickness)

        FileIO.WritePoint(s, Me.Point1)
        FileIO.WritePoint(s, Me.Point2)
        FileIO.WritePoint(s, Me.ControlPoint)
        FileIO.WriteBool(s, Me._IsCircular)
        Return Nothing
    End Function
    Public Overrides Function ReadEditData(s As System.IO.Stream) As Object
        ' Mirrors WriteEditData field by field; a wrong tag throws before anything is changed.
        If Not (FileIO.ReadString(s) = "OBJ_EditLine") Then Throw New Exception("Error")
        Me.Name = FileIO.ReadString(s)

        Me.Scale = FileIO.ReadDouble(s)
        Me.Rotation = FileIO.ReadDouble(s)
        Me.SetSize(FileIO.ReadSize(s))
        Me.Location = FileIO.ReadPoint(s)
        Me.Locked = FileIO.ReadByte(s)

        Me.EditorFill = FileIO.ReadEditBrushData(s)
        Me.EditorStroke = FileIO.ReadEditBrushData(s)

        Me._StartCap = CType(FileIO.ReadByte(s), CapType)
        Me._StartCapSize = FileIO.ReadSingle(s)
        Me._EndCap = CType(FileIO.ReadByte(s), CapType)
        Me._EndCapSize = FileIO.ReadSingle(s)
        Me._Pen.Thickness = FileIO.ReadDouble(s)

        ' VB evaluates arguments left to right, so the three reads fill Point1, Point2 and
        ' ControlPoint in the order they were written.
        Me.SetPoints(FileIO.ReadPoint(s), FileIO.ReadPoint(s), FileIO.ReadPoint(s))
        ' This is set after SetPoints has already drawn, so the explicit Refresh below is needed
        ' for the arc flag to show.
        Me._IsCircular = FileIO.ReadBool(s)
        Me.Refresh()
        Return Nothing
    End Function
    ''' <summary>
    ''' The press position in the item's own coordinates. It detects the first move and is the fixed
    ''' grab point while the item drags itself.
    ''' </summary>
    Dim p As Point
    ''' <summary>
    ''' If the item is not the only selected item, or Ctrl or Shift is held, it captures the mouse
    ''' and waits for a move or a release to decide between drag and click. Otherwise it starts the
    ''' selection's own move at once.
    ''' </summary>
    Private Sub EditRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            If Not Me.IsSelected = SelectionState.OnlySelected OrElse Utility.IsCtrlPressed OrElse Utility.IsShiftPressed Then
                p = e.GetPosition(Me)
                e.Handled = True
                PressLocation = Me.Location
                Moved = False
                Me.CaptureMouse()
            Else
                Me.GetEditorParent.Editor.Selection.BeginMove()
                e.Handled = True
            End If
        End If
    End Sub
    Friend PressLocation As Point, Moved As Boolean = False
    ''' <summary>
    ''' Set while these handlers release capture themselves, so IsMouseCapturedChanged skips that
    ''' release instead of treating it as a finished click.
    ''' </summary>
    Friend DisableCapture As Boolean
    Friend _StartCap As CapType
    Friend _EndCap As CapType
    ''' <summary>
    ''' Cap sizes default to 1; CalculateStrokeOuts clamps them to the range 0.5 to 1.5.
    ''' </summary>
    Friend _StartCapSize As Double = 1
    Friend _EndCapSize As Double = 1
    ''' <summary>
    ''' On the first move under capture, any change of position starts a drag, with no threshold. An
    ''' item that is already selected hands off to the selection's move with Moved left False. An
    ''' unselected item is selected first (added to the selection with Ctrl), and then it hands off
    ''' with Moved set True.
    ''' </summary>
    Private Sub EditRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseMove
        If Not Moved AndAlso e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            Dim p2 As Point = e.GetPosition(Me)
            If p2 <> p Then
                If Not Me.IsSelected = SelectionState.NotSelected Then
                    Dim r As RR = Me.GetEditorParent
                    DisableCapture = True
                    Me.ReleaseMouseCapture()
                    If HasLockedParent() = False Then
                        r.Editor.Selection.BeginMove()
                    End If
                    DisableCapture = False
                    Me.Moved = False
                Else
                    Dim r As RR = Me.GetEditorParent
                    DisableCapture = True
                    Me.ReleaseMouseCapture()
                    If Utility.IsCtrlPressed Then
                        r.Editor.Selection.Add(Me)
                    Else
                        r.Editor.Selection.SetSelection(Me)
                    End If
                    ' Layout is forced before BeginMove so the new selection's visuals are
                    ' measured before the move starts.
                    Me.UpdateLayout()
                    r.Editor.Selection.VOnlySelect.UpdateLayout()
                    If HasLockedParent() = False Then
                        r.Editor.Selection.BeginMove()
                    End If
                    DisableCapture = False
                    Me.Moved = True
                End If
            End If
        End If
        ' When the item drags itself, the mouse offset from the grab point goes through
        ' Math2D.GetPointAt with Rotation and is then multiplied by Scale: a result of (3,4) with
        ' Scale 2 moves Location by (6,8). p is never updated, because e.GetPosition(Me) moves
        ' along with the item.
        If Moved AndAlso e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            Dim p2 As Point = e.GetPosition(Me)
            Dim center As Point = New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)
            Dim p0 As Point = p2 - p
            Dim p4 As New Point(0, 0)
            p0 = Math2D.GetPointAt(p4, p0, Me.Rotation, 1)
            p0.X = p0.X * Me.Scale
            p0.Y = p0.Y * Me.Scale
            Me.Location = Me.Location + p0
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim r As RR = Me.GetEditorParent
                Dim p1 As Shapes.Path = r.Editor.BeginInsert.GetVPath
                r.VFrame.Child = p1
                p1.Data = r.GetBoundGeometry(Me.GetEditorParent)
            Else
                Dim r As RR = Me.GetEditorParent
                Dim p5 As Point = Mouse.GetPosition(r.Back)
                r.VFrame.Child = r.Editor.BeginInsert.GetVPath
                Dim rect As Shapes.Path = CType(r.VFrame.Child, Shapes.Path)
                rect.Data = r.GetBoundGeometry(Me.GetEditorParent)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Only releases capture; IsMouseCapturedChanged then decides whether this was a click or the
    ''' end of a drag.
    ''' </summary>
    Private Sub EditRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso Me.IsMouseCaptured Then
            Me.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub
    
    ''' <summary>
    ''' Runs when capture is lost, unless DisableCapture suppresses it. After a drag it clears the
    ''' frame preview and resets Moved. Otherwise it counts as a click: Ctrl toggles this item's
    ''' selection, and anything else makes it the only selection. The selection is refreshed in both
    ''' cases.
    ''' </summary>
    Private Sub EditRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If DisableCapture Then Return
        Dim r As RR = Me.GetEditorParent
        If Not CBool(e.NewValue) Then
            ' When the Mouse goes out off capture
            If Moved = True Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Else
                    Dim r1 As RR = Me.GetEditorParent
                    Dim pos As Point = Mouse.GetPosition(r1.Back)
                End If
                r.VFrame.Child = Nothing
                Me.Moved = False
            Else
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    Me.GetEditorParent.Editor.Selection.ReverseItemSelection(Me)
                Else
                    Me.GetEditorParent.Editor.Selection.SetSelection(Me)
                End If
            End If

            r.Editor.Selection.RefreshSelection()
        End If
    End Sub
    Public Overrides Sub DisableMouse()
        Me.IsHitTestVisible = False
        Me.RefreshOpacity()
    End Sub
    Public Overrides Sub EnableMouse()
        Me.IsHitTestVisible = True
        Me.RefreshOpacity()
    End Sub
    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return False
    End Function
    Public Overrides Sub ParentTransformed()
    End Sub
    Friend Function CalculateStrokeOuts() As Double
        Return CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, _EndCapSize, _Pen.Thickness)
    End Function
    ''' <summary>
    ''' Gives the outset the path must leave for its caps. Each cap size is clamped to 0.5–1.5, and
    ''' twice the cap's extent is scaled by thickness; a cap of type None counts as 0. The result is
    ''' never less than the thickness, so with thickness 4 and both caps None it is 4.
    ''' </summary>
    Friend Shared Function CalculateStrokeOuts(ByVal sc As CapType, ByVal scs As Double, ByVal ec As CapType, ByVal ecs As Double, th As Double) As Double
        scs = Math.Min(Math.Max(0.5, scs), 1.5)
        ecs = Math.Min(Math.Max(0.5, ecs), 1.5)

        scs = GetCapExtent(sc, scs) * 2
        ecs = GetCapExtent(ec, ecs) * 2

        scs *= th
        ecs *= th

        If sc = CapType.None Then scs = 0
        If ec = CapType.None Then ecs = 0
        Return Math.Max(Math.Max(ecs, scs), th)
    End Function
    ''' <summary>
    ''' The cap's far corner distance is sqrt(SideLength² + max(OutLength, InLength)²). For example,
    ''' a side of 3 and a length of 4 give 5.
    ''' </summary>
    Friend Shared Function GetCapExtent(ByVal _cap As CapType, ByVal _size As Double) As Double
        Dim cm As CapMetrics = CapsManager.GetCapMetrics(_cap, _size)
        Dim x = Math.Max(cm.OutLength, cm.InLength)
        Return Math.Sqrt(cm.SideLength * cm.SideLength + x * x)
    End Function
    ''' <summary>
    ''' Keys are dotted paths such as "Property.StrokeStyle.Thickness", and leading dots are trimmed
    ''' after each section. Non-string keys give False. An unknown top section or Property section
    ''' throws, and an unhandled StrokeStyle leaf or Action name ends the function with its default
    ''' False.
    ''' </summary>
    Public Overrides Function Supports(key As Object) As Boolean
        If TypeOf (key) Is String Then
            Dim s = CStr(key)
            If s.StartsWith("Property") Then
                s = s.Remove(0, "Property".Length)
                s = s.TrimStart(".")
                If s.Length = 0 Then Return True

                If s.StartsWith("StrokeStyle") Then
                    s = s.Remove(0, "StrokeStyle".Length)
                    s = s.TrimStart(".")
                    If s.Length = 0 Then Return True

                    ' StartsWith("StartCap") also matches "StartCapSize", so both cap sizes count
                    ' as supported here.
                    If s.StartsWith("Thickness") Then
                        Return True
                    ElseIf s.StartsWith("StartCap") Then
                        Return True
                    ElseIf s.StartsWith("EndCap") Then
                        Return True
                    ElseIf s.StartsWith("IsClosedPath") Then
                        Return False
                    End If
                ElseIf s.StartsWith("Stroke") Then
                    s = s.Remove(0, "Stroke".Length)
                    s = s.TrimStart(".")
                    If s.StartsWith("Image") Then
                        Return False
                    Else
                        Return True
                    End If
                ElseIf s.StartsWith("Fill") Then
                    s.Remove(0, "Fill".Length)
                    Return False
                ElseIf s.StartsWith("Chart") Then
                    Return False
                ElseIf s.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If
            ElseIf s.StartsWith("Action") Then
                s = s.Remove(0, "Action".Length)
                s = s.TrimStart(".")
                If s.StartsWith("ReversePath") Then
                    Return False

                End If
            Else
                Throw New Exception
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same key paths as Supports. StartCapSize and EndCapSize are tested before StartCap
    ''' and EndCap, because the shorter prefix would also match the longer key. Unknown StrokeStyle
    ''' leaves and non-string keys return Nothing.
    ''' </summary>
    Public Overrides Function vGet(key As Object) As Object
        If TypeOf (key) Is String Then
            Dim s = CStr(key)
            If s.StartsWith("Property") Then
                s = s.Remove(0, "Property".Length)
                s = s.TrimStart(".")
                If s.Length = 0 Then Throw New Exception
                If s.StartsWith("StrokeStyle") Then
                    s = s.Remove(0, "StrokeStyle".Length)
                    s = s.TrimStart(".")
                    If s.StartsWith("Thickness") Then
                        Return Me._Pen.Thickness
                    ElseIf s.StartsWith("StartCapSize") Then
                        Return Me._StartCapSize
                    ElseIf s.StartsWith("EndCapSize") Then
                        Return Me._EndCapSize
                    ElseIf s.StartsWith("StartCap") Then
                        Return Me._StartCap
                    ElseIf s.StartsWith("EndCap") Then
                        Return Me._EndCap
                    ElseIf s.StartsWith("IsClosePath") Then
                        Return Nothing
                    Else

                    End If
                ElseIf s.StartsWith("Stroke") Then
                    Return Me.EditorStroke
                ElseIf s.StartsWith("Fill") Then
                    Return Nothing
                ElseIf s.StartsWith("Chart") Then
                    Return False
                ElseIf s.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If
            ElseIf s.StartsWith("Action") Then
                s = s.Remove(0, "Action".Length)
                s = s.TrimStart(".")
                Return False
            Else
                Throw New Exception
            End If
        Else
        End If
    End Function
    ''' <summary>
    ''' A stroke-style change alters the outset. The item grows or shrinks by the new outset minus
    ''' the old one and is centred on its old centre. For example, 100×50 with an old outset of 4
    ''' and a new outset of 10 becomes 106×56, so the drawn line keeps its place. The old outset is
    ''' read before the field is assigned.
    ''' </summary>
    Public Overrides Function vSet(key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object
        If TypeOf (key) Is String Then
            Dim s = CStr(key)
            If s.StartsWith("Property") Then
                s = s.Remove(0, "Property".Length)
                s = s.TrimStart(".")
                If s.Length = 0 Then Throw New Exception
                If s.StartsWith("StrokeStyle") Then
                    s = s.Remove(0, "StrokeStyle".Length)
                    s = s.TrimStart(".")
                    If s.StartsWith("Thickness") Then
                        Dim c As Point = Me.GetCenter
                        Dim si As Size = Me.GetSize
                        Dim os = Me.CalculateStrokeOuts, ns = CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, _EndCapSize, CDbl(value))
                        Dim ns2 As New Size(si.Width - os + ns, si.Height - os + ns)
                        Me.SetSize(ns2)
                        Me.Location = New Point(c.X - ns2.Width / 2, c.Y - ns2.Height / 2)
                        Me._Pen.Thickness = value
                        Me.Refresh()
                    ElseIf s.StartsWith("StartCapSize") Then
                        Dim c As Point = Me.GetCenter
                        Dim si As Size = Me.GetSize
                        Dim os = Me.CalculateStrokeOuts, ns = CalculateStrokeOuts(_StartCap, CDbl(value), _EndCap, _EndCapSize, _Pen.Thickness)
                        Dim ns2 As New Size(si.Width - os + ns, si.Height - os + ns)
                        Me.SetSize(ns2)
                        Me.Location = New Point(c.X - ns2.Width / 2, c.Y - ns2.Height / 2)
                        Me._StartCapSize = value
                        Me.Refresh()
                    ElseIf s.StartsWith("StartCap") Then
                        Dim c As Point = Me.GetCenter
                        Dim si As Size = Me.GetSize
                        Dim os = Me.CalculateStrokeOuts, ns = CalculateStrokeOuts(CType(value, CapType), _StartCapSize, _EndCap, _EndCapSize, _Pen.Thickness)
                        Dim ns2 As New Size(si.Width - os + ns, si.Height - os + ns)
                        Me.SetSize(ns2)
                        Me.Location = New Point(c.X - ns2.Width / 2, c.Y - ns2.Height / 2)
                        Me._StartCap = CType(value, CapType)
                        Me.Refresh()
                    ElseIf s.StartsWith("EndCapSize") Then
                        Dim c As Point = Me.GetCenter
                        Dim si As Size = Me.GetSize
                        Dim os = Me.CalculateStrokeOuts, ns = CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, CDbl(value), _Pen.Thickness)
                        Dim ns2 As New Size(si.Width - os + ns, si.Height - os + ns)
                        Me.SetSize(ns2)
                        Me.Location = New Point(c.X - ns2.Width / 2, c.Y - ns2.Height / 2)
                        Me._EndCapSize = value
                        Me.Refresh()
                    ElseIf s.StartsWith("EndCap") Then
                        Dim c As Point = Me.GetCenter
                        Dim si As Size = Me.GetSize
                        Dim os = Me.CalculateStrokeOuts, ns = CalculateStrokeOuts(_StartCap, _StartCapSize, CType(value, CapType), _EndCapSize, _Pen.Thickness)
                        Dim ns2 As New Size(si.Width - os + ns, si.Height - os + ns)
                        Me.SetSize(ns2)
                        Me.Location = New Point(c.X - ns2.Width / 2, c.Y - ns2.Height / 2)
                        Me._EndCap = CType(value, CapType)
                        Me.Refresh()
                    ElseIf s.StartsWith("IsClosedPath") Then
                        Throw New Exception
                    Else
                        Throw New Exception
                    End If
                ElseIf s.StartsWith("Stroke") Then
                    ' Goes through the EditorStroke setter, which redraws. Refresh draws nothing
                    ' with EditorFill, so a Fill change only alters the stored and saved data.
                    Me.EditorStroke = value
                ElseIf s.StartsWith("Fill") Then
                    Me.EditorFill = value
                ElseIf s.StartsWith("Chart") Then
                    Throw New Exception
                ElseIf s.StartsWith("Data") Then
                    Throw New Exception
                Else
                    Throw New Exception
                End If
            ElseIf s.StartsWith("Action") Then
                s = s.Remove(0, "Action".Length)
                s = s.TrimStart(".")
                If s.StartsWith("ReversePath") Then
                    Throw New Exception
                End If
            Else
                Throw New Exception
            End If
        Else
            Throw New Exception
        End If
        Return Nothing
    End Function
End Class
