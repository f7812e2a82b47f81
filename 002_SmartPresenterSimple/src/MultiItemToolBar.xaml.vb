' Floating toolbar that acts on the editor's current selection by reordering, removing, grouping
' or opening the properties editor. Each action fills a new ChangeCollection through an Editor
' service and passes it to ChangeManager.AddDone only when it is non-empty, so actions that change
' nothing record nothing. Editor must be assigned before any button is used. Its setter also hands
' it to the embedded reorder panel, which opens inside the editor's drop-down.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives

Public Class MultiItemToolBar
	Public _Editor As Editor
	Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
            ' ReOrderEditor is created with the instance, so it already exists here and gets the
            ' same Editor.
            Me.ReOrderEditor.Editor = _Editor
        End Set
    End Property
	''' <summary>
	''' The position is kept as the left and top margin, and setting it zeroes the right and bottom
	''' margins.
	''' </summary>
	Public Property Location() As Point
		Get
			Return New Point(Me.Margin.Left, Me.Margin.Top)
		End Get
		Set(value As Point)
			Me.Margin = New Thickness(value.X, value.Y, 0, 0)
		End Set
	End Property

	Private Sub VStyle_Click(sender As Object, e As EventArgs) Handles VStyle.Click
		Editor.PropertiesEditor.Show()
	End Sub
    Public WithEvents ReOrderEditor As New EditorReOrder
    ''' <summary>
    ''' Codes come from EditorReOrder. Codes 0 and 1 step the selection one place and leave the
    ''' drop-down open. Codes 2 and 3 close it before moving to the front or back.
    ''' </summary>
    Private Sub ReOrderEditor_Click([sneder] As Object, action As Integer) Handles ReOrderEditor.Click
        Dim Changes As New ChangeCollection
        Select Case action
            Case 0
                Editor.ReOrderer.MoveSelectionForward(Changes)
            Case 1
                Editor.ReOrderer.MoveSelectionBackward(Changes)
            Case 2
                Editor.DropDown.Hide()
                Editor.ReOrderer.BringSelectionToFront(Changes)
            Case 3
                Editor.DropDown.Hide()
                Editor.ReOrderer.SendSelectionToBack(Changes)
        End Select
        If Changes.Count > 0 Then
            Editor.ChangeManager.AddDone(Changes)
        End If
    End Sub


    Private Sub VOrder_Click(sender As Object, e As EventArgs) Handles VOrder.Click
        ' Opens the reorder panel in the editor's drop-down, placed above the VOrder button with a
        ' small offset.
        Editor.DropDown.Show(Me.ReOrderEditor, Me.VOrder, PlacementMode.Top, New Point(-1, -2), Me)
    End Sub

    WithEvents Remover As New RemoveContainer
    Private Sub VRemove_Click(sender As Object, e As EventArgs) Handles VRemove.Click
        Dim changes As New ChangeCollection
        Dim TRemove As New List(Of IChild)
        ' Assumes every selected item is an EditItem, and locked items also pull in their
        ' requiring friends.
        TRemove.AddRange(Me.Editor.Selection.SelectedItems)
        For I = 0 To Me.Editor.Selection.SelectedItems.Count - 1
            If CType(Editor.Selection.SelectedItems(I), EditItem).Locked = True Then
                Dim Friends = CType(Editor.Selection.SelectedItems(I), EditItem).GetRequiringFriends
                If Not Friends Is Nothing Then TRemove.AddRange(Friends)
            End If
        Next
        ' Duplicates are dropped so each item is removed once. For example, locked A with friends
        ' B and C, plus a selected B, gives A, B, B, C and then A, B, C.
        Dim Toremove As New List(Of IChild)
        For I = 0 To TRemove.Count - 1
            If Not Toremove.Contains(TRemove(I)) Then Toremove.Add(TRemove(I))
        Next
        For I = 0 To Toremove.Count - 1
            Me.Editor.Editor.Remove(Toremove(I), False, changes)
        Next
        ' The selection is refreshed once, after every removal has run.
        Me.Editor.Selection.RefreshSelection()
        If changes.Count > 0 Then
            Me.Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
    Private Sub Remover_click(sender As Object, break As Boolean) Handles Remover.click
        Dim changes As New ChangeCollection
        ' Acts only when exactly one item is selected. Remove receives Not break, so break True
        ' matches the False used by VRemove_Click.
        If Not Me.Editor.selection.IsOneSelection Then Exit Sub
        Dim ToRemove As IChild = Me.Editor.Selection.SelectedItems(0)
        Me.Editor.Editor.Remove(ToRemove, Not break, changes)
        Me.Editor.Selection.RefreshSelection
        If changes.Count > 0 Then
            Me.Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
    Private Sub VLock_Click(sender As Object, e As EventArgs) Handles VLock.Click
        Dim changes As New ChangeCollection
        ' Grouping reports what it changed by filling the same collection.
        Me.Editor.Selection.GroupCurrentSelection(changes)
        If changes.Count > 0 Then
            Me.Editor.ChangeManager.AddDone(changes)
        End If
    End Sub

    Public Sub New()
		MyBase.New
        InitializeComponent()
    End Sub
    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
    End Sub
    Private Sub VRemove_Loaded(sender As Object, e As RoutedEventArgs) Handles VRemove.Loaded

    End Sub
    Private Sub BBack_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles BBack.MouseDown
        e.Handled = True
    End Sub

    Private Sub SingleItemToolBar_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        ' The preview event tunnels down before child controls see it, so while the drop-down is
        ' open they receive no wheel input.
        If Editor.DropDown.IsOpen Then e.Handled = True
    End Sub
End Class
