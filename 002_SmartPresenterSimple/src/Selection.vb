' Keeps the editor's current selection and drives mouse move, scale, rotate, resize and line-point
' edits of the selected items. It also records each finished gesture as an EditorChange. Every
' gesture follows the same order: a Begin call or RefreshSelection captures the pre-drag state in
' SelectionData and the friend lists. The per-move methods then rebuild positions from that
' captured state rather than from the current state. The matching End method records
' old-versus-current data before RefreshSelection reloads the captured state. Selection membership
' changes go through SetSelection, Add, Remove, the toggle methods or ClearSelection, which keep
' each item's SelectionState in step and swap the frame shown in Editor.Editor.VFrame.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports WPFControls

Partial Public Class Selection
    ''' <summary>
    ''' Three on-canvas frames, one per selection shape: multi-item, single item and single line.
    ''' Whichever fits is made the one child of Editor.Editor.VFrame by BeginMove, BeginLineTrans or
    ''' RefreshSelection.
    ''' </summary>
    Public VSelect As MultiSelectBounds
    Public VOnlySelect As SingleItemSelection
    Public VLineSelection As SingleLineSelection
    ''' <summary>
    ''' The owning editor; the canvas is reached as Editor.Editor and the animation pane as
    ''' Editor.APane.
    ''' </summary>
    Friend Editor As Editor
    ''' <summary>
    ''' Pairs the captured pre-drag state of friends and selected items with their current state,
    ''' for undo. Friends are listed first and selected items after, so position i in odatas, ndatas
    ''' and nitms always refers to the same item. A Nothing collection records nothing.
    ''' </summary>
    Public Sub EndTransformByMouse(changes As ChangeCollection)
        If changes Is Nothing Then Exit Sub
        Dim itm As IChild
        Dim nitms As New List(Of IChild)
        Dim odatas As New List(Of ItemSelectionData)
        Dim ndatas As New List(Of ItemSelectionData)
        ' Relies on SelectionFriendsData being index-aligned with SelectionFriends, as
        ' LoadSelection fills them.
        For i = 0 To SelectionFriends.Count - 1
            itm = SelectionFriends(i)
            nitms.Add(itm)
            odatas.Add(SelectionFriendsData(i))
            ndatas.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Next
        ' SelectionData(i) belongs to SelectedItems(i) because LoadItemsSelectionData fills it in
        ' selection order.
        For i = 0 To SelectedItems.Count - 1
            itm = SelectedItems(i)
            nitms.Add(itm)
            odatas.Add(SelectionData(i))
            ndatas.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
            Dim newPaths As New List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
            Dim oldPaths As New List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
            ' The EditorChange arguments alternate a key name and its value; the path lists passed
            ' here are freshly created and empty.
            changes.Add(New EditorChange(Editor, "Action", "TransformByMouse", "OldData", odatas, "NewData", ndatas, "Items", nitms, "oldPaths", oldPaths, "NewPaths", newPaths))
        Next
    End Sub
    ''' <summary>
    ''' Moves all selected items and their friends by trans, given in Renderer coordinates. The
    ''' offset is added to the captured center, not the live one, so each mouse move sets an
    ''' absolute position from the drag start. Example: captured center (100,50), trans (10,-5),
    ''' size 40x20 gives center (110,45) and Location (90,35).
    ''' </summary>
    Public Sub TransByMouse(trans As Point)
        For i = 0 To SelectionData.Count - 1
            Dim nCenter As Point = SelectionData(i).Center
            nCenter += trans
            Dim nSize As Size = SelectionData(i).Item.GetSize
            ' Location is the top-left corner, so half the size is subtracted from the wanted
            ' center.
            DirectCast(SelectionData(i).Item, EditItem).Location = New Point(nCenter.X - nSize.Width / 2, nCenter.Y - nSize.Height / 2)
        Next
        For i = 0 To SelectionFriendsData.Count - 1
            Dim nCenter As Point = SelectionFriendsData(i).Center
            nCenter += trans
            Dim nSize As Size = SelectionFriendsData(i).Item.GetSize
            DirectCast(SelectionFriendsData(i).Item, EditItem).Location = New Point(nCenter.X - nSize.Width / 2, nCenter.Y - nSize.Height / 2)
        Next
        ' Indicators are refreshed once, after every item has been placed.
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' The change is recorded first, while SelectionData still holds the pre-drag state.
    ''' RefreshSelection reloads SelectionData from the items' current state, so running it earlier
    ''' would make old and new data equal.
    ''' </summary>
    Public Sub EndTransByMouse(changes As ChangeCollection)
        EndTransformByMouse(changes)
        RegainParents(changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' center is in Back coordinates. Each captured center is mapped Renderer to Back, repositioned
    ''' by Math2D.GetPointAt with the factor relative to center, then mapped back to Renderer. The
    ''' item's scale becomes the captured scale times scale, so the factor is relative to the drag
    ''' start. Example: captured scale 2 and scale 1.5 give 3.
    ''' </summary>
    Public Sub ScaleByMouse(center As Point, scale As Double)
        For i = 0 To SelectionData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, scale)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionData(i).Item.GetSize
            DirectCast(SelectionData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionData(i).Item, EditItem).Scale = SelectionData(i).Scale * scale
        Next
        ' Friends get the same treatment so they keep their placement relative to the selected
        ' items.
        For i = 0 To SelectionFriendsData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionFriendsData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, scale)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionFriendsData(i).Item.GetSize
            DirectCast(SelectionFriendsData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionFriendsData(i).Item, EditItem).Scale = SelectionFriendsData(i).Scale * scale
        Next
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' Same order as EndTransByMouse: record, re-parent, then reload the captured state.
    ''' </summary>
    Public Sub EndScaleByMouse(changes As ChangeCollection)
        EndTransformByMouse(changes)
        RegainParents(changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Same coordinate round trip as ScaleByMouse, but GetPointAt is given ang with factor 1.0, so
    ''' distances to center are kept. Each rotation is the captured rotation plus ang. Example:
    ''' captured 30 and ang 15 give 45.
    ''' </summary>
    Public Sub RotateByMouse(center As Point, ang As Double)
        For i = 0 To SelectionData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, ang, 1.0R)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionData(i).Item.GetSize
            DirectCast(SelectionData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionData(i).Item, EditItem).Rotation = SelectionData(i).Rotation + ang
        Next
        For i = 0 To SelectionFriendsData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionFriendsData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, ang, 1.0R)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionFriendsData(i).Item.GetSize
            DirectCast(SelectionFriendsData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionFriendsData(i).Item, EditItem).Rotation = SelectionFriendsData(i).Rotation + ang
        Next
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' Adds ang to the frame's Rotation so the multi-item frame stays turned. RefreshSelection
    ''' resets _Rotation only for zero or one item, so with several items GetBackSelectionRect uses
    ''' the new value.
    ''' </summary>
    Public Sub EndRotateByMouse(center As Point, ang As Double, changes As ChangeCollection)
        Rotation = Rotation + (ang)
        EndTransformByMouse(changes)
        RegainParents(changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Lets every selected item look up the friend parent found at its new place, through
    ''' RegainNewParent.
    ''' </summary>
    Public Sub RegainParents(changes)
        For i = 0 To SelectedItems.Count - 1
            RegainNewParent(SelectedItems(i), changes)
        Next
    End Sub
    ''' <summary>
    ''' Wraps the selection in a new EditInvesible container, sized to the bounding box of all
    ''' selected items' corners in Back coordinates. The container is inserted through
    ''' Editor.Editor.Insert at the smallest Children index held by any selected item. The selected
    ''' items are attached to it as friends where the editor allows, and the container is then
    ''' locked, made the sole selection and returned.
    ''' </summary>
    Public Function GroupCurrentSelection(c As ChangeCollection) As EditInvesible
        Dim temp As New EditInvesible
        ' Starting from Children.Count lets Math.Min settle on the lowest real index among the
        ' selected items.
        Dim index As Integer = Editor.Editor.Children.Count
        Dim parent_children As New List(Of EditItem)
        Dim ptns As New List(Of Point)
        For i = 0 To SelectedItems.Count - 1
            Dim itm As EditItem = SelectedItems(i)
            ' The corners are taken through each item's own transform, so rotated or scaled items
            ' contribute their real extent, not their unrotated size.
            Dim trans As Transform = itm.TransformToVisual(Editor.Editor.Back)
            index = Math.Min(index, Editor.Editor.Children.IndexOf(SelectedItems(i)))
            parent_children.Add(SelectedItems(i))
            ptns.Add(trans.Transform(New Point(0R, 0R)))
            ptns.Add(trans.Transform(New Point(itm.ActualWidth, 0R)))
            ptns.Add(trans.Transform(New Point(0R, itm.ActualHeight)))
            ptns.Add(trans.Transform(New Point(itm.ActualWidth, itm.ActualHeight)))
        Next
        Dim grpBounds As Rect = WPFControls.Math2D.GetRectfromPoints(ptns)
        temp.Locked = False
        ' Rotation and Scale are set to the negated editor Rotate and the reciprocal of editor
        ' Scale. Example: editor Scale 2 gives container Scale 0.5.
        temp.Rotation = -Editor.Editor.Rotate
        temp.Scale = 1.0R / Editor.Editor.Scale
        Dim grpSize As Size = grpBounds.Size
        temp.SetSize(grpSize)
        Dim trans1 As GeneralTransform = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
        ' The box center is mapped from Back into Renderer coordinates, and Location is that
        ' center minus half the box size.
        Dim grpCent As Point = trans1.Transform(New Point(grpBounds.X + grpBounds.Width / 2, grpBounds.Y + grpBounds.Height / 2))
        temp.Location = New Point(grpCent.X - grpSize.Width / 2, grpCent.Y - grpSize.Height / 2)
        Editor.Editor.Insert(temp, index, c)
        ' An item is attached to the group only if it has no friend parent, or its friend parent
        ' is outside the selection. Items whose parent is also selected stay under that parent,
        ' which itself joins the group.
        For i = 0 To SelectedItems.Count - 1
            If SelectedItems(i).ParentFriend IsNot Nothing Then
                If Not SelectedItems.Contains(SelectedItems(i).ParentFriend) Then
                    If Editor.Editor.CanChangeParent(SelectedItems(i)) AndAlso Editor.Editor.IsValidFriendParentValue(temp) Then
                        Editor.Editor.AddFriendToParent(SelectedItems(i), temp, c)
                    End If
                End If
            Else
                If Editor.Editor.CanChangeParent(SelectedItems(i)) AndAlso Editor.Editor.IsValidFriendParentValue(temp) Then
                    Editor.Editor.AddFriendToParent(SelectedItems(i), temp, c)
                End If
            End If
        Next
        ' Locked stays False while friends are attached and is set True only afterwards.
        temp.Locked = True
        SetSelection(temp)
        Return temp
    End Function
    ''' <summary>
    ''' True when some selected item has a locked parent that is not itself selected. A locked
    ''' ancestor that is also selected does not block the move. BeginMove beeps in that case.
    ''' </summary>
    Function IsAnyParentLocked() As Boolean
        Dim par As EditItem
        For i = 0 To SelectedItems.Count - 1
            par = DirectCast(SelectedItems(i), EditItem).GetLockedParent
            If par IsNot Nothing Then
                If Not SelectedItems.Contains(par) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    Public Function IsSelectionVisible() As Boolean
        Return VSelect.IsVisible OrElse VOnlySelect.IsVisible OrElse VLineSelection.IsVisible
    End Function
    ''' <summary>
    ''' Prepares a drag. With one item and no locked parent, it captures that item's friends, then
    ''' either starts a line translation or shows the single-item frame. With several items, it
    ''' captures the friend state and shows the multi frame. The frame takes mouse capture so the
    ''' drag keeps receiving input outside it.
    ''' </summary>
    Public Sub BeginMove()
        If IsOneSelection Then
            If Not First.HasLockedParent Then
                LoadOnlySelection()
                If TypeOf First Is EditLine Then
                    BeginLineTrans()
                    VLineSelection.CaptureMouse()
                Else
                    If Not VOnlySelect.IsVisible Then
                        ' VFrame holds one child, so assigning a frame replaces any other frame
                        ' shown.
                        Editor.Editor.VFrame.Child = VOnlySelect
                        ' UpdateLayout gives the newly placed frame a layout before it captures
                        ' the mouse.
                        VOnlySelect.UpdateLayout()
                    End If
                    VOnlySelect.CaptureMouse()
                End If
            End If
        Else
            If Not IsAnyParentLocked() Then
                ' LoadSelection must run before the drag so TransByMouse, ScaleByMouse and
                ' RotateByMouse have the friend state to build from.
                LoadSelection()
                If Not VSelect.IsVisible Then
                    Editor.Editor.VFrame.Child = VSelect
                    VSelect.UpdateLayout()
                End If
                VSelect.CaptureMouse()
            Else
                Beep()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Captures the line's Point1, Point2, ControlPoint, location and size, in that order.
    ''' EndLineEdit builds its new data in the same order so both lists pair up by index. Returns
    ''' False, capturing nothing, unless exactly one unlocked EditLine is selected.
    ''' </summary>
    Public Function BeginLineEdit() As Boolean
        If IsOneSelection AndAlso Not First.HasLockedParent Then
            If TypeOf First Is EditLine Then
                Dim FItm As EditLine = SelectedItems.First
                LineSelectionData.Clear()
                LineSelectionData.Add(FItm.Point1)
                LineSelectionData.Add(FItm.Point2)
                LineSelectionData.Add(FItm.ControlPoint)
                LineSelectionData.Add(FItm.GetLocation)
                LineSelectionData.Add(FItm.GetSize)
                LoadOnlySelection()
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Takes the three points as absolute Renderer positions. It fits a box around the curve they
    ''' define and stores each point as a 0 to 1 fraction of that box. The box is then resized for
    ''' the item's scale and stroke, keeping its center. Example: box X 100, width 50 and p1.X 125
    ''' give a stored X of 0.5.
    ''' </summary>
    Public Sub EditLine(p1 As Point, p2 As Point, cPoint As Point)
        Dim FItm As EditLine = SelectedItems.First
        ' The points arrive as final positions, so any earlier rotation is cleared rather than
        ' applied on top of them.
        FItm.Rotation = 0R
        Dim bnds1 As Rect = Math2D.GetRectfromPoints(SmartPresenterSimple.EditLine.GetPoints(p1, p2, cPoint, FItm.IsCircular, New TranslateTransform))
        Dim cent1 As New Point(bnds1.X + bnds1.Width / 2, bnds1.Y + bnds1.Height / 2)
        Dim trans As New ScaleTransform(1.0! / FItm.Scale, 1.0! / FItm.Scale, cent1.X, cent1.Y)
        ' A zero-width or zero-height box yields 0 for that coordinate instead of dividing by
        ' zero.
        p1 = New Point(If(bnds1.Width > 0.0, (p1.X - bnds1.X) / bnds1.Width, 0.0), If(bnds1.Height > 0.0, (p1.Y - bnds1.Y) / bnds1.Height, 0.0))
        p2 = New Point(If(bnds1.Width > 0.0, (p2.X - bnds1.X) / bnds1.Width, 0.0), If(bnds1.Height > 0.0, (p2.Y - bnds1.Y) / bnds1.Height, 0.0))
        cPoint = New Point(If(bnds1.Width > 0.0, (cPoint.X - bnds1.X) / bnds1.Width, 0.0), If(bnds1.Height > 0.0, (cPoint.Y - bnds1.Y) / bnds1.Height, 0.0))
        Dim sOuts As Double = DirectCast(FItm, EditLine).CalculateStrokeOuts
        ' ScaleX and ScaleY are 1/Scale, so the box shrinks to the item's unscaled size. Example:
        ' width 50 and Scale 2 give 25, and a stroke outset of 4 then gives 29.
        bnds1.Width = bnds1.Width * trans.ScaleX
        bnds1.Height = bnds1.Height * trans.ScaleY
        bnds1.Width += sOuts
        bnds1.Height += sOuts
        DirectCast(FItm, EditLine).SetPoints(p1, p2, cPoint)
        ' The location is centered on cent1, the center of the unscaled box, so the line's middle
        ' stays where the points put it.
        FItm.Location = New Point(cent1.X - bnds1.Width / 2, cent1.Y - bnds1.Height / 2)
        FItm.SetSize(bnds1.Size)
    End Sub
    ''' <summary>
    ''' Records the EditLine change from the data captured by BeginLineEdit and the line's current
    ''' values, then reloads the selection state.
    ''' </summary>
    Public Sub EndLineEdit(changes As ChangeCollection)
        Dim oldData As New List(Of Object)
        oldData.AddRange(LineSelectionData)
        Dim newData As New List(Of Object)
        Dim FItm As EditLine = SelectedItems.First
        newData.Add(FItm.Point1)
        newData.Add(FItm.Point2)
        newData.Add(FItm.ControlPoint)
        newData.Add(FItm.GetLocation)
        newData.Add(FItm.GetSize)
        changes.Add(New EditorChange(Editor, "Action", "EditLine", "Item", SelectedItems.First, "OldData", oldData, "NewData", newData))
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Stores the mouse position relative to the line frame in VLineSelection.p as the drag
    ''' reference, and captures the mouse.
    ''' </summary>
    Public Sub BeginLineTrans()
        If Not VLineSelection.IsVisible Then
            Editor.Editor.VFrame.Child = VLineSelection
        End If
        VLineSelection.p = Mouse.GetPosition(VLineSelection)
        VLineSelection.CaptureMouse()
    End Sub
    ''' <summary>
    ''' p is an offset in the view's scaled and rotated space. Dividing by the editor Scale and
    ''' rotating by minus Rotate turns it into a Renderer offset, which is added to the captured
    ''' center. Example: Scale 2, Rotate 0 and p (20,10) give an offset of (10,5).
    ''' </summary>
    Public Sub TransLine(p As Point)
        Dim cPos As Point = SelectionData(0).Center
        p.X = p.X / (Editor.Editor.Scale)
        p.Y = p.Y / (Editor.Editor.Scale)
        cPos = cPos + Math2D.GetPointAt(New Point, p, -Editor.Editor.Rotate, 1.0!)
        Dim nSize As Size = First.GetSize
        DirectCast(First, EditItem).Location = New Point(cPos.X - nSize.Width / 2, cPos.Y - nSize.Height / 2)
    End Sub
    ''' <summary>
    ''' Records through the single-item recorder; unlike the other End methods, it does no
    ''' re-parenting.
    ''' </summary>
    Public Sub EndLineTrans(changes As ChangeCollection)
        EndTransformOneByMouse(changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' The three frames are created once per Selection and reused for every selection change.
    ''' </summary>
    Public Sub New(editor As Editor)
        Me.Editor = editor
        VSelect = New MultiSelectBounds(editor)
        VOnlySelect = New SingleItemSelection(editor)
        VLineSelection = New SingleLineSelection(editor)
    End Sub
    ''' <summary>
    ''' Order matters: First is index 0, and SelectionData is kept index-aligned with this list.
    ''' </summary>
    Friend SelectedItems As New List(Of IChild)
    ''' <summary>
    ''' Center, rotation, scale and size captured by LoadItemsSelectionData, whenever
    ''' RefreshSelection runs with one or more items.
    ''' </summary>
    Friend SelectionData As New List(Of ItemSelectionData) 'old list of SelectionData
    Friend LineSelectionData As New List(Of Object) 'for individual line points data
    ''' <summary>
    ''' Friends captured for a multi-item drag by LoadSelection, with their state at the same index.
    ''' </summary>
    Friend SelectionFriendsData As New List(Of ItemSelectionData)
    Friend SelectionFriends As New List(Of IChild)
    ''' <summary>
    ''' Friends captured for a single-item drag by LoadOnlySelection, with their state at the same
    ''' index.
    ''' </summary>
    Friend OnlySelectionFriendsData As New List(Of ItemSelectionData)
    Friend OnlySelectionFriends As New List(Of IChild)
    ''' <summary>
    ''' Raised with Nothing as its argument after every membership change that reaches it.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Replaces the whole selection with one item. Old items are set NotSelected before the new one
    ''' is added, so reselecting an already selected item still leaves it OnlySelected. UpdateLayout
    ''' makes the item's size current before RefreshSelection measures it.
    ''' </summary>
    Public Sub SetSelection(item As IVisual)
        Dim oldItems() As IChild = SelectedItems.ToArray
        SelectedItems.Clear()
        For i = 0 To oldItems.Length - 1
            oldItems(i).setSelectionState(SelectionState.NotSelected)
        Next
        SelectedItems.Add(DirectCast(item, IChild))
        item.AsFWElement.UpdateLayout()
        SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Does nothing for an item already selected. Rotation is reset to minus the editor Rotate. A
    ''' first item becomes OnlySelected; at two items both become Selected, demoting the first;
    ''' beyond that only the new item is marked.
    ''' </summary>
    Public Sub Add(item As IVisual)
        If SelectedItems.Contains(item) Then Exit Sub
        Rotation = -Editor.Editor.Rotate
        SelectedItems.Add(DirectCast(item, IChild))
        If SelectedItems.Count = 1 Then
            SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        ElseIf SelectedItems.Count = 2 Then
            SelectedItems(0).setSelectionState(SelectionState.Selected)
            SelectedItems(1).setSelectionState(SelectionState.Selected)
        Else
            DirectCast(item, IChild).setSelectionState(SelectionState.Selected)
        End If
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Items already selected are skipped, including duplicates within the array, because Contains
    ''' is checked as each item is added. With one item left it is OnlySelected; otherwise every
    ''' item is set Selected. An empty array still refreshes and raises SelectionChanged.
    ''' </summary>
    Public Sub Add(items() As IChild)
        Rotation = -Editor.Editor.Rotate
        For i = 0 To items.Length - 1
            If Not SelectedItems.Contains(items(i)) Then SelectedItems.Add(items(i))
        Next
        If SelectedItems.Count = 1 Then
            SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        Else
            For i = 0 To SelectedItems.Count - 1
                SelectedItems(i).setSelectionState(SelectionState.Selected)
            Next
        End If
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Acts only if the item was actually selected. When one item remains, it is promoted to
    ''' OnlySelected.
    ''' </summary>
    Public Sub Remove(item As IVisual)
        If SelectedItems.Remove(DirectCast(item, IChild)) Then
            Rotation = -Editor.Editor.Rotate
            DirectCast(item, IChild).setSelectionState(SelectionState.NotSelected)
            If SelectedItems.Count = 1 Then
                SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
            End If
            RefreshSelection()
            RaiseEvent SelectionChanged(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Every given item is set NotSelected even if it was not selected, and SelectionChanged is
    ''' raised even when nothing was removed.
    ''' </summary>
    Public Sub Remove(items() As IChild)
        For i = 0 To items.Length - 1
            SelectedItems.Remove(items(i))
            items(i).setSelectionState(SelectionState.NotSelected)
        Next
        If SelectedItems.Count = 1 Then
            SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        End If
        Rotation = -Editor.Editor.Rotate
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Goes through Editor.Selection; a non-empty selection raises SelectionChanged twice, once for
    ''' clearing and once for adding.
    ''' </summary>
    Public Sub SelectAll()
        Editor.Selection.ClearSelection()
        Dim nList As New List(Of IChild)(Editor.Editor.Children.Count)
        For i = 0 To Editor.Editor.Children.Count - 1
            nList.Add(Editor.Editor.Children(i))
        Next
        Editor.Selection.Add(nList.ToArray)
    End Sub
    Public Sub InvertSelection()
        ' The old selection is copied first because ClearSelection empties SelectedItems.
        Dim oldSelection As New List(Of IChild)
        oldSelection.AddRange(SelectedItems)
        Editor.Selection.ClearSelection()
        Dim nList As New List(Of IChild)(Editor.Editor.Children.Count)
        For i = 0 To Editor.Editor.Children.Count - 1
            If Not oldSelection.Contains(Editor.Editor.Children(i)) Then nList.Add(Editor.Editor.Children(i))
        Next
        Editor.Selection.Add(nList.ToArray)
    End Sub
    ''' <summary>
    ''' Toggles one item. When adding, Add already sets the states; the branches here repeat that
    ''' assignment.
    ''' </summary>
    Public Sub ReverseItemSelection(item As IVisual)
        If Not SelectedItems.Remove(DirectCast(item, IChild)) Then
            Add(item)
            If SelectedItems.Count = 1 Then
                DirectCast(item, IChild).setSelectionState(SelectionState.OnlySelected)
            ElseIf SelectedItems.Count = 2 Then
                SelectedItems(0).setSelectionState(SelectionState.Selected)
                SelectedItems(1).setSelectionState(SelectionState.Selected)
            Else
                DirectCast(item, IChild).setSelectionState(SelectionState.Selected)
            End If
        Else
            DirectCast(item, IChild).setSelectionState(SelectionState.NotSelected)
        End If
        Rotation = -Editor.Editor.Rotate
        If SelectedItems.Count = 1 Then SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Removals happen inside the loop, so each Count check sees the removals so far but none of
    ''' the pending additions. The later Add call then sets all states again and raises its own
    ''' SelectionChanged before this one.
    ''' </summary>
    Public Sub ReverseItemSelection(items() As IChild)
        Dim newAdd As New List(Of IChild)
        For i = 0 To items.Length - 1
            If Not SelectedItems.Remove(items(i)) Then
                newAdd.Add(items(i))
                If SelectedItems.Count = 1 Then
                    items(i).setSelectionState(SelectionState.OnlySelected)
                ElseIf SelectedItems.Count = 2 Then
                    SelectedItems(0).setSelectionState(SelectionState.Selected)
                    SelectedItems(1).setSelectionState(SelectionState.Selected)
                Else
                    items(i).setSelectionState(SelectionState.Selected)
                End If
            Else
                items(i).setSelectionState(SelectionState.NotSelected)
            End If
        Next
        Rotation = -Editor.Editor.Rotate
        Add(newAdd.ToArray)
        If SelectedItems.Count = 1 Then SelectedItems(0).setSelectionState(SelectionState.OnlySelected)
        RefreshSelection()
        RaiseEvent SelectionChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' An empty selection raises no event and leaves the frames as they are.
    ''' </summary>
    Public Sub ClearSelection()
        If SelectedItems.Count > 0 Then
            Dim oldItems() As IChild = SelectedItems.ToArray
            SelectedItems.Clear()
            For i = 0 To oldItems.Length - 1
                oldItems(i).setSelectionState(SelectionState.NotSelected)
            Next
            RefreshSelection()
            RaiseEvent SelectionChanged(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Drops selected items whose RR.GetRoot result is not Editor.Editor. The i -= 1 cancels the i
    ''' += 1 after RemoveAt, so the item that shifted into slot i is checked next. Example: for [A,
    ''' B] with A dropped, B is then checked at index 0.
    ''' </summary>
    Friend Sub CheckValidSelectionItems()
        Dim i As Integer = 0
        While i < SelectedItems.Count
            If Not Object.ReferenceEquals(RR.GetRoot(SelectedItems(i)), Editor.Editor) Then
                Dim del As IChild = SelectedItems(i)
                SelectedItems.RemoveAt(i)
                del.setSelectionState(SelectionState.NotSelected)
                i -= 1
            End If
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Rebuilt from the live items; called by RefreshSelection, so the captured state always
    ''' reflects the last refresh.
    ''' </summary>
    Friend Sub LoadItemsSelectionData()
        SelectionData.Clear()
        For i = 0 To SelectedItems.Count - 1
            Dim itm As IChild = SelectedItems(i)
            SelectionData.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Next
    End Sub
    ''' <summary>
    ''' Multi-item only. Gathers the friends each selected item requires, leaves out those already
    ''' selected, and removes duplicates. It scans from the end, so SelectionFriends holds the
    ''' friends in reverse of their gathered order.
    ''' </summary>
    Friend Sub LoadSelection()
        If IsOneSelection Then Exit Sub
        SelectionFriends.Clear()
        SelectionFriendsData.Clear()
        Dim allFriends As New List(Of IChild)
        For i = 0 To SelectedItems.Count - 1
            ' Assigning to EditItem requires every selected item to be an EditItem.
            Dim item As EditItem = SelectedItems(i)
            Dim lst As List(Of IChild) = item.GetRequiringFriends
            If lst IsNot Nothing Then
                allFriends.AddRange(lst)
            End If
        Next
        Dim tempList As New List(Of IChild)
        For i = allFriends.Count - 1 To 0 Step -1
            If Not (SelectedItems.Contains(allFriends(i)) OrElse tempList.Contains(allFriends(i))) Then
                tempList.Add(allFriends(i))
            End If
        Next
        SelectionFriends.AddRange(tempList)
        For i = 0 To SelectionFriends.Count - 1
            Dim itm As IChild = SelectionFriends(i)
            SelectionFriendsData.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Next
    End Sub
    ''' <summary>
    ''' Single-item only. Takes the required friends of the one selected item without filtering and
    ''' captures their current state.
    ''' </summary>
    Friend Sub LoadOnlySelection()
        If Not IsOneSelection Then Exit Sub
        OnlySelectionFriends.Clear()
        OnlySelectionFriends.AddRange(DirectCast(SelectedItems(0), EditItem).GetRequiringFriends)
        OnlySelectionFriendsData.Clear()
        For i = 0 To OnlySelectionFriends.Count - 1
            Dim itm As IChild = OnlySelectionFriends(i)
            OnlySelectionFriendsData.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Next
    End Sub
    ''' <summary>
    ''' Scans the animation pane for effects that have shape data and whose Target is this exact
    ''' item, pairing each effect with its current shape data. Returns an empty list when none
    ''' match.
    ''' </summary>
    Public Function GetAnimationPaths(item As EditItem) As List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
        Dim temp As VAnimationEffect
        Dim nl As New List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
        For i = 0 To Editor.APane.Panel.Children.Count - 1
            temp = TryCast(Editor.APane.Panel.Children(i), VAnimationEffect)
            If temp IsNot Nothing AndAlso temp.HasShapeData AndAlso Object.ReferenceEquals(temp.Target, item) Then
                nl.Add(New KeyValuePair(Of VAnimationEffect, ShapeData)(temp, temp.GetShapeData))
            End If
        Next
        Return nl
    End Function
    ''' <summary>
    ''' Builds the selection frame in Back coordinates, oriented at the selection's Rotation plus
    ''' the editor Rotate. With fromData it uses the captured centers and rotations with current
    ''' sizes and scales; otherwise it uses each item's live transform. The selection must not be
    ''' empty, since ptns(0) is read.
    ''' </summary>
    Friend Function GetBackSelectionRect(fromData As Boolean) As CRect
        Dim cr As New CRect
        cr.Rotation = Rotation + Editor.Editor.Rotate
        cr.Scale = 1.0R
        Dim ptns As New List(Of Point)
        For i = 0 To SelectedItems.Count - 1
            If fromData Then
                Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
                Dim cnt As Point = SelectionData(i).Center
                ' Half the size gives the center-to-corner offsets; each corner is then rotated
                ' and scaled about the captured center.
                Dim sz As Point = CType(SelectionData(i).Item.GetSize, Point)
                sz.X = sz.X / 2
                sz.Y = sz.Y / 2
                Dim rot As Double = SelectionData(i).Rotation
                Dim scal As Double = SelectionData(i).Item.GetScale
                Dim pt1 As Point = Math2D.GetPointAt(cnt, New Point(cnt.X - sz.X, cnt.Y - sz.Y), rot, scal)
                Dim pt2 As Point = Math2D.GetPointAt(cnt, New Point(cnt.X + sz.X, cnt.Y - sz.Y), rot, scal)
                Dim pt3 As Point = Math2D.GetPointAt(cnt, New Point(cnt.X - sz.X, cnt.Y + sz.Y), rot, scal)
                Dim pt4 As Point = Math2D.GetPointAt(cnt, New Point(cnt.X + sz.X, cnt.Y + sz.Y), rot, scal)
                ptns.Add(Trans.Transform(pt1))
                ptns.Add(Trans.Transform(pt2))
                ptns.Add(Trans.Transform(pt3))
                ptns.Add(Trans.Transform(pt4))
            Else
                Dim Trans As GeneralTransform = DirectCast(SelectedItems(i), Visual).TransformToVisual(Editor.Editor.Back)
                ptns.Add(Trans.Transform(New Point(0, 0)))
                ptns.Add(Trans.Transform(New Point(SelectedItems(i).GetSize.Width, 0)))
                ptns.Add(Trans.Transform(New Point(0, SelectedItems(i).GetSize.Height)))
                ptns.Add(Trans.Transform(New Point(SelectedItems(i).GetSize.Width, SelectedItems(i).GetSize.Height)))
            End If
        Next
        Dim bnds As Rect
        Dim modifiedPoints As New List(Of Point)
        ' A Double used as a condition is true for any nonzero value, so an unrotated frame skips
        ' the extra rotation.
        If cr.Rotation Then
            ' revAng equals cr.Rotation. Rotating every corner by minus revAng about the first
            ' corner makes the box axis-aligned in the frame's own orientation.
            Dim revAng As Double = Editor.Editor.Rotate + Me.Rotation
            For i = 0 To ptns.Count - 1
                modifiedPoints.Add(Math2D.GetPointAt(ptns(0), ptns(i), -revAng, 1))
            Next
            bnds = Math2D.GetRectfromPoints(modifiedPoints.ToArray)
        Else
            bnds = Math2D.GetRectfromPoints(ptns.ToArray)
        End If
        cr.Size = bnds.Size
        Dim cent As New Point(bnds.X + bnds.Width / 2, bnds.Y + bnds.Height / 2)
        cr.Center = cent
        ' The box center was found in the unrotated space, so it is turned back about ptns(0): the
        ' same distance at the old angle plus cr.Rotation. With rotation 0, the center is
        ' unchanged.
        cr.Center = Math2D.GetPointAt(ptns(0), Math2D.GetDistance(ptns(0), cent), Math2D.GetAngle(ptns(0), cent) + cr.Rotation)
        Return cr
    End Function
    Public Function GetSelectionRect() As CRect
        Return GetBackSelectionRect(False)
    End Function
    ''' <summary>
    ''' Prunes items that left the canvas, then chooses by count. With zero items it removes any
    ''' frame and resets rotation. With one item it captures state and uses the single or line
    ''' frame. With several it captures state and shows the multi frame. A single item that is
    ''' neither rect-capable nor an EditLine leaves VFrame unchanged.
    ''' </summary>
    Public Sub RefreshSelection()
        CheckValidSelectionItems()
        If SelectedItems.Count = 0 Then
            Me._Rotation = 0
            If Object.ReferenceEquals(Editor.Editor.VFrame.Child, VSelect) Then Editor.Editor.VFrame.Child = Nothing
            If Object.ReferenceEquals(Editor.Editor.VFrame.Child, VOnlySelect) Then Editor.Editor.VFrame.Child = Nothing
            If Object.ReferenceEquals(Editor.Editor.VFrame.Child, VLineSelection) Then
                Editor.Editor.VFrame.Child = Nothing
            End If
        ElseIf SelectedItems.Count = 1 Then
            LoadItemsSelectionData()
            ' Stored relative to the editor view; GetBackSelectionRect adds the editor Rotate
            ' back.
            Me._Rotation = SelectedItems(0).GetRotation - Editor.Editor.Rotate
            If First.CanShowOnlySelectionRect Then
                VOnlySelect.SetRect(GetSelectionRect)
                If Not Object.ReferenceEquals(Editor.Editor.VFrame.Child, VOnlySelect) Then Editor.Editor.VFrame.Child = VOnlySelect
            Else
                If TypeOf First Is EditLine Then
                    If Not Object.ReferenceEquals(Editor.Editor.VFrame.Child, VLineSelection) Then
                        Editor.Editor.VFrame.Child = VLineSelection
                    End If
                    VLineSelection.RefreshPositions()
                End If
            End If
        Else
            LoadItemsSelectionData()
            VSelect.SetRect(GetSelectionRect)
            If Not Object.ReferenceEquals(Editor.Editor.VFrame.Child, VSelect) Then Editor.Editor.VFrame.Child = VSelect
        End If
    End Sub
    Friend _Rotation As Double
    ''' <summary>
    ''' Angle of the selection frame relative to the editor's view rotation; the setter ignores
    ''' unchanged values.
    ''' </summary>
    Public Property Rotation() As Double
        Get
            Return _Rotation
        End Get
        Set(value As Double)
            If _Rotation = value Then Exit Property
            _Rotation = value
        End Set
    End Property
    Public ReadOnly Property IsOneSelection As Boolean
        Get
            Return SelectedItems.Count = 1
        End Get
    End Property
    Public ReadOnly Property IsMultiSelection As Boolean
        Get
            Return SelectedItems.Count > 1
        End Get
    End Property
    ''' <summary>
    ''' Reads index 0, so callers must ensure the selection is not empty.
    ''' </summary>
    Public ReadOnly Property First() As IChild
        Get
            Return SelectedItems(0)
        End Get
    End Property
    ''' <summary>
    ''' Captured state of one item; as a structure, each stored entry is a copy independent of later
    ''' changes to the item.
    ''' </summary>
    Public Structure ItemSelectionData
        Public Item As IVisual
        Public Center As Point
        Public Rotation As Double
        Public Scale As Double
        Public Size As Size
        Public Sub New(item As IChild, center As Point, rotation As Double, scale As Double, size As Size)
            Me.Item = item
            Me.Center = center
            Me.Rotation = rotation
            Me.Scale = scale
            Me.Size = size
        End Sub
    End Structure
    ''' <summary>
    ''' Single-item counterpart of EndTransformByMouse: captured friends first, then First paired
    ''' with SelectionData(0) and its current state. A Nothing collection records nothing.
    ''' </summary>
    Public Sub EndTransformOneByMouse(changes As ChangeCollection)
        If changes Is Nothing Then Exit Sub
        Dim itm As IChild
        Dim nitms As New List(Of IChild)
        Dim odatas As New List(Of ItemSelectionData)
        Dim ndatas As New List(Of ItemSelectionData)
        For i = 0 To OnlySelectionFriends.Count - 1
            itm = OnlySelectionFriends(i)
            nitms.Add(itm)
            odatas.Add(OnlySelectionFriendsData(i))
            ndatas.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Next
        itm = First
        nitms.Add(itm)
        odatas.Add(SelectionData(0))
        ndatas.Add(New ItemSelectionData(itm, itm.GetCenter, itm.GetRotation, itm.GetScale, itm.GetSize))
        Dim newPaths As New List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
        Dim oldPaths As New List(Of KeyValuePair(Of VAnimationEffect, ShapeData))
        changes.Add(New EditorChange(Editor, "Action", "TransformByMouse", "OldData", odatas, "NewData", ndatas, "Items", nitms, "oldPaths", oldPaths, "NewPaths", newPaths))
    End Sub
    ''' <summary>
    ''' value is the item's new center in Back coordinates. The item is placed there, and each
    ''' friend is moved by the same delta between value and the item's captured center in Back
    ''' coordinates. It throws unless exactly one item's state is captured.
    ''' </summary>
    Public Sub TransOneByMouse(value As Point)
        If SelectionData.Count <> 1 Then Throw New Exception
        Dim val As Point = value
        Dim newPos As Point = val
        Dim Trans As Transform = CType(Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer), Transform)
        newPos = Trans.Transform(newPos)
        Dim nSize As Size = SelectionData(0).Item.GetSize
        DirectCast(SelectionData(0).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
        Trans = CType(Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back), Transform)
        Dim Trans1 As Transform = CType(Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer), Transform)
        ' From here, val holds the drag delta, not a position.
        val -= Trans.Transform(SelectionData(0).Center)
        For i = 0 To OnlySelectionFriendsData.Count - 1
            newPos = OnlySelectionFriendsData(i).Center
            newPos = Trans.Transform(newPos)
            newPos += val
            Trans1 = CType(Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer), Transform)
            newPos = Trans1.Transform(newPos)
            nSize = OnlySelectionFriendsData(i).Item.GetSize
            DirectCast(OnlySelectionFriendsData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
        Next
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' A move does not re-parent the item itself; it only adopts unparented items that now fall
    ''' inside it.
    ''' </summary>
    Public Sub EndTransOneByMouse(changes As ChangeCollection)
        EndTransformOneByMouse(changes)
        AddNewFriendsInRegion(First, changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Same mapping as ScaleByMouse, applied to the captured item and its single-selection friends.
    ''' </summary>
    Public Sub ScaleOneByMouse(center As Point, scale As Double)
        For i = 0 To SelectionData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, scale)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionData(i).Item.GetSize
            DirectCast(SelectionData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionData(i).Item, EditItem).Scale = SelectionData(i).Scale * scale
        Next
        For i = 0 To OnlySelectionFriendsData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = OnlySelectionFriendsData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, scale)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = OnlySelectionFriendsData(i).Item.GetSize
            DirectCast(OnlySelectionFriendsData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(OnlySelectionFriendsData(i).Item, EditItem).Scale = OnlySelectionFriendsData(i).Scale * scale
        Next
        Dim trns As New ScaleTransform(scale, scale)
        Dim center2 As Point = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer).Transform(center)
        trns.CenterX = center2.X
        trns.CenterY = center2.Y
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' Records first, then re-parents the item and adopts items inside its new area, then reloads
    ''' the captured state.
    ''' </summary>
    Public Sub EndScaleOneByMouse(changes As ChangeCollection)
        EndTransformOneByMouse(changes)
        RegainNewParent(First, changes)
        AddNewFriendsInRegion(First, changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Same rotation as RotateByMouse, applied to the captured item and its single-selection
    ''' friends.
    ''' </summary>
    Public Sub RotateOneByMouse(center As Point, ang As Double)
        For i = 0 To SelectionData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = SelectionData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, ang, 1.0R)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = SelectionData(i).Item.GetSize
            DirectCast(SelectionData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(SelectionData(i).Item, EditItem).Rotation = SelectionData(i).Rotation + ang
        Next
        For i = 0 To OnlySelectionFriendsData.Count - 1
            Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
            Dim newPos As Point = OnlySelectionFriendsData(i).Center
            newPos = Trans.Transform(newPos)
            newPos = WPFControls.Math2D.GetPointAt(center, newPos, ang, 1.0R)
            Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
            newPos = Trans.Transform(newPos)
            Dim nSize As Size = OnlySelectionFriendsData(i).Item.GetSize
            DirectCast(OnlySelectionFriendsData(i).Item, EditItem).Location = New Point(newPos.X - nSize.Width / 2, newPos.Y - nSize.Height / 2)
            DirectCast(OnlySelectionFriendsData(i).Item, EditItem).Rotation = OnlySelectionFriendsData(i).Rotation + ang
        Next
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' The change is recorded before Rotation is updated; the frame angle is not part of the
    ''' recorded data.
    ''' </summary>
    Public Sub EndRotateOneByMouse(center As Point, ang As Double, changes As ChangeCollection)
        EndTransformOneByMouse(changes)
        Rotation = Rotation + (ang)
        RegainNewParent(First, changes)
        AddNewFriendsInRegion(First, changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' size carries width and height factors applied to the captured size, and center is the final
    ''' center in Back coordinates. UpdateLayout makes GetSize return the new measured size before
    ''' the item is positioned. Example: 100x40 with factors 1.5 and 0.5 gives 150x20, and a mapped
    ''' center of (200,100) gives Location (125,90).
    ''' </summary>
    Public Sub SizeOneByMouse(center As Point, size As Size)
        If SelectionData.Count <> 1 Then Throw New Exception
        Dim Trans As GeneralTransform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
        Dim newPos As Point = SelectionData(0).Center
        newPos = Trans.Transform(newPos)
        newPos = center
        Trans = Editor.Editor.Back.TransformToVisual(Editor.Editor.Renderer)
        newPos = Trans.Transform(newPos)
        Dim nsize As Size = SelectionData(0).Size
        nsize.Width = nsize.Width * size.Width
        nsize.Height = nsize.Height * size.Height
        DirectCast(SelectionData(0).Item, EditItem).Width = nsize.Width
        DirectCast(SelectionData(0).Item, EditItem).Height = nsize.Height
        DirectCast(SelectionData(0).Item, EditItem).UpdateLayout()
        nsize = DirectCast(SelectionData(0).Item, EditItem).GetSize
        DirectCast(SelectionData(0).Item, EditItem).Location = New Point(newPos.X - nsize.Width / 2, newPos.Y - nsize.Height / 2)
        Editor.Editor.RefreshIndicators()
    End Sub
    ''' <summary>
    ''' After recording, friends no longer fully inside the resized item are detached before new
    ''' ones inside it are adopted.
    ''' </summary>
    Public Sub EndSizeOneByMouse(changes As ChangeCollection)
        EndTransformOneByMouse(changes)
        RegainNewParent(First, changes)
        RemoveOuterFriendsAfterSizeChanged(First, changes)
        AddNewFriendsInRegion(First, changes)
        RefreshSelection()
    End Sub
    ''' <summary>
    ''' Looks up the friend parent available at the item's position. If it is already the parent,
    ''' nothing happens; otherwise the item is attached only when the editor allows the change.
    ''' </summary>
    Public Sub RegainNewParent(item As EditItem, changes As ChangeCollection)
        Dim nPar As Visual = Editor.Editor.GetAvailableFriendAt(item, True)
        If Object.ReferenceEquals(item.ParentFriend, nPar) Then Exit Sub
        If Editor.Editor.CanChangeParent(item) AndAlso Editor.Editor.IsValidFriendParentValue(DirectCast(nPar, EditItem)) Then
            Editor.Editor.AddFriendToParent(item, nPar, changes)
        End If
    End Sub
    ''' <summary>
    ''' Detaches every friend whose container geometry is not fully inside the item's geometry. It
    ''' iterates backwards, so unvisited indices stay valid if detaching removes entries from
    ''' Friends.
    ''' </summary>
    Public Sub RemoveOuterFriendsAfterSizeChanged(item As EditItem, changes As ChangeCollection)
        If item.HasLockedParent Then Exit Sub
        Dim parentRect As Geometry = item.GetContainerGeometry(False)
        Dim sizeChangedGeom As Geometry
        For i = item.Friends.Count - 1 To 0 Step -1
            sizeChangedGeom = item.Friends(i).GetContainerGeometry(True)
            If parentRect.FillContainsWithDetail(sizeChangedGeom) <> IntersectionDetail.FullyContains Then
                Editor.Editor.RemoveFriendParent(item.Friends(i), changes)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adopts as friends the unparented children that come after the item in Children and lie fully
    ''' inside its geometry. UpdateLayout first makes the geometry reflect the item's new size.
    ''' Locked-parent items adopt nothing.
    ''' </summary>
    Public Sub AddNewFriendsInRegion(item As EditItem, changes As ChangeCollection)
        If item.HasLockedParent Then Exit Sub
        item.UpdateLayout()
        Dim index As Integer = Editor.Editor.Children.IndexOf(item)
        Dim sizeChangedGeom As Geometry = item.GetContainerGeometry(False)
        Dim itm As EditItem
        Dim itmGeom As Geometry
        For i = index + 1 To Editor.Editor.Children.Count - 1
            itm = Editor.Editor.Children(i)
            If itm.ParentFriend Is Nothing Then
                itmGeom = itm.GetContainerGeometry(True)
                If sizeChangedGeom.FillContainsWithDetail(itmGeom) = IntersectionDetail.FullyContains Then
                    If Editor.Editor.CanChangeParent(Editor.Editor.Children(i)) AndAlso Editor.Editor.IsValidFriendParentValue(item) Then
                        Editor.Editor.AddFriendToParent(Editor.Editor.Children(i), item, changes)
                    End If
                End If
            End If
        Next
    End Sub
End Class
