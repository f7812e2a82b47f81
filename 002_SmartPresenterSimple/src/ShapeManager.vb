' Keeps a name-keyed collection of WPF Shape elements for an Editor, and provides shared helpers
' that turn ShapeData node lists into geometry, SVG path text and preset outlines. A ShapeData is
' an ordered list of PathNode anchors, each with a PrePoint and a PostPoint handle, plus an
' IsClosed flag. Each pair of neighbouring nodes is joined by one cubic Bezier that leaves node i
' through its PostPoint and arrives at node i+1 through its PrePoint. A closed shape adds one more
' segment from the last node back to the first. GetGeometry renders this model into a
' StreamGeometry, and GetSVGGeometryString writes the same segments as path text after a
' transform. The preset builders place nodes in the unit square (0,0)–(1,1); those that take a
' width-to-height ratio shrink offsets along the longer axis so corners and arrowheads keep their
' proportions when the square is stretched.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Instances only hold Shapes and Editor; every geometry, serializer and preset member is Shared
''' and can be called without an instance.
''' </summary>
Public Class ShapeManager

    ''' <summary>
    ''' Chains to the parameterless constructor first, so the Shapes dictionary exists before Editor
    ''' is assigned; the editor reference is stored exactly as given.
    ''' </summary>
    Public Sub New(ByVal editor As Editor)
        Me.New()
        Me.Editor = editor
    End Sub

    ''' <summary>
    ''' Both constructors run this one, and it is the only place Shapes is created, so every
    ''' instance starts with its own empty dictionary.
    ''' </summary>
    Friend Sub New()
        Shapes = New Dictionary(Of String, Shape)
    End Sub

    ''' <summary>
    ''' ReadOnly fixes only the dictionary reference after construction; its contents stay mutable
    ''' by any caller, and keys are the Name each shape had when it was added.
    ''' </summary>
    Public ReadOnly Shapes As Dictionary(Of String, Shape)

    ''' <summary>
    ''' No member of this class reads this field; it is set by the editor-taking constructor and can
    ''' be reassigned at any time.
    ''' </summary>
    Public Editor As Editor

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException for a name that is already present and
    ''' ArgumentNullException for a Nothing name, and registers nothing in either case. Renaming a
    ''' shape after adding it does not change its key.
    ''' </summary>
    Public Sub AddShape(ByVal shape As Shape)
        Shapes.Add(shape.Name, shape)
    End Sub

    ''' <summary>
    ''' Returns an empty StreamGeometry when there are no nodes, otherwise exactly one figure. For
    ''' the four closed nodes of GetRect, the loop emits three curves (0,0)→(1,0)→(1,1)→(0,1), and
    ''' the IsClosed branch adds the fourth back to (0,0); with IsClosed False, only the three are
    ''' drawn.
    ''' </summary>
    Public Shared Function GetGeometry(ByVal data As ShapeData) As Geometry

        Dim ret As New StreamGeometry
        If (data.PathNodes Is Nothing OrElse data.PathNodes.Count = 0) Then
            Return ret
        End If

        ' The context writes into ret, and the Close call at the end must run for the figure to be
        ' committed to the geometry.
        Dim geometryContext As StreamGeometryContext = ret.Open

        ' The figure is always filled (second argument True), and IsClosed is passed through so
        ' WPF joins the outline at the start point when stroking.
        geometryContext.BeginFigure(data.PathNodes(0).Point, True, data.IsClosed)

        ' Count − 2 gives one pass per adjacent pair, so a single node yields a figure with no
        ' segments. A node whose handles equal its anchor turns the adjacent curves into straight
        ' lines, which is how the BreakPoint presets below become polygons.
        For i As Integer = 0 To data.PathNodes.Count - 2
            ' isStroked and isSmoothJoin are True for every segment, whatever the NodeType of
            ' either node.
            geometryContext.BezierTo(data.PathNodes(i).PostPoint,
                                 data.PathNodes(i + 1).PrePoint,
                                 data.PathNodes(i + 1).Point, True, True)
        Next

        ' Uses the last node's PostPoint and the first node's PrePoint, so those two handles only
        ' affect closed shapes.
        If (data.IsClosed) Then geometryContext.BezierTo(data.PathNodes(data.PathNodes.Count - 1).PostPoint,
                                                         data.PathNodes(0).PrePoint,
                                                         data.PathNodes(0).Point, True, True)
        geometryContext.Close()

        Return ret
    End Function

    ''' <summary>
    ''' Writes SVG path data in the coordinate space of t, mapping every anchor and both handles of
    ''' each node through t. For GetRect scaled by 100, the first segment is "C 0,0 100,0 100,0":
    ''' one C command per segment, with three points each. At least one node is required, because
    ''' node 0 is read directly.
    ''' </summary>
    Public Shared Function GetSVGGeometryString(data As ShapeData, t As Transform) As String
        Dim ret As String
        ' Copying the nodes into a fresh list means the replacements below change only newData's
        ' list, and data.PathNodes keeps its original entries.
        Dim newData As New ShapeData(data.IsClosed)
        newData.PathNodes = New List(Of PathNode)
        newData.PathNodes.AddRange(data.PathNodes)

        ' Each slot gets a new PathNode that keeps its NodeType, because all three points must be
        ' transformed independently of one another.
        For i As Integer = 0 To newData.PathNodes.Count - 1
            newData.PathNodes(i) = New PathNode(t.Transform(newData.PathNodes(i).Point),
                                t.Transform(newData.PathNodes(i).PrePoint),
                                t.Transform(newData.PathNodes(i).PostPoint),
                                               newData.PathNodes(i).NodeType)
        Next

        ' ret starts as Nothing, which VB string concatenation treats as empty, so the result
        ' begins with the move to the first transformed anchor.
        ret = ret & "M " & newData.PathNodes(0).Point.X & "," & newData.PathNodes(0).Point.Y & " "
        ' Pairs nodes the same way as GetGeometry: the handles come from node i's PostPoint and
        ' node i+1's PrePoint.
        For i As Integer = 0 To newData.PathNodes.Count - 2
            ret &= "C " & newData.PathNodes(i).PostPoint.X & "," & newData.PathNodes(i).PostPoint.Y & " " &
                           newData.PathNodes(i + 1).PrePoint.X & "," & newData.PathNodes(i + 1).PrePoint.Y & " " &
                           newData.PathNodes(i + 1).Point.X & "," & newData.PathNodes(i + 1).Point.Y & " "
        Next
        ' Closing curve, built like the closing segment in GetGeometry, that returns from the last
        ' node to the first.
        If (newData.IsClosed) Then ret &= "C " & newData.PathNodes(newData.PathNodes.Count - 1).PostPoint.X & "," & newData.PathNodes(newData.PathNodes.Count - 1).PostPoint.Y & " " &
                                                 newData.PathNodes(0).PrePoint.X & "," & newData.PathNodes(0).PrePoint.Y & " " &
                                                 newData.PathNodes(0).Point.X & "," & newData.PathNodes(0).Point.Y & " "

        ' Z follows the explicit closing curve, so it adds a zero-length line and marks the
        ' subpath as closed.
        If newData.IsClosed Then ret &= "Z"
        Return ret
    End Function

    ''' <summary>
    ''' Serializes any PathGeometry by walking its figures and then its segments in order. Each
    ''' figure opens with M at its StartPoint, and each handled segment type becomes the SVG command
    ''' that takes the same points.
    ''' </summary>
    Public Shared Function GetSVGGeometryString(data As PathGeometry) As String
        Dim ret As String = ""
        For f As Integer = 0 To data.Figures.Count - 1
            ret &= " M" & data.Figures(f).StartPoint.X & "," & data.Figures(f).StartPoint.Y & " "
            For s As Integer = 0 To data.Figures(f).Segments.Count - 1
                ' Segment types are tested one at a time. A segment of any type not listed adds
                ' nothing, and the next command continues from the last point that was written.
                If TypeOf (data.Figures(f).Segments(s)) Is LineSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), LineSegment)
                    ret &= " L" & ls.Point.X & "," & ls.Point.Y & " "
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is PolyLineSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), PolyLineSegment)
                    ' Each polyline point becomes its own L command, so a three-point
                    ' PolyLineSegment gives three L commands.
                    For p As Integer = 0 To ls.Points.Count - 1
                        ret &= " L" & ls.Points(p).X & "," & ls.Points(p).Y & " "
                    Next
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is BezierSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), BezierSegment)
                    ' Point1 and Point2 are the handles and Point3 is the end point, the same
                    ' order that SVG's C expects.
                    ret &= " C" & ls.Point1.X & "," & ls.Point1.Y & " " &
                                  ls.Point2.X & "," & ls.Point2.Y & " " &
                                  ls.Point3.X & "," & ls.Point3.Y & " "
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is PolyBezierSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), PolyBezierSegment)
                    ' Points are read three at a time as handle, handle, end: six points give two
                    ' C commands, from indices 0–2 and 3–5. The point count must be a multiple of
                    ' three, because p + 1 and p + 2 are read without a bounds check.
                    For p As Integer = 0 To ls.Points.Count - 1 Step 3
                        ret &= " C" & ls.Points(p).X & "," & ls.Points(p).Y & " " &
                                      ls.Points(p + 1).X & "," & ls.Points(p + 1).Y & " " &
                                      ls.Points(p + 2).X & "," & ls.Points(p + 2).Y & " "
                    Next
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is QuadraticBezierSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), QuadraticBezierSegment)
                    ' Point1 is the single control point and Point2 the end point, matching SVG's
                    ' Q.
                    ret &= " Q" & ls.Point1.X & "," & ls.Point1.Y & " " &
                                  ls.Point2.X & "," & ls.Point2.Y & " "
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is PolyQuadraticBezierSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), PolyQuadraticBezierSegment)
                    ' Two points per quadratic curve, control then end: four points give Q
                    ' commands from indices 0–1 and 2–3. The count must be even for the p + 1 read
                    ' to stay in range.
                    For p As Integer = 0 To ls.Points.Count - 1 Step 2
                        ret &= " Q" & ls.Points(p).X & "," & ls.Points(p).Y & " " &
                                      ls.Points(p + 1).X & "," & ls.Points(p + 1).Y & " "
                    Next
                ElseIf TypeOf (data.Figures(f).Segments(s)) Is ArcSegment Then
                    Dim ls = DirectCast(data.Figures(f).Segments(s), ArcSegment)

                    ' The SVG arc order is radii, rotation in degrees, large-arc flag, sweep flag,
                    ' then end point. Clockwise maps to sweep flag 1 and Counterclockwise to 0,
                    ' since both systems draw with y pointing down.
                    ret &= " A" & ls.Size.Width & "," & ls.Size.Height & " " & ls.RotationAngle & " " &
                                  If(ls.IsLargeArc, "1", "0") & " " &
                                  If(ls.SweepDirection = SweepDirection.Clockwise, "1", "0") & " " &
                                  ls.Point.X & "," & ls.Point.Y & " "
                End If
            Next
            ' Each closed figure gets its own Z, so a geometry with several figures keeps the
            ' closure of each subpath separately.
            If data.Figures(f).IsClosed Then ret &= " Z "
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Starts an open path with an empty, non-null node list, so GetGeometry returns an empty
    ''' geometry for it until nodes are added.
    ''' </summary>
    Public Shared Function NewCustom() As ShapeData
        Dim nodes As New List(Of PathNode)

        Return New ShapeData With {
                .IsClosed = False, .PathNodes = nodes
            }
    End Function

    ''' <summary>
    ''' Flattens each node into three entries in the order Pre, Point, Post, so entry k belongs to
    ''' node k \ 3 and entry 3n + 1 is node n's anchor. Four nodes give twelve points, and Nothing
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function GetPoints(ByVal pathNodes As List(Of PathNode)) As List(Of Point)
        Dim points As New List(Of Point)
        If (pathNodes Is Nothing) Then Return points

        For i As Integer = 0 To pathNodes.Count - 1
            points.Add(pathNodes(i).PrePoint)
            points.Add(pathNodes(i).Point)
            points.Add(pathNodes(i).PostPoint)
        Next
        Return points
    End Function

    ''' <summary>
    ''' Unit rectangle listed clockwise from the top-left in y-down coordinates. Each node's handles
    ''' sit on its anchor, so every cubic collapses to a straight edge; the True argument makes
    ''' GetGeometry draw the fourth edge back to (0,0).
    ''' </summary>
    Public Shared Function GetRect() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 0), New Point(0, 0), New Point(0, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0), New Point(1, 0), New Point(1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' Square shortcut: with a ratio of 1, both factors stay 1 and each corner inset is 0.1 of its
    ''' side.
    ''' </summary>
    Public Shared Function GetNewRoundRect() As ShapeData
        Return GetNewRoundRect(1)
    End Function

    ''' <summary>
    ''' Each corner is built from two SmoothPoint nodes, eight in all, placed 0.1·factor in from the
    ''' corner, with handles 0.05·factor either side along the edge. Segments between facing handles
    ''' on the same edge are straight; segments that cross from one edge to the next form the
    ''' rounded corners.
    ''' </summary>
    Public Shared Function GetNewRoundRect(widthToHeight As Double) As ShapeData
        Dim nodes As New List(Of PathNode)
        ' NaN, infinity and zero are treated as a square; any other value below 1, negative values
        ' included, takes the second branch below.
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim yFactor, xFactor As Double
        ' Scales down the inset on the longer axis so both insets cover the same real distance.
        ' With ratio 2 on a 200×100 box, xFactor is 0.5 and yFactor 1, so the insets are 0.05×200
        ' = 10 px and 0.1×100 = 10 px. With ratio 0.5 on a 50×100 box, they are 0.1×50 = 5 px and
        ' 0.05×100 = 5 px.
        If widthToHeight > 1 Then
            yFactor = 1
            xFactor = 1 / widthToHeight
        ElseIf widthToHeight < 1 Then
            xFactor = 1
            yFactor = widthToHeight
        Else
            xFactor = 1
            yFactor = 1
        End If

        ' Top edge, left to right: node 0's PostPoint and node 1's PrePoint both lie on y = 0, so
        ' the segment between them is straight.
        nodes.Add(New PathNode(New Point(0.1 * xFactor, 0), New Point(0.05 * xFactor, 0), New Point(0.15 * xFactor, 0), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(1 - 0.1 * xFactor, 0), New Point(1 - 0.15 * xFactor, 0), New Point(1 - 0.05 * xFactor, 0), PathNodeType.SmoothPoint))
        ' The segment arriving here uses node 1's PostPoint (1 − 0.05·xFactor, 0) and this
        ' PrePoint (1, 0.05·yFactor), which turns from the top edge onto the right edge and rounds
        ' the top-right corner.
        nodes.Add(New PathNode(New Point(1, 0.1 * yFactor), New Point(1, 0.05 * yFactor), New Point(1, 0.15 * yFactor), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(1, 1 - 0.1 * yFactor), New Point(1, 1 - 0.15 * yFactor), New Point(1, 1 - 0.05 * yFactor), PathNodeType.SmoothPoint))

        ' The bottom edge runs right to left, so Pre and Post are mirrored compared with the top
        ' edge and the handles keep pointing along the direction of travel.
        nodes.Add(New PathNode(New Point(1 - 0.1 * xFactor, 1), New Point(1 - 0.05 * xFactor, 1), New Point(1 - 0.15 * xFactor, 1), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(0.1 * xFactor, 1), New Point(0.15 * xFactor, 1), New Point(0.05 * xFactor, 1), PathNodeType.SmoothPoint))

        ' Left edge, bottom to top; the closing segment from the last node back to node 0 rounds
        ' the top-left corner.
        nodes.Add(New PathNode(New Point(0, 1 - 0.1 * yFactor), New Point(0, 1 - 0.05 * yFactor), New Point(0, 1 - 0.15 * yFactor), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(0, 0.1 * yFactor), New Point(0, 0.75 * yFactor), New Point(0, 0.05 * yFactor), PathNodeType.SmoothPoint))

        Return New ShapeData(True) With {
                    .PathNodes = nodes
                  }
    End Function

    ''' <summary>
    ''' The top-left corner is cut by the closing segment, which runs diagonally from the last node
    ''' (0, 0.1) to the first node (0.1, 0); every edge is straight.
    ''' </summary>
    Public Shared Function GetRectSnipSingleCorner() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.1, 0), New Point(0.1, 0), New Point(0.1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0), New Point(1, 0), New Point(1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 0.1), New Point(0, 0.1), New Point(0, 0.1), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' Square shortcut for the single-corner variant, using a ratio of 1.
    ''' </summary>
    Public Shared Function GetRectRoundSingleCorner() As ShapeData
        Return GetRectRoundSingleCorner(1)
    End Function

    ''' <summary>
    ''' Only the top-right corner is rounded: its two SmoothPoint nodes use the same ratio-scaled
    ''' insets as GetNewRoundRect. The other three corners are single nodes with their handles on
    ''' the anchor.
    ''' </summary>
    Public Shared Function GetRectRoundSingleCorner(widthToHeight As Double) As ShapeData
        Dim nodes As New List(Of PathNode)
        ' Same guard and factor choice as GetNewRoundRect, so the rounded corner keeps equal real
        ' insets on both axes.
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim yFactor, xFactor As Double
        If widthToHeight > 1 Then
            yFactor = 1
            xFactor = 1 / widthToHeight
        ElseIf widthToHeight < 1 Then
            xFactor = 1
            yFactor = widthToHeight
        Else
            xFactor = 1
            yFactor = 1
        End If

        nodes.Add(New PathNode(New Point(0, 0), New Point(0, 0), New Point(0, 0), PathNodeType.BreakPoint))

        nodes.Add(New PathNode(New Point(1 - 0.1 * xFactor, 0), New Point(1 - 0.15 * xFactor, 0), New Point(1 - 0.05 * xFactor, 0), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(1, 0.1 * yFactor), New Point(1, 0.05 * yFactor), New Point(1, 0.15 * yFactor), PathNodeType.SmoothPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' The top edge is inset 0.1 from each side and the bottom edge spans the full width; all edges
    ''' are straight.
    ''' </summary>
    Public Shared Function GetTrapizoid() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.1, 0), New Point(0.1, 0), New Point(0.1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.9, 0), New Point(0.9, 0), New Point(0.9, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' The left side starts at y 0.2 while the right starts at 0, so the top edge slopes between
    ''' them; the other sides are straight and axis-aligned.
    ''' </summary>
    Public Shared Function GetFlowChartData() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 0.2), New Point(0, 0.2), New Point(0, 0.2), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0), New Point(1, 0), New Point(1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' The top and right side are straight, because node 2's PrePoint (1, 0.7) lies on the right
    ''' edge. The bottom is one curve from (1, 0.8) to (0, 0.9) with handles (0.5, 0.8) and (0.25,
    ''' 1), which gives the wavy edge. Node 3's PostPoint equals its anchor, so the closing left
    ''' side is straight.
    ''' </summary>
    Public Shared Function GetDocument() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 0), New Point(0, 0), New Point(0, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0), New Point(1, 0), New Point(1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.8), New Point(1, 0.7), New Point(0.5, 0.8), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0, 0.9), New Point(0.25, 1), New Point(0, 0.9), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                  .PathNodes = nodes
                              }
    End Function

    ''' <summary>
    ''' Parallelogram: the top edge starts 0.1 in from the left and the bottom edge ends 0.1 short
    ''' of the right; all edges are straight.
    ''' </summary>
    Public Shared Function GetSkewRect() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.1, 0), New Point(0.1, 0), New Point(0.1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0), New Point(1, 0), New Point(1, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.9, 1), New Point(0.9, 1), New Point(0.9, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' Anchors sit at the quarter points, and each segment's two handles meet at one edge midpoint,
    ''' so the curve bulges toward that midpoint without reaching it. For the top segment, with P0
    ''' (0.25, 0.25), both handles at (0.5, 0) and P3 (0.75, 0.25), the point at t = 0.5 is 0.125·P0
    ''' + 0.75·handle + 0.125·P3 = (0.5, 0.0625).
    ''' </summary>
    Public Shared Function GetDiamond() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1 / 4, 1 / 4), New Point(0, 1 / 2), New Point(1 / 2, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(3 / 4, 1 / 4), New Point(1 / 2, 0), New Point(1, 1 / 2), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(3 / 4, 3 / 4), New Point(1, 1 / 2), New Point(1 / 2, 1), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1 / 4, 3 / 4), New Point(1 / 2, 1), New Point(0, 1 / 2), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                  .PathNodes = nodes
                              }
    End Function

    ''' <summary>
    ''' Three straight edges, with the apex at the top centre and the base along y = 1.
    ''' </summary>
    Public Shared Function GetTriangle() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1 / 2, 0), New Point(1 / 2, 0), New Point(1 / 2, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 1), New Point(1, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                  .PathNodes = nodes
                              }
    End Function

    ''' <summary>
    ''' Eleven BreakPoint nodes whose handles equal their anchors, so the result is a closed polygon
    ''' of eleven straight edges joined in the order listed.
    ''' </summary>
    Public Shared Function GetPower() As ShapeData
        Dim nodes As New List(Of PathNode)
        Dim p As New Point(0.4, 0) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.6, 0.33) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.5, 0.28) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.8, 0.66) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.7, 0.6) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(1, 1) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.45, 0.66) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.55, 0.7) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.2, 0.36) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.3, 0.4) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0, 0.15) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' The rectangular body runs from y 0 to 0.8. Nodes 3 to 5 go out along the bottom from (0.3,
    ''' 0.8) to the tip (0.25, 1) and back to (0.2, 0.8), forming a pointer below the body.
    ''' </summary>
    Public Shared Function GetRectCallout() As ShapeData
        Dim nodes As New List(Of PathNode)
        Dim p As New Point(0, 0) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(1, 0) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(1, 0.8) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.3, 0.8) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.25, 1) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0.2, 0.8) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))
        p = New Point(0, 0.8) : nodes.Add(New PathNode(p, p, p, PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Anchors sit at the four edge midpoints, with handles 0.275 from each anchor along its edge.
    ''' This is close to the usual 0.5523 × radius for a cubic quarter circle with a radius of 0.5,
    ''' so the outline approximates an ellipse that fills the square.
    ''' </summary>
    Public Shared Function GetEllipse() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1 / 2, 0), New Point(0.225, 0), New Point(0.775, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 1 / 2), New Point(1, 0.225), New Point(1, 0.775), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1 / 2, 1), New Point(0.775, 1), New Point(0.225, 1), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0, 1 / 2), New Point(0, 0.775), New Point(0, 0.225), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                  .PathNodes = nodes
                              }
    End Function

    ''' <summary>
    ''' Two nodes. The segment from (0,1) to (1,1) has handles (0,0) and (1,0), which form the arch;
    ''' at t = 0.5 it reaches y = 0.125 + 0.125 = 0.25, not the top edge. The closing segment's
    ''' handles both lie on y = 1, so the base is straight.
    ''' </summary>
    Public Shared Function GetHalfCircle() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 1), New Point(0.5, 1), New Point(0, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 1), New Point(1, 0), New Point(0.75, 1), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                  .PathNodes = nodes
                              }
    End Function

    ''' <summary>
    ''' All eight nodes have handles away from their anchors, so every segment is curved. The two
    ''' handles at each anchor are not collinear, which leaves a visible corner where neighbouring
    ''' lobes meet.
    ''' </summary>
    Public Shared Function GetCloud() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.7, 0.2), New Point(0.7, 0.1), New Point(0.8, 0.2), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.9, 0.3), New Point(0.9, 0.2), New Point(1, 0.35), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.9, 0.6), New Point(1, 0.6), New Point(0.9, 0.7), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.7, 0.7), New Point(0.85, 0.8), New Point(0.7, 0.8), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.4, 0.75), New Point(0.45, 0.85), New Point(0.25, 0.8), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.15, 0.55), New Point(0.1, 0.6), New Point(0, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.2, 0.3), New Point(0.1, 0.3), New Point(0.25, 0.1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.45, 0.15), New Point(0.35, 0.05), New Point(0.5, 0.1), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                          .PathNodes = nodes
                      }
    End Function

    ''' <summary>
    ''' The top-centre anchor (0.5, 0.4) has handles going up-left and up-right to y = 0, which
    ''' forms the dip between the lobes. The bottom node's handles sit on its anchor, so the lower
    ''' point is sharp.
    ''' </summary>
    Public Shared Function GetHeart() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.5, 0.4), New Point(0.3, 0), New Point(0.7, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 0.4), New Point(1, 0.15), New Point(1, 0.75), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0.5, 1), New Point(0.5, 1), New Point(0.5, 1), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0, 0.4), New Point(0, 0.75), New Point(0, 0.15), PathNodeType.Corner))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Node 1 is the centre, and node 0's PostPoint and node 2's PrePoint sit on their anchors, so
    ''' the two segments through the centre are straight radii. The other three segments use
    ''' GetEllipse's handles to curve from the right midpoint through the bottom and the left back
    ''' to the top, leaving out the top-right quarter.
    ''' </summary>
    Public Shared Function GetPie() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1 / 2, 0), New Point(0.225, 0), New Point(0.5, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0.5, 0.5), New Point(0.5, 0.5), New Point(0.5, 0.5), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 0.5), New Point(1, 0.5), New Point(1, 0.775), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1 / 2, 1), New Point(0.775, 1), New Point(0.225, 1), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0, 1 / 2), New Point(0, 0.775), New Point(0, 0.225), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Two curves join (1,0) and (1,1). At t = 0.5, the inner curve (handles at x 0.25) reaches x =
    ''' 0.4375 and the outer closing curve (handles at x 0) reaches x = 0.25, so the crescent is
    ''' 0.1875 wide at mid-height.
    ''' </summary>
    Public Shared Function GetMoon() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1, 0), New Point(0, 0.25), New Point(0.25, 0.25), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 1), New Point(0.25, 0.75), New Point(0, 0.75), PathNodeType.Corner))
        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' The top node's handles sit on its anchor, which gives a sharp tip; the other three nodes
    ''' have handles that round the sides and the bottom.
    ''' </summary>
    Public Shared Function GetWaterDrop() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(1 / 2, 0), New Point(1 / 2, 0), New Point(1 / 2, 0), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(1, 0.6), New Point(1, 0.25), New Point(1, 0.75), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0.5, 1), New Point(0.8, 1), New Point(0.225, 1), PathNodeType.Corner))
        nodes.Add(New PathNode(New Point(0, 0.6), New Point(0, 0.8), New Point(0, 0.225), PathNodeType.Corner))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' The head spans x from 0 to arrowSize with its tip at (0, 0.5), and the shaft spans y from
    ''' 0.25 to 0.75.
    ''' </summary>
    Public Shared Function GetLeftArrow(widthToHeight As Double) As ShapeData
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        ' arrowSize is a fraction of the width. A ratio below 1 (taller than wide) keeps it at
        ' half the width; otherwise it is 0.5 / ratio, so a 200×100 box gets 0.25 × 200 = 50 px,
        ' which equals half the height.
        Dim arrowSize As Double
        If widthToHeight < 1 Then
            arrowSize = 0.5
        Else
            arrowSize = 0.5 / widthToHeight
        End If

        Dim nodes As New List(Of PathNode)

        nodes.Add(New PathNode(New Point(0, 0.5), New Point(0, 0.5), New Point(0, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(arrowSize, 0), New Point(arrowSize, 0), New Point(arrowSize, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(arrowSize, 0.25), New Point(arrowSize, 0.25), New Point(arrowSize, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.25), New Point(1, 0.25), New Point(1, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.75), New Point(1, 0.75), New Point(1, 0.75), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(arrowSize, 0.75), New Point(arrowSize, 0.75), New Point(arrowSize, 0.75), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(arrowSize, 1), New Point(arrowSize, 1), New Point(arrowSize, 1), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Mirror of GetLeftArrow: arrowSize is computed the same way, and the head spans x from 1 −
    ''' arrowSize to 1 with its tip at (1, 0.5).
    ''' </summary>
    Public Shared Function GetRightArrow(widthToHeight As Double) As ShapeData
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim arrowSize As Double
        If widthToHeight < 1 Then
            arrowSize = 0.5
        Else
            arrowSize = 0.5 / widthToHeight
        End If

        Dim nodes As New List(Of PathNode)

        nodes.Add(New PathNode(New Point(0, 0.25), New Point(0, 0.25), New Point(0, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0.25), New Point(1 - arrowSize, 0.25), New Point(1 - arrowSize, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0), New Point(1 - arrowSize, 0), New Point(1 - arrowSize, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.5), New Point(1, 0.5), New Point(1, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 1), New Point(1 - arrowSize, 1), New Point(1 - arrowSize, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0.75), New Point(1 - arrowSize, 0.75), New Point(1 - arrowSize, 0.75), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 0.75), New Point(0, 0.75), New Point(0, 0.75), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Here arrowSize is a fraction of the height. A ratio above 1 keeps it at 0.5; otherwise it is
    ''' 0.5 × ratio, so a 50×100 box gets 0.25 × 100 = 25 px, which equals half the width. The head
    ''' spans y from 1 − arrowSize to 1.
    ''' </summary>
    Public Shared Function GetDownArrow(widthToHeight As Double) As ShapeData
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim arrowSize As Double
        If widthToHeight > 1 Then arrowSize = 0.5 Else arrowSize = 0.5 * widthToHeight

        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0.25, 0), New Point(0.25, 0), New Point(0.25, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.75, 0), New Point(0.75, 0), New Point(0.75, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.75, 1 - arrowSize), New Point(0.75, 1 - arrowSize), New Point(0.75, 1 - arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 1 - arrowSize), New Point(1, 1 - arrowSize), New Point(1, 1 - arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.5, 1), New Point(0.5, 1), New Point(0.5, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1 - arrowSize), New Point(0, 1 - arrowSize), New Point(0, 1 - arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.25, 1 - arrowSize), New Point(0.25, 1 - arrowSize), New Point(0.25, 1 - arrowSize), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Sized like GetDownArrow, but the head sits at the top, spanning y from 0 to arrowSize with
    ''' its tip at (0.5, 0).
    ''' </summary>
    Public Shared Function GetUpArrow(widthToHeight As Double) As ShapeData
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim arrowSize As Double
        If widthToHeight > 1 Then arrowSize = 0.5 Else arrowSize = 0.5 * widthToHeight

        Dim nodes As New List(Of PathNode)

        nodes.Add(New PathNode(New Point(0.5, 0), New Point(0.5, 0), New Point(0.5, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, arrowSize), New Point(1, arrowSize), New Point(1, arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.75, arrowSize), New Point(0.75, arrowSize), New Point(0.75, arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.75, 1), New Point(0.75, 1), New Point(0.75, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.25, 1), New Point(0.25, 1), New Point(0.25, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.25, arrowSize), New Point(0.25, arrowSize), New Point(0.25, arrowSize), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, arrowSize), New Point(0, arrowSize), New Point(0, arrowSize), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' Right-pointing arrow sized like GetRightArrow, with the tail cut by a notch half as deep as
    ''' the head is long. With ratio 2, arrowSize is 0.25 and the notch point is (0.125, 0.5); the
    ''' first node and the closing segment join it to the tail corners (0, 0.25) and (0, 0.75).
    ''' </summary>
    Public Shared Function GetNotchedArrow(widthToHeight As Double) As ShapeData
        If Double.IsNaN(widthToHeight) OrElse Double.IsInfinity(widthToHeight) OrElse widthToHeight = 0 Then widthToHeight = 1

        Dim arrowSize As Double
        If widthToHeight < 1 Then
            arrowSize = 0.5
        Else
            arrowSize = 0.5 / widthToHeight
        End If

        Dim nodes As New List(Of PathNode)

        Dim notch As Double = arrowSize * 0.5
        nodes.Add(New PathNode(New Point(notch, 0.5), New Point(notch, 0.5), New Point(notch, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 0.25), New Point(0, 0.25), New Point(0, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0.25), New Point(1 - arrowSize, 0.25), New Point(1 - arrowSize, 0.25), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0), New Point(1 - arrowSize, 0), New Point(1 - arrowSize, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.5), New Point(1, 0.5), New Point(1, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 1), New Point(1 - arrowSize, 1), New Point(1 - arrowSize, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1 - arrowSize, 0.75), New Point(1 - arrowSize, 0.75), New Point(1 - arrowSize, 0.75), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 0.75), New Point(0, 0.75), New Point(0, 0.75), PathNodeType.BreakPoint))

        Return New ShapeData(True) With {
                                          .PathNodes = nodes
                                      }
    End Function

    ''' <summary>
    ''' A body 0.8 wide with a pointed right end whose tip is at (1, 0.5); five straight edges.
    ''' </summary>
    Public Shared Function GetPentagon() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 0), New Point(0, 0), New Point(0, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.8, 0), New Point(0.8, 0), New Point(0.8, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.5), New Point(1, 0.5), New Point(1, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.8, 1), New Point(0.8, 1), New Point(0.8, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                                                  .PathNodes = nodes
                                              }
    End Function

    ''' <summary>
    ''' Same outline as GetPentagon plus a sixth node at (0.2, 0.5), which indents the left side to
    ''' the same depth that the right point sticks out.
    ''' </summary>
    Public Shared Function GetChevron() As ShapeData
        Dim nodes As New List(Of PathNode)
        nodes.Add(New PathNode(New Point(0, 0), New Point(0, 0), New Point(0, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.8, 0), New Point(0.8, 0), New Point(0.8, 0), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(1, 0.5), New Point(1, 0.5), New Point(1, 0.5), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.8, 1), New Point(0.8, 1), New Point(0.8, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0, 1), New Point(0, 1), New Point(0, 1), PathNodeType.BreakPoint))
        nodes.Add(New PathNode(New Point(0.2, 0.5), New Point(0.2, 0.5), New Point(0.2, 0.5), PathNodeType.BreakPoint))
        Return New ShapeData(True) With {
                                                  .PathNodes = nodes
                                              }
    End Function

    ''' <summary>
    ''' Sends indices 1 to 7 to the ratio-aware builders, each of which guards the ratio itself. Any
    ''' other index, including 0 and negative values, returns Nothing, so callers must handle that
    ''' result.
    ''' </summary>
    Public Shared Function GetSpecialShape(index As Integer, widthToHeight As Double) As ShapeData
        Select Case index

            Case 1
                Return GetNewRoundRect(widthToHeight)
            Case 2
                Return GetRectRoundSingleCorner(widthToHeight)
            Case 3
                Return GetLeftArrow(widthToHeight)
            Case 4
                Return GetRightArrow(widthToHeight)
            Case 5
                Return GetDownArrow(widthToHeight)
            Case 6
                Return GetUpArrow(widthToHeight)
            Case 7
                Return GetNotchedArrow(widthToHeight)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True for every index, known or not, which matches each builder reached from
    ''' GetSpecialShape creating its ShapeData with True.
    ''' </summary>
    Public Shared Function IsSpecialShapeClosed(index As Integer) As Boolean
        Select Case index
            Case 1 : Return True
            Case 2 : Return True
            Case 3 : Return True
            Case 4 : Return True
            Case 5 : Return True
            Case 6 : Return True
            Case 7 : Return True
            Case Else : Return True
        End Select
    End Function

End Class
