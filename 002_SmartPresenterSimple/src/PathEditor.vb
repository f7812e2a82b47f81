' Lets the user draw and reshape a path of nodes, each with a pre and a post handle, on top of an
' editor's renderer. Nodes live in _Points in the renderer's coordinates. Each node has one
' DrawingUI circle in each of PrePoints, PostPoints and PointsLevel, kept at the same index and
' placed through the renderer-to-Grid transform. The stroke and handle rays are rebuilt into DG
' through the renderer-to-this-control transform and drawn in OnRender. Changes to nodes,
' selection, closing, layout or the renderer transform are followed by RefreshVisuals and
' RefreshGeometry. Editing runs from StartEditing or StartNewEditing to CompleteEditing or
' SkipEditing, which disable and then re-enable MEditor's input and raise the matching events.
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WPFControls

Partial Public Class PathEditor
    Inherits WPFControls.Controls.MetroUI

    ''' <summary>
    ''' Container holds the centered handle Grid and the toolbar buttons, and becomes the control's
    ''' Content.
    ''' </summary>
    Public ReadOnly Container As New Grid
    ''' <summary>
    ''' The coordinate space of Grid is the target of the renderer transform used to place every
    ''' handle circle.
    ''' </summary>
    Public ReadOnly Grid As New Grid
    ''' <summary>
    ''' PointsLevel, PrePoints and PostPoints each hold one circle per node, in _Points order. The
    ''' mouse handlers use IndexOf in these layers to find which node a circle belongs to.
    ''' </summary>
    Public ReadOnly PointsLevel As Grid = New Grid
    Public ReadOnly PrePoints As Grid = New Grid
    Public ReadOnly PostPoints As Grid = New Grid

    Public ReadOnly CloseButton As WPFControls.Controls.Button = New WPFControls.Controls.Button()
    Public WithEvents OpenClosePath As WPFControls.Controls.CheckButton = New WPFControls.Controls.CheckButton()
    Public WithEvents OkButton As WPFControls.Controls.Button = New WPFControls.Controls.Button()
    Public WithEvents ResetButton As WPFControls.Controls.Button = New WPFControls.Controls.Button()

    ''' <summary>
    ''' Opened by a right-click on a node circle. The checkable items are set to match that node's
    ''' type before opening.
    ''' </summary>
    Public WithEvents PointMenu As ContextMenu = New ContextMenu
    Public WithEvents DeletePoint As MenuItem = New MenuItem With {.Header = "Delete Point", .IsCheckable = False}
    Public WithEvents PointSmooth As MenuItem = New MenuItem With {.Header = "Smooth", .IsCheckable = True}
    Public WithEvents PointStraight As MenuItem = New MenuItem With {.Header = "Straight", .IsCheckable = True}
    Public WithEvents PointCorner As MenuItem = New MenuItem With {.Header = "Corner", .IsCheckable = True}
    Public WithEvents PointBreak As MenuItem = New MenuItem With {.Header = "Break", .IsCheckable = True}

    ''' <summary>
    ''' Set from _Editor.Editor by the Editor property. Editing disables and re-enables its input,
    ''' and its NotifyEditorInput event ends editing.
    ''' </summary>
    Friend WithEvents MEditor As Editor
    Friend WithEvents _Editor As RR
    ''' <summary>
    ''' Stored in the renderer's coordinates. They are converted to Grid space for the circles and
    ''' to this control's space for the geometry and hit testing.
    ''' </summary>
    Friend ReadOnly _Points As New List(Of PathNode)
    Public ReadOnly DG As New DrawingGroup
    Friend _IsClosedPath As Boolean
    Friend _RelativeCenter As Point
    Friend _Rotation As Point
    ''' <summary>
    ''' -1 means no node. Once set through the SelectedIndex property, it is clamped into
    ''' 0..Count-1.
    ''' </summary>
    Friend _SelectedIndex As Integer = -1
    ''' <summary>
    ''' Rebuilt by RefreshGeometry. IndexOfcontainedStroke reuses it for its first, whole-path hit
    ''' test.
    ''' </summary>
    Friend _Geometry As StreamGeometry = New StreamGeometry
    Public Event OnCompleteEditing As EventHandler
    Public Event OnStartEditing As EventHandler
    Public Event OnSkipEditing As EventHandler

    Friend _Editing As Boolean = False
    ''' <summary>
    ''' Filled by StartEditing with the nodes as they were when editing began. Reset replaces it
    ''' with an empty list.
    ''' </summary>
    Friend _DataBeforeEditing As List(Of PathNode)

    Sub New()
        Grid.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Grid.VerticalAlignment = Windows.VerticalAlignment.Center
        ' The toolbar sits at the top left: Ok at x 10, the open/close toggle at 62, Reset at 114
        ' and Close at 164. Reset is 50 wide, so it ends exactly where Close begins, and their
        ' outer-only corner radii make the pair look like one joined button.
        OkButton.VerticalAlignment = Windows.VerticalAlignment.Top
        OkButton.HorizontalAlignment = Windows.HorizontalAlignment.Left
        OkButton.CornerRadius = New Windows.CornerRadius(3)
        OkButton.Width = 50
        OkButton.Height = 30
        OkButton.Text = "Ok"
        OkButton.Location = New Point(10, 10)
        OkButton.Cursor = Cursors.Arrow

        OpenClosePath.VerticalAlignment = Windows.VerticalAlignment.Top
        OpenClosePath.HorizontalAlignment = Windows.HorizontalAlignment.Left
        OpenClosePath.Width = 50
        OpenClosePath.Height = 30
        OpenClosePath.Location = New Point(62, 10)
        OpenClosePath.Cursor = Cursors.Arrow
        OpenClosePath.CornerRadius = New Windows.CornerRadius(3)
        OpenClosePath.Image = New Imaging.BitmapImage(New Uri("pack://application:,,,/images/editoricons/pathbreak.png"))

        AddHandler ResetButton.Click, AddressOf ResetClick
        ResetButton.VerticalAlignment = Windows.VerticalAlignment.Top
        ResetButton.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ResetButton.Width = 50
        ResetButton.Height = 30
        ResetButton.Text = "Reset"
        ResetButton.Location = New Point(114, 10)
        ResetButton.Cursor = Cursors.Arrow
        ResetButton.CornerRadius = New Windows.CornerRadius(3, 0, 0, 3)


        AddHandler CloseButton.Click, AddressOf CloseClick
        CloseButton.VerticalAlignment = Windows.VerticalAlignment.Top
        CloseButton.HorizontalAlignment = Windows.HorizontalAlignment.Left
        CloseButton.Width = 25
        CloseButton.Height = 30
        CloseButton.Text = "X"
        CloseButton.Location = New Point(164, 10)
        CloseButton.Cursor = Cursors.Arrow
        CloseButton.CornerRadius = New Windows.CornerRadius(0, 3, 3, 0)


        ' Later Grid children draw on top, so the pre and post handle circles lie above the node
        ' circles.
        Grid.Children.Add(PointsLevel)
        Grid.Children.Add(PrePoints)
        Grid.Children.Add(PostPoints)
        PointMenu.Items.Add(PointSmooth)
        PointMenu.Items.Add(PointStraight)
        PointMenu.Items.Add(PointCorner)
        PointMenu.Items.Add(PointBreak)
        PointMenu.Items.Add(New Separator)
        PointMenu.Items.Add(DeletePoint)
        ' The layers are 0 by 0. Their circles are positioned individually by setting each
        ' circle's Location.
        PrePoints.Width = 0
        PrePoints.Height = 0
        PostPoints.Width = 0
        PostPoints.Height = 0
        PointsLevel.Width = 0
        PointsLevel.Height = 0
        Container.Children.Add(grid)
        Container.Children.Add(OkButton)
        Container.Children.Add(OpenClosePath)
        Container.Children.Add(CloseButton)
        Container.Children.Add(ResetButton)

        ' A transparent background, unlike no background, lets empty areas of the control receive
        ' mouse presses. The circle handlers mark their presses handled, so the canvas handler
        ' attached below only sees presses outside the circles.
        Me.Background = Brushes.Transparent
        Me.Cursor = Cursors.Pen
        Me.Content = Container
        AddHandler Me.MouseDown, AddressOf PathAnimationVisual_MouseDown
    End Sub
    Sub New(ByVal editor As Editor)
        Me.New()
        ' Going through the Editor property also sets MEditor, so the WithEvents handlers of both
        ' objects become active.
        Me.Editor = editor.Editor
    End Sub
    Friend Sub PathQuality_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        RefreshGeometry()
    End Sub
    Sub DeletePoint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeletePoint.Click
        ' Acts on the node chosen by the right-click that opened the menu. The range check covers
        ' the case of no selection.
        If SelectedIndex > -1 AndAlso SelectedIndex < PointsLevel.Children.Count Then
            RemovePoint(SelectedIndex)
            RefreshGeometry()
        End If
    End Sub
    Sub CloseClick(ByVal sender As Object, ByVal e As EventArgs)
        SkipEditing()
    End Sub
    Sub ResetClick(ByVal sender As Object, ByVal e As EventArgs)


        ' Clears the nodes but leaves editing active. For a closed path, the IsClosedPath setter
        ' already redraws while _Points is empty, so only the leftover circles need removing.
        Points.Clear()

        If IsClosedPath Then
            IsClosedPath = False
            ResetVisuals()
        Else
            ' ResetVisuals redraws only the circles, so the stroke is cleared separately here.
            ResetVisuals()
            RefreshGeometry()

        End If


    End Sub

    Private Sub EditorTransformer_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles OpenClosePath.CheckedChanged
        ' The toggle drives IsClosedPath, whose setter redraws the path.
        IsClosedPath = OpenClosePath.Checked
    End Sub

    ''' <summary>
    ''' Assigning rewires both WithEvents fields, _Editor and MEditor. With Nothing,
    ''' GetTransformedNodes returns an empty list.
    ''' </summary>
    Public Property Editor As RR
        Get
            Return _Editor
        End Get
        Set(value As RR)
            _Editor = value
            If _Editor IsNot Nothing Then
                MEditor = _Editor.Editor
            Else
                MEditor = Nothing
            End If
        End Set
    End Property
    Private Sub _Editor_Transformed(ByVal sender As Object, ByVal e As EventArgs) Handles _Editor.Transformed
        ' Node positions on screen come from the renderer's transform, so circles and stroke are
        ' recomputed when it changes. This is skipped while the control is hidden.
        If IsVisible Then
            RefreshVisuals()
            RefreshGeometry()
        End If

    End Sub
    ReadOnly Property Points As List(Of PathNode)
        Get
            Return _Points
        End Get
    End Property
    ''' <summary>
    ''' Nothing clears the nodes, the circles and the drawing. Otherwise the list is copied, the
    ''' circles are rebuilt to match the new count, and then the stroke is redrawn.
    ''' </summary>
    Friend Sub SetPoints(ByVal value As List(Of PathNode))
        _Points.Clear()
        If value Is Nothing Then
            PrePoints.Children.Clear()
            PostPoints.Children.Clear()
            PointsLevel.Children.Clear()
            _Geometry.Clear()
            DG.Children.Clear()
            Exit Sub
        End If
        _Points.AddRange(value)
        ResetVisuals()
        RefreshGeometry()

    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        ' DG is drawn by reference, so when RefreshGeometry later reopens the DrawingGroup, the
        ' display follows without another OnRender call.
        drawingContext.DrawDrawing(DG)
    End Sub
    Property IsClosedPath As Boolean
        Get
            Return _IsClosedPath
        End Get
        Set(value As Boolean)
            ' The early exit avoids redundant redraws. A real change redraws because closing adds
            ' the last-to-first segment and changes which wrap-around handles show.
            If _IsClosedPath = value Then Exit Property
            _IsClosedPath = value
            RefreshVisuals()
            RefreshGeometry()
        End Set
    End Property
    Property RelativeCenter As Point
        Get
            Return _RelativeCenter
        End Get
        Set(value As Point)
            If _RelativeCenter = value Then
                Exit Property
            End If
            _RelativeCenter = value
        End Set
    End Property

    Property Rotation As Point
        Get
            Return _Rotation
        End Get
        Set(value As Point)
            If _Rotation = value Then
                Exit Property
            End If
            _Rotation = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds every circle from _Points, one per layer per node, mapping each stored point from
    ''' renderer to Grid coordinates. Any change to the node count made outside InsertPoint and
    ''' RemovePoint needs this, because RefreshVisuals indexes the layers by node index.
    ''' </summary>
    Sub ResetVisuals()
        PointsLevel.Children.Clear()
        PrePoints.Children.Clear()
        PostPoints.Children.Clear()
        Dim pa As PathNode
        With _Editor.Renderer.TransformToVisual(Grid)
            For i = 0 To _Points.Count - 1 Step 1
                pa = New PathNode(.Transform(_Points(i).Point), .Transform(_Points(i).PrePoint), .Transform(_Points(i).PostPoint), _Points(i).NodeType)
                PrePoints.Children.Add(GetPreEllipse(pa.PrePoint))
                PostPoints.Children.Add(GetPostEllipse(pa.PostPoint))
                PointsLevel.Children.Add(GetPointEllipse(pa.Point))
            Next
        End With
        RefreshVisuals()
    End Sub
    ''' <summary>
    ''' Moves the existing circles to their current transformed positions and shows only the handles
    ''' that GetPointRaysVisibility allows. It creates no circles, so each layer must already hold
    ''' one per node.
    ''' </summary>
    Sub RefreshVisuals()

        ' Re-clamps the selection after the node count changes. When the value really changes, the
        ' setter calls back into this method once, and the repeated assignment there exits early.
        SelectedIndex = SelectedIndex
        Dim pa As PathNode
        With _Editor.Renderer.TransformToVisual(Grid)
            For i = 0 To _Points.Count - 1 Step 1
                pa = New PathNode(.Transform(_Points(i).Point), .Transform(_Points(i).PrePoint), .Transform(_Points(i).PostPoint), _Points(i).NodeType)
                ' Subtracting 5 centers the 10 by 10 circle on its point. For example, a point
                ' mapped to (100, 40) puts the circle's corner at (95, 35).
                DirectCast(PrePoints.Children(i), WPFControls.Controls.DrawingUI).Location = New Point(pa.PrePoint.X - 5, pa.PrePoint.Y - 5)
                DirectCast(PointsLevel.Children(i), WPFControls.Controls.DrawingUI).Location = New Point(pa.Point.X - 5, pa.Point.Y - 5)
                DirectCast(PostPoints.Children(i), WPFControls.Controls.DrawingUI).Location = New Point(pa.PostPoint.X - 5, pa.PostPoint.Y - 5)


                Dim vis() As Boolean = GetPointRaysVisibility(i)
                PrePoints.Children(i).Visibility = If(vis(0), Visibility.Visible, Visibility.Collapsed)
                PostPoints.Children(i).Visibility = If(vis(1), Visibility.Visible, Visibility.Collapsed)

            Next
        End With
    End Sub

    ''' <summary>
    ''' Returns {pre visible, post visible} for one node. A break node shows neither handle, and the
    ''' selected node shows both. The node after the selection shows its pre handle and the node
    ''' before it shows its post handle, the handles that shape the segments touching the selection.
    ''' On a closed path the ends are also neighbors: with 5 nodes and node 4 selected, node 0 shows
    ''' its pre handle.
    ''' </summary>
    Function GetPointRaysVisibility(ByVal index As Integer) As Boolean()
        Dim previs, postvis As Boolean
        Dim dex As Integer
        Dim pa As PathNode = Points(index)
        dex = index
        If pa.NodeType = PathNodeType.BreakPoint Then
            previs = False
            postvis = False
        ElseIf dex = SelectedIndex Then
            If IsClosedPath Then
                previs = True
                postvis = True
            ElseIf dex = Points.Count - 1 Then
                previs = True
                postvis = True
            ElseIf dex = 0 Then
                previs = True
                postvis = True
            Else
                previs = True
                postvis = True
            End If
        ElseIf dex = SelectedIndex + 1 Then
            previs = True
            postvis = False

        ElseIf dex = SelectedIndex - 1 Then
            previs = False
            postvis = True
        Else
            If IsClosedPath Then
                If dex = 0 AndAlso SelectedIndex = Points.Count - 1 Then
                    previs = True
                    postvis = False
                ElseIf dex = Points.Count - 1 AndAlso SelectedIndex = 0 Then
                    previs = False
                    postvis = True
                Else
                    previs = False
                    postvis = False
                End If
            Else
                previs = False
                postvis = False
            End If
        End If

        Return {previs, postvis}
    End Function

    Sub InsertPoint(ByVal index As Integer, ByVal pt As Point, ByVal type As PathNodeType)


        ' An index equal to Count appends. Anything larger throws.
        If _Points.Count < index Then Throw New Exception("index must be less than or equal to count")

        Dim pa As PathNode
        Dim point As Point
        With _Editor.Renderer.TransformToVisual(Grid)

            point = .Transform(pt)
            ' The new node's point and both handles all sit at pt, in renderer coordinates, so
            ' both of its segments start out with collapsed handles at this end.
            _Points.Insert(index, New PathNode(pt, pt, pt, type))
            pa = New PathNode(point, point, point, type)
            PrePoints.Children.Insert(index, GetPreEllipse(pa.PrePoint))
            PostPoints.Children.Insert(index, GetPostEllipse(pa.PostPoint))
            PointsLevel.Children.Insert(index, GetPointEllipse(pa.Point))

            ' The selection keeps its index unless that index falls out of range; with no nodes,
            ' -1 clamps to 0 and the first node becomes selected. The setter redraws only when the
            ' index changes, so callers refresh afterwards.
            SelectedIndex = SelectedIndex
        End With
    End Sub
    Sub AddPoint(ByVal pt As Point, ByVal type As PathNodeType)

        InsertPoint(_Points.Count, pt, type)
        SelectedIndex = SelectedIndex

    End Sub
    Sub RemovePoint(ByVal index As Integer)
        ' Removes the node and its three circles at the same index, keeping the layers aligned.
        ' Removing the last of 4 nodes while node 3 is selected moves the selection to 2 on the
        ' next line.
        _Points.RemoveAt(index)
        PrePoints.Children.RemoveAt(index)
        PostPoints.Children.RemoveAt(index)
        PointsLevel.Children.RemoveAt(index)
        SelectedIndex = SelectedIndex

    End Sub
    Property SelectedIndex As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            ' Clamping 0 against Count - 1 leaves -1 when there are no nodes, because the second
            ' check lowers 0 to -1.
            If value < 0 Then value = 0
            If value > Points.Count - 1 Then value = Points.Count - 1
            If _SelectedIndex = value Then Exit Property
            _SelectedIndex = value
            'Refresh Points
            For i = 0 To PointsLevel.Children.Count - 1 Step 1
                If i = _SelectedIndex Then
                    ' Child 1 of each node circle's DrawingGroup is its inner fill, set gray for
                    ' the selected node and white for all others.
                    DirectCast(DirectCast(PointsLevel.Children(i), WPFControls.Controls.DrawingUI).DG.Children(1), GeometryDrawing).Brush = Brushes.Gray
                Else
                    DirectCast(DirectCast(PointsLevel.Children(i), WPFControls.Controls.DrawingUI).DG.Children(1), GeometryDrawing).Brush = Brushes.White
                End If
            Next
            ' Handle visibility depends on the selection, so both the circles and the rays are
            ' redrawn.
            RefreshVisuals()
            RefreshGeometry()

        End Set
    End Property


    ''' <summary>
    ''' Rebuilds the stroke and handle rays in this control's coordinates. Each segment from node i
    ''' to node i+1 is flattened into a polyline by Math2D.GetBezierPoints4 from node i's point and
    ''' post handle and node i+1's pre handle and point. It does nothing while hidden; the size and
    ''' transform handlers call it again once the control is shown.
    ''' </summary>
    Sub RefreshGeometry()
        If Me.IsVisible = False Then Exit Sub
        _Geometry.Clear()
        DG.Children.Clear()
        Dim nodes As List(Of PathNode) = GetTransformedNodes()
        If nodes.Count = 0 Then
            _Geometry.Clear()
            Exit Sub
        End If
        Dim context As StreamGeometryContext = _Geometry.Open
        ' The figure is neither filled nor closed. The closing segment is added below as an
        ' explicit curve like the others.
        context.BeginFigure(nodes(0).Point, False, False)

        For i = 0 To nodes.Count - 2 Step 1
            context.PolyLineTo(Math2D.GetBezierPoints4(nodes(i).Point, nodes(i).PostPoint, nodes(i + 1).PrePoint, nodes(i + 1).Point, 25, False), True, True)
        Next

        ' Closing needs more than two nodes, so a two-node path never gets a return segment.
        If IsClosedPath AndAlso Points.Count > 2 Then
            context.PolyLineTo(Math2D.GetBezierPoints4(nodes(nodes.Count - 1).Point, nodes(nodes.Count - 1).PostPoint, nodes(0).PrePoint, nodes(0).Point, 25, False), True, True)

        End If
        context.Close()


        Dim dc As DrawingContext = DG.Open
        dc.DrawGeometry(Nothing, New Pen(Brushes.Blue, 1), _Geometry)
        ' The rays use a translucent gray pen with alpha 100, kept apart from the blue path
        ' stroke.
        Dim pen As Pen = New Pen(New SolidColorBrush(Color.FromArgb(100, 128, 128, 128)), 1)
        Dim Prepoint, Postpoint As Point
        Dim perays As Boolean()
        For i = 0 To _Points.Count - 1
            perays = GetPointRaysVisibility(i)
            If perays(0) Then
                ' Each ray runs from the node toward its handle but is cut 5 short, the circle's
                ' radius, so it ends at the circle's edge. A handle 20 away gets a ray 15 long,
                ' and Math.Max keeps the length at 0 when the handle is closer than 5.
                Prepoint = Math2D.GetPointAt(nodes(i).Point, Math.Max(0, Math2D.GetDistance(nodes(i).Point, nodes(i).PrePoint) - 5), nodes(i).PrePoint)
                dc.DrawLine(pen, nodes(i).Point, Prepoint)
            End If
            If perays(1) Then
                Postpoint = Math2D.GetPointAt(nodes(i).Point, Math.Max(0, Math2D.GetDistance(nodes(i).Point, nodes(i).PostPoint) - 5), nodes(i).PostPoint)
                dc.DrawLine(pen, nodes(i).Point, Postpoint)
            End If
        Next


        dc.Close()
    End Sub
    ''' <summary>
    ''' Clears the nodes, circles, snapshot and drawing. It opens the path by writing _IsClosedPath
    ''' directly, which skips the setter's redraw. It raises no event and leaves the editing flag
    ''' unchanged.
    ''' </summary>
    Public Sub Reset()
        _DataBeforeEditing = New List(Of PathNode)
        _Points.Clear()
        PrePoints.Children.Clear()
        PostPoints.Children.Clear()
        PointsLevel.Children.Clear()
        _IsClosedPath = False
        OpenClosePath.SetChecked(False)
        _Geometry.Clear()
        DG.Children.Clear()
    End Sub
    Public ReadOnly Property Editing As Boolean
        Get
            Return _Editing
        End Get
    End Property
    ''' <summary>
    ''' Does nothing when already editing. Otherwise it copies the current nodes into
    ''' _DataBeforeEditing, syncs the toggle with IsClosedPath, disables MEditor's input and raises
    ''' OnStartEditing. MEditor must already be set through the Editor property.
    ''' </summary>
    Public Sub StartEditing()
        If _Editing Then Exit Sub
        _DataBeforeEditing = New List(Of PathNode)
        For i = 0 To _Points.Count - 1 Step 1
            _DataBeforeEditing.Add(_Points(i))
        Next
        _Editing = True
        OpenClosePath.SetChecked(IsClosedPath)
        MEditor.DisableEditorInput(Nothing)
        RaiseEvent OnStartEditing(Me, Nothing)
    End Sub
    Public Sub StartNewEditing()
        ' Unlike StartEditing, this throws when already editing, and it starts from an empty path
        ' via Reset.
        If _Editing Then Throw New Exception
        Reset()
        _Editing = True
        MEditor.DisableEditorInput(Nothing)
        RaiseEvent OnStartEditing(Me, Nothing)
    End Sub
    Public Sub CompleteEditing()
        ' Throws when not editing, so handlers check Editing first. SkipEditing instead returns
        ' quietly and raises OnSkipEditing rather than OnCompleteEditing.
        If _Editing = False Then Throw New Exception
        MEditor.EnableEditorInput()
        _Editing = False
        RaiseEvent OnCompleteEditing(Me, Nothing)
    End Sub
    Public Sub SkipEditing()
        If _Editing = False Then Exit Sub
        _Editing = False
        MEditor.EnableEditorInput()
        RaiseEvent OnSkipEditing(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Builds a pre-handle circle: a gray 10 by 10 ring over which a white 8 by 8 fill is drawn as
    ''' DrawingGroup child 1. The Tag string tells the shared mouse handlers which layer to search
    ''' for the circle's index. It starts at 0.4 opacity and brightens while hovered.
    ''' </summary>
    Friend Function GetPreEllipse(ByVal point As Point) As WPFControls.Controls.MetroUI
        Dim pa As New WPFControls.Controls.DrawingUI
        pa.DG.Children.Add(New GeometryDrawing(Brushes.Gray, Nothing, New EllipseGeometry(New Rect(0, 0, 10, 10))))
        pa.DG.Children.Add(New GeometryDrawing(Brushes.White, Nothing, New EllipseGeometry(New Rect(1, 1, 8, 8))))
        pa.Location = New Point(point.X - 5, point.Y - 5)
        pa.Opacity = 0.4
        pa.Cursor = Cursors.SizeAll

        pa.Tag = "Pre"

        AddHandler pa.MouseEnter, AddressOf Pre_Post_Point_MouseEnter
        AddHandler pa.MouseLeave, AddressOf Pre_Post_Point_MouseLeave
        AddHandler pa.MouseDown, AddressOf Item_MouseDown
        AddHandler pa.MouseUp, AddressOf Item_MouseUp
        AddHandler pa.MouseMove, AddressOf Item_MouseMove
        AddHandler pa.IsMouseCapturedChanged, AddressOf Item_IsMouseCapturedChanged
        AddHandler pa.MouseDoubleClick, AddressOf Item_MousedoubleClick


        Return pa
    End Function

    ''' <summary>
    ''' Same as GetPreEllipse except for its Tag, which sends the shared handlers to PostPoints.
    ''' </summary>
    Friend Function GetPostEllipse(ByVal point As Point) As WPFControls.Controls.MetroUI
        Dim pa As New WPFControls.Controls.DrawingUI
        pa.DG.Children.Add(New GeometryDrawing(Brushes.Gray, Nothing, New EllipseGeometry(New Rect(0, 0, 10, 10))))
        pa.DG.Children.Add(New GeometryDrawing(Brushes.White, Nothing, New EllipseGeometry(New Rect(1, 1, 8, 8))))
        pa.Location = New Point(point.X - 5, point.Y - 5)
        pa.Opacity = 0.4
        pa.Cursor = Cursors.SizeAll

        pa.Tag = "Post"
        AddHandler pa.MouseEnter, AddressOf Pre_Post_Point_MouseEnter
        AddHandler pa.MouseLeave, AddressOf Pre_Post_Point_MouseLeave
        AddHandler pa.MouseDown, AddressOf Item_MouseDown
        AddHandler pa.MouseUp, AddressOf Item_MouseUp
        AddHandler pa.MouseMove, AddressOf Item_MouseMove
        AddHandler pa.IsMouseCapturedChanged, AddressOf Item_IsMouseCapturedChanged
        AddHandler pa.MouseDoubleClick, AddressOf Item_MousedoubleClick
        Return pa
    End Function

    ''' <summary>
    ''' A node circle has a black ring and full opacity and is tagged Point.
    ''' Pre_Post_Point_MouseLeave leaves circles in PointsLevel opaque.
    ''' </summary>
    Friend Function GetPointEllipse(ByVal point As Point) As WPFControls.Controls.MetroUI
        Dim pa As New WPFControls.Controls.DrawingUI
        pa.DG.Children.Add(New GeometryDrawing(Brushes.Black, Nothing, New EllipseGeometry(New Rect(0, 0, 10, 10))))
        pa.DG.Children.Add(New GeometryDrawing(Brushes.White, Nothing, New EllipseGeometry(New Rect(1, 1, 8, 8))))
        pa.Location = New Point(point.X - 5, point.Y - 5)
        pa.Opacity = 1
        pa.Cursor = Cursors.SizeAll
        pa.Tag = "Point"

        AddHandler pa.MouseEnter, AddressOf Pre_Post_Point_MouseEnter
        AddHandler pa.MouseLeave, AddressOf Pre_Post_Point_MouseLeave
        AddHandler pa.MouseDown, AddressOf Item_MouseDown
        AddHandler pa.MouseUp, AddressOf Item_MouseUp
        AddHandler pa.MouseMove, AddressOf Item_MouseMove
        AddHandler pa.IsMouseCapturedChanged, AddressOf Item_IsMouseCapturedChanged
        AddHandler pa.MouseDoubleClick, AddressOf Item_MousedoubleClick
        Return pa
    End Function

    Friend Sub Pre_Post_Point_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        DirectCast(sender, WPFControls.Controls.DrawingUI).Opacity = 1
    End Sub
    Friend Sub Pre_Post_Point_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' Only handle circles fade back to 0.4; node circles, found in PointsLevel, stay fully
        ' opaque.
        If PointsLevel.Children.Contains(sender) = False Then DirectCast(sender, WPFControls.Controls.DrawingUI).Opacity = 0.4
    End Sub
    ''' <summary>
    ''' The mouse position inside the pressed circle at press time. Item_MouseMove moves the circle
    ''' by how far the mouse has moved from this offset.
    ''' </summary>
    Private p As Point
    ''' <summary>
    ''' A left press selects the circle's node and captures the mouse for dragging. A quick press on
    ''' the last node instead finishes editing.
    ''' </summary>
    Friend Sub Item_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim pui As WPFControls.Controls.DrawingUI = sender
        Dim dex As Integer
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(pui)
            If pui.Tag = "Pre" Then
                dex = PrePoints.Children.IndexOf(pui)
            ElseIf pui.Tag = "Post" Then
                dex = PostPoints.Children.IndexOf(pui)
            ElseIf pui.Tag = "Point" Then
                dex = PointsLevel.Children.IndexOf(pui)
                If dex = Points.Count - 1 Then
                    ' Compares against the time of the canvas press that last added a node, so
                    ' clicking the new last node within 200 ms ends editing. The mask keeps the
                    ' difference correct across TickCount wrapping: if ticks went from
                    ' Int32.MaxValue - 50 to Int32.MinValue + 49, the masked difference is 100.
                    If ((CLng(Environment.TickCount) - _LastClickTime) And &H7FFFFFFFL) < 200 Then
                        e.Handled = True
                        CompleteEditing()
                        Exit Sub
                    End If
                End If
            End If
            SelectedIndex = dex
            pui.CaptureMouse()
            ' Marking the press handled keeps it from reaching the canvas handler, which would
            ' otherwise add a node.
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' While dragging a captured circle, it moves with the mouse and the matching node point or
    ''' handle is written back in renderer coordinates, applying the node type's handle rules.
    ''' </summary>
    Friend Sub Item_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim pui As WPFControls.Controls.DrawingUI = sender
        Dim dex As Integer
        If e.LeftButton = MouseButtonState.Pressed AndAlso pui.IsMouseCaptured Then
            Dim pt As Point = e.GetPosition(pui)
            pui.Location += (pt - p)
            ' UpdateLayout makes the transform below reflect the circle's new Location.
            pui.UpdateLayout()

            With pui.TransformToVisual(_Editor.Renderer)
                Dim point, center As Point
                Dim oldcenter As PathNode
                ' (5, 5) is the circle's center in its own coordinates, so transforming it gives
                ' the dragged position in renderer space.
                Dim anchor As New Point(5, 5)
                If pui.Tag = "Pre" Then
                    dex = PrePoints.Children.IndexOf(pui)
                    Points(dex) = Points(dex).SetPrePoint(.Transform(anchor))


                    ' A straight node mirrors the post handle at the same distance and opposite
                    ' angle: a pre handle 10 to the left puts the post handle 10 to the right. A
                    ' smooth node only realigns the post handle's direction and keeps its own
                    ' length, so a post handle 30 away stays 30 away. Corner and break nodes leave
                    ' the other handle alone.
                    Select Case Points(dex).NodeType
                        Case PathNodeType.StraightPoint
                            Dim d1, d2 As Double

                            d1 = Math2D.GetDistance(Points(dex).Point, Points(dex).PrePoint)
                            d2 = Math2D.GetAngle(Points(dex).Point, Points(dex).PrePoint)
                            Points(dex) = Points(dex).SetPostPoint(Math2D.GetPointAt(Points(dex).Point, d1, d2 + 180))
                        Case PathNodeType.SmoothPoint
                            Dim d1, d2 As Double

                            d1 = Math2D.GetDistance(Points(dex).Point, Points(dex).PostPoint)
                            d2 = Math2D.GetAngle(Points(dex).Point, Points(dex).PrePoint)
                            Points(dex) = Points(dex).SetPostPoint(Math2D.GetPointAt(Points(dex).Point, d1, d2 + 180))
                        Case PathNodeType.Corner
                        Case PathNodeType.BreakPoint
                    End Select

                ElseIf pui.Tag = "Post" Then
                    dex = PostPoints.Children.IndexOf(pui)
                    Points(dex) = Points(dex).SetPostPoint(.Transform(anchor))

                    ' Mirror of the pre-handle case, with the pre handle following the dragged
                    ' post handle.
                    Select Case Points(dex).NodeType
                        Case PathNodeType.StraightPoint
                            Dim d1, d2 As Double

                            d1 = Math2D.GetDistance(Points(dex).Point, Points(dex).PostPoint)
                            d2 = Math2D.GetAngle(Points(dex).Point, Points(dex).PostPoint)
                            Points(dex) = Points(dex).SetPrePoint(Math2D.GetPointAt(Points(dex).Point, d1, d2 + 180))
                        Case PathNodeType.SmoothPoint
                            Dim d1, d2 As Double

                            d1 = Math2D.GetDistance(Points(dex).Point, Points(dex).PrePoint)
                            d2 = Math2D.GetAngle(Points(dex).Point, Points(dex).PostPoint)
                            Points(dex) = Points(dex).SetPrePoint(Math2D.GetPointAt(Points(dex).Point, d1, d2 + 180))
                        Case PathNodeType.Corner
                        Case PathNodeType.BreakPoint
                    End Select
                ElseIf pui.Tag = "Point" Then
                    dex = PointsLevel.Children.IndexOf(pui)
                    ' The node's handle circles move by the same screen delta as the node circle.
                    DirectCast(PrePoints.Children(dex), WPFControls.Controls.DrawingUI).Location += (pt - p)
                    DirectCast(PostPoints.Children(dex), WPFControls.Controls.DrawingUI).Location += (pt - p)
                    point = .Transform(anchor)

                    ' center is the node's offset in renderer space. Adding it to all three points
                    ' keeps the handles in the same place relative to the moved node.
                    center = New Point(point.X - Points(dex).Point.X, point.Y - Points(dex).Point.Y)
                    oldcenter = Points(dex)
                    Dim newpoint As Point = New Point(oldcenter.Point.X + center.X, oldcenter.Point.Y + center.Y)
                    Dim newprepoint As Point = New Point(oldcenter.PrePoint.X + center.X, oldcenter.PrePoint.Y + center.Y)
                    Dim newpostpoint As Point = New Point(oldcenter.PostPoint.X + center.X, oldcenter.PostPoint.Y + center.Y)
                    Dim pa As New PathNode(newpoint, newprepoint, newpostpoint, oldcenter.NodeType)
                    Points(dex) = pa
                End If

            End With


            RefreshVisuals()
            RefreshGeometry()
            e.Handled = True
        End If
    End Sub
    Friend Sub Item_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim pui As WPFControls.Controls.DrawingUI = sender
        Dim dex As Integer
        Dim pa As PathNode
        ' A left release ends a drag. A right release on an uncaptured node circle selects that
        ' node and opens PointMenu at the mouse.
        If e.ChangedButton = MouseButton.Left AndAlso pui.IsMouseCaptured Then
            pui.ReleaseMouseCapture()

            e.Handled = True
        ElseIf e.ChangedButton = MouseButton.Right AndAlso Not pui.IsMouseCaptured AndAlso pui.Tag = "Point" Then
            dex = PointsLevel.Children.IndexOf(pui)
            If dex > -1 Then
                SelectedIndex = dex
                pa = Points(dex)
                ' Exactly one type item ends up checked, matching the node's current type.
                If pa.NodeType = PathNodeType.SmoothPoint Then PointSmooth.IsChecked = True Else PointSmooth.IsChecked = False
                pa = Points(dex)
                If pa.NodeType = PathNodeType.BreakPoint Then PointBreak.IsChecked = True Else PointBreak.IsChecked = False
                pa = Points(dex)
                If pa.NodeType = PathNodeType.Corner Then PointCorner.IsChecked = True Else PointCorner.IsChecked = False
                pa = Points(dex)
                If pa.NodeType = PathNodeType.StraightPoint Then PointStraight.IsChecked = True Else PointStraight.IsChecked = False
                PointMenu.Placement = Primitives.PlacementMode.MousePoint
                PointMenu.IsOpen = True
            End If

        End If
    End Sub
    Friend Sub Item_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Double-clicking any circle of a node, whether node or handle, removes that whole node.
    ''' </summary>
    Friend Sub Item_MousedoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim pui As WPFControls.Controls.DrawingUI = sender
        Dim dex As Integer
        If e.ChangedButton = MouseButton.Left AndAlso e.ClickCount = 2 Then

            If pui.Tag = "Pre" Then
                dex = PrePoints.Children.IndexOf(pui)
                RemovePoint(dex)
            ElseIf pui.Tag = "Post" Then
                dex = PostPoints.Children.IndexOf(pui)
                RemovePoint(dex)
            ElseIf pui.Tag = "Point" Then
                dex = PointsLevel.Children.IndexOf(pui)

                RemovePoint(dex)
            End If
            RefreshVisuals()
            RefreshGeometry()
        End If
    End Sub

    ''' <summary>
    ''' Returns the index i of the first segment, from node i to node i+1, whose stroke passes
    ''' within the hit pen's reach of point, given in this control's coordinates. The closing
    ''' segment of a closed path returns Count - 1. Returns -1 when nothing is hit.
    ''' </summary>
    Public Function IndexOfcontainedStroke(ByVal point As Point) As Integer

        Dim index As Integer = -1
        ' A quick test on the whole path. If the path is missed, no segment is tested.
        If _Geometry.StrokeContains(HitTestPen, point, 0.00001, ToleranceType.Absolute) = False Then
            Return index
        End If
        Dim pg As New PathGeometry
        Dim pf As PathFigure
        Dim psg As PolyLineSegment
        pg.Figures.Add(New PathFigure)
        With pg.Figures(0).Segments
            .Add(New PolyLineSegment With {.IsStroked = True, .IsSmoothJoin = True})
        End With
        pf = pg.Figures(0)
        psg = DirectCast(pg.Figures(0).Segments(0), PolyLineSegment)
        Dim nods As List(Of PathNode) = GetTransformedNodes()
        Dim pntcoll As New PointCollection
        ' One figure and one segment are reused, and each segment is rebuilt with the same
        ' flattening as RefreshGeometry so that hits match the drawn curve.
        For i = 0 To nods.Count - 2

            pf.StartPoint = nods(i).Point
            psg.Points = New PointCollection(Math2D.GetBezierPoints4(nods(i).Point, nods(i).PostPoint, nods(i + 1).PrePoint, nods(i + 1).Point, 25, False))
            If pg.StrokeContains(HitTestPen, point, 0.00001, ToleranceType.Absolute) Then
                Return i
            End If
        Next
        If IsClosedPath AndAlso Points.Count > 2 Then
            pf.StartPoint = nods(nods.Count - 1).Point
            psg.Points = New PointCollection(Math2D.GetBezierPoints4(nods(nods.Count - 1).Point, nods(nods.Count - 1).PostPoint, nods(0).PrePoint, nods(0).Point, 25, False))
            If pg.StrokeContains(HitTestPen, point, 0.00001, ToleranceType.Absolute) Then
                Return nods.Count - 1
            End If
        End If
        Return index


    End Function

    ''' <summary>
    ''' Maps the stored nodes from renderer coordinates into this control's coordinates, the space
    ''' of _Geometry and of the mouse positions in the hit tests.
    ''' </summary>
    Public Function GetTransformedNodes() As List(Of PathNode)
        Dim nodes As New List(Of PathNode)
        If _Editor Is Nothing Then
            Return nodes
        End If
        With _Editor.Renderer.TransformToVisual(Me)

            For i = 0 To _Points.Count - 1 Step 1
                nodes.Add(New PathNode(.Transform(_Points(i).Point), .Transform(_Points(i).PrePoint), .Transform(_Points(i).PostPoint), _Points(i).NodeType))
            Next
        End With
        Return nodes
    End Function

    Private Sub PathEditor_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Hiding the control while editing completes the edit.
        If e.NewValue = False Then
            If Editing Then
                CompleteEditing()
            End If

        End If
    End Sub

    Private Sub PathAnimationEditor_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' A size change can move the Grid relative to the renderer, so circles and stroke are
        ' recomputed.
        If Me.IsVisible = False Then Exit Sub
        RefreshVisuals()
        RefreshGeometry()
    End Sub

    ''' <summary>
    ''' While editing, a left press on a segment puts a node there; elsewhere it adds a node at the
    ''' end of an open path, and the drag that follows shapes its handles.
    ''' </summary>
    Private Sub PathAnimationVisual_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If Not Editing OrElse e.ChangedButton <> MouseButton.Left Then Exit Sub
        ' The node is stored in renderer coordinates, while the hit test uses this control's
        ' coordinates, where _Geometry was built.
        Dim pt As Point = e.GetPosition(_Editor.Renderer)
        Dim index As Integer = IndexOfcontainedStroke(e.GetPosition(Me))
        If index > -1 Then
            ' Inserting at index + 1 puts the node between the two nodes of the segment that was
            ' hit. For a closed path's closing segment, that index is Count, an append.
            InsertPoint(index + 1, pt, PathNodeType.SmoothPoint)
        ElseIf Not IsClosedPath Then
            AddPoint(pt, PathNodeType.SmoothPoint)
            ' Capturing the mouse makes the following drag shape the new node's handles in
            ' PathAnimationVisual_MouseMove.
            Me.CaptureMouse()
        End If
        ' Read by Item_MouseDown to detect a quick click on the newly added node.
        _LastClickTime = Environment.TickCount
        RefreshVisuals()
        RefreshGeometry()
        e.Handled = True
    End Sub

    Private Sub PathAnimationVisual_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' While the canvas holds the capture after adding a node, the last node's post handle
        ' follows the mouse and its pre handle is derived from the node and that post handle.
        If e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            _Points(_Points.Count - 1) = _Points(_Points.Count - 1).SetPostPoint(e.GetPosition(_Editor.Renderer))
            _Points(_Points.Count - 1) = _Points(_Points.Count - 1).SetPrePoint(Math2D.GetPointAt(_Points(_Points.Count - 1).Point, _Points(_Points.Count - 1).PostPoint, -1))
            RefreshVisuals()
            RefreshGeometry()
            e.Handled = True
        Else
            ' When not dragging, the cursor shows whether a press would insert on the stroke or
            ' add a node elsewhere.
            Dim index As Integer = IndexOfcontainedStroke(e.GetPosition(Me))
            If index = -1 Then
                Me.Cursor = Cursors.Pen
            Else
                Me.Cursor = Cursors.SizeAll
            End If
        End If
    End Sub

    Private Sub PathAnimationVisual_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' Finishes the press-and-drag that added a node, closing the path if it ended near the
        ' first node.
        If Me.IsMouseCaptured AndAlso e.ChangedButton = MouseButton.Left Then


            ' The pre handle still equals the node when no drag moved it, so a plain click makes a
            ' break node with no handles.
            If _Points(_Points.Count - 1).PrePoint = _Points(_Points.Count - 1).Point Then
                _Points(_Points.Count - 1) = _Points(_Points.Count - 1).SetNodeType(PathNodeType.BreakPoint)
                RefreshVisuals()


                If Points.Count > 3 Then
                    Dim pt1, pt2 As Point
                    Dim tform As GeneralTransform = _Editor.Renderer.TransformToVisual(Me)
                    pt1 = _Points(_Points.Count - 1).Point
                    pt2 = _Points(0).Point
                    pt1 = tform.Transform(pt1)
                    pt2 = tform.Transform(pt2)
                    Dim maxdistance As Integer = 10
                    ' With more than 3 nodes, ending within 10 pixels of the first node in both x
                    ' and y closes the path. The duplicate end node is removed and editing
                    ' completes.
                    If Not IsClosedPath AndAlso pt1.X > pt2.X - maxdistance AndAlso pt1.X < pt2.X + maxdistance AndAlso pt1.Y > pt2.Y - maxdistance AndAlso pt1.Y < pt2.Y + maxdistance Then
                        RemovePoint(_Points.Count - 1)
                        ' Puts the first node's pre handle 30% of the way toward the new last
                        ' node. With the first node at (0, 0) and the last at (100, 50), the pre
                        ' handle goes to (30, 15).
                        _Points(0) = _Points(0).SetPrePoint(New Point(_Points(0).Point.X + (_Points(_Points.Count - 1).Point.X - _Points(0).Point.X) * 0.3, _Points(0).Point.Y + (_Points(_Points.Count - 1).Point.Y - _Points(0).Point.Y) * 0.3))
                        IsClosedPath = True
                        CompleteEditing()
                    End If
                End If
            End If
            Me.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub


    Private Sub MEditor_NotifyEditorInput(sender As Object, e As System.EventArgs) Handles MEditor.NotifyEditorInput
        ' Input reaching the underlying editor ends the edit, as if Ok had been pressed.
        If Editing Then CompleteEditing()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As System.EventArgs) Handles OkButton.Click
        If Editing Then CompleteEditing()
    End Sub

    ''' <summary>
    ''' Pen for stroke hit tests. With thickness 5, points within about 2.5 of the flattened stroke
    ''' count as hits.
    ''' </summary>
    Dim HitTestPen As New Pen(Brushes.Black, 5)
    ''' <summary>
    ''' Environment.TickCount at the last canvas press while editing.
    ''' </summary>
    Friend _LastClickTime As Integer

    Private Sub PointMenu_Closed(sender As Object, e As System.Windows.RoutedEventArgs) Handles PointMenu.Closed

    End Sub

    Private Sub PointSmooth_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles PointSmooth.Click
        ' The menu acts on SelectedIndex, which the right-click that opened it had set.
        _Points(SelectedIndex) = _Points(SelectedIndex).SetNodeType(PathNodeType.SmoothPoint)
        RefreshVisuals()
        RefreshGeometry()
    End Sub

    Private Sub PointStraight_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles PointStraight.Click
        _Points(SelectedIndex) = _Points(SelectedIndex).SetNodeType(PathNodeType.StraightPoint)
        RefreshVisuals()
        RefreshGeometry()
    End Sub

    Private Sub PointCorner_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles PointCorner.Click
        _Points(SelectedIndex) = _Points(SelectedIndex).SetNodeType(PathNodeType.Corner)
        RefreshVisuals()
        RefreshGeometry()
    End Sub

    Private Sub PointBreak_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles PointBreak.Click
        Dim pa As PathNode = _Points(SelectedIndex)
        ' Turning a node into a break also collapses both of its handles onto the node.
        _Points(SelectedIndex) = New PathNode(_Points(SelectedIndex).Point, _Points(SelectedIndex).Point, _Points(SelectedIndex).Point, PathNodeType.BreakPoint)
        RefreshVisuals()
        RefreshGeometry()
    End Sub
End Class
