''' <summary>
''' Runs in-place editing of one text or custom shape item. BeginEdit puts the matching inline
''' editor into the editor's VFrame, flags the item as editing, and saves a snapshot of its
''' location, size, scale, rotation and content in _ItemData. When the text editor raises OnFinish
''' or the shape editor raises OnComplete, the handlers write the edited data back to the item,
''' empty the VFrame, and pass the change manager an EditorChange holding the old snapshot and the
''' new values. BeginEdit must run first, because every handler reads Item and _ItemData.
''' </summary>
Public Class ItemsEditor
    Public Sub New(ByVal editor As Editor)
        Me.Editor = editor
        Me.TextEditor = New TextEditor(Me.Editor)
        Me.customShapeEditor = New VEditCustomShape(Me.Editor)
    End Sub

    ''' <summary>
    ''' An item that is neither EditText nor EditShape still becomes Item and empties the VFrame,
    ''' but _ItemData keeps the previous edit's snapshot.
    ''' </summary>
    Public Sub BeginEdit(ByVal item As SmartPresenterSimple.EditItem)
        Me._Item = item
        ' Emptying the frame first means no earlier inline editor stays shown when the new item is
        ' of another type.
        Me.Editor.Editor.VFrame.Child = Nothing
        If (TypeOf item Is SmartPresenterSimple.EditText) Then
            Dim item1 As SmartPresenterSimple.EditText = CType(item, SmartPresenterSimple.EditText)
            Me.Editor.Editor.VFrame.Child = Me.TextEditor
            Me.TextEditor.StartEditing(CType(item, SmartPresenterSimple.EditText))
            item1.Editing = True
            ' The snapshot order is location, size, scale, rotation, then document data. The
            ' NewData list in TextEditor_OnFinish uses the same order, so entries pair up by
            ' index.
            Me._ItemData.Clear()
            Me._ItemData.Add(item1.Location)
            Me._ItemData.Add(item1.GetSize)
            Me._ItemData.Add(item1.GetScale)
            Me._ItemData.Add(item1.GetRotation)
            Me._ItemData.Add(item1.RTB.GetData)
            item1.UpdateLayout()
        ElseIf (TypeOf item Is SmartPresenterSimple.EditShape) Then
            Dim shape As SmartPresenterSimple.EditShape = CType(item, SmartPresenterSimple.EditShape)
            Me.Editor.Editor.VFrame.Child = Me.customShapeEditor
            shape.Editing = True
            Me.customShapeEditor.UpdateLayout()
            Me.customShapeEditor.StartEditing(CType(item, SmartPresenterSimple.EditShape))
            ' Shape snapshots have six entries, adding SpecialShape. This matches the NewData list
            ' built in customShapeEditor_OnComplete.
            Me._ItemData.Clear()
            Me._ItemData.Add(shape.Location)
            Me._ItemData.Add(shape.GetSize)
            Me._ItemData.Add(shape.GetScale)
            Me._ItemData.Add(shape.GetRotation)
            Me._ItemData.Add(shape.ShapeData)
            Me._ItemData.Add(shape.SpecialShape)
        End If
    End Sub

    Private Sub TextEditor_OnFinish(ByVal sender As Object, ByVal e As EventArgs) Handles TextEditor.OnFinish
        Dim change As ChangeCollection = New ChangeCollection
        Dim text As SmartPresenterSimple.EditText = CType(Me.Item, SmartPresenterSimple.EditText)
        ' The document data is read once and used for two things: it is written to the item, and
        ' it is recorded as the last NewData entry.
        Dim data As SmartPresenterSimple.SPTBox.DocumentData = Me.TextEditor.TxtBox.GetData
        text.SetRTBData(data)
        Me.Editor.Editor.VFrame.Child = Nothing
        text.Editing = False
        ' As read here, the editor's Data array holds width, height, centre point and scale, in
        ' that order.
        Dim data2 As Object() = Me.TextEditor.Data
        text.Width = CDbl(data2(0))
        text.Height = CDbl(data2(1))
        Dim newLocation As New Windows.Point
        newLocation = CType(data2(2), Windows.Point)
        text.Scale = CDbl(data2(3))
        ' The centre is mapped from Back's coordinates into the Renderer's. Half the size is then
        ' subtracted to give the top-left corner. For example, a centre of (200,150) with size
        ' 100×40 becomes location (150,130), assuming an identity transform.
        newLocation = Me.Editor.Editor.Back.TransformToVisual(Me.Editor.Editor.Renderer).Transform(newLocation)
        newLocation = CType(newLocation - New Windows.Point(CDbl(data2(0) / 2), CDbl(data2(1) / 2)), Windows.Point)
        text.Location = newLocation
        text.UpdateLayout()
        Me.Editor.Selection.ClearSelection()
        Dim collection3 As New List(Of Object)
        Dim collection2 As New List(Of Object)
        ' The snapshot is copied into a new list, so a later BeginEdit that clears _ItemData does
        ' not change the recorded OldData.
        collection3.AddRange(Me._ItemData)
        collection2.Clear()
        collection2.Add(text.Location)
        collection2.Add(text.GetSize)
        collection2.Add(text.GetScale)
        collection2.Add(text.GetRotation)
        collection2.Add(data)
        change.Add(New EditorChange(Me.Editor, New Object() {"Action", "CompleteEditText", "OldData", collection3, "NewData", collection2, "Item", text}))
        ' AddFriendToParent receives the same ChangeCollection, so any reparenting travels in the
        ' same AddDone call as the text edit.
        Dim availableFriendAt As Windows.Media.Visual = CType(Me.Editor.Editor.GetAvailableFriendAt(text, True), Windows.Media.Visual)
        If (Me.Editor.Editor.CanChangeParent(text) AndAlso Me.Editor.Editor.IsValidFriendParentValue(availableFriendAt)) Then
            Me.Editor.Editor.AddFriendToParent(text, availableFriendAt, change)
        End If
        ' The edit entry was added above, so this count is at least one here.
        If (change.Count > 0) Then
            Me.Editor.ChangeManager.AddDone(change)
        End If
        ' A failed focus call is swallowed so that it cannot stop the finished edit.
        Try
            Me.Editor.Editor.Focus()
        Catch exception1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An abort records no change and leaves the item's data and _ItemData as they were.
    ''' </summary>
    Private Sub customShapeEditor_OnAbort(ByVal sender As Object, ByVal e As EventArgs) Handles customShapeEditor.OnAbort
        Me.Editor.Editor.VFrame.Child = Nothing
        CType(Me.Item, SmartPresenterSimple.EditShape).Editing = False
    End Sub

    Private Sub customShapeEditor_OnComplete(ByVal sender As Object, ByVal e As EventArgs) Handles customShapeEditor.OnComplete
        Dim data As SmartPresenterSimple.ShapeData = CType(Me.customShapeEditor.GetData, SmartPresenterSimple.ShapeData)
        Dim index As Integer
        ' With fewer than two path nodes the edit is refused, and the code takes the abort path
        ' below.
        If (data.PathNodes.Count >= 2) Then
            Dim pathNodes As List(Of SmartPresenterSimple.PathNode) = data.PathNodes
            Dim rectfromPoints As Windows.Rect = SmartPresenterSimple.Math2D.GetRectfromPoints(pathNodes)
            ' Each node's point, pre point and post point become fractions of the bounding
            ' rectangle. For example, with left 10, top 20, width 100 and height 50, the point
            ' (60,45) becomes (0.5,0.5). A zero width or height skips this step, which avoids
            ' dividing by zero, and the nodes keep their absolute coordinates.
            If ((rectfromPoints.Width > 0) AndAlso (rectfromPoints.Height > 0)) Then
                For index = 0 To pathNodes.Count - 1
                    pathNodes.Item(index) = New SmartPresenterSimple.PathNode(New Windows.Point((CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).Point.X - rectfromPoints.Left) / rectfromPoints.Width, (CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).Point.Y - rectfromPoints.Top) / rectfromPoints.Height), New Windows.Point((CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).PrePoint.X - rectfromPoints.Left) / rectfromPoints.Width, (CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).PrePoint.Y - rectfromPoints.Top) / rectfromPoints.Height), New Windows.Point((CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).PostPoint.X - rectfromPoints.Left) / rectfromPoints.Width, (CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).PostPoint.Y - rectfromPoints.Top) / rectfromPoints.Height), CType(pathNodes.Item(index), SmartPresenterSimple.PathNode).NodeType)
                Next
            End If
            Dim shape As SmartPresenterSimple.EditShape = CType(Me.Item, SmartPresenterSimple.EditShape)
            ' The bounding size is multiplied by the reciprocal of the shape's scale, so a scale
            ' of 2 turns a width of 100 into 50.
            Dim scale As Double = (1 / shape.Scale)
            Dim tmp1 As New Dictionary(Of String, Object)
            Dim dictionary As Dictionary(Of String, Object) = TryCast(tmp1, Dictionary(Of String, Object))
            ' Half the stroke outset is added on every side. For example, with CalculateStrokeOuts
            ' 4, scale 1 and width 100, the rectangle is 104 wide and starts 52 left of the
            ' centre.
            Dim num3 As Double = (shape.CalculateStrokeOuts / 2)
            ' This is the centre of the nodes' bounding rectangle, and the new rectangle is laid
            ' out around it.
            Dim newLocation As New Windows.Point With {.X = rectfromPoints.Left + (rectfromPoints.Width / 2), .Y = rectfromPoints.Top + (rectfromPoints.Height / 2)}
            Dim rect As New Windows.Rect(newLocation.X - (((rectfromPoints.Width * 0.5) * scale) + num3), newLocation.Y - (((rectfromPoints.Height * 0.5) * scale) + num3), (rectfromPoints.Width * scale) + (num3 * 2), (rectfromPoints.Height * scale) + (num3 * 2))
            dictionary.Add("ShapeData", data)
            dictionary.Add("Size", rect.Size)
            ' Completing a custom edit sets SpecialShape to 0.
            dictionary.Add("SpecialShape", 0)
            shape.SetData(dictionary)
            ' The rotation is reset to 0 and the location is set to the computed rectangle's
            ' top-left corner.
            shape.Rotation = 0
            shape.Location = rect.Location
            shape.Scale = shape.Scale
            Me.Editor.Editor.VFrame.Child = Nothing
            shape.Editing = False
            shape.UpdateLayout()
            Dim collection2 As New List(Of Object)
            Dim collection As New List(Of Object)
            ' A copy of the snapshot, for the same reason as in the text handler.
            collection2.AddRange(Me._ItemData)
            collection.Add(shape.Location)
            collection.Add(shape.GetSize)
            collection.Add(shape.GetScale)
            collection.Add(shape.GetRotation)
            collection.Add(shape.ShapeData)
            collection.Add(shape.SpecialShape)
            ' Unlike the text path, the single EditorChange goes to AddDone directly, without a
            ' ChangeCollection.
            Me.Editor.ChangeManager.AddDone(New EditorChange(Me.Editor, New Object() {"Action", "CompleteEditCustomShape", "OldData", collection2, "NewData", collection, "Item", shape}))
        Else
            ' The refused edit leaves the shape as it was, drawn again as after an abort.
            customShapeEditor_OnAbort(sender, e)
        End If
    End Sub

    Public Property Item As SmartPresenterSimple.EditItem
        Get
            Return Me._Item
        End Get
        Set(value As SmartPresenterSimple.EditItem)
            Me._Item = value
        End Set
    End Property

    ''' <summary>
    ''' Ordered snapshot of the item being edited. It is overwritten only when BeginEdit receives
    ''' text or shape items.
    ''' </summary>
    Friend _ItemData As New List(Of Object)
    Friend _Item As SmartPresenterSimple.EditItem
    ''' <summary>
    ''' These fields are declared WithEvents so that the Handles clauses above attach to whichever
    ''' instances they hold.
    ''' </summary>
    Public WithEvents customShapeEditor As SmartPresenterSimple.VEditCustomShape
    Public WithEvents TextEditor As SmartPresenterSimple.TextEditor
    Public WithEvents Editor As SmartPresenterSimple.Editor
End Class
