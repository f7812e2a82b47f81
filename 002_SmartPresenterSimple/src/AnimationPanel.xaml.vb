' Hosts the editor's ordered list of animation and transition items and keeps selection, drag
' reordering, numbering and thumbnails in step with that list. Every structural edit goes through
' Insert(indices, items) or RemoveItems. Both keep each transition's index indicator on the editor
' canvas and on its target, renumber the transitions, optionally record an EditorChange into the
' caller's ChangeCollection, and raise Changed. Selection is rebuilt in one pass by SetSelection,
' which the add, remove, shift, all and invert helpers feed. Dragging packs the dragged run into
' an "Obj Array" data object, DragOver turns the pointer position into IndexToDrop, and Drop
' performs a remove plus insert recorded as one change set.
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WPFControls.Controls
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Input


Public Class AnimationPanel
    Public Event Changed As EventHandler

    Friend _Editor As Editor
    ''' <summary>
    ''' The setter passes the editor on to the animation target and the right-click pane, so it must
    ''' be assigned after the constructor has created _AnimationTarget.
    ''' </summary>
    Public Property Editor() As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value

            _AnimationTarget.Editor = _Editor
            _RightClick.Editor = _Editor
        End Set
    End Property

    Public ReadOnly Property ChangeListner() As AnimationDataChangeListener
        Get
            Return _ChangeListner
        End Get
    End Property
    Friend _ChangeListner As AnimationDataChangeListener

    Public ReadOnly Property AnimationTarget() As VAnimationTarget
        Get
            Return _AnimationTarget
        End Get
    End Property
    Friend _AnimationTarget As VAnimationTarget

    Public ReadOnly Property RightClick() As APaneRC
        Get
            Return _RightClick
        End Get
    End Property
    Friend _RightClick As New APaneRC

    Public Sub ShowRightClick(ByVal item As IAnimationPanelItem)
        _RightClick.Show(item)
    End Sub

    ''' <summary>
    ''' The item must currently be a child of the panel, because its position is looked up with
    ''' IndexOf before removal.
    ''' </summary>
    Public Sub Remove(ByVal item As IAnimationPanelItem, ByVal changes As ChangeCollection)
        Dim indices As New List(Of Integer)
        indices.Add(Panel.Children.IndexOf(item))
        RemoveItems(indices, changes)
    End Sub

    ''' <summary>
    ''' Sorts the caller's list in place. All items are resolved from their original positions
    ''' before any of them is removed, because the removals are done by reference. The change record
    ''' therefore pairs ascending indices with items in the same order, and reinserting them in that
    ''' order restores the layout. For example, removing 1 and 3 from A,B,C,D,E leaves A,C,E;
    ''' inserting B at 1 and then D at 3 gives A,B,C,D,E again.
    ''' </summary>
    Public Sub RemoveItems(ByVal indices As List(Of Integer), ByVal changes As ChangeCollection)
        indices.Sort()
        Dim ls As New List(Of IAnimationPanelItem)
        For i As Integer = 0 To indices.Count - 1
            ls.Add(Panel.Children(indices(i)))
        Next

        ' Each item loses its selection handler before it leaves the panel, mirroring OnInsertItem
        ' in Insert.
        For i As Integer = ls.Count - 1 To 0 Step -1
            OnRemoveItem(ls(i))

            Panel.Children.Remove(ls(i))

            'Hvis transition visualiser den tidligere target
            If TypeOf ls(i) Is VTransitionEffect Then
                Dim indicator As IndexIndicator = DirectCast(ls(i), VTransitionEffect).Indicator

                Editor.Editor.Indicators.Children.Remove(indicator)
                Editor.Editor.Indicators.Children.Remove(indicator.Adder)

                If TypeOf ls(i).Target Is EditItem Then
                    DirectCast(ls(i).Target, EditItem).IndicatorsList.Remove(indicator)
                End If


            End If

        Next


        ' Transition numbers depend on list order, so they are recomputed after every removal.
        UpdateNumbers()

        If Not changes Is Nothing Then
            changes.Add(New EditorChange(Editor, _
                                         "Action", "Panel_RemoveItems", _
                                         "Items", ls.ToArray, _
                                         "Indices", indices))
        End If

        RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Removes every selected item, passing their ascending positions as collected by
    ''' GetAllSelection.
    ''' </summary>
    Public Sub RemoveSelectedItems(ByVal changes As ChangeCollection)
        Dim indices As New List(Of Integer)
        Dim selection As List(Of IAnimationPanelItem) = GetAllSelection(indices)

        RemoveItems(indices, changes)
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive. If start is greater than to, the index list is empty but
    ''' RemoveItems still renumbers and raises Changed.
    ''' </summary>
    Friend Sub Remove(ByVal start As Integer, ByVal [to] As Integer, ByVal changes As ChangeCollection)
        Dim indices As New List(Of Integer)
        For i As Integer = start To [to]
            indices.Add(i)
        Next
        RemoveItems(indices, changes)
    End Sub

    ''' <summary>
    ''' Only animation and transition effects whose Target is this exact EditItem instance are
    ''' collected. Other child types are skipped.
    ''' </summary>
    Public Sub RemoveTargets(ByVal targetVisual As EditItem, ByVal changes As ChangeCollection)
        Dim indices As New List(Of Integer)

        For i As Integer = 0 To Panel.Children.Count - 1
            If TypeOf Panel.Children(i) Is VTransitionEffect Then
                If Object.ReferenceEquals(targetVisual, DirectCast(Panel.Children(i), VTransitionEffect).Target) Then
                    indices.Add(i)
                End If
            ElseIf TypeOf Panel.Children(i) Is VAnimationEffect Then
                If Object.ReferenceEquals(targetVisual, DirectCast(Panel.Children(i), VAnimationEffect).Target) Then
                    indices.Add(i)
                End If
            End If
        Next
        RemoveItems(indices, changes)
    End Sub


    Public Sub Add(ByVal item As IAnimationPanelItem, ByVal changes As ChangeCollection)
        Insert(Panel.Children.Count, item, changes)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal item As IAnimationPanelItem, ByVal changes As ChangeCollection)
        Dim ls As New List(Of Integer)
        ls.Add(index)
        Insert(ls, New IAnimationPanelItem() {item}, changes)
    End Sub

    Public Sub Add(ByVal items() As IAnimationPanelItem, ByVal changes As ChangeCollection)
        Insert(Panel.Children.Count, items, changes)
    End Sub

    ''' <summary>
    ''' Places the items at consecutive positions starting at index, so index must not exceed the
    ''' current child count.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal items() As IAnimationPanelItem, ByVal changes As ChangeCollection)
        Dim ls As New List(Of Integer)
        For i As Integer = 0 To items.Count - 1
            ls.Add(i + index)
        Next
        Insert(ls, items, changes)
    End Sub

    ''' <summary>
    ''' Item i goes to indices(i), inserted in list order, so each index must be valid at the moment
    ''' its item is inserted. Ascending indices recorded by RemoveItems meet this.
    ''' </summary>
    Public Sub Insert(ByVal indices As List(Of Integer), ByVal items() As IAnimationPanelItem, ByVal changes As ChangeCollection)
        For i As Integer = 0 To items.Count - 1
            Panel.Children.Insert(indices(i), items(i))

            If TypeOf items(i) Is VTransitionEffect Then
                Dim iiindicator As IndexIndicator = DirectCast(items(i), VTransitionEffect).Indicator
                Editor.Editor.Indicators.Children.Add(iiindicator)
                Editor.Editor.Indicators.Children.Add(iiindicator.Adder)

                If TypeOf items(i).Target Is EditItem Then
                    DirectCast(items(i).Target, EditItem).IndicatorsList.Add(iiindicator)
                End If

            End If

            ' Adders are refreshed only while the transition editor is the frame's current child.
            If Object.ReferenceEquals(Editor.Editor.VFrame.Child, Editor.TransitionEditor) Then
                Editor.TransitionEditor.RefreshAdders()
            End If


            OnInsertItem(items(i))
        Next

        UpdateNumbers()

        ' Indicators are refreshed once, after all items are in place.
        Editor.Editor.RefreshIndicators()

        If Not changes Is Nothing Then
            changes.Add(New EditorChange(Editor, _
                                         "Action", "Panel_InsertItems", _
                                         "Items", items, "Indices", indices))
        End If

        RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Sub ChangeItem(ByVal index As Integer, ByVal newItem As IAnimationPanelItem, ByVal changes As ChangeCollection)
        ' Throws only for an index past the last child. A negative index reaches RemoveAt, which
        ' throws its own out-of-range exception.
        If Panel.Children.Count - 1 < index Then
            Throw New Exception
        End If

        Dim oldItem As IAnimationPanelItem = Panel.Children(index)
        OnRemoveItem(oldItem)
        Panel.Children.RemoveAt(index)
        Panel.Children.Insert(index, newItem)
        OnInsertItem(newItem)

        UpdateNumbers()

        If Not changes Is Nothing Then
            changes.Add(New EditorChange(Editor, _
                                         "Action", "Panel_ChangeItem", _
                                         "Index", index, _
                                         "Old", oldItem, "New", newItem))
        End If

        RaiseEvent Changed(Me, Nothing)
    End Sub


    ''' <summary>
    ''' Subscribes the panel to the item's SelectedChanged event; OnRemoveItem undoes exactly this
    ''' for the same two item types.
    ''' </summary>
    Friend Function OnInsertItem(ByVal item As IAnimationPanelItem)
        If TypeOf item Is VAnimationEffect Then
            AddHandler DirectCast(item, VAnimationEffect).SelectedChanged, AddressOf Item_SelectionChanged
        ElseIf TypeOf item Is VTransitionEffect Then
            AddHandler DirectCast(item, VTransitionEffect).SelectedChanged, AddressOf Item_SelectionChanged
        End If
    End Function

    Friend Function OnRemoveItem(ByVal item As IAnimationPanelItem)
        If TypeOf item Is VAnimationEffect Then
            RemoveHandler DirectCast(item, VAnimationEffect).SelectedChanged, AddressOf Item_SelectionChanged
        ElseIf TypeOf item Is VTransitionEffect Then
            RemoveHandler DirectCast(item, VTransitionEffect).SelectedChanged, AddressOf Item_SelectionChanged
        End If
    End Function

    ''' <summary>
    ''' Clears the caller's list and refills it with the panel positions of the selected items, in
    ''' ascending order and parallel to the returned list.
    ''' </summary>
    Public Function GetAllSelection(ByVal Indices As List(Of Integer)) As List(Of IAnimationPanelItem)
        Dim _list As New List(Of IAnimationPanelItem)
        Indices.Clear()
        For i As Integer = 0 To Panel.Children.Count - 1
            If DirectCast(Panel.Children(i), IAnimationPanelItem).Selected Then
                _list.Add(Panel.Children(i))
                Indices.Add(i)
            End If
        Next
        Return _list
    End Function

    Public Function GetAllSelection() As List(Of IAnimationPanelItem)
        Dim _list As New List(Of IAnimationPanelItem)
        For i As Integer = 0 To Panel.Children.Count - 1
            If DirectCast(Panel.Children(i), IAnimationPanelItem).Selected Then
                _list.Add(Panel.Children(i))
            End If
        Next
        Return _list
    End Function

    ''' <summary>
    ''' Trigger items are left out even when they are selected.
    ''' </summary>
    Public Function GetAllSelectionAsCarriers() As List(Of IAnimationEffectDataCarrier)
        Dim _list As New List(Of IAnimationEffectDataCarrier)
        Dim _a As IAnimationPanelItem

        For i As Integer = 0 To Panel.Children.Count - 1
            _a = Panel.Children(i)
            If _a.Selected AndAlso Not _a.PanelType = AnimationPanelItemType.Trigger Then
                _list.Add(Panel.Children(i))
            End If
        Next
        Return _list
    End Function

    Public Sub AddSelection(ByVal item As IAnimationPanelItem)
        AddSelection(New IAnimationPanelItem() {item})
    End Sub

    ''' <summary>
    ''' Items already selected may appear twice in the combined list; SetSelection collapses such
    ''' duplicates.
    ''' </summary>
    Public Sub AddSelection(ByVal items As IAnimationPanelItem())
        Dim _ls As List(Of IAnimationPanelItem) = GetAllSelection()
        _ls.AddRange(items)

        SetSelection(_ls.ToArray)
    End Sub

    Public Sub RemoveSelection(ByVal item As IAnimationPanelItem)
        RemoveSelection(New IAnimationPanelItem() {item})
    End Sub

    ''' <summary>
    ''' SetSelection, and with it the Changed event, runs only if at least one of the given items
    ''' was actually selected.
    ''' </summary>
    Public Sub RemoveSelection(ByVal items As IAnimationPanelItem())
        Dim _ls As List(Of IAnimationPanelItem) = GetAllSelection()
        Dim found As Boolean = False

        For i As Integer = 0 To items.Count - 1
            If _ls.Remove(items(i)) Then found = True
        Next

        If found Then
            SetSelection(_ls)
        End If
    End Sub

    Public Sub SetSelection(ByVal item As IAnimationPanelItem)
        SetSelection(New IAnimationPanelItem() {item})
    End Sub

    ''' <summary>
    ''' Makes a single pass over the children against the index-sorted list, consuming its head
    ''' whenever the positions match. Items not in the panel were already dropped by SortItems. For
    ''' example, items at positions 3, 1, 3 sort to 1, 3, 3. Child 1 is selected and pops one entry,
    ''' child 3 is selected and pops both, and every other child is deselected.
    ''' </summary>
    Public Sub SetSelection(ByVal items As IEnumerable(Of IAnimationPanelItem))
        Dim _ls As List(Of KeyValuePair(Of Integer, IAnimationPanelItem)) = SortItems(items)
        Dim ls2 As New List(Of KeyValuePair(Of Integer, IAnimationPanelItem))
        ls2.AddRange(_ls)

        Dim _item As IAnimationPanelItem
        For i As Integer = 0 To Panel.Children.Count - 1
            _item = Panel.Children(i)
            If _ls.Count = 0 Then
                _item.SetSelected(False, False)
            ElseIf i = _ls(0).Key Then
                ' Consumes all entries with the same position, so a duplicate does not block later
                ' matches.
                Do While _ls.Count > 0 AndAlso _ls(0).Key = i
                    _ls.RemoveAt(0)
                Loop
                _item.SetSelected(True, False)
            Else
                _item.SetSelected(False, False)
            End If
        Next

        ' Raised even when the selection ends up unchanged.
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Sub ClearSelection()
        ' Passing Nothing makes SortItems return an empty list, so every child is deselected.
        SetSelection(CType(Nothing, IEnumerable(Of IAnimationPanelItem)))
    End Sub

    ''' <summary>
    ''' Pairs each item with its current panel position, drops items that are not children (IndexOf
    ''' returns -1) and sorts the pairs by position. Nothing or an empty sequence gives an empty
    ''' list.
    ''' </summary>
    Public Function SortItems(ByVal items As IEnumerable(Of IAnimationPanelItem)) As List(Of KeyValuePair(Of Integer, IAnimationPanelItem))
        Dim _ls As New List(Of KeyValuePair(Of Integer, IAnimationPanelItem))
        If items Is Nothing OrElse items.Count = 0 Then Return _ls

        Dim _index As Integer

        For i As Integer = 0 To items.Count - 1
            _index = Panel.Children.IndexOf(items(i))
            If _index > -1 Then
                _ls.Add(New KeyValuePair(Of Integer, IAnimationPanelItem)(_index, items(i)))
            End If
        Next

        _ls.Sort(AddressOf Sortcomparer)

        Return _ls
    End Function
    Friend Function Sortcomparer(ByVal s1 As KeyValuePair(Of Integer, IAnimationPanelItem), ByVal s2 As KeyValuePair(Of Integer, IAnimationPanelItem)) As Integer
        If s1.Key > s2.Key Then
            Return 1
        ElseIf s1.Key < s2.Key Then
            Return -1
        Else
            Return 0
        End If
    End Function


    Friend Sub Item_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub


    ''' <summary>
    ''' Extends the selection from the clicked item toward neighbouring selected items. Forward, it
    ''' covers the unselected run up to the next selected item, but not if that run reaches the last
    ''' child. Backward, it does the same, but not if the run reaches child 0. For example, with six
    ''' children and 1 and 5 selected, clicking 3 adds 2 to 4. With only 1 selected, clicking 3 adds
    ''' 2 to 3, because the forward run reaches the end.
    ''' </summary>
    Public Sub ShiftSelect(ByVal item As IAnimationPanelItem)
        Dim _index As Integer = Panel.Children.IndexOf(item)

        Dim _startUnselected As Integer = _index

        Dim _ai As IAnimationPanelItem
        For i As Integer = _index + 1 To Panel.Children.Count - 1
            _ai = Panel.Children(i)
            If _ai.Selected = False Then
                _startUnselected = i
            Else
                Exit For
            End If
        Next

        If _startUnselected = Panel.Children.Count - 1 Then
            _startUnselected = _index
        End If


        Dim _to As Integer = _index
        For i As Integer = _index - 1 To 0 Step -1
            _ai = Panel.Children(i)
            If _ai.Selected = False Then
                _to = i
            Else
                Exit For
            End If
        Next

        If _to = 0 Then
            _to = _index
        End If

        Dim _ls As New List(Of IAnimationPanelItem)
        For i As Integer = _to To _startUnselected
            _ls.Add(Panel.Children(i))
        Next

        AddSelection(_ls.ToArray)
    End Sub

    ''' <summary>
    ''' Removes the contiguous run of selected items around the clicked item from the selection. The
    ''' extra checks on the first and last child keep the range from collapsing when the run really
    ''' ends at either end. For example, with 1 to 4 selected, clicking 3 deselects 1 to 4.
    ''' </summary>
    Public Sub ShiftUnSelect(ByVal item As IAnimationPanelItem)
        Dim _index As Integer = Panel.Children.IndexOf(item)

        Dim _startSelected As Integer = _index

        Dim _ai As IAnimationPanelItem
        For i As Integer = _index + 1 To Panel.Children.Count - 1
            _ai = Panel.Children(i)
            If _ai.Selected = True Then
                _startSelected = i
            Else
                Exit For
            End If
        Next

        If _startSelected = Panel.Children.Count - 1 AndAlso Panel.Children.Count > 0 AndAlso Not DirectCast(Panel.Children(Panel.Children.Count - 1), IAnimationPanelItem).Selected Then
            _startSelected = _index
        End If


        Dim _to As Integer = _index
        For i As Integer = _index - 1 To 0 Step -1
            _ai = Panel.Children(i)
            If _ai.Selected = True Then
                _to = i
            Else
                Exit For
            End If
        Next

        If _to = 0 AndAlso Panel.Children.Count > 0 AndAlso Not DirectCast(Panel.Children(0), IAnimationPanelItem).Selected Then
            _to = _index
        End If

        Dim _ls As New List(Of IAnimationPanelItem)
        For i As Integer = _to To _startSelected
            _ls.Add(Panel.Children(i))
        Next

        RemoveSelection(_ls.ToArray)
    End Sub

    Public Sub SelectAll()
        Dim _ls As New List(Of IAnimationPanelItem)(Panel.Children.Count)
        For i As Integer = 0 To Panel.Children.Count - 1
            _ls.Add(Panel.Children(i))
        Next

        SetSelection(_ls)
    End Sub

    Public Sub InvertSelection()
        Dim _ls As New List(Of IAnimationPanelItem)(Panel.Children.Count)
        For i As Integer = 0 To Panel.Children.Count - 1
            If Not DirectCast(Panel.Children(i), IAnimationPanelItem).Selected Then
                _ls.Add(CType(Panel.Children(i), IAnimationPanelItem))
            End If
        Next

        SetSelection(_ls)
    End Sub


    ''' <summary>
    ''' Target position computed during DragOver and consumed by Drop. -1 means the current pointer
    ''' position is no valid drop place.
    ''' </summary>
    Friend IndexToDrop As Integer = -1

    ''' <summary>
    ''' Turning off hit testing on the list view lets drag events reach the container instead of the
    ''' list view's items. DragLeave and Drop turn it back on.
    ''' </summary>
    Public Sub Container_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        e.Handled = True
        List.Lv.IsHitTestVisible = False
    End Sub

    Public Sub Container_DragLeave(ByVal sender As Object, ByVal e As DragEventArgs)
        DropMark.Visibility = Windows.Visibility.Collapsed
        e.Handled = True
        List.Lv.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Auto-scrolls while the pointer is within 15 px of the top or bottom edge, only when the
    ''' container is taller than 30 px so the two bands cannot overlap. The step grows near the
    ''' edge. At y = 5 the list scrolls up by 10. With a height of 200, y = 190 scrolls down by 5
    ''' and y = 199 by 14.
    ''' </summary>
    Public Sub Container_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim p As Point = e.GetPosition(sender)


        'Lad listviewet scrolle avec
        If DirectCast(sender, FrameworkElement).ActualHeight > 30 Then
            If p.Y < 15 Then
                List.SB.CurrentValue -= 15 - p.Y
            ElseIf p.Y > DirectCast(sender, FrameworkElement).ActualHeight - 15 Then
                List.SB.CurrentValue += 15 + (p.Y - DirectCast(sender, FrameworkElement).ActualHeight)
            End If
        End If

        If e.Data.GetDataPresent("Obj Array") Then
            DragOver_ObjArray(e)
        End If
    End Sub

    ''' <summary>
    ''' Reads the payload built by StartDrag: the dragged items and their ascending, contiguous
    ''' panel indices. A drop is refused in three cases: over a dragged item, on the lower half of
    ''' the item just before the run, or on the upper half of the item just after it, since each of
    ''' these would leave the order unchanged. For example, with 2 and 3 dragged, the lower half of
    ''' 1 and the upper half of 4 are refused, while the lower half of 4 gives IndexToDrop 5.
    ''' </summary>
    Friend Sub DragOver_ObjArray(ByVal e As DragEventArgs)
        Dim obj() As Object = e.Data.GetData("Obj Array")

        Dim items As List(Of IAnimationPanelItem) = obj(0)
        Dim resIndices As List(Of Integer) = obj(1)

        Dim mp As Point = e.GetPosition(List.Lv)
        Dim UpperHalf As Boolean
        Dim index As Integer = GetIndexAt(mp, UpperHalf)
        Dim markPoint As Point

        If resIndices.Contains(index) _
        OrElse index > -1 AndAlso index = resIndices(0) - 1 AndAlso Not UpperHalf _
        OrElse index = resIndices(resIndices.Count - 1) + 1 AndAlso UpperHalf Then
            e.Effects = DragDropEffects.None
            DropMark.Visibility = Windows.Visibility.Collapsed
            IndexToDrop = -1

        Else
            ' Below every item or over an empty list, the drop appends, unless the last effect is
            ' already selected. StartDrag has made the dragged run the selection, so in that case
            ' the run already ends the list.
            If index = -1 Then

                If LastAnimSelected() Then
                    e.Effects = DragDropEffects.None
                    DropMark.Visibility = Windows.Visibility.Collapsed
                    IndexToDrop = -1
                Else
                    markPoint.Y = List.Lv.ActualHeight + 2
                    e.Effects = DragDropEffects.Move
                    DropMark.Visibility = Windows.Visibility.Visible
                    IndexToDrop = Children.Count
                End If
            Else
                ' The mark goes to the top or bottom edge of the hovered item, in this panel's
                ' coordinates, and IndexToDrop becomes that item's position or the one after it.
                Dim tf As GeneralTransform = Children(index).TransformToVisual(Me)

                If UpperHalf Then
                    markPoint = tf.Transform(New Point(0, 0))
                    IndexToDrop = index
                Else
                    markPoint = tf.Transform(New Point(0, CType(Children(index), FrameworkElement).ActualHeight))
                    IndexToDrop = index + 1
                End If

                e.Effects = DragDropEffects.Move
                DropMark.Visibility = Windows.Visibility.Visible
            End If
            DropMark.Margin = New Thickness(DropMark.Margin.Left, markPoint.Y - 5, DropMark.Margin.Right, 0)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Performs the move as one removal and one insertion collected in a single ChangeCollection,
    ''' so the change manager gets one step for the whole drag.
    ''' </summary>
    Public Sub Container_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        DropMark.Visibility = Windows.Visibility.Collapsed
        List.Lv.IsHitTestVisible = True

        If e.Data.GetDataPresent("Obj Array") Then
            If IndexToDrop > -1 Then
                Dim changes As New ChangeCollection
                Dim obj() As Object = e.Data.GetData("Obj Array")
                Dim insertionIndex As UIElement = Nothing
                ' The element currently at IndexToDrop is captured before removal, because
                ' removing the dragged items shifts positions. Its new index is looked up
                ' afterwards. For example, dragging B and C from A to F onto position 5 keeps F as
                ' the anchor. After removal F sits at 3, and inserting there gives A,D,E,B,C,F.
                If IndexToDrop < Children.Count Then
                    insertionIndex = Children(IndexToDrop)
                End If

                Dim _items As List(Of IAnimationPanelItem) = obj(0)
                RemoveItems(obj(1), changes)

                If insertionIndex Is Nothing Then
                    Add(_items.ToArray, changes)
                Else
                    Dim SwapIndex As Integer = Children.IndexOf(insertionIndex)
                    Insert(SwapIndex, _items.ToArray, changes)
                    UpdateNumbers()
                End If

                If changes.Count > 0 Then
                    Editor.ChangeManager.AddDone(changes)
                End If
            End If
            e.Handled = True
        End If
    End Sub

    Public Function GetIndexAt(ByVal pointToLV As Point) As Integer
        Return GetIndexAt(pointToLV, Nothing)
    End Function

    ''' <summary>
    ''' Assumes the children are stacked from y = 0 in list view coordinates and accumulates their
    ''' actual heights. Zero-height children can never be hit. UpperHalf is true when the point is
    ''' nearer the item's top: for an item spanning 100 to 200, y = 140 gives 60 &gt; 40, so upper.
    ''' The result is -1 for an empty panel or a point below all items.
    ''' </summary>
    Public Function GetIndexAt(ByVal pointToLV As Point, ByRef UpperHalf As Boolean) As Integer
        If Children.Count = 0 Then Return -1
        Dim h As Double = 0
        Dim p As Double = 0
        Dim vh As Double = 0


        Dim fe As FrameworkElement
        For i As Integer = 0 To Children.Count - 1
            fe = CType(Children(i), FrameworkElement)
            h = fe.ActualHeight
            p = vh + h
            If h > 0 Then
                If pointToLV.Y >= p Then
                ElseIf pointToLV.Y < vh Then
                Else
                    UpperHalf = p - pointToLV.Y > pointToLV.Y - vh
                    Return i
                End If
            End If
            vh = p
        Next
        Return -1
    End Function

    Public Function GetDragSelection(ByVal startItem As UIElement) As List(Of IAnimationPanelItem)
        Return GetDragSelection(startItem, Nothing)
    End Function

    ''' <summary>
    ''' An unselected start item is dragged alone. For a selected one, the run of consecutive panel
    ''' indices around it is taken from the selection. For example, with 1, 2, 3, 6 and 7 selected
    ''' and a drag started on 2, the run is 1 to 3. A run of one gives just the start item.
    ''' ResIndices is always ascending and contiguous, which DragOver_ObjArray relies on.
    ''' </summary>
    Public Function GetDragSelection(ByVal startItem As UIElement, ByRef ResIndices As List(Of Integer)) As List(Of IAnimationPanelItem)
        If Not DirectCast(startItem, IAnimationPanelItem).Selected Then
            ResIndices = New List(Of Integer)
            ResIndices.Add(Children.IndexOf(startItem))
            Dim _ls As New List(Of IAnimationPanelItem)
            _ls.Add(startItem)
            Return _ls
        Else
            Dim indices As New List(Of Integer)
            Dim _pritems As List(Of IAnimationPanelItem) = GetAllSelection(indices)

            Dim startIndex As Integer = _pritems.IndexOf(startItem)

            Dim _ccc2 As Integer = startIndex
            Dim _ccc As Integer = startIndex


            For i As Integer = startIndex + 1 To _pritems.Count - 1
                If indices(i) - 1 = indices(i - 1) Then
                    _ccc2 = i
                Else
                    _ccc2 = i - 1
                    Exit For
                End If
            Next

            For i As Integer = startIndex - 1 To 0 Step -1
                If indices(i) + 1 = indices(i + 1) Then
                    _ccc = i
                Else
                    _ccc = i + 1
                    Exit For
                End If
            Next

            If _ccc = _ccc2 Then
                ResIndices = New List(Of Integer)
                ResIndices.Add(Children.IndexOf(startItem))
                Dim _ls As New List(Of IAnimationPanelItem)
                _ls.Add(startItem)
                Return _ls
            Else
                _pritems = _pritems.GetRange(_ccc, _ccc2 - _ccc + 1)
                indices = indices.GetRange(_ccc, _ccc2 - _ccc + 1)
                ResIndices = indices
                Return _pritems
            End If
        End If
    End Function

    ''' <summary>
    ''' Narrows the selection to the dragged run before DoDragDrop, which does not return until the
    ''' drag finishes. The payload holds the items, their indices and the start element.
    ''' </summary>
    Public Sub StartDrag(ByVal obj As UIElement)
        Dim indices As New List(Of Integer)
        Dim selected As List(Of IAnimationPanelItem) = GetDragSelection(obj, indices)
        SetSelection(selected)

        Dim dta As New DataObject("Obj Array", New Object() {selected, indices, obj})

        DragDrop.DoDragDrop(Me, dta, DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Looks at the last child that is an animation or transition effect and returns whether it is
    ''' selected. Other child types are skipped, and the result is False when no such child exists.
    ''' </summary>
    Friend Function LastAnimSelected() As Boolean
        For i As Integer = Children.Count - 1 To 0 Step -1
            If TypeOf Children(i) Is VAnimationEffect Then
                Return DirectCast(Children(i), VAnimationEffect).Selected
            ElseIf TypeOf Children(i) Is VTransitionEffect Then
                Return DirectCast(Children(i), VTransitionEffect).Selected
            End If
        Next
        Return False
    End Function


    Public ReadOnly Property Children() As UIElementCollection
        Get
            Return Panel.Children
        End Get
    End Property


    ''' <summary>
    ''' Delays thumbnail refresh: every scroll restarts the 500 ms interval, and the tick stops the
    ''' timer, so UpdateThumbs runs once after scrolling has been quiet for 500 ms.
    ''' </summary>
    Friend WithEvents ThumbTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        List.SB.StyleIndex = 1
        AddHandler List.SB.Scroll, AddressOf SB_Scroll
        AddHandler List.SB.ValueChanged, AddressOf SB_ValueChanged


        ' The change listener is created with this panel.
        _ChangeListner = New AnimationDataChangeListener(Me)

        ' Focusable, together with the focus taken in PreviewMouseDown, lets the panel receive the
        ' Ctrl+A key handled in PreviewKeyDown.
        Me.Focusable = True

        _AnimationTarget = New VAnimationTarget

        List.Container.AllowDrop = True
        AddHandler List.Container.DragEnter, AddressOf Container_DragEnter
        AddHandler List.Container.DragLeave, AddressOf Container_DragLeave
        AddHandler List.Container.DragOver, AddressOf Container_DragOver
        AddHandler List.Container.Drop, AddressOf Container_Drop

        ' Alpha 100 of 255 gives a translucent light background, which also makes the whole
        ' container area a hit target for drag events.
        List.Container.Background = New SolidColorBrush(Color.FromArgb(100, 245, 245, 245))

        ' If the image cannot be loaded the exception is ignored, and construction finishes
        ' without the icon.
        Try
            BPSelected.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/playselected.png"))
        Catch ex As Exception

        End Try

    End Sub


    Private Sub AnimationPanel_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Marked handled so that child elements do not also process Ctrl+A.
        If e.Key = Key.A AndAlso Utility.IsCtrlPressed Then
            SelectAll()
            e.Handled = True
        End If
    End Sub

    Private Sub AnimationPanel_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        UpdateThumbs()
    End Sub


    Public Sub ThumbTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ThumbTimer.Tick
        ThumbTimer.Stop()
        UpdateThumbs()
    End Sub

    Public Sub SB_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        BeginUpdateThumbs()
    End Sub

    Public Sub SB_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        BeginUpdateThumbs()
    End Sub

    Public Sub BeginUpdateThumbs()
        ThumbTimer.Stop()
        ThumbTimer.Start()
    End Sub

    Public Sub UpdateThumbs()
        Dim tr As List(Of Integer) = GetCurrentVisibleTransitions()
        For Each l As Integer In tr
            DirectCast(Panel.Children(l), VTransitionEffect).UpdateImage()
        Next
    End Sub

    ''' <summary>
    ''' Estimates the layout from fixed heights rather than measuring: 35 for an animation effect,
    ''' 100 for a transition, 0 for anything else, starting at minus the scroll offset. A transition
    ''' counts when its bottom edge is below 0. The walk stops once the running top passes the list
    ''' height. For example, at offset 120 with children T, T, A, only the second T (index 1) is
    ''' returned.
    ''' </summary>
    Public Function GetCurrentVisibleTransitions() As List(Of Integer)
        Dim dra As Double = 0
        Dim lvh As Double = List.ActualHeight
        Dim resLs As New List(Of Integer)

        Dim inc As Double
        Dim y As Double = -List.SB.CurrentValue
        For i As Integer = 0 To Panel.Children.Count - 1
            If TypeOf Panel.Children(i) Is VAnimationEffect Then inc = 35 _
            Else If TypeOf Panel.Children(i) Is VTransitionEffect Then inc = 100 _
            Else inc = 0

            If y > -inc Then
                If inc = 100 Then resLs.Add(i)
            End If

            y += inc
            If y > lvh Then Exit For

        Next

        Return resLs
    End Function

    ''' <summary>
    ''' Matches each item's Target against the given children with Enumerable.Contains. Items whose
    ''' target is not an EditItem are skipped.
    ''' </summary>
    Public Function GetEffectsRelativeTo(ByVal items As IEnumerable(Of IChild)) As IEnumerable(Of IAnimationPanelItem)
        Dim ls As New List(Of IAnimationPanelItem)

        Dim target As Object
        For i As Integer = 0 To Children.Count - 1
            target = DirectCast(Children(i), IAnimationPanelItem).Target

            If TypeOf target Is EditItem AndAlso _
            Linq.Enumerable.Contains(items, DirectCast(target, EditItem)) Then
                ls.Add(Children(i))
            End If
        Next

        Return ls
    End Function


    ''' <summary>
    ''' Only transitions with IsEnableAnimation get consecutive numbers starting at 1; other
    ''' transitions get -1. For example, enabled, disabled, enabled gives 1, -1, 2.
    ''' </summary>
    Public Sub UpdateNumbers()
        Dim cc As Integer = 1
        Dim eff As VTransitionEffect
        For i As Integer = 0 To Panel.Children.Count - 1
            If TypeOf Panel.Children(i) Is VTransitionEffect Then
                eff = DirectCast(Panel.Children(i), VTransitionEffect)

                If eff.IsEnableAnimation Then
                    eff.SetNumber(cc)
                    cc += 1
                Else
                    eff.SetNumber(-1)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Moves the transition's indicator from the old target's list to the new one before
    ''' retargeting, so the refreshed indicators show it on the new item. The transition's current
    ''' Target must be an EditItem, and changes must not be Nothing, because it is used without a
    ''' check.
    ''' </summary>
    Public Sub ChangeTransitionTarget(ByVal transition As VTransitionEffect, ByVal newTarget As EditItem, ByVal changes As ChangeCollection)
        Dim target As EditItem = transition.Target

        target.IndicatorsList.Remove(transition.Indicator)

        newTarget.IndicatorsList.Add(transition.Indicator)

        transition.SetTarget(newTarget)

        Editor.Editor.RefreshIndicators()

        changes.Add(New EditorChange(Editor, "Action", "ChangeTransitionTarget", "OldTarget", target, "NewTarget", newTarget, "Transition", transition))
    End Sub


    Private Sub AnimationPanel_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        ' Takes keyboard focus on any click inside the panel so that PreviewKeyDown will see later
        ' key presses.
        If Not Me.IsKeyboardFocusWithin Then
            Me.Focus()
        End If
    End Sub

    Private Sub BPlay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BPlay.Click
        Editor.PRenderer.StartSequenceAnimation()
    End Sub

    Private Sub List_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles List.MouseDown
        ' A left-button MouseDown that reaches the list clears the whole selection.
        If e.ChangedButton = Input.MouseButton.Left Then
            ClearSelection()
        End If
    End Sub

    Private Sub BPSelected_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BPSelected.Click
        Editor.PRenderer.StartSelectedSequenceAnimation()
    End Sub

    ''' <summary>
    ''' Scrolls the smallest amount needed to show the whole item: it aligns the item's top when the
    ''' item is above the view and its bottom when it is below. For example, y = 300, height 100,
    ''' value 0 and a container of 250 set the value to 150.
    ''' </summary>
    Public Sub ShowItem(ByVal item As IAnimationPanelItem)
        Dim tf As GeneralTransform = item.AsFW.TransformToVisual(Panel)
        Dim y As Double = tf.Transform(New Point(0, 0)).Y
        Dim sby As Double = List.SB.Value

        If y - sby < 0 Then
            List.SB.Value = y
        ElseIf y + item.AsFW.ActualHeight - sby > List.Container.ActualHeight Then
            List.SB.Value = y + item.AsFW.ActualHeight - List.Container.ActualHeight
        End If
    End Sub

    Public Sub ShowLast()
        ' Layout is updated first so that Maximum already includes newly added items before
        ' scrolling to the end.
        Panel.UpdateLayout()
        List.SB.Value = List.SB.Maximum
    End Sub

End Class
