' An editable shape element on an editor surface that draws a path taken from shape data,
' stretched to the element's size, with a fill, a stroke and optional custom line-end caps.
' Setting the fill, stroke, shape data or editing flag, and changes in size or visibility, all
' call Refresh, which rebuilds a retained DrawingGroup that OnRender draws. The mouse handlers
' turn a press and drag into selection changes and moves, working through the editor parent.
' Stroke thickness and caps decide a margin kept around the path; vSet resizes the element about
' its center to keep that margin and can record old and new values as one undoable change. State
' round-trips through an object array (GetEditData/SetEditData) and through a stream
' (WriteEditData/ReadEditData), and each pair must keep the same field order.
Imports System.Windows

Public Class EditShape
    Inherits EditItem
    ''' <summary>
    ''' Brush built by the EditorFill setter, used as the fill in Refresh and handed out by
    ''' GetRuntimeData; Nothing draws no fill.
    ''' </summary>
    Friend FillBrush As Media.Brush
    ''' <summary>
    ''' Single pen reused by every Refresh: its Brush is replaced each time from the stroke, while
    ''' its Thickness is part of the saved state and drives the stroke margin.
    ''' </summary>
    Friend _Pen As New Media.Pen
    ''' <summary>
    ''' A nonzero value makes Refresh regenerate _ShapeData from ShapeManager at the current aspect
    ''' ratio; zero means the stored _ShapeData path is drawn as is.
    ''' </summary>
    Friend _SpecialShape As Integer
    Friend _ShapeData As ShapeData
    ''' <summary>
    ''' Retained drawing that OnRender draws; Refresh replaces its contents through Open and Close,
    ''' or clears it when there is nothing to draw.
    ''' </summary>
    Private DG As New Media.DrawingGroup
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The drawing is rebuilt when visibility changes, so it reflects the current actual size once
    ''' the element is shown.
    ''' </summary>
    Private Sub EditRect_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub
    ''' <summary>
    ''' The geometry transform, the margin offset and the gradient stroke scale all use ActualWidth
    ''' and ActualHeight, so any size change must rebuild the drawing.
    ''' </summary>
    Private Sub EditRect_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub

    ''' <summary>
    ''' Accepts Nothing, a Color, LinearBrushData, RadialBrushData or ImageBrushData. Any other
    ''' value is still stored and returned by the getter, but FillBrush keeps whatever it held
    ''' before.
    ''' </summary>
    Public Overrides Property EditorFill As Object
        Get
            Return _EditorFill
        End Get
        Set(value As Object)
            _EditorFill = value
            If _EditorFill Is Nothing Then
                FillBrush = Nothing
            ElseIf TypeOf _EditorFill Is Media.Color Then
                FillBrush = New Media.SolidColorBrush(_EditorFill)
            ElseIf TypeOf _EditorFill Is LinearBrushData Then
                Dim x As LinearBrushData = _EditorFill
                FillBrush = x.GetBrush
            ElseIf TypeOf _EditorFill Is RadialBrushData Then
                Dim x As RadialBrushData = _EditorFill
                FillBrush = x.GetBrush
            ElseIf TypeOf _EditorFill Is ImageBrushData Then
                Dim x As ImageBrushData = _EditorFill
                ' Image opacity is stored as a percentage, so a stored 75 gives a brush opacity of
                ' 0.75.
                Dim ib As New Media.ImageBrush(x.GetEditedImage)
                ib.Opacity = CType(_EditorFill, ImageBrushData).Opacity / 100
                FillBrush = ib
            Else
            End If
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Only the raw stroke value is stored here; GetStrokeBrush turns it into a brush on each
    ''' Refresh, so every refresh gives the pen a new brush object.
    ''' </summary>
    Public Overrides Property EditorStroke As Object
        Get
            Return _EditorStroke
        End Get
        Set(value As Object)
            _EditorStroke = value
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Same conversion rules as the fill setter, but the result is returned instead of stored. An
    ''' unrecognised stroke type gives Nothing, which leaves both the pen and the cap geometries
    ''' without a brush.
    ''' </summary>
    Friend Function GetStrokeBrush() As Media.Brush
        If _EditorStroke Is Nothing Then
            Return Nothing
        ElseIf TypeOf _EditorStroke Is Media.Color Then
            Return New Media.SolidColorBrush(CType(_EditorStroke, Media.Color))
        ElseIf TypeOf _EditorStroke Is LinearBrushData Then
            Dim x As LinearBrushData = _EditorStroke
            Return x.GetBrush
        ElseIf TypeOf _EditorStroke Is RadialBrushData Then
            Dim x As RadialBrushData = _EditorStroke
            Return x.GetBrush
        ElseIf TypeOf _EditorStroke Is ImageBrushData Then
            Dim x As ImageBrushData = _EditorStroke
            Dim ib As New Media.ImageBrush(x.GetEditedImage)
            ib.Opacity = CType(_EditorStroke, ImageBrushData).Opacity / 100
            Return ib
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Read-only from outside; only SetData, SetEditData and ReadEditData change it.
    ''' </summary>
    Public ReadOnly Property SpecialShape As Integer
        Get
            Return _SpecialShape
        End Get
    End Property
    
    ''' <summary>
    ''' When _SpecialShape is nonzero, the Refresh started here replaces the assigned data with the
    ''' generated shape.
    ''' </summary>
    Public Property ShapeData As ShapeData
        Get
            Return _ShapeData
        End Get
        Set(value As ShapeData)
            _ShapeData = value
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds DG. Drawing happens only when not editing and there is either a special shape or a
    ''' stored path with at least one node; otherwise the drawing is cleared.
    ''' </summary>
    Friend Sub Refresh()
        Dim process As Boolean = Not _Editing AndAlso (_SpecialShape <> Nothing OrElse (_SpecialShape = Nothing AndAlso _ShapeData.PathNodes IsNot Nothing AndAlso _ShapeData.PathNodes.Count > 0))
        If process Then
            If _SpecialShape <> Nothing Then
                ' The aspect ratio is width over height, so a 200x100 element asks for a shape
                ' generated at ratio 2.
                _ShapeData = ShapeManager.GetSpecialShape(_SpecialShape, ActualWidth / ActualHeight)
            End If

            ' Margin, in element units, kept around the path so that the thick stroke and the caps
            ' are not clipped at the element's edges.
            Dim Outs As Double = CalculateStrokeOuts()
            _Pen.Brush = GetStrokeBrush()
            ' Gradient stroke brushes switch to absolute mapping and are scaled to the element's
            ' actual size, so a gradient point at (0.5, 0) lands at (100, 0) on a 200x100 element.
            If TypeOf _Pen.Brush Is Media.GradientBrush Then
                Dim scale As New Media.TransformGroup
                scale.Children.Add(New Media.ScaleTransform(Math.Max(0, ActualWidth), Math.Max(0, ActualHeight)))
                Dim _gb As Media.GradientBrush = _Pen.Brush
                _gb.MappingMode = System.Windows.Media.BrushMappingMode.Absolute
                ' A cloned group is assigned, so the Insert below changes only this brush's own
                ' transform group.
                _gb.Transform = scale.Clone
                If TypeOf _gb Is Media.RadialGradientBrush Then
                    ' A radial brush's relative transform is moved to the front of that group and
                    ' then cleared, so it still applies in unit space before the size scale.
                    CType(_gb.Transform, Media.TransformGroup).Children.Insert(0, _gb.RelativeTransform)
                    _gb.RelativeTransform = Nothing
                End If
            End If
            Dim geometry As Media.StreamGeometry = Nothing
            geometry = ShapeManager.GetGeometry(_ShapeData)
            ' Half-circle and triangle ends map to the pen's built-in round and triangle caps.
            ' Every other cap type gets a flat pen end and is drawn as a separate geometry further
            ' down.
            If _StartCap = CapType.HalfCircle OrElse _StartCap = CapType.Triangle Then
                _Pen.StartLineCap = If(_StartCap = CapType.Triangle, Media.PenLineCap.Triangle, Media.PenLineCap.Round)
            Else
                _Pen.StartLineCap = Media.PenLineCap.Flat
            End If
            If _EndCap = CapType.HalfCircle OrElse _EndCap = CapType.Triangle Then
                _Pen.EndLineCap = If(_EndCap = CapType.Triangle, Media.PenLineCap.Triangle, Media.PenLineCap.Round)
            Else
                _Pen.EndLineCap = Media.PenLineCap.Flat
            End If
            ' Path coordinates are scaled to the size minus the margin and shifted by half the
            ' margin. For example, a 100x80 element with Outs 10 scales by 90x70 and offsets by
            ' (5, 5), so a path point at (1, 1) lands at (95, 75).
            Dim MP As New Media.TransformGroup
            MP.Children.Add(New Media.ScaleTransform(Math.Max(0, ActualWidth - Outs), Math.Max(0, ActualHeight - Outs)))
            MP.Children.Add(New Media.TranslateTransform(Outs / 2, Outs / 2))
            geometry.Transform = MP
            ' The drawing is not committed until dc.Close at the end of this branch.
            Dim dc As Media.DrawingContext = DG.Open
            ' Fill gradients are mapped relative to the geometry's bounding box, unlike the stroke
            ' gradient, which is mapped to absolute element size.
            If TypeOf FillBrush Is Media.GradientBrush Then
                CType(FillBrush, Media.GradientBrush).MappingMode = System.Windows.Media.BrushMappingMode.RelativeToBoundingBox
            End If
            dc.DrawGeometry(FillBrush, _Pen, geometry)
            Dim sc As Media.StreamGeometry = Nothing
            ' A custom start cap is oriented along the line from node 0's outgoing control point
            ' to node 0. When node 0 is a break point and a second node exists, node 1's incoming
            ' control point is used instead.
            If _StartCap <> CapType.HalfCircle AndAlso _StartCap <> CapType.Triangle Then
                Dim Lp As Point = _ShapeData.PathNodes(0).PostPoint
                If _ShapeData.PathNodes(0).NodeType = PathNodeType.BreakPoint Then
                    If _ShapeData.PathNodes.Count > 1 Then
                        Lp = _ShapeData.PathNodes(1).PrePoint
                    End If
                End If
                Dim lq As Point = _ShapeData.PathNodes(0).Point
                ' Both points are moved into element space before the angle is taken, so the cap
                ' direction follows the stretched shape and not the unit-space path.
                Lp = geometry.Transform.Transform(Lp)
                lq = geometry.Transform.Transform(lq)
                Dim angle As Double = WPFControls.Math2D.GetAngle(Lp, lq)
                sc = CapsManager.GetCap(_StartCap, lq, angle, _Pen.Thickness, _StartCapSize)
                ' The cap is filled with the stroke brush and has no outline, so it matches the
                ' line colour.
                dc.DrawGeometry(_Pen.Brush, Nothing, sc)
            End If
            Dim ec As Media.StreamGeometry = Nothing
            ' This mirrors the start cap: it uses the last node and its incoming control point, or
            ' the second-to-last node's outgoing point when the last node is a break point.
            If _EndCap <> CapType.HalfCircle AndAlso _EndCap <> CapType.Triangle Then
                Dim Lp As Point = _ShapeData.PathNodes(_ShapeData.PathNodes.Count - 1).PrePoint
                If _ShapeData.PathNodes(_ShapeData.PathNodes.Count - 1).NodeType = PathNodeType.BreakPoint Then
                    If _ShapeData.PathNodes.Count > 1 Then
                        Lp = _ShapeData.PathNodes(_ShapeData.PathNodes.Count - 2).PostPoint
                    End If
                End If
                Dim lq As Point = _ShapeData.PathNodes(_ShapeData.PathNodes.Count - 1).Point
                Lp = geometry.Transform.Transform(Lp)
                lq = geometry.Transform.Transform(lq)
                Dim angle As Double = WPFControls.Math2D.GetAngle(Lp, lq)
                ec = CapsManager.GetCap(_EndCap, lq, angle, _Pen.Thickness, _EndCapSize)
                dc.DrawGeometry(_Pen.Brush, Nothing, ec)
            End If
            dc.Close()
        Else
            ' This clear is reached while editing or when there is no path, so the element shows
            ' nothing in those states.
            DG.Children.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Returns the outline in the editor parent's coordinates, scaled to the full actual size
    ''' without the stroke margin. With small set, the outline is first shrunk to 90% about the
    ''' center, so on a 200x100 element the corner (200, 100) moves to (190, 95). Returns Nothing
    ''' when there is no editor parent.
    ''' </summary>
    Public Overrides Function GetContainerGeometry(small As Boolean) As Media.Geometry
        Dim P As IVisual = GetEditorParent()
        If P Is Nothing Then Return Nothing

        Dim MP As New Media.TransformGroup
        Dim geometry As Media.Geometry = ShapeManager.GetGeometry(_ShapeData)

        MP.Children.Add(New Media.ScaleTransform(ActualWidth, ActualHeight))
        If small Then
            MP.Children.Add(New Media.ScaleTransform(0.9, 0.9, ActualWidth / 2, ActualHeight / 2))
            MP.Children.Add(CType(TransformToVisual(P), Media.Transform))
            geometry.Transform = MP
            Return geometry
        Else
            MP.Children.Add(CType(TransformToVisual(P), Media.Transform))
            geometry.Transform = MP
            Return geometry
        End If
    End Function

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub
    ''' <summary>
    ''' Expects a dictionary with SpecialShape, ShapeData and Size entries. The kind is set first so
    ''' that the Refresh run by the ShapeData setter sees it; the new width and height then cause a
    ''' further Refresh through SizeChanged.
    ''' </summary>
    Public Function SetData(data As Object) As Boolean
        Dim d As Dictionary(Of String, Object) = data
        _SpecialShape = d("SpecialShape")
        ShapeData = d("ShapeData")
        Dim s As Size = d("Size")
        Width = s.Width
        Height = s.Height
        Return True
    End Function
    ''' <summary>
    ''' Packs the runtime drawing inputs into a seven-slot array: fill brush, pen, shape data, start
    ''' cap, end cap, start size, end size. The brush and pen are reference types, so the array
    ''' holds the same instances this element uses.
    ''' </summary>
    Public Overrides Function GetRuntimeData() As EditToRunData
        Dim c As Point = GetCenter()
        Dim s As Size = GetSize()
        Dim sc As Double = GetScale()
        Dim r As Double = GetRotation()
        Dim d(6) As Object
        d(0) = FillBrush
        d(1) = _Pen
        d(2) = _ShapeData
        d(3) = _StartCap
        d(4) = _EndCap
        d(5) = _StartCapSize
        d(6) = _EndCapSize
        Dim R2 As New EditToRunData(c, s, sc, r, Nothing, Nothing, d)
        R2.EditFriends = Friends
        R2.EditParentFriend = ParentFriend
        Return R2
    End Function
    ''' <summary>
    ''' The type tag goes first and every value sits at a fixed index; SetEditData reads the same
    ''' indices, so adding a field means appending to both.
    ''' </summary>
    Public Overrides Function GetEditData() As Object()
        Dim L As New List(Of Object)
        L.Add("OBJ_EditShape")
        L.Add(Name)
        L.Add(Scale)
        L.Add(Rotation)
        L.Add(GetLocation)
        L.Add(GetSize)
        L.Add(EditorFill)
        L.Add(EditorStroke)
        L.Add(_StartCap)
        L.Add(_StartCapSize)
        L.Add(_EndCap)
        L.Add(_EndCapSize)
        L.Add(_SpecialShape)
        L.Add(_ShapeData)
        L.Add(_Pen.Thickness)
        Return L.ToArray
    End Function
    ''' <summary>
    ''' Rejects arrays whose first entry is not this element's tag, then restores each value from
    ''' the same index order GetEditData used.
    ''' </summary>
    Public Overrides Function SetEditData(data() As Object)
        If Not data(0) = "OBJ_EditShape" Then Throw New Exception("An error found!!")
        _Name = data(1)
        SetScale(data(2))
        SetRotation(data(3))
        Location = data(4)
        Width = CType(data(5), Size).Width
        Height = CType(data(5), Size).Height
        EditorFill = data(6)
        EditorStroke = data(7)
        _StartCap = data(8)
        _StartCapSize = data(9)
        _EndCap = data(10)
        _EndCapSize = data(11)
        _SpecialShape = data(12)
        _ShapeData = data(13)
        _Pen.Thickness = data(14)
        Return Nothing
    End Function
    ''' <summary>
    ''' Saving is the non-export form of GetEditByteData, which keeps the special shape number and
    ''' the stored path.
    ''' </summary>
    Public Overrides Function WriteEditData(s As IO.Stream)
        Return GetEditByteData(s, False)
    End Function
    ''' <summary>
    ''' Writes the fields in the exact order ReadEditData reads them.
    ''' </summary>
    Public Function GetEditByteData(s As IO.Stream, export As Boolean)
        WriteString(s, "OBJ_EditShape")
        WriteString(s, Name)
        WriteDouble(s, Scale)
        WriteDouble(s, Rotation)
        WriteSize(s, GetSize)
        WritePoint(s, GetLocation)
        ' The locked flag is written as one byte.
        WriteByte(s, Locked)
        WriteEditBrushData(s, EditorFill)
        WriteEditBrushData(s, EditorStroke)
        WriteByte(s, CType(_StartCap, Byte))
        WriteSingle(s, _StartCapSize)
        WriteByte(s, CType(_EndCap, Byte))
        WriteSingle(s, _EndCapSize)
        ' When exporting a generated shape, a kind of 0 is written together with the path
        ' generated at the current aspect ratio. A reader then gets a plain path; for example,
        ' kind 3 on a 200x100 element is written as 0 plus the ratio-2 path.
        If export AndAlso _SpecialShape > 0 Then
            WriteInt32(s, 0)
            WriteShapeData(s, ShapeManager.GetSpecialShape(_SpecialShape, ActualWidth / ActualHeight))
        Else
            WriteInt32(s, _SpecialShape)
            WriteShapeData(s, _ShapeData)
        End If
        WriteDouble(s, _Pen.Thickness)
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads fields in the order GetEditByteData wrote them, and runs Refresh only after every
    ''' field, including the caps and thickness, is in place.
    ''' </summary>
    Public Overrides Function ReadEditData(s As IO.Stream)
        If Not ReadString(s) = "OBJ_EditShape" Then Throw New Exception("Error")
        Name = ReadString(s)
        Scale = ReadDouble(s)
        Rotation = ReadDouble(s)
        SetSize(ReadSize(s))
        Location = ReadPoint(s)
        Locked = ReadByte(s)
        EditorFill = ReadEditBrushData(s)
        EditorStroke = ReadEditBrushData(s)
        _StartCap = CType(ReadByte(s), CapType)
        _StartCapSize = ReadSingle(s)
        _EndCap = CType(ReadByte(s), CapType)
        _EndCapSize = ReadSingle(s)
        _SpecialShape = ReadInt32(s)
        _ShapeData = ReadShapeData(s)
        _Pen.Thickness = ReadDouble(s)
        Refresh()
        Return Nothing
    End Function

    ''' <summary>
    ''' Press position in element coordinates. MouseMove compares against it to detect the start of
    ''' a drag and uses it as the origin of each move delta.
    ''' </summary>
    Dim p As Point
    ''' <summary>
    ''' A left press records the start point and location, clears the moved flag and captures the
    ''' mouse, so later moves and the release come back to this element.
    ''' </summary>
    Private Sub EditRect_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            p = e.GetPosition(Me)
            e.Handled = True
            PressLocation = Location
            Moved = False
            CaptureMouse()
        End If

    End Sub
    ''' <summary>
    ''' Location at the moment of the press, captured before any drag moves the element.
    ''' </summary>
    Friend PressLocation As Point
    Friend Moved As Boolean = False
    ''' <summary>
    ''' The first real movement while captured starts a drag. If the element is already selected, it
    ''' hands off to a selection move and leaves Moved false. Otherwise it first selects the
    ''' element: Ctrl adds to the selection and no Ctrl replaces it. Layout is then updated so the
    ''' selection visuals are measured before BeginMove, and Moved is set.
    ''' </summary>
    Private Sub EditRect_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If (Not Moved AndAlso e.LeftButton = Windows.Input.MouseButtonState.Pressed AndAlso IsMouseCaptured AndAlso e.GetPosition(Me) <> p) Then
            If Not IsSelected = SelectionState.NotSelected Then
                Dim PP As RR = GetEditorParent()
                ' DisableCapture makes the capture-changed handler ignore this programmatic
                ' release, so it is not treated as a click.
                DisableCapture = True
                ReleaseMouseCapture()
                PP.Editor.Selection.BeginMove()
                DisableCapture = False
                Moved = False
            Else
                Dim PP As RR = GetEditorParent()
                DisableCapture = True
                ReleaseMouseCapture()
                If Utility.IsCtrlPressed Then
                    PP.Editor.Selection.Add(Me)
                Else
                    PP.Editor.Selection.SetSelection(Me)
                End If
                UpdateLayout()
                PP.Editor.Selection.VOnlySelect.UpdateLayout()
                PP.Editor.Selection.BeginMove()
                DisableCapture = False
                Moved = True
            End If
        End If
        If Moved AndAlso e.LeftButton = Windows.Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            Dim MP As Point = e.GetPosition(Me)
            Dim c As New Point(ActualWidth / 2, ActualHeight / 2)
            ' The mouse delta is rotated by the element's rotation and multiplied by its scale to
            ' get parent-space movement; a rotated delta of (3, 4) at Scale 2 moves the element by
            ' (6, 8).
            Dim dP As Point = CType((MP - p), Point)
            Dim x As New Point(0, 0)
            dP = WPFControls.Math2D.GetPointAt(x, dP, Rotation, 1)
            dP.X *= Scale
            dP.Y *= Scale
            Location = CType(Location, Vector) + CType(dP, Vector)
            ' With or without Ctrl, the frame overlay shows a path holding the parent's bound
            ' geometry during the drag.
            If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) OrElse Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) Then
                Dim PP As RR = GetEditorParent()
                Dim p2 As Shapes.Path = PP.Editor.BeginInsert.GetVPath
                PP.VFrame.Child = p2
                p2.Data = PP.GetBoundGeometry(Me.GetEditorParent)
            Else
                Dim PP As RR = GetEditorParent()
                Dim mp2 As Point = Input.Mouse.GetPosition(PP.Back)
                PP.VFrame.Child = PP.Editor.BeginInsert.GetVPath
                CType(PP.VFrame.Child, Shapes.Path).Data = PP.GetBoundGeometry(Me.GetEditorParent)
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' A left release only gives up capture; the selection result is decided in the capture-changed
    ''' handler.
    ''' </summary>
    Private Sub EditRect_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Set around ReleaseMouseCapture calls made in code, so the capture-changed handler returns
    ''' early for them.
    ''' </summary>
    Friend DisableCapture As Boolean
    ''' <summary>
    ''' While true, Refresh clears the drawing rather than rebuilding it.
    ''' </summary>
    Friend _Editing As Boolean = False
    ''' <summary>
    ''' Runs when capture is lost, unless DisableCapture is set. After a drag it removes the frame
    ''' overlay and resets Moved. After a plain click, Ctrl toggles this element's selection, and no
    ''' Ctrl makes it the only selection. Either way the selection is refreshed.
    ''' </summary>
    Private Sub EditRect_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If DisableCapture Then Exit Sub
        Dim PP As RR = GetEditorParent()
        If Not CType(e.NewValue, Boolean) Then
            If Moved Then
                If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) OrElse Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) Then

                Else
                    Dim PP2 As RR = GetEditorParent()
                    Dim mp2 As Point = Input.Mouse.GetPosition(PP2.Back)
                End If
                PP.VFrame.Child = Nothing
                Moved = False

            Else
                If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) OrElse Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) Then
                    GetEditorParent().Editor.Selection.ReverseItemSelection(Me)
                Else
                    GetEditorParent().Editor.Selection.SetSelection(Me)
                End If
            End If
            PP.Editor.Selection.RefreshSelection()
        End If
    End Sub
    ''' <summary>
    ''' Turning hit testing off or on also refreshes opacity, which keeps the look in step with
    ''' whether the element can be clicked.
    ''' </summary>
    Public Overrides Sub DisableMouse()
        IsHitTestVisible = False
        RefreshOpacity()
    End Sub
    Public Overrides Sub EnableMouse()
        IsHitTestVisible = True
        RefreshOpacity()
    End Sub
    ''' <summary>
    ''' This element allows its selection to be shown only as a rectangle.
    ''' </summary>
    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return True
    End Function

    Public Overrides Sub ParentTransformed()
    End Sub
#Region "Line Ends"
    ''' <summary>
    ''' Cap kinds and sizes; sizes default to 1 and are clamped to 0.5 through 1.5 when the margin
    ''' is calculated.
    ''' </summary>
    Friend _StartCap As CapType
    Friend _EndCap As CapType
    Friend _StartCapSize As Double = 1
    Friend _EndCapSize As Double = 1
    Friend Function CalculateStrokeOuts() As Double
        Return CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, _EndCapSize, _Pen.Thickness)
    End Function
    ''' <summary>
    ''' Each cap size is clamped, its cap extent is doubled and multiplied by the thickness, and the
    ''' product is rounded. The result is the largest of the two cap values and the thickness. For
    ''' example, thickness 4 with doubled extents 3 and 1 gives 12 and 4, so the margin is 12. The
    ''' rounded values pass through the CapType variables only as integers.
    ''' </summary>
    Friend Shared Function CalculateStrokeOuts(ByVal sc As CapType, ByVal scs As Double, ByVal ec As CapType, ByVal ecs As Double, ByVal th As Double) As Double
        scs = Math.Min(Math.Max(0.5, scs), 1.5)
        ecs = Math.Min(Math.Max(0.5, ecs), 1.5)
        scs = GetCapExtent(sc, scs) * 2
        ecs = GetCapExtent(ec, ecs) * 2
        sc = CType(Math.Round(scs * th), CapType)
        ec = CType(Math.Round(ecs * th), CapType)
        If sc = CapType.None Then sc = CapType.None
        If ec = CapType.None Then ec = CapType.None
        Return Math.Max(Math.Max(CInt(sc), CInt(ec)), th)
    End Function
    ''' <summary>
    ''' Extent is the hypotenuse of the cap's side length and the larger of its out and in lengths;
    ''' for example, side 3 and length 4 give 5.
    ''' </summary>
    Friend Shared Function GetCapExtent(ByVal _cap As CapType, ByVal _size As Double) As Double
        Dim CM As CapMetrics = CapsManager.GetCapMetrics(_cap, _size)
        Dim mo As Double = Math.Max(CM.OutLength, CM.InLength)
        Return Math.Sqrt(CM.SideLength * CM.SideLength + mo * mo)
    End Function
#End Region
    ''' <summary>
    ''' Setting the same value returns at once, avoiding a redundant rebuild. Changing it clears the
    ''' drawing when editing starts and rebuilds it when editing ends.
    ''' </summary>
    Public Property Editing As Boolean
        Set(value As Boolean)
            If _Editing = value Then Exit Property
            _Editing = value
            Refresh()
        End Set
        Get
            Return _Editing
        End Get
    End Property

    ''' <summary>
    ''' Keys are dotted paths such as "Property.StrokeStyle.Thickness", and each known prefix is cut
    ''' off by its length before the next check. A non-string key gives False, while an unknown
    ''' top-level or Property segment throws instead of answering False. Any Stroke subkey except
    ''' Image is supported, and every Fill subkey is supported.
    ''' </summary>
    Public Overrides Function Supports(ByVal key As Object) As Boolean
        If TypeOf key Is String Then
            Dim k As String = key
            If k.StartsWith("Property") Then
                k = k.Remove(0, 8)
                k = k.TrimStart("."c)
                If k.Length = 0 Then Return True
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, 11)
                    k = k.TrimStart("."c)
                    If k.Length = 0 Then Return True
                    ' Prefix tests also match longer names, so "StartCapSize" and "EndCapSize" are
                    ' answered by the StartCap and EndCap checks.
                    If k.StartsWith("Thickness") Then
                        Return True
                    ElseIf k.StartsWith("StartCap") Then
                        Return True
                    ElseIf k.StartsWith("EndCap") Then
                        Return True
                    ElseIf k.StartsWith("IsClosedPath") Then
                        Return True
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    k = k.Remove(0, 6)
                    k = k.TrimStart("."c)
                    If k.StartsWith("Image") Then
                        Return False
                    End If
                    Return True
                ElseIf k.StartsWith("Fill") Then
                    k = k.Remove(0, 4)
                    Return True
                ElseIf k.StartsWith("Chart") Then
                    Return False
                ElseIf k.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If
            Else
                If k.StartsWith("Action") Then
                    k = k.Remove(0, 6)
                    k = k.TrimStart("."c)
                    If k.StartsWith("ReversePath") Then
                        Return True
                    End If
                Else
                    Throw New Exception
                End If
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reads values using the same dotted keys as Supports; a non-string key gives Nothing, and an
    ''' empty Property path throws.
    ''' </summary>
    Public Overrides Function vGet(ByVal key As Object) As Object
        If TypeOf key Is String Then
            Dim k As String = key
            If k.StartsWith("Property") Then
                k = k.Remove(0, 8)
                k = k.TrimStart("."c)
                If k.Length = 0 Then Throw New Exception
                ' StrokeStyle must be tested before Stroke, because "StrokeStyle" also starts with
                ' "Stroke".
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, 11)
                    k = k.TrimStart("."c)
                    If k.StartsWith("Thickness") Then
                        Return _Pen.Thickness
                    ElseIf k.StartsWith("StartCapSize") Then
                        Return _StartCapSize
                    ElseIf k.StartsWith("EndCapSize") Then
                        Return _EndCapSize
                    ElseIf k.StartsWith("StartCap") Then
                        Return _StartCap
                    ElseIf k.StartsWith("EndCap") Then
                        Return _EndCap
                    ElseIf k.StartsWith("IsClosedPath") Then
                        Return _ShapeData.IsClosed
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    Return EditorStroke
                ElseIf k.StartsWith("Fill") Then
                    Return EditorFill
                ElseIf k.StartsWith("Chart") Then
                    Return False
                ElseIf k.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If
            Else
                If k.StartsWith("Action") Then
                    k = k.Remove(0, 6)
                    k = k.TrimStart("."c)
                    Return False
                Else
                    Throw New Exception
                End If
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' With a change collection, every old value is snapshotted and each new value starts equal to
    ''' it, so the recorded change holds a full before-and-after set even for fields this call
    ''' leaves alone.
    ''' </summary>
    Public Overrides Function vSet(ByVal key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object
        Dim oSize, nSize, oLocation, nLocation, oPenThickness, nPenThickness, oStartCap, nStartCap, oEndCap, nEndCap, oStartCapSize, nStartCapSize, oEndCapSize, nEndCapSize, oStroke, nStroke, oFill, nFill, oShapeData, nShapeData As Object
        If Not changes Is Nothing Then
            oSize = GetSize()
            oLocation = GetLocation()
            oPenThickness = _Pen.Thickness
            oStartCap = _StartCap
            oEndCap = _EndCap
            oStartCapSize = _StartCapSize
            oEndCapSize = _EndCapSize
            oStroke = EditorStroke
            oFill = EditorFill
            oShapeData = Me.ShapeData
            nSize = oSize
            nLocation = oLocation
            nPenThickness = oPenThickness
            nStartCap = oStartCap
            nEndCap = oEndCap
            nStartCapSize = oStartCapSize
            nEndCapSize = oEndCapSize
            nStroke = oStroke
            nFill = oFill
            nShapeData = oShapeData
        End If
        If TypeOf key Is String Then
            Dim k As String = key
            If k.StartsWith("Property") Then
                k = k.Remove(0, 8)
                k = k.TrimStart("."c)
                If k.Length = 0 Then
                    Throw New Exception
                End If
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, 11)
                    k = k.TrimStart("."c)
                    If k.StartsWith("Thickness") Then

                        ' A thickness change keeps the center fixed and grows the size by the
                        ' change in margin. For example, a 100x100 element whose margin goes from
                        ' 4 to 10 becomes 106x106, with its location moved to center minus 53.
                        Dim a As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim l As Double = CalculateStrokeOuts()
                        Dim nL As Double = CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, _EndCapSize, CType(value, Double))
                        nSize = New Size(Math.Max(0, s.Width - l + nL), Math.Max(0, s.Height - l + nL))
                        nLocation = New Point(a.X - nSize.Width / 2, a.Y - nSize.Height / 2)

                        nPenThickness = value

                        SetSize(nSize)
                        Location = nLocation
                        _Pen.Thickness = nPenThickness
                        Refresh()
                    ElseIf k.StartsWith("StartCapSize") Then

                        Dim a As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim l As Double = CalculateStrokeOuts()
                        Dim nL As Double = CalculateStrokeOuts(_StartCap, CType(value, Double), _EndCap, _EndCapSize, _Pen.Thickness)
                        nSize = New Size(s.Width - l + nL, s.Height - l + nL)
                        nLocation = New Point(a.X - nSize.Width / 2, a.Y - nSize.Height / 2)

                        nStartCapSize = value

                        SetSize(nSize)
                        Location = nLocation
                        _StartCapSize = nStartCapSize
                        Refresh()
                    ElseIf k.StartsWith("StartCap") Then

                        Dim a As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim l As Double = CalculateStrokeOuts()
                        ' The new cap arrives as an integer and is passed as the CapType
                        ' parameter, so the margin is worked out for the cap kind about to be set.
                        Dim nL As Double = CalculateStrokeOuts(CType(value, Integer), _StartCapSize, _EndCap, _EndCapSize, _Pen.Thickness)
                        nSize = New Size(s.Width - l + nL, s.Height - l + nL)
                        nLocation = New Point(a.X - nSize.Width / 2, a.Y - nSize.Height / 2)

                        nStartCap = value

                        SetSize(nSize)
                        Location = nLocation
                        _StartCap = nStartCap
                        Refresh()
                    ElseIf k.StartsWith("EndCapSize") Then
                        Dim a As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim l As Double = CalculateStrokeOuts()
                        Dim nL As Double = CalculateStrokeOuts(_StartCap, _StartCapSize, _EndCap, CType(value, Double), _Pen.Thickness)
                        Dim sN As New Size(s.Width - l + nL, s.Height - l + nL)
                        nSize = New Size(s.Width - l + nL, s.Height - l + nL)
                        nLocation = New Point(a.X - nSize.Width / 2, a.Y - nSize.Height / 2)

                        nEndCapSize = value

                        SetSize(nSize)
                        Location = nLocation
                        _EndCapSize = nEndCapSize
                        Refresh()
                    ElseIf k.StartsWith("EndCap") Then
                        Dim a As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim l As Double = CalculateStrokeOuts()
                        Dim nL As Double = CalculateStrokeOuts(_StartCap, _StartCapSize, CType(value, Integer), _EndCapSize, _Pen.Thickness)
                        nSize = New Size(s.Width - l + nL, s.Height - l + nL)
                        nLocation = New Point(a.X - nSize.Width / 2, a.Y - nSize.Height / 2)

                        nEndCap = value

                        SetSize(nSize)
                        Location = nLocation
                        _EndCap = nEndCap
                        Refresh()
                    ElseIf k.StartsWith("IsClosedPath") Then
                        ' Closing or opening changes the existing shape data in place and only
                        ' applies when path nodes exist.
                        If _ShapeData.PathNodes IsNot Nothing Then
                            _ShapeData.IsClosed = value
                            nShapeData = _ShapeData                              'Doesnt require furthur edit
                            Refresh()
                        End If
                    Else
                        Throw New Exception
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    nStroke = value
                    EditorStroke = nStroke
                ElseIf k.StartsWith("Fill") Then
                    nFill = value
                    EditorFill = nFill
                ElseIf k.StartsWith("Chart") Then
                    Throw New Exception
                ElseIf k.StartsWith("Data") Then
                    Throw New Exception
                Else
                    Throw New Exception
                End If
            Else
                If k.StartsWith("Action") Then
                    k = k.Remove(0, 6)
                    k = k.TrimStart("."c)
                    ' Reverses the node order, then rebuilds each node with its post and pre
                    ' control points passed in swapped positions, since the reversal turns
                    ' incoming handles into outgoing ones.
                    If k.StartsWith("ReversePath") Then
                        k = k.Remove(0, 11)
                        k = k.TrimStart("."c)
                        If _ShapeData.PathNodes IsNot Nothing Then
                            _ShapeData.PathNodes.Reverse()
                            For a As Integer = 0 To _ShapeData.PathNodes.Count - 1
                                _ShapeData.PathNodes(a) = New PathNode(_ShapeData.PathNodes(a).Point, _ShapeData.PathNodes(a).PostPoint, _ShapeData.PathNodes(a).PrePoint, _ShapeData.PathNodes(a).NodeType)
                            Next
                            nShapeData = _ShapeData
                            Refresh()
                        End If
                    End If
                Else
                    Throw New Exception
                End If
            End If
        Else
            Throw New Exception
        End If
        If Not changes Is Nothing Then
            ' One EditorChange records every old and new pair by name, including Stroke, Fill and
            ' ShapeData changes, so a single entry describes the whole vSet call.
            changes.Add(New EditorChange(Me.GetEditorParent.Editor, "Action", "ShapevSet", "Item", Me, "oSize", oSize, "oLocation", oLocation, "oPenThickness", oPenThickness, "oStartCap", oStartCap, "oEndCap", oEndCap, "oStartCapSize", oStartCapSize, "oEndCapSize", oEndCapSize, "oStroke", oStroke, "oFill", oFill, "oShapeData", oShapeData, "nSize", nSize, "nLocation", nLocation, "nPenThickness", nPenThickness, "nStartCap", nStartCap, "nEndCap", nEndCap, "nStartCapSize", nStartCapSize, "nEndCapSize", nEndCapSize, "nStroke", nStroke, "nFill", nFill, "nShapeData", nShapeData))
        End If
        Return Nothing
    End Function
End Class
