' Three RunItem subclasses draw a rectangle, a path shape and a line or curve into a private
' DrawingGroup, which OnRender replays. SetData reads each element's brushes, pen, geometry data
' and cap settings from fixed positions in an EditToRunData array. It then calls UpdateLayout so
' ActualWidth and ActualHeight are current, and Refresh rebuilds the drawing. Refresh also runs on
' size changes and on visibility changes. Shape and line points are scaled to the element size
' minus a margin from CalculateStrokeOuts, so strokes and end caps stay inside the box. Caps are
' separate filled geometries from CapsManager, each turned by the angle between an end point and
' its neighbour.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports WPFControls
Public Class RunRect

    Inherits RunItem

    ''' <summary>
    ''' OnRender always draws this same DrawingGroup, so Refresh reopening it with Open replaces the
    ''' visible content without another OnRender pass.
    ''' </summary>
    Private DG As New DrawingGroup
    Friend EditFill, EditStroke As Brush
    Friend EditSize As Size

    Public Sub New()
        ' Centring the origin makes any RenderTransform rotate or scale the item about its middle.
        Me.RenderTransformOrigin = New Point(0.5, 0.5)
    End Sub

    Friend Sub Refresh()
        Dim dc = DG.Open()
        ' Render hints are attached properties, and setting them on a frozen (sealed) Freezable
        ' throws, so only unsealed brushes get them.
        If EditFill IsNot Nothing AndAlso Not EditFill.IsSealed Then
            RenderOptions.SetCachingHint(EditFill, CachingHint.Cache)
            RenderOptions.SetCacheInvalidationThresholdMaximum(EditFill, 100.0)
            RenderOptions.SetCacheInvalidationThresholdMinimum(EditFill, 0.01)
            If TypeOf EditFill Is ImageBrush Then
                If CType(EditFill, ImageBrush).ImageSource IsNot Nothing Then
                    RenderOptions.SetBitmapScalingMode(CType(EditFill, ImageBrush).ImageSource, BitmapScalingMode.LowQuality)
                End If
            End If
        End If


        If EditStroke IsNot Nothing AndAlso Not EditStroke.IsSealed Then
            RenderOptions.SetCacheInvalidationThresholdMaximum(EditStroke, 100.0)
            RenderOptions.SetCacheInvalidationThresholdMinimum(EditStroke, 0.01)
            RenderOptions.SetCachingHint(EditStroke, CachingHint.Cache)
        End If
        ' The pen is always 1 unit thick, and a pen with a Nothing brush draws no outline.
        Dim p As New Pen(EditStroke, 1.0)
        p.Freeze()
        ' The half-unit inset keeps the centred 1-unit stroke inside the element: for a width of
        ' 100 the rectangle runs from 0.5 to 99.5, so the stroke covers 0 to 100. Math.Max stops a
        ' negative size when the element is narrower than 1.
        dc.DrawRectangle(EditFill, p, New Rect(0.5, 0.5, Math.Max(0, ActualWidth - 1), Math.Max(0, ActualHeight - 1)))
        dc.Close()
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub

    ''' <summary>
    ''' Data(0) is the fill and Data(1) the stroke. UpdateLayout runs first so Refresh measures with
    ''' the new ActualWidth and ActualHeight.
    ''' </summary>
    Public Overrides Sub SetData(ByVal data As EditToRunData)

        SetEditData(data)
        EditFill = data.Data(0)
        EditStroke = data.Data(1)
        Me.UpdateLayout()
        Refresh()


    End Sub

    Private Sub RunRect_IsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            Refresh()
        End If
    End Sub

    Private Sub RunRect_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub

    Public Overrides Sub ResetItem()
        MyBase.ResetItem()

    End Sub
End Class

''' <summary>
''' Draws the geometry that ShapeManager builds from ShapeData, with optional start and end caps in
''' the pen's brush.
''' </summary>
Public Class RunShape
    Inherits RunItem

    Private DG As New DrawingGroup
    Friend EditFill As Brush
    Friend EditPen As New Pen
    Friend ShapeData As ShapeData

    Friend StartCap, EndCap As CapType
    ''' <summary>
    ''' Cap sizes are clamped to the range 1 to 5 when the stroke margin is computed.
    ''' </summary>
    Friend StartCapSize As Double = 1.0
    Friend EndCapSize As Double = 1.0

    Public Sub New()
        Me.RenderTransformOrigin = New Point(0.5, 0.5)
    End Sub

    Friend Sub Refresh()
        ' With no nodes the method returns before opening DG, so the previous drawing stays on
        ' screen.
        If ShapeData.PathNodes Is Nothing Then Return
        Dim dc = DG.Open

        If EditFill IsNot Nothing AndAlso Not EditFill.IsSealed Then
            If TypeOf EditFill Is ImageBrush Then
                If CType(EditFill, ImageBrush).ImageSource IsNot Nothing AndAlso Not CType(EditFill, ImageBrush).ImageSource.IsSealed Then
                    RenderOptions.SetBitmapScalingMode(CType(EditFill, ImageBrush).ImageSource, BitmapScalingMode.LowQuality)
                End If
            End If
            RenderOptions.SetCachingHint(EditFill, CachingHint.Cache)
            RenderOptions.SetCacheInvalidationThresholdMaximum(EditFill, 100.0)
            RenderOptions.SetCacheInvalidationThresholdMinimum(EditFill, 0.01)
        End If

        If EditPen.Brush IsNot Nothing Then
            RenderOptions.SetCacheInvalidationThresholdMaximum(EditPen, 100.0)
            RenderOptions.SetCacheInvalidationThresholdMinimum(EditPen, 0.01)
            RenderOptions.SetCachingHint(EditPen, CachingHint.Cache)
        End If

        Dim e As StreamGeometry = Nothing

        ' The geometry is scaled by the element size below, so its coordinates act as fractions of
        ' the element box.
        e = ShapeManager.GetGeometry(ShapeData)

        Dim scaleOuts As Double = CalculateStrokeOuts()

        Dim t As New TransformGroup
        ' Scale then translate: for 200x100 with scaleOuts 10, the unit shape becomes 190x90
        ' offset by 5,5, spanning 5..195 by 5..95 and leaving room for the stroke and caps.
        t.Children.Add(New ScaleTransform(Math.Max(0, ActualWidth - scaleOuts), Math.Max(0, ActualHeight - scaleOuts)))
        t.Children.Add(New TranslateTransform(scaleOuts / 2, scaleOuts / 2))
        e.Transform = t
        dc.DrawGeometry(EditFill, EditPen, e)

        ' The start cap points away from the first node's outgoing handle (PostPoint). If the
        ' first node is a BreakPoint, the second node's Point is used instead.
        Dim defStartPt As Point = Me.ShapeData.PathNodes(0).PostPoint
        If ShapeData.PathNodes(0).NodeType = PathNodeType.BreakPoint Then
            If Me.ShapeData.PathNodes.Count > 1 Then defStartPt = Me.ShapeData.PathNodes(1).Point
        End If

        ' The end cap uses the last node's incoming handle (PrePoint), or the previous node's
        ' Point when the last node is a BreakPoint.
        Dim defEndPoint As Point = Me.ShapeData.PathNodes(Me.ShapeData.PathNodes.Count - 1).PrePoint
        If Me.ShapeData.PathNodes(Me.ShapeData.PathNodes.Count - 1).NodeType = PathNodeType.BreakPoint Then
            If Me.ShapeData.PathNodes.Count > 1 Then defEndPoint = Me.ShapeData.PathNodes(Me.ShapeData.PathNodes.Count - 2).Point
        End If


        Dim p = Me.ShapeData.PathNodes(0).Point

        ' Both points go through the same transform before the angle is taken, because non-uniform
        ' scaling changes angles.
        defStartPt = e.Transform.Transform(defStartPt)
        p = e.Transform.Transform(p)
        Dim a = Math2D.GetAngle(defStartPt, p)
        Dim g = CapsManager.GetCap(StartCap, p, a, EditPen.Thickness, StartCapSize)
        ' Caps are filled with the pen's brush and have no outline.
        dc.DrawGeometry(EditPen.Brush, Nothing, g)

        Dim p2 = Me.ShapeData.PathNodes(Me.ShapeData.PathNodes.Count - 1).Point
        defEndPoint = e.Transform.Transform(defEndPoint)
        p2 = e.Transform.Transform(p2)
        Dim a2 = Math2D.GetAngle(defEndPoint, p2)
        Dim g2 = CapsManager.GetCap(EndCap, p2, a2, EditPen.Thickness, EndCapSize)
        dc.DrawGeometry(EditPen.Brush, Nothing, g2)

        dc.Close()
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub

    Public Overrides Sub SetData(ByVal data As EditToRunData)

        SetEditData(data)
        EditFill = data.Data(0)
        EditPen = data.Data(1)
        Me.ShapeData = data.Data(2)
        StartCap = data.Data(3)
        EndCap = data.Data(4)
        StartCapSize = data.Data(5)
        EndCapSize = data.Data(6)

        Me.UpdateLayout()
        Refresh()

    End Sub

    Friend Function CalculateStrokeOuts() As Double
        Return CalculateStrokeOuts(StartCap, StartCapSize, EndCap, EndCapSize, EditPen.Thickness)
    End Function

    ''' <summary>
    ''' The margin is the largest of twice each cap's extent times the pen thickness, and the
    ''' thickness itself. Example: thickness 2, start cap extent 3, end cap None: 3*2*2 = 12, then
    ''' 0, so the result is Max(12, 0, 2) = 12.
    ''' </summary>
    Friend Shared Function CalculateStrokeOuts(ByVal sc As CapType, ByVal scs As Double, ByVal ec As CapType, ByVal ecs As Double, ByVal th As Double) As Double
        scs = Math.Min(Math.Max(1.0, scs), 5.0)
        ecs = Math.Min(Math.Max(1.0, ecs), 5.0)

        scs = GetCapExtent(sc, scs) * 2
        ecs = GetCapExtent(ec, ecs) * 2
        scs *= th
        ecs *= th
        ' A None cap still goes through GetCapMetrics above and is zeroed only here, so with no
        ' caps the margin falls back to the thickness.
        If sc = CapType.None Then scs = 0.0
        If ec = CapType.None Then ecs = 0.0

        Return Math.Max(Math.Max(ecs, scs), th)
    End Function

    ''' <summary>
    ''' Returns the distance from the tip to a side corner, the hypotenuse of the side length and
    ''' the longer of the out and in lengths: side 3 with length 4 gives 5.
    ''' </summary>
    Friend Shared Function GetCapExtent(ByVal _cap As CapType, ByVal _size As Double) As Double
        Dim m As CapMetrics = CapsManager.GetCapMetrics(_cap, _size)
        Dim l = Math.Max(m.OutLength, m.InLength)
        Return Math.Sqrt(m.SideLength * m.SideLength + l * l)
    End Function

    ''' <summary>
    ''' Maps the shape outline into the renderer's coordinate space. It scales to the full element
    ''' size, without the stroke margin Refresh uses, and then applies TransformToVisual. It returns
    ''' Nothing when no renderer is given.
    ''' </summary>
    Public Function GetContainerGeometry(ByVal renderer As PreviewRenderer) As Geometry

        Dim c As Visual = renderer
        If c Is Nothing Then Return Nothing
        Dim t As New TransformGroup
        Dim g As Geometry = ShapeManager.GetGeometry(ShapeData)
        t.Children.Add(New ScaleTransform(ActualWidth, ActualHeight))
        t.Children.Add(TransformToVisual(c))
        g.Transform = t

        Return g


    End Function

    ''' <summary>
    ''' Despite the names, the Handles clauses bind these handlers to this class's own events.
    ''' </summary>
    Private Sub RunRect_IsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            Refresh()
        End If
    End Sub

    Private Sub RunRect_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub


End Class
Partial Public Class RunLine
    Inherits RunItem

    Private DG As New DrawingGroup


    ''' <summary>
    ''' These are unit-space end and control points; GetPoints maps them through a transform.
    ''' </summary>
    Public Point1, Point2, ControlPoint As Point
    Public IsCircular As Boolean
    ''' <summary>
    ''' These hold a radial gradient pen brush's original RelativeTransform, because Refresh clears
    ''' that property on the brush and must reapply it on later refreshes.
    ''' </summary>
    Private PenRelativeBrush As Brush
    Private PenRelativeTransform As Transform
    Friend EditPen As New Pen
    Friend StartCap, EndCap As CapType
    Friend StartCapSize As Double = 1.0
    Friend EndCapSize As Double = 1.0
#Region "Private"

    ''' <summary>
    ''' Unlike the other two classes, this refreshes on every visibility change, including becoming
    ''' hidden.
    ''' </summary>
    Private Sub EditRect_IsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

        Refresh()
    End Sub

    Private Sub EditRect_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub

#End Region

    Public Sub Refresh()
        If EditPen IsNot Nothing Then
            RenderOptions.SetCacheInvalidationThresholdMaximum(EditPen, 100.0)
            RenderOptions.SetCacheInvalidationThresholdMinimum(EditPen, 0.01)
            RenderOptions.SetCachingHint(EditPen, CachingHint.Cache)
            If EditPen.Brush IsNot Nothing Then
                RenderOptions.SetCacheInvalidationThresholdMaximum(EditPen.Brush, 100.0)
                RenderOptions.SetCacheInvalidationThresholdMinimum(EditPen.Brush, 0.01)
                RenderOptions.SetCachingHint(EditPen.Brush, CachingHint.Cache)
            End If
        End If


        Dim scaleOuts As Double = CalculateStrokeOuts()
        ' The gradient brush object itself is switched to absolute mapping and scaled to the full
        ' element size, so its 0..1 gradient coordinates span the element and not the stroke's
        ' bounds.
        If TypeOf EditPen.Brush Is GradientBrush Then
            Dim t1 As New TransformGroup
            t1.Children.Add(New ScaleTransform(Math.Max(0, ActualWidth), Math.Max(0, ActualHeight)))
            Dim gb As GradientBrush = EditPen.Brush
            gb.MappingMode = BrushMappingMode.Absolute
            gb.Transform = t1.Clone
            If TypeOf gb Is RadialGradientBrush Then
                ' The saved transform is replaced only for a new brush or one that still has a
                ' RelativeTransform. On a repeat refresh with the same brush the property is
                ' already Nothing, so the saved value is reused.
                If gb IsNot PenRelativeBrush OrElse gb.RelativeTransform IsNot Nothing Then
                    PenRelativeBrush = gb
                    PenRelativeTransform = gb.RelativeTransform
                End If
                ' Inserting the saved transform first applies it in unit space before scaling,
                ' matching how RelativeTransform acts on unit coordinates.
                If PenRelativeTransform IsNot Nothing Then CType(gb.Transform, TransformGroup).Children.Insert(0, PenRelativeTransform)
                gb.RelativeTransform = Nothing
            End If
        End If

        ' This group is passed to GetPoints; an identical new group is built below for the
        ' geometry.
        Dim t As New TransformGroup
        t.Children.Add(New ScaleTransform(Math.Max(0, ActualWidth - scaleOuts), Math.Max(0, ActualHeight - scaleOuts)))
        t.Children.Add(New TranslateTransform(scaleOuts / 2, scaleOuts / 2))


        Dim dc = DG.Open

        Dim g As StreamGeometry = Nothing
        Dim p() As Point = GetPoints(t)
        g = GetGeometry(p)

        ' HalfCircle and Triangle use the pen's built-in line caps. Other types get flat pen ends
        ' plus a separate cap geometry drawn below.
        If StartCap <> CapType.HalfCircle AndAlso StartCap <> CapType.Triangle Then
            EditPen.StartLineCap = PenLineCap.Flat
        Else
            EditPen.StartLineCap = CType(If(StartCap = CapType.Triangle, PenLineCap.Triangle, PenLineCap.Round), PenLineCap)
        End If

        If EndCap <> CapType.HalfCircle AndAlso EndCap <> CapType.Triangle Then
            EditPen.EndLineCap = PenLineCap.Flat
        Else
            EditPen.EndLineCap = CType(If(EndCap = CapType.Triangle, PenLineCap.Triangle, PenLineCap.Round), PenLineCap)
        End If

        t = New TransformGroup
        t.Children.Add(New ScaleTransform(Math.Max(0, ActualWidth - scaleOuts), Math.Max(0, ActualHeight - scaleOuts)))
        t.Children.Add(New TranslateTransform(scaleOuts / 2, scaleOuts / 2))

        g.Transform = t

        dc.DrawGeometry(Nothing, EditPen, g)

        Dim g1 As StreamGeometry = Nothing
        If StartCap <> CapType.HalfCircle AndAlso StartCap <> CapType.Triangle Then
            ' The start cap direction runs from the first control point p(1) back to Point1, both
            ' in element coordinates.
            Dim p1 As Point = Point1
            Dim p2 = p(1)
            p2 = g.Transform.Transform(p2)
            p1 = g.Transform.Transform(p1)
            Dim a = Math2D.GetAngle(p2, p1)
            g1 = CapsManager.GetCap(StartCap, p1, a, EditPen.Thickness, StartCapSize)

            dc.DrawGeometry(EditPen.Brush, Nothing, g1)
        End If

        Dim g2 As StreamGeometry = Nothing
        If EndCap <> CapType.HalfCircle AndAlso EndCap <> CapType.Triangle Then
            ' The end cap direction runs from the last control point to Point2.
            Dim p1 = p(p.Count - 2)
            Dim p2 = Point2
            p2 = g.Transform.Transform(p2)
            p1 = g.Transform.Transform(p1)
            Dim a = Math2D.GetAngle(p1, p2)
            g2 = CapsManager.GetCap(EndCap, p2, a, EditPen.Thickness, EndCapSize)

            dc.DrawGeometry(EditPen.Brush, Nothing, g2)
        End If

        dc.Close()

    End Sub

    ''' <summary>
    ''' Builds an open, unfilled figure. A circular line adds one cubic Bezier for each following
    ''' triple of points, so pts needs 1+3n entries. Otherwise it uses exactly seven points for two
    ''' Beziers.
    ''' </summary>
    Friend Function GetGeometry(ByVal pts() As Point) As StreamGeometry
        Dim g As New StreamGeometry
        Dim c = g.Open
        If IsCircular Then
            c.BeginFigure(pts(0), False, False)
            For i = 1 To pts.Count - 1 Step 3
                c.BezierTo(pts(i), pts(i + 1), pts(i + 2), True, True)
            Next
        Else
            c.BeginFigure(pts(0), False, False)

            c.BezierTo(pts(1), pts(2), pts(3), True, True)
            c.BezierTo(pts(4), pts(5), pts(6), True, True)
        End If
        c.Close()
        Return g
    End Function


    ''' <summary>
    ''' Uses EditLine's shared point calculation for this line's points and transform.
    ''' </summary>
    Public Function GetPoints(ByVal t As Transform) As Point()
        Return EditLine.GetPoints(Point1, Point2, ControlPoint, IsCircular, t)
    End Function

    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub

    ''' <summary>
    ''' Array order: pen, Point1, Point2, ControlPoint, IsCircular, start cap, end cap, start size,
    ''' end size.
    ''' </summary>
    Public Overrides Sub SetData(ByVal data As EditToRunData)

        SetEditData(data)
        Me.EditPen = data.Data(0)
        Me.Point1 = data.Data(1)
        Me.Point2 = data.Data(2)
        Me.ControlPoint = data.Data(3)
        Me.IsCircular = data.Data(4)
        Me.StartCap = data.Data(5)
        Me.EndCap = data.Data(6)
        Me.StartCapSize = data.Data(7)
        Me.EndCapSize = data.Data(8)

        Me.UpdateLayout()
        Refresh()
    End Sub

    ''' <summary>
    ''' Redraws without a layout pass, using the current ActualWidth and ActualHeight.
    ''' </summary>
    Public Sub SetPoints(ByVal point1 As Point, ByVal point2 As Point, ByVal controlPoint As Point)
        Me.Point1 = point1
        Me.Point2 = point2
        Me.ControlPoint = controlPoint
        Refresh()
    End Sub

    Friend Function CalculateStrokeOuts() As Double
        Return CalculateStrokeOuts(StartCap, StartCapSize, EndCap, EndCapSize, EditPen.Thickness)
    End Function

    ''' <summary>
    ''' Line cap sizes are clamped to 0.5..1.5, a narrower range than RunShape's 1..5. Example:
    ''' thickness 4 and a start size of 3 clamp to 1.5 before the extent is doubled and multiplied
    ''' by 4.
    ''' </summary>
    Friend Shared Function CalculateStrokeOuts(ByVal sc As CapType, ByVal scs As Double, ByVal ec As CapType, ByVal ecs As Double, ByVal th As Double) As Double
        scs = Math.Min(Math.Max(0.5, scs), 1.5)
        ecs = Math.Min(Math.Max(0.5, ecs), 1.5)

        scs = GetCapExtent(sc, scs) * 2
        ecs = GetCapExtent(ec, ecs) * 2
        scs *= th
        ecs *= th
        If sc = CapType.None Then scs = 0.0
        If ec = CapType.None Then ecs = 0.0
        Return Math.Max(Math.Max(ecs, scs), th)
    End Function

    Friend Shared Function GetCapExtent(ByVal _cap As CapType, ByVal _size As Double) As Double
        Dim m As CapMetrics = CapsManager.GetCapMetrics(_cap, _size)
        Dim l = Math.Max(m.OutLength, m.InLength)
        Return Math.Sqrt(m.SideLength * m.SideLength + l * l)
    End Function
End Class
