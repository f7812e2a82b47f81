''' <summary>
''' Starts and finishes the insertion of new items into the editor. Each public insert method clears
''' the selection and prepares one of the reusable adder controls. It then shows that control in the
''' editor's VFrame. When the adder raises OnAddItem, the matching handler empties VFrame and turns
''' the adder's data into an edit item placed in document coordinates. It adds the item, attaches it
''' to a friend parent when allowed, optionally adds a transition, and records everything with
''' ChangeManager.AddDone before selecting the item; OnAbort only empties VFrame. GetName,
''' IsNameFound and GetNumber build item names that no editor child already uses.
''' </summary>
Public Class BeginInsert
    Friend WithEvents VAddInv As VAddInvisible
    Friend WithEvents VAddRect As VAddRect
    Friend WithEvents VAddText As VAddTextArea
    Friend WithEvents VAddCustomShape As VAddCustomShape
    Friend WithEvents VAddPresetShape As VAddPresetShape
    Friend WithEvents VAddLine As VAddLine
    Public ReadOnly Editor As Editor
    ''' <summary>
    ''' Overlay path with black fill at alpha 200 of 255 and a white 1-pixel outline; GetVPath hands
    ''' out this same instance every time.
    ''' </summary>
    Friend _Path As New System.Windows.Shapes.Path()
    ''' <summary>
    ''' All six adders are created once here and share this Editor; WithEvents lets the Handles
    ''' clauses below receive their OnAbort and OnAddItem events on every later insertion.
    ''' </summary>
    Friend Sub New(ByVal editor As Editor)
        Me.Editor = editor
        VAddInv = New VAddInvisible(Me.Editor)
        VAddRect = New VAddRect(Me.Editor)
        VAddText = New VAddTextArea(Me.Editor)
        VAddCustomShape = New VAddCustomShape(editor)
        VAddPresetShape = New VAddPresetShape(editor)
        VAddLine = New VAddLine(editor)
        _Path.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(200, 0, 0, 0))
        _Path.Stroke = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
        _Path.StrokeThickness = 1

    End Sub
    ''' <summary>
    ''' Calls on a Nothing Editor do nothing; the selection is cleared first so that SetSelection in
    ''' the add handler leaves the new item as the only selection.
    ''' </summary>
    Public Sub Rectangle()
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddRect.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddRect

    End Sub
    Public Sub InvisibleElement()
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddInv.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddInv

    End Sub
    ''' <summary>
    ''' Here the adder goes into VFrame before PrepareToNewAdd, the reverse of Rectangle; the
    ''' trailing SetFill call is the only difference from PresetShapeStroke, and
    ''' VAddPresetShape_OnAddItem later reads the adder's _IsFill and _IsStroke flags.
    ''' </summary>
    Public Sub PresetShape(ByVal shapeData As ShapeData)
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        Editor.Editor.VFrame.Child = VAddPresetShape
        VAddPresetShape.PrepareToNewAdd(shapeData)
        VAddPresetShape.SetFill()
    End Sub
    ''' <summary>
    ''' Integer overload for a numbered special shape; a non-zero value makes the add handler ask
    ''' ShapeManager whether the shape is closed instead of using path data.
    ''' </summary>
    Public Sub PresetShape(ByVal specialShape As Integer)
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        Editor.Editor.VFrame.Child = VAddPresetShape
        VAddPresetShape.PrepareToNewAdd(specialShape)
        VAddPresetShape.SetFill()
    End Sub
    Public Sub PresetShapeStroke(ByVal shapeData As ShapeData)
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        Editor.Editor.VFrame.Child = VAddPresetShape
        VAddPresetShape.PrepareToNewAdd(shapeData)
        VAddPresetShape.SetStroke()
    End Sub
    ''' <summary>
    ''' Custom shapes skip PrepareToNewAdd; drawing starts through the adder's PE1 editor after it
    ''' is placed in VFrame.
    ''' </summary>
    Public Sub CustomShape()
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()

        Editor.Editor.VFrame.Child = VAddCustomShape
        VAddCustomShape.PE1.StartNewEditing()

    End Sub
    Public Sub Text()
        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddText.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddText
    End Sub
    ''' <summary>
    ''' Cap settings go onto the shared VAddLine adder, so they stay in effect for later lines until
    ''' another line method overwrites them; ArrowLine and DoubleArrowLine differ from this only in
    ''' the cap types.
    ''' </summary>
    Public Sub Line()
        VAddLine._StartCap = CapType.HalfCircle
        VAddLine._EndCap = CapType.HalfCircle
        VAddLine._StartCapSize = 1
        VAddLine._EndCapSize = 1

        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddLine.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddLine
    End Sub
    Public Sub ArrowLine()
        VAddLine._StartCap = CapType.HalfCircle
        VAddLine._EndCap = CapType.StealthArrow
        VAddLine._StartCapSize = 1
        VAddLine._EndCapSize = 1

        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddLine.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddLine
    End Sub
    Public Sub DoubleArrowLine()
        VAddLine._StartCap = CapType.StealthArrow
        VAddLine._EndCap = CapType.StealthArrow
        VAddLine._StartCapSize = 1
        VAddLine._EndCapSize = 1

        If Editor Is Nothing Then Return

        Editor.Selection.ClearSelection()
        VAddLine.PrepareToNewAdd()
        Editor.Editor.VFrame.Child = VAddLine
    End Sub
    ''' <summary>
    ''' Runs only when the insert-transition button is not None. It builds a VTransitionEffect for
    ''' the item from fresh data of the "Zooom" transition template and turns EnableAnimation off
    ''' when the animation button is None. The effect is added to APane inside the caller's
    ''' ChangeCollection, so it is committed in the same AddDone batch as the item.
    ''' </summary>
    Public Overloads Shared Sub ProcessAddTransition(ByVal editor As Editor, ByVal item As EditItem, ByVal changes As ChangeCollection)
        If editor.Ribbon._ShapesSelector.BInsertTransition.Checked <> WPFControls.CheckValue.None Then
            Dim transition As New VTransitionEffect
            transition.SetTarget(item, editor)
            Dim data As AnimationEffectData
            data = editor.EffectsManager.TransitionEffects("Zooom").GetNewData()
            If editor.Ribbon._ShapesSelector.BEnableAnimation.Checked = WPFControls.CheckValue.None Then data("EnableAnimation") = False
            transition.SetData(data)
            editor.APane.Add(transition, changes)
            transition.UpdateLayout()
            editor.APane.ShowItem(transition)
        End If
    End Sub

    Private Sub VAddRect_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddRect.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    ''' <summary>
    ''' VFrame is emptied first so the adder overlay disappears before the real item is created from
    ''' the adder's CenterPoint and Size.
    ''' </summary>
    Private Sub VAddRect_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddRect.OnAddItem
        Editor.Editor.VFrame.Child = Nothing
        Dim changes As New ChangeCollection
        Dim data As Dictionary(Of String, Object) = VAddRect.GetData()
        Dim rect As New EditRect()
        ' Locked is True exactly when the insert-as-container button is unchecked; every handler
        ' except the line handler uses this rule.
        rect.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None
        rect.SetData(data)
        rect.Name = GetName("Rect")
        rect.vSet("Property.Fill", Editor.Defaults.Fill, Nothing)
        Dim cr As CRect
        Dim centerpoint As System.Windows.Point = CType(data("CenterPoint"), System.Windows.Point)
        Dim realCenterPoint As System.Windows.Point
        Dim realCenterLoc As System.Windows.Point

        Dim size As System.Windows.Size = CType(data("Size"), System.Windows.Size)
        cr = New CRect(centerpoint, 1, 0, size)
        ' The screen center is shifted to an offset from the middle of the view. Example: a view
        ' of 800 by 600 with the center at (500,400) gives (100,100). Subtracting TransX of 50 and
        ' TransY of 0 gives (50,100). GetPointAt then applies the inverse view rotation and a
        ' factor of 1/Scale about the origin.
        realCenterPoint = New System.Windows.Point(centerpoint.X - Editor.Editor.ActualWidth / 2, centerpoint.Y - Editor.Editor.ActualHeight / 2)
        realCenterLoc = New System.Windows.Point(-Editor.Editor.TransX + realCenterPoint.X, -Editor.Editor.TransY + realCenterPoint.Y)
        realCenterLoc = WPFControls.Math2D.GetPointAt(New System.Windows.Point(), realCenterLoc, -Editor.Editor.Rotate, 1 / Editor.Editor.Scale)
        cr = New CRect(realCenterLoc, 1, 0, size)
        ' Location is the top-left corner: for example, a center of (25,50) and a size of 100 by
        ' 40 give (-25,30).
        rect.Location = New System.Windows.Point(realCenterLoc.X - size.Width / 2, realCenterLoc.Y - size.Height / 2)
        ' Rotation and Scale are the inverse of the view's rotation and zoom, so the item appears
        ' upright and at the size it was drawn on screen.
        rect.Rotation = -Editor.Editor.Rotate
        rect.Scale = 1 / Editor.Editor.Scale

        ' The item is added before the friend-parent check, so CanChangeParent and
        ' AddFriendToParent work on an item the editor already holds; lastfriend is whatever the
        ' adder recorded during the drag.
        Editor.Editor.Add(rect, changes)

        If Editor.Editor.CanChangeParent(rect) AndAlso Editor.Editor.IsValidFriendParentValue(VAddRect.lastfriend) Then
            Editor.Editor.AddFriendToParent(rect, VAddRect.lastfriend, changes)
        End If

        ProcessAddTransition(Editor, rect, changes)
        ' AddDone comes after the transition step, so the item, the parent link and the transition
        ' form one change batch.
        Editor.ChangeManager.AddDone(changes)

        rect.UpdateLayout()

        Editor.Selection.SetSelection(rect)

    End Sub

    Private Sub VAddInv_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddInv.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    ''' <summary>
    ''' Same placement math as the rectangle handler, but it creates an EditInvesible and sets no
    ''' default fill.
    ''' </summary>
    Private Sub VAddInv_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddInv.OnAddItem
        Editor.Editor.VFrame.Child = Nothing
        Dim changes As New ChangeCollection
        Dim data As Dictionary(Of String, Object) = VAddInv.GetData()
        Dim rect As New EditInvesible()
        rect.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None
        rect.SetData(data)
        rect.Name = GetName("Invisible Frame")
        Dim cr As CRect
        Dim centerpoint As System.Windows.Point = CType(data("CenterPoint"), System.Windows.Point)
        Dim realCenterPoint As System.Windows.Point
        Dim realCenterLoc As System.Windows.Point
        Dim size As System.Windows.Size = CType(data("Size"), System.Windows.Size)
        cr = New CRect(centerpoint, 1, 0, size)
        realCenterPoint = New System.Windows.Point(centerpoint.X - Editor.Editor.ActualWidth / 2, centerpoint.Y - Editor.Editor.ActualHeight / 2)
        realCenterLoc = New System.Windows.Point(-Editor.Editor.TransX + realCenterPoint.X, -Editor.Editor.TransY + realCenterPoint.Y)
        realCenterLoc = WPFControls.Math2D.GetPointAt(New System.Windows.Point(), realCenterLoc, -Editor.Editor.Rotate, 1 / Editor.Editor.Scale)
        cr = New CRect(realCenterLoc, 1, 0, size)
        rect.Location = New System.Windows.Point(realCenterLoc.X - size.Width / 2, realCenterLoc.Y - size.Height / 2)
        rect.Rotation = -Editor.Editor.Rotate
        rect.Scale = 1 / Editor.Editor.Scale

        Editor.Editor.Add(rect, changes)

        If Editor.Editor.CanChangeParent(rect) AndAlso Editor.Editor.IsValidFriendParentValue(VAddInv.lastfriend) Then
            Editor.Editor.AddFriendToParent(rect, VAddInv.lastfriend, changes)
        End If

        ProcessAddTransition(Editor, rect, changes)
        Editor.ChangeManager.AddDone(changes)

        rect.UpdateLayout()

        Editor.Selection.SetSelection(rect)
    End Sub

    Private Sub VAddtCustomShape_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddCustomShape.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    Private Sub VAddCustomShape_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddCustomShape.OnAddItem
        Editor.Editor.VFrame.Child = Nothing
        Dim changes As New ChangeCollection
        ' The adder's ShapeData is used directly; its PathNodes list is rewritten in place below.
        Dim data As ShapeData = Me.VAddCustomShape.GetData()


        ' A path with fewer than two nodes is dropped, and VFrame has already been emptied.
        If data.PathNodes.Count < 2 Then Return

        Dim nodes As List(Of PathNode) = data.PathNodes
        Dim rect As System.Windows.Rect = Math2D.GetRectfromPoints(nodes)
        ' Each node's point and both control points are mapped into 0 to 1 inside the bounding
        ' box. For example, with a left edge of 100 and a width of 200, x = 150 becomes 0.25. A
        ' zero width or height, as for a perfectly straight horizontal or vertical stroke, skips
        ' this step and leaves absolute coordinates.
        If rect.Width > 0 AndAlso rect.Height > 0 Then
            For i As Integer = 0 To nodes.Count - 1
                nodes(i) = New PathNode(New System.Windows.Point((nodes(i).Point.X - rect.Left) / rect.Width, (nodes(i).Point.Y - rect.Top) / rect.Height), New System.Windows.Point((nodes(i).PrePoint.X - rect.Left) / rect.Width, (nodes(i).PrePoint.Y - rect.Top) / rect.Height), New System.Windows.Point((nodes(i).PostPoint.X - rect.Left) / rect.Width, (nodes(i).PostPoint.Y - rect.Top) / rect.Height), nodes(i).NodeType)
            Next
        End If
        Dim shape As New EditShape()
        shape.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None
        Dim scale As Double = Editor.Editor.Scale
        Dim data1 As New Dictionary(Of String, Object)
        ' The center comes from the unnormalized bounding box. visibleRect grows the box by the
        ' view scale about that center, so a 200 by 100 box at a scale of 2 becomes 400 by 200.
        ' shape.Scale = 1/scale later cancels that growth.
        Dim centerPoint As System.Windows.Point = New System.Windows.Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)
        Dim visibleRect As New System.Windows.Rect(centerPoint.X - rect.Width * 0.5 * scale, centerPoint.Y - rect.Height * 0.5 * scale, rect.Width * scale, rect.Height * scale)
        ' SpecialShape 0 marks a shape defined by its own path nodes rather than a numbered
        ' preset.
        data1.Add("SpecialShape", 0)
        data1.Add("ShapeData", data)
        data1.Add("Rect", visibleRect)
        data1.Add("CenterPoint", centerPoint)
        data1.Add("Size", visibleRect.Size)

        shape.SetData(data1)

        ' Closed paths get the default fill and open paths get the default stroke, never both.
        If data.IsClosed Then
            shape.vSet("Property.Fill", Editor.Defaults.GetFill(), Nothing)
        Else
            shape.vSet("Property.Stroke", Editor.Defaults.GetStroke(), Nothing)
        End If
        shape.Name = GetName("Shape")
        shape.Location = visibleRect.Location
        shape.Scale = 1 / scale
        Editor.Editor.Add(shape, changes)
        shape.UpdateLayout()

        If Editor.Editor.CanChangeParent(shape) AndAlso Editor.Editor.IsValidFriendParentValue(VAddCustomShape.lastfriend) Then
            Editor.Editor.AddFriendToParent(shape, VAddCustomShape.lastfriend, changes)
        End If

        ProcessAddTransition(Editor, shape, changes)
        Editor.ChangeManager.AddDone(changes)
        shape.UpdateLayout()
        Editor.Selection.SetSelection(shape)

    End Sub

    Private Sub VAddPresetShape_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddPresetShape.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    Private Sub VAddPresetShape_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddPresetShape.OnAddItem
        Editor.Editor.VFrame.Child = Nothing
        Dim changes As New ChangeCollection

        Dim data As Dictionary(Of String, Object) = Me.VAddPresetShape.GetData()
        ' A special value of 0 with fewer than two nodes means nothing usable was drawn, so the
        ' insertion ends without an item.
        Dim special As Integer = data("SpecialShape")
        Dim shapeData As ShapeData = data("ShapeData")
        If special = 0 AndAlso shapeData.PathNodes.Count < 2 Then
            Editor.Editor.VFrame.Child = Nothing
            Return
        End If
        Dim shape As New EditShape()
        shape.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None
        Dim scale As Double = Editor.Editor.Scale
        shape.SetData(data)
        shape.UpdateLayout()
        Dim isClosed As Boolean

        ' Numbered presets take their closed state from ShapeManager; path shapes use
        ' ShapeData.IsClosed.
        If special <> 0 AndAlso ShapeManager.IsSpecialShapeClosed(special) Then
            isClosed = True
        Else
            isClosed = shapeData.IsClosed
        End If

        ' Fill is applied only to closed shapes whose adder was prepared in fill mode.
        If isClosed AndAlso Me.VAddPresetShape._IsFill Then shape.vSet("Property.Fill", Editor.Defaults.GetFill(), Nothing)
        ' Unlike the rectangle handler, the center is mapped from BackRenderer to Renderer
        ' coordinates by the visual tree's own transform instead of by hand-written math.
        Dim t As System.Windows.Media.GeneralTransform = Editor.Editor.BackRenderer.TransformToVisual(Editor.Editor.Renderer)
        Dim centerPoint As System.Windows.Point = t.Transform(CType(data("CenterPoint"), System.Windows.Point))
        Dim size As System.Windows.Size = CType(data("Size"), System.Windows.Size)
        shape.Name = GetName("Shape")
        shape.Location = New System.Windows.Point(centerPoint.X - size.Width / 2, centerPoint.Y - size.Height / 2)
        shape.Rotation = -Editor.Editor.Rotate
        shape.Scale = 1 / scale
        Editor.Editor.Add(shape, changes)
        shape.UpdateLayout()
        ' Open shapes always get the default stroke and thickness; closed shapes get them only in
        ' stroke mode, so a closed shape with both flags set ends up with fill and stroke.
        If Not isClosed OrElse Me.VAddPresetShape._IsStroke Then
            shape.vSet("Property.Stroke", Editor.Defaults.GetStroke(), Nothing)
            shape.vSet("Property.StrokeStyle.Thickness", Editor.Defaults.StrokeThickness, Nothing)
        End If

        If Editor.Editor.CanChangeParent(shape) AndAlso Editor.Editor.IsValidFriendParentValue(Me.VAddPresetShape.lastfriend) Then
            Editor.Editor.AddFriendToParent(shape, Me.VAddPresetShape.lastfriend, changes)
        End If

        ProcessAddTransition(Editor, shape, changes)
        Editor.ChangeManager.AddDone(changes)
        shape.UpdateLayout()
        Editor.Selection.SetSelection(shape)
    End Sub

    Private Sub VAddText_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddText.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    ''' <summary>
    ''' VFrame stays visible until after the item is added here, and the handler ends by opening the
    ''' new text for editing.
    ''' </summary>
    Private Sub VAddText_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddText.OnAddItem
        Dim data As Dictionary(Of String, Object) = VAddText.GetData()

        Dim changes As New ChangeCollection
        Dim Text As New EditText()
        Text.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None
        Text.Name = GetName("Text")

        Dim centerPoint As System.Windows.Point = CType(data("CenterPoint"), System.Windows.Point)
        Dim size As System.Windows.Size = CType(data("Size"), System.Windows.Size)
        Dim rect As System.Windows.Rect = CType(data("Rect"), System.Windows.Rect)
        Dim t As System.Windows.Media.Transform = Editor.Editor.BackRenderer.TransformToVisual(Editor.Editor.Renderer)
        centerPoint = t.Transform(centerPoint)
        Editor.Editor.Add(Text, changes)

        ' Width comes from the dragged rectangle, but Height only exists after UpdateLayout, so
        ' the layout must run before Location is computed from both.
        Text.Width = rect.Width
        Text.UpdateLayout()
        Text.Location = New System.Windows.Point(centerPoint.X - Text.Width / 2, centerPoint.Y - Text.Height / 2)

        Text.Rotation = -Editor.Editor.Rotate
        Text.Scale = 1 / Editor.Editor.Scale
        Text.UpdateLayout()


        If Editor.Editor.CanChangeParent(Text) AndAlso Editor.Editor.IsValidFriendParentValue(VAddText.lastfriend) Then
            Editor.Editor.AddFriendToParent(Text, VAddText.lastfriend, changes)
        End If

        ProcessAddTransition(Editor, Text, changes)
        Editor.ChangeManager.AddDone(changes)
        Editor.Editor.VFrame.Child = Nothing


        Editor.Selection.SetSelection(Text)
        Text.UpdateLayout()
        Editor.ItemsEditor.BeginEdit(Text)

    End Sub
    
    ''' <summary>
    ''' Returns the shared overlay path with its geometry cleared, so callers must set Data each
    ''' time.
    ''' </summary>
    Public Function GetVPath() As System.Windows.Shapes.Path
        Me._Path.Data = Nothing
        Return Me._Path
    End Function

    Private Sub VAddLine_OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddLine.OnAbort
        Editor.Editor.VFrame.Child = Nothing
    End Sub

    ''' <summary>
    ''' Lines are always Locked regardless of the container button, and no transition is added for
    ''' them.
    ''' </summary>
    Private Sub VAddLine_OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Handles VAddLine.OnAddItem
        Editor.Editor.VFrame.Child = Nothing
        Dim changes As New ChangeCollection
        Dim defData As Dictionary(Of String, Object)
        Dim line As New EditLine()
        line.Locked = True
        Dim scale As Double = Editor.Editor.Scale

        defData = VAddLine.GetData()

        Dim data As New Dictionary(Of String, Object)
        Dim p1 As System.Windows.Point = CType(defData("Point1"), System.Windows.Point)
        Dim p2 As System.Windows.Point = CType(defData("Point2"), System.Windows.Point)

        ' Example: p1 (10,20) and p2 (110,20) give a center of (60,20) in the adder's coordinates.
        Dim centerPoint As New System.Windows.Point(p1.X + (p2.X - p1.X) * 0.5, p1.Y + (p2.Y - p1.Y) * 0.5)


        Dim rect As New System.Windows.Rect(p1, p2)

        ' The endpoints are normalized into their bounding box, and a zero extent maps to 0. In
        ' the example, the width is 100 and the height is 0, so p1 becomes (0,0) and p2 becomes
        ' (1,0).
        p1 = New System.Windows.Point(If(rect.Width > 0, (p1.X - rect.X) / rect.Width, 0), If(rect.Height > 0, (p1.Y - rect.Y) / rect.Height, 0))
        p2 = New System.Windows.Point(If(rect.Width > 0, (p2.X - rect.X) / rect.Width, 0), If(rect.Height > 0, (p2.Y - rect.Y) / rect.Height, 0))

        ' The padding from cap types, cap sizes and thickness is added to both the width and the
        ' height after scaling, so caps at the ends stay inside the item's Size.
        Dim outs As Double = EditLine.CalculateStrokeOuts(defData("StartCap"), defData("StartCapSize"), defData("EndCap"), defData("EndCapSize"), defData("Thickness"))
        rect.Width = rect.Width * scale
        rect.Height = rect.Height * scale
        rect.Width = rect.Width + outs
        rect.Height = rect.Height + outs
        data.Add("Thickness", defData("Thickness"))
        data.Add("StartCap", defData("StartCap"))
        data.Add("EndCap", defData("EndCap"))
        data.Add("StartCapSize", defData("StartCapSize"))
        data.Add("EndCapSize", defData("EndCapSize"))
        data.Add("Point1", p1)
        data.Add("Point2", p2)
        ' The control point is the midpoint of the normalized endpoints, for example (0.5,0), so
        ' the new line starts straight.
        data.Add("ControlPoint", New System.Windows.Point(p1.X + (p2.X - p1.X) * 0.5, p1.Y + (p2.Y - p1.Y) * 0.5))
        data.Add("IsCircular", False)

        data.Add("Size", rect.Size)

        line.vSet("Property.Stroke", Editor.Defaults.GetStroke(), Nothing)
        line.Name = GetName("Line")
        line.SetData(data)
        ' Location centers the padded size on the midpoint, and Scale = 1/scale undoes the
        ' multiplication by the view scale above.
        line.Location = New System.Windows.Point(centerPoint.X - rect.Width / 2, centerPoint.Y - rect.Height / 2)
        line.Scale = 1 / scale
        Editor.Editor.Add(line, changes)

        If Editor.Editor.CanChangeParent(line) AndAlso Editor.Editor.IsValidFriendParentValue(VAddLine.lastfriend) Then
            Editor.Editor.AddFriendToParent(line, VAddLine.lastfriend, changes)
        End If

        Editor.ChangeManager.AddDone(changes)
        line.UpdateLayout()

        Editor.Selection.SetSelection(line)

    End Sub
    ''' <summary>
    ''' Always numbers the name from 1: "Rect" with Rect1 and Rect2 already present returns "Rect3".
    ''' </summary>
    Public Function GetName(ByVal input As String) As String
        Return GetName(input, True)
    End Function
    ''' <summary>
    ''' An empty input becomes "Item". With addIndex False, an unused input is returned unchanged.
    ''' Otherwise the trailing digits are split off by GetNumber and counting resumes from them: if
    ''' "Shape5" is taken, it tries Shape5, then Shape6. For "Shape" the number part is 0, so Shape0
    ''' is tried first.
    ''' </summary>
    Public Function GetName(ByVal input As String, ByVal addIndex As Boolean) As String
        Dim s As Integer

        If input = "" Then input = "Item"
        If Not addIndex Then
            If Not IsNameFound(input) Then Return input
            If addIndex Then
                s = 1
            Else
                Dim splits As String() = GetNumber(input)
                input = splits(0)
                s = splits(1)
            End If

        Else
            s = 1
        End If

        Dim name As String
        ' The loop ends at the first candidate that IsNameFound rejects; it terminates because the
        ' children list is finite.
        Do
            name = input & s
            If Not IsNameFound(name) Then
                Exit Do
            End If
            s += 1
        Loop

        Return name
    End Function
    ''' <summary>
    ''' Linear scan with a case-sensitive comparison; every child must be an EditItem, or CType
    ''' throws.
    ''' </summary>
    Public Function IsNameFound(ByVal name As String) As Boolean
        For i As Integer = 0 To Editor.Editor.Children.Count - 1

            If CType(Editor.Editor.Children(i), EditItem).Name = name Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Splits a name into a prefix and its trailing number by scanning back to the last non-digit
    ''' character. "Box12" gives ("Box","12"), "Box" gives ("Box","0"), and an all-digit name such
    ''' as "42" gives ("","42"). An empty name takes the all-digit branch and returns two empty
    ''' strings.
    ''' </summary>
    Public Function GetNumber(ByVal name As String) As String()
        Dim start As Integer = -1
        For i As Integer = name.Length - 1 To 0 Step -1
            If Not Char.IsNumber(name.Chars(i)) Then
                start = i
                Exit For
            End If
        Next
        If start < 0 Then
            Dim v(1) As String
            v(0) = ""
            v(1) = name
            Return v
        End If
        If start >= name.Length - 1 Then
            Dim v(1) As String
            v(0) = name
            v(1) = 0
            Return v
        Else
            start = start + 1
            Dim v(1) As String
            v(0) = name.Substring(0, start)
            v(1) = name.Substring(start, name.Length - start)

            Return v
        End If
    End Function
End Class
