' Changes the stacking order of editor items by removing them from Editor.Editor.Children and
' reinserting them elsewhere, with the end of the list treated as the front. The selection
' commands first call GetItemsForReorder, which removes repeats from the selection, adds the
' required friends of locked items, gathers the friends of unlocked items to be detached, and
' sorts everything by current index. MoveForward or MoveBackward then shift the group as one
' block, detach friends through RemoveFriendParent and record an EditorChange with old and new
' indices. The single-item methods move one element and detach friends by position, and
' MoveOneForward uses the nested Arranger to keep a locked item and its required friends together.
Imports System.Windows

Public Class ReOrderer
	''' <summary>
	''' The owning editor, set once by the constructor; its Editor.Children collection is the list
	''' that every method here reorders.
	''' </summary>
	Public ReadOnly Editor As Editor
	Friend Sub New(ByVal owner As Editor)
		Me.Editor = owner
	End Sub

	Public Function GetItemsForReorder(ByVal detachedFriends As List(Of IChild)) As List(Of IChild)
		'get union without repeats. this matters because if original selection only contained stacked items, arrangeditems would 
		'contain EDGs twice, resulting the deletion of the line after the index of the last occurence. 
		Dim arrangeItems As New List(Of IChild)
		For i As Integer = 0 To Editor.Selection.SelectedItems.Count - 1
			If arrangeItems.Contains(Editor.Selection.SelectedItems(i)) = False Then arrangeItems.Add(Editor.Selection.SelectedItems(i))
		Next
		' AllItems starts as a copy so the loop below can append required friends without changing
		' arrangeItems.
		Dim AllItems As New List(Of IChild)
		AllItems.AddRange(arrangeItems)
		' The upper bound is evaluated once, so friends appended during the loop are not
		' themselves expanded or checked for Locked.
		For i As Integer = 0 To AllItems.Count - 1
			' A locked item pulls its required friends into the moved set, so the group moves as
			' one block.
			If AllItems(i).Locked Then
				Dim localFriends As List(Of IChild) = CType(AllItems(i), EditItem).GetRequiringFriends
				If localFriends Is Nothing = False Then
					For s As Integer = 0 To localFriends.Count - 1
						If AllItems.Contains(localFriends(s)) = False Then AllItems.Add(localFriends(s))
					Next
				End If
			Else
				' An unlocked item keeps its place but its friends are queued for detaching after
				' the move; nothing stops the same friend being queued twice.
				Dim localFriends As List(Of IChild) = CType(AllItems(i), EditItem).Friends
				If localFriends Is Nothing = False AndAlso detachedFriends Is Nothing = False Then
					For f As Integer = 0 To localFriends.Count - 1
						detachedFriends.Add(localFriends(f))
					Next
				End If
			End If 'If items(i).Locked Then
		Next 'allitems
		' The callers need ascending order by current index; they read the first and last entries
		' as the lowest and highest items.
		AllItems.Sort(AddressOf Compare)
		Return AllItems
	End Function

	''' <summary>
	''' Orders two items by their index in Children; an item not found there gets -1 and sorts
	''' first.
	''' </summary>
	Friend Function Compare(ByVal c1 As IChild, ByVal c2 As IChild) As Integer
		Dim c1index As Integer = Editor.Editor.Children.IndexOf(CType(c1, EditItem))
		Dim c2index As Integer = Editor.Editor.Children.IndexOf(CType(c2, EditItem))
		If c1index > c2index Then
			Return 1
		ElseIf c1index < c2index Then
			Return -1
		Else
			Return 0
		End If
	End Function

	Public Function BringSelectionToFront(ByVal changes As ChangeCollection)
		Dim detachedFriends As New List(Of IChild)
		Dim allItems As List(Of IChild) = GetItemsForReorder(detachedFriends)
		MoveForward(allItems, detachedFriends, True, changes)
	End Function

	Public Function MoveSelectionForward(ByVal changes As ChangeCollection)
		Dim detachedFriends As New List(Of IChild)
		Dim allItems As List(Of IChild) = GetItemsForReorder(detachedFriends)
		MoveForward(allItems, detachedFriends, False, changes)
	End Function

	''seems not to deal with friends at all
	Public Function MoveForward(ByVal items As List(Of IChild), ByVal detachedFriends As List(Of IChild), ByVal bringToFront As Boolean, ByVal changes As ChangeCollection)
		' Expects items to be non-empty and sorted ascending; an empty list fails at
		' itemsBehind(Count - 1).
		Dim itemsBehind As New List(Of Integer)
		For i As Integer = 0 To items.Count - 1
			itemsBehind.Add(Editor.Editor.Children.IndexOf(CType(items(i), UIElement)))
		Next
		Dim elementBefore As IChild
		' The anchor is the element just in front of the topmost moved item; when that item is
		' already last there is none, and the group is appended.
		If itemsBehind(itemsBehind.Count - 1) < Editor.Editor.Children.Count - 1 Then
			elementBefore = CType(Editor.Editor.Children(itemsBehind(itemsBehind.Count - 1) + 1), IChild)
		Else
			elementBefore = Nothing
		End If
		If bringToFront Then elementBefore = Nothing
		For i As Integer = items.Count - 1 To 0 Step -1
			Editor.Editor.Children.Remove(CType(items(i), UIElement))
		Next
		If elementBefore Is Nothing Then
			For i As Integer = 0 To items.Count - 1
				Editor.Editor.Children.Add(CType(items(i), UIElement))
			Next
		Else
			Dim index As Integer = Editor.Editor.Children.IndexOf(DirectCast(elementBefore, UIElement))
			' Inserting in reverse at index + 1 restores the original order right after the
			' anchor. Example: [A,B,C,D] moving A,B with anchor C gives [C,D], then [C,B,D], then
			' [C,A,B,D].
			For i As Integer = items.Count - 1 To 0 Step -1
				Editor.Editor.Children.Insert(index + 1, CType(items(i), UIElement))
			Next
		End If

		''''''''''
		Dim itemsInFront As New List(Of Integer)
		For i As Integer = 0 To items.Count - 1
			itemsInFront.Add(Editor.Editor.Children.IndexOf(DirectCast(items(i), UIElement)))
		Next
		If detachedFriends Is Nothing = False Then
			For i As Integer = 0 To detachedFriends.Count - 1
				Editor.Editor.RemoveFriendParent(detachedFriends(i), changes)
			Next
		End If
		' The change records the items with their indices before and after, in the same order as
		' items.
		If changes Is Nothing = False Then changes.Add(New EditorChange(Editor, New Object() {"Action", "Reorder", "Items", items, "old", itemsBehind, "new", itemsInFront}))
	End Function

	Public Function SendSelectionToBack(ByVal changes As ChangeCollection)
		Dim detachedFriends As New List(Of IChild)
		Dim allItems As List(Of IChild) = GetItemsForReorder(detachedFriends)
		MoveBackward(allItems, detachedFriends, True, changes)
	End Function

	Public Function MoveSelectionBackward(ByVal changes As ChangeCollection)
		Dim detachedFriends As New List(Of IChild)
		Dim allItems As List(Of IChild) = GetItemsForReorder(detachedFriends)
		MoveBackward(allItems, detachedFriends, False, changes)
	End Function

	''' <summary>
	''' Expects items to be non-empty and sorted ascending; the anchor is the element just behind
	''' the lowest item.
	''' </summary>
	Public Function MoveBackward(ByVal items As List(Of IChild), ByVal detachedFriends As List(Of IChild), ByVal sendToBack As Boolean, ByVal changes As ChangeCollection)
		Dim itemsInFront As New List(Of Integer)
		For i As Integer = 0 To items.Count - 1
			itemsInFront.Add(Editor.Editor.Children.IndexOf(DirectCast(items(i), UIElement)))
		Next
		Dim elementBehind As IChild
		If itemsInFront(0) > 0 Then
			elementBehind = CType(Editor.Editor.Children(itemsInFront(0) - 1), IChild)
		Else
			elementBehind = Nothing
		End If
		If sendToBack Then elementBehind = Nothing
		For i As Integer = items.Count - 1 To 0 Step -1
			Editor.Editor.Children.Remove(CType(items(i), UIElement))
		Next
		If elementBehind Is Nothing Then
			For i As Integer = items.Count - 1 To 0 Step -1
				Editor.Editor.Children.Insert(0, CType(items(i), UIElement))
			Next
		Else
			Dim index As Integer = Editor.Editor.Children.IndexOf(DirectCast(elementBehind, UIElement))
			' Inserting in reverse at the anchor's index places the block just behind it in
			' original order. Example: [A,B,C,D] moving C,D with anchor B gives [A,B], then
			' [A,D,B], then [A,C,D,B].
			For i As Integer = items.Count - 1 To 0 Step -1
				Editor.Editor.Children.Insert(index, CType(items(i), UIElement))
			Next
		End If

		''''''''''''''''''''''''''
		Dim itemsBehind As New List(Of Integer)
		For i As Integer = 0 To items.Count - 1
			itemsBehind.Add(Editor.Editor.Children.IndexOf(DirectCast(items(i), UIElement)))
		Next
		' Each moved item is compared with its ParentFriend's new index; -1 for items without a
		' parent means those are never detached here.
		Dim currentBehind As New List(Of Integer)
		For i As Integer = 0 To items.Count - 1
			If items(i).ParentFriend Is Nothing = False Then
				currentBehind.Add(Editor.Editor.Children.IndexOf(DirectCast(items(i).ParentFriend, UIElement)))
			Else
				currentBehind.Add(-1)
			End If
		Next
		For i As Integer = 0 To items.Count - 1
			' An item that now sits behind its parent loses the friend link.
			If itemsBehind(i) < currentBehind(i) Then Editor.Editor.RemoveFriendParent(items(i), changes)
		Next
		If detachedFriends Is Nothing = False Then
			For i As Integer = 0 To detachedFriends.Count - 1
				Editor.Editor.RemoveFriendParent(detachedFriends(i), changes)
			Next
		End If

		'''''''''''''''''''''''''
		If changes Is Nothing = False Then changes.Add(New EditorChange(Editor, New Object() {"Action", "Reorder", "Items", items, "old", itemsInFront, "new", itemsBehind}))
	End Function

	Public Sub BringOneToFront(ByVal item As IChild, ByVal changes As ChangeCollection)
		Dim Index As Integer = Editor.Editor.Children.IndexOf(CType(item, UIElement))
		' Already frontmost: nothing changes and no friends are detached.
		If Index = Editor.Editor.Children.Count - 1 Then Exit Sub
		Editor.Editor.Children.RemoveAt(Index)
		Editor.Editor.Children.Insert(Editor.Editor.Children.Count, CType(item, UIElement))
		Dim newFriends As New List(Of IChild)
		' Iterates over a snapshot list rather than item.Friends itself, and detaches every friend
		' of the moved item.
		newFriends.AddRange(item.Friends)
		For i As Integer = 0 To newFriends.Count - 1
			Editor.Editor.RemoveFriendParent(newFriends(i), changes)
		Next
	End Sub

	Public Sub SendOneToBack(ByVal item As IChild, ByVal changes As ChangeCollection)
		Dim Index As Integer = Editor.Editor.Children.IndexOf(DirectCast(item, UIElement))
		' Already at the back: nothing changes.
		If Index = 0 Then Exit Sub
		Editor.Editor.Children.RemoveAt(Index)
		Editor.Editor.Children.Insert(0, CType(item, UIElement))
		Dim parent1 As IChild = item.ParentFriend
		If parent1 Is Nothing = False Then
			Dim newFriends As New List(Of IChild)
			' After the move to 0, everything that was behind the old position shifted up by one,
			' so old index + 1 is the new bound. Example: item at 3, parent friends at 1 and 5;
			' after the move the item is 0, the friend is 2, the bound is 4, so both are detached
			' and the friend at 5 stays.
			Index = Index + 1 'to cover behind the removed line
			'bypass only floating child objects covered by this line
			For i As Integer = 0 To parent1.Friends.Count - 1
				Dim trialPosition As Integer = Editor.Editor.Children.IndexOf(DirectCast(parent1.Friends(i), UIElement))
				If trialPosition < Index Then
					newFriends.Add(parent1.Friends(i))
				End If
			Next
			For i As Integer = 0 To newFriends.Count - 1
				Editor.Editor.RemoveFriendParent(newFriends(i), changes)
			Next
		End If
	End Sub

	Public Sub MoveOneForward(ByVal item As IChild, ByVal changes As ChangeCollection)
		Dim Index As Integer = Editor.Editor.Children.IndexOf(DirectCast(item, UIElement))
		If Index = Editor.Editor.Children.Count - 1 Then Exit Sub
		' An unlocked item swaps one place up; a locked one moves together with its required
		' friends.
		If item.Locked = False Then
			Editor.Editor.Children.RemoveAt(Index)
			Dim newIndex As Integer = Index + 1
			Editor.Editor.Children.Insert(newIndex, CType(item, UIElement))
			Dim newFriends As New List(Of IChild)
			Index = Index + 1 'to cover behind the removed line
			'bypass only floating child objects in front of this line
			For i As Integer = 0 To item.Friends.Count - 1
				Dim trialPosition As Integer = Editor.Editor.Children.IndexOf(DirectCast(item.Friends(i), UIElement))
				' Friends at or below the item's old index, including the element it just passed,
				' are now behind it and get detached. Example: item at 2, friend at 3; after the
				' swap the friend is 2, below the bound 3.
				If trialPosition < Index Then
					newFriends.Add(item.Friends(i))
				End If
			Next
			For i As Integer = 0 To newFriends.Count - 1
				Editor.Editor.RemoveFriendParent(newFriends(i), changes)
			Next
		Else
			Dim ReferenceFrame As New List(Of IChild)
			ReferenceFrame.Add(item)
			ReferenceFrame.AddRange(CType(item, EditItem).GetRequiringFriends())
			Dim Old As New List(Of Integer)(ReferenceFrame.Count)
			For i As Integer = 0 To ReferenceFrame.Count - 1
				Old.Add(Editor.Editor.Children.IndexOf(DirectCast(ReferenceFrame(i), UIElement)))
			Next
			Dim sortedKeys As New List(Of Integer)
			' Arrange returns the group sorted by index, with sortedKeys holding those indices in
			' ascending order.
			Dim sorted As List(Of IChild) = Arranger.Arrange(Old, ReferenceFrame, sortedKeys)
			Dim LastIndex As Integer = sortedKeys(sortedKeys.Count - 1)
			Dim insertionPoint As IChild
			' If the group's highest member is already last, the group is re-appended at the end
			' in index order.
			If LastIndex = Editor.Editor.Children.Count - 1 Then
				LastIndex = -1 'to compensate for the lack of a line after the removed ones
				insertionPoint = Nothing
			Else
				LastIndex = LastIndex + 1 'convert to insert position
				insertionPoint = CType(Editor.Editor.Children(LastIndex), IChild)
			End If
			For i As Integer = sortedKeys.Count - 1 To 0 Step -1
				' Removing from the highest index down keeps the lower indices still valid.
				Editor.Editor.Children.RemoveAt(sortedKeys(i))
			Next
			If insertionPoint Is Nothing = False Then
				' The insertion point is looked up again because the removals may have shifted it.
				' Example: X at 1, friend F at 2, B at 3 in [A,X,F,B,Y] gives [A,B,X,F,Y].
				LastIndex = Editor.Editor.Children.IndexOf(DirectCast(insertionPoint, UIElement)) + 1
			Else
				LastIndex = Editor.Editor.Children.Count
			End If
			For i As Integer = sorted.Count - 1 To 0 Step -1
				Editor.Editor.Children.Insert(LastIndex, CType(sorted(i), UIElement))
			Next
		End If
	End Sub

	Public Sub MoveOneBackward(ByVal item As IChild, ByVal changes As ChangeCollection)
		Dim Index As Integer = Editor.Editor.Children.IndexOf(CType(item, UIElement))
		If Index = 0 Then Exit Sub
		Editor.Editor.Children.RemoveAt(Index)
		Editor.Editor.Children.Insert(Index - 1, CType(item, UIElement))
		Dim parent1 As IChild = item.ParentFriend
		If parent1 Is Nothing = False Then
			Dim newFriends As New List(Of IChild)
			' After the swap the item is at Index - 1 and the passed element at Index, so the
			' bound Index + 1 collects the item, the passed element and every parent friend
			' further back. Example: item at 4, friends at 2 and 6; the item and 2 are detached.
			Index = Index + 1 'to cover behind the removed line
			For i As Integer = 0 To parent1.Friends.Count - 1
				Dim trialPosition As Integer = Editor.Editor.Children.IndexOf(DirectCast(parent1.Friends(i), UIElement))
				If trialPosition < Index Then
					newFriends.Add(parent1.Friends(i))
				End If
			Next
			For i As Integer = 0 To newFriends.Count - 1
				Editor.Editor.RemoveFriendParent(newFriends(i), changes)
			Next
		End If
	End Sub

	''' <summary>
	''' Sorts items by parallel integer keys through a single shared comparer instance; the private
	''' constructor leaves Instance as the only one.
	''' </summary>
	Public Class Arranger
		Implements System.Collections.Generic.IComparer(Of ArrangeItem)
		Public Shared ReadOnly Instance As New Arranger()
		Private Sub New()
		End Sub
		''' <summary>
		''' keys and items must match by position; sortedkeys is created when Nothing, otherwise the
		''' sorted keys are appended after whatever it already holds.
		''' </summary>
		Public Shared Function Arrange(ByVal keys As List(Of Integer), ByVal items As List(Of IChild), ByRef sortedkeys As List(Of Integer)) As List(Of IChild)
			Dim ipList As New List(Of ArrangeItem)(keys.Count)
			For i As Integer = 0 To keys.Count - 1
				ipList.Add(New ArrangeItem(keys(i), items(i)))
			Next
			' List.Sort is not stable, so items with equal keys may come out in either order.
			ipList.Sort(Instance)
			Dim sorted As New List(Of IChild)(keys.Count)
			If sortedkeys Is Nothing Then sortedkeys = New List(Of Integer)
			For i As Integer = 0 To keys.Count - 1
				sorted.Add(ipList(i).value)
				sortedkeys.Add(ipList(i).key)
			Next
			Return sorted
		End Function
		''' <summary>
		''' Ascending by key only; the value is not compared.
		''' </summary>
		Public Function Compare(ByVal x As ArrangeItem, ByVal y As ArrangeItem) As Integer Implements IComparer(Of ArrangeItem).Compare
			If x.key > y.key Then
				Return 1
			ElseIf x.key < y.key Then
				Return -1
			Else
				Return 0
			End If
		End Function
		Public Structure ArrangeItem
			Dim key As Integer
			Dim value As IChild
			Public Sub New(ByVal key As Integer, ByVal value As IChild)
				Me.key = key
				Me.value = value
			End Sub
		End Structure
	End Class '/Arranger class
End Class
