' Provides the floating toolbar for a single selected item on the editor canvas, showing only the
' buttons that apply to that item's type and routing each button to the editor's selection,
' reorderer, item editors and change manager. The Editor property must be set before any button is
' used, because every handler reads it and the setter passes the editor to the reorder panel and
' the color selector. Each edit is gathered into a ChangeCollection and handed to
' ChangeManager.AddDone, so undo history is recorded here. Popup panels (color, reorder, remove
' confirmation) open through the editor's shared DropDown, and several handlers close it again.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives

Public Class SingleItemToolBar
    ''' <summary>
    ''' Backing field for Editor; assigning it directly skips the setter, so the reorder panel and
    ''' color selector would not receive the new editor.
    ''' </summary>
    Public _Editor As Editor
    ''' <summary>
    ''' Shadowed container that holds ColorSelector; it, not the selector itself, is what
    ''' VStyle_Click shows in the dropdown.
    ''' </summary>
    Private RS As New WPFControls.Controls.RectShadow
    Friend WithEvents ColorSelector As New Color_Select
    Public WithEvents ReOrderEditor As New EditorReOrder
    Private WithEvents Remover As New RemoveContainer

    Public Sub New()
        InitializeComponent()
        ColorSelector.Background = Brushes.White
        RS.Children.Add(ColorSelector)
        ' Picking a palette brush closes the shared dropdown through
        ' ColorSelector_PalletteClicked.
        AddHandler ColorSelector.VPallette.BrushChanged, AddressOf ColorSelector_PalletteClicked
    End Sub

    Public Property Editor As SmartPresenterSimple.Editor
        Get
            Return _Editor
        End Get
        Set(value As SmartPresenterSimple.Editor)
            _Editor = value
            ' Pushes the editor to the reorder panel and the recent-colors manager to the
            ' selector, so both stay bound to the same editor as this toolbar.
            ReOrderEditor.Editor = _Editor
            ColorSelector.Manager = _Editor._RecentColors
        End Set
    End Property
    ''' <summary>
    ''' Maps the toolbar position onto Margin.Left and Margin.Top; setting it resets the right and
    ''' bottom margins to zero.
    ''' </summary>
    Property Location As Point
        Get
            Return New Point(Me.Margin.Left, Me.Margin.Top)
        End Get
        Set(value As Point)
            Me.Margin = New Thickness(value.X, value.Y, 0, 0)
        End Set
    End Property
    Public Sub SetChild(child As IChild)
        SetVisibleButtons(child)
    End Sub
    ''' <summary>
    ''' Shows buttons by the runtime type of child: EditRect and EditInvesible get all but edit and
    ''' circle, EditText, EditShape and EditVideo also get edit, EditLine gets only order, remove,
    ''' style and circle, and Nothing or any other type collapses every button.
    ''' </summary>
    Public Sub SetVisibleButtons(child As IChild)
        If TypeOf child Is EditRect Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Collapsed
            VFit.Visibility = Visibility.Visible
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Visible
        ElseIf TypeOf child Is EditInvesible Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Collapsed
            VFit.Visibility = Visibility.Visible
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Visible
        ElseIf TypeOf child Is EditText Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Visible
            VFit.Visibility = Visibility.Visible
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Visible
        ElseIf TypeOf child Is EditShape Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Visible
            VFit.Visibility = Visibility.Visible
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Visible
        ElseIf TypeOf child Is EditLine Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Collapsed
            VFit.Visibility = Visibility.Collapsed
            Vcircle.Visibility = Visibility.Visible
            VLock.Visibility = Visibility.Collapsed
        ElseIf TypeOf child Is EditVideo Then
            VOrder.Visibility = Visibility.Visible
            VRemove.Visibility = Visibility.Visible
            VStyle.Visibility = Visibility.Visible
            VEdit.Visibility = Visibility.Visible
            VFit.Visibility = Visibility.Visible
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Visible
        Else
            VOrder.Visibility = Visibility.Collapsed
            VRemove.Visibility = Visibility.Collapsed
            VStyle.Visibility = Visibility.Collapsed
            VEdit.Visibility = Visibility.Collapsed
            VFit.Visibility = Visibility.Collapsed
            Vcircle.Visibility = Visibility.Collapsed
            VLock.Visibility = Visibility.Collapsed
        End If
        ' The lock icon is refreshed only for a non-null child; with Nothing the old image stays
        ' but the button is collapsed above.
        If Not child Is Nothing Then
            If child.Locked Then
                VLock.Image = Me.Resources("ILock")
            Else
                VLock.Image = Me.Resources("IUnLock")
            End If
        End If
    End Sub
    Private Sub ColorSelector_ColorChanged(sender As Object, e As System.EventArgs) Handles ColorSelector.ColorChanged
        ' Assumes the first selected item is an EditText; a change entry with the old and new back
        ' colors is recorded only when the color really differs.
        Dim Changes As New ChangeCollection
        Dim tb As EditText = Editor.Selection.First
        Dim Ocolor As Color = tb.BackColor
        If Not tb.BackColor = ColorSelector.Color Then
            tb.BackColor = ColorSelector.Color
            Changes.Add(New EditorChange(Editor, "Action", "ChangeTextBackColor", "OldValue", Ocolor, "NewValue", ColorSelector.Color, "Item", tb))
        End If
        If Changes.Count > 0 Then Editor.ChangeManager.AddDone(Changes)
    End Sub
    Private Sub ColorSelector_PalletteClicked(sender As Object, e As System.EventArgs)
        Editor.DropDown.Hide()
    End Sub

    Private Sub VStyle_Click(sender As Object, e As System.EventArgs) Handles VStyle.Click
        ' With nothing selected the button does nothing; text items open the color popup, and
        ' every other type opens the general properties editor.
        If Editor.Selection.SelectedItems.Count = 0 Then
            Return
        End If
        If TypeOf Editor.Selection.First Is EditText Then
            ColorSelector.SetColor((CType(Editor.Selection.SelectedItems(0), EditText)).BackColor)

            ' The vertical offset lifts the popup above the button: for example, with ActualHeight
            ' 30 the offset is -203 - 30 - 4 = -237.
            Editor.DropDown.Show(RS, VStyle, PlacementMode.Top, PopupAnimation.Fade, New Point(-4, -203 - VStyle.ActualHeight - 4))
        Else
            Editor.PropertiesEditor.Show()
        End If
    End Sub
    ''' <summary>
    ''' Action 0 and 1 step the selection one place and leave the dropdown open, while 2 and 3 close
    ''' it before moving to the front or back; any other value leaves Changes empty, which is still
    ''' passed to AddDone.
    ''' </summary>
    Private Sub ReOrderEditor_Click(sneder As Object, action As Integer) Handles ReOrderEditor.Click
        If Not Editor.Selection.IsOneSelection Then Return
        Dim tb As IChild = Editor.Selection.SelectedItems.Item(0)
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
        Editor.ChangeManager.AddDone(Changes)
    End Sub
    
    Private Sub VOrder_Click(sender As Object, e As System.EventArgs) Handles VOrder.Click
        Editor.DropDown.Show(ReOrderEditor, VOrder, PlacementMode.Top, New Point(-1, -2), Me)
    End Sub

    Private Sub VRemove_Click(sender As Object, e As System.EventArgs) Handles VRemove.Click
        Dim Changes As New ChangeCollection
        ' When the first selected item has requiring friends, removal is deferred to the Remover
        ' popup instead of happening at once.
        Dim List As List(Of IChild) = CType(Editor.Selection.First, EditItem).GetRequiringFriends
        If List.Count > 0 Then
            Editor.DropDown.Show(Remover, VRemove, PlacementMode.Top, New Point(-1, -2))
        ElseIf Not Editor.Selection.IsOneSelection Then
            Return
        Else
            Dim tb As IChild = Editor.Selection.SelectedItems.Item(0)
            ' Direct removal passes False as the second argument, the same as the popup path when
            ' break is True.
            Editor.Editor.Remove(tb, False, Changes)
            Editor.Selection.RefreshSelection()
            If Changes.Count > 0 Then Editor.ChangeManager.AddDone(Changes)
        End If
    End Sub
    ''' <summary>
    ''' Raised by the Remover popup; break is inverted before it goes to Remove, so break = False
    ''' calls Remove with True.
    ''' </summary>
    Private Sub Remover_click(ByVal sender As Object, ByVal break As Boolean) Handles Remover.click
        Dim Changes As New ChangeCollection
        If Not Editor.Selection.IsOneSelection Then
            Return
        End If
        Dim tb As IChild = Editor.Selection.SelectedItems.Item(0)
        Editor.Editor.Remove(tb, Not break, Changes)
        Editor.Selection.RefreshSelection()
        If Changes.Count > 0 Then Editor.ChangeManager.AddDone(Changes)
    End Sub


    Private Sub VLock_Click(sender As Object, e As System.EventArgs) Handles VLock.Click
        Dim Changes As New ChangeCollection
        ' Toggles the lock of the first selected item and refreshes the selection before recording
        ' the change, so the logged NewValue is the state after the toggle.
        Editor.Selection.SelectedItems.Item(0).Locked = Not Editor.Selection.SelectedItems.Item(0).Locked
        Editor.Selection.RefreshSelection()
        Changes.Add(New EditorChange(Editor, "Action", "ChangeItemLock", "Item", Editor.Selection.First, "NewValue", Editor.Selection.SelectedItems.First.Locked))
        ' The collection always holds one entry here, so the change is always recorded.
        If Changes.Count > 0 Then Editor.ChangeManager.AddDone(Changes)
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)

    End Sub

    Private Sub VRemove_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles VRemove.Loaded
    End Sub

    Private Sub BBack_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles BBack.MouseDown
        ' Marks the mouse-down as handled so the click on the toolbar background does not bubble
        ' to the elements beneath it.
        e.Handled = True
    End Sub

    Private Sub SingleItemToolBar_PreviewMouseWheel(sender As System.Object, e As System.Windows.Input.MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        ' While a popup is open the wheel event is swallowed at the preview stage, so it does not
        ' reach the controls under the toolbar.
        If Editor.DropDown.IsOpen Then e.Handled = True
    End Sub

    Private Sub VFit_Click(sender As System.Object, e As System.EventArgs) Handles VFit.Click
        Editor.Editor.FitToScreen(Editor.Selection.First)
    End Sub

    Private Sub VEdit_Click(sender As System.Object, e As System.EventArgs) Handles VEdit.Click
        ' Video items are edited in a new VideoOpen window; every other type goes through the
        ' shared ItemsEditor.
        If TypeOf Editor.Selection.First Is EditVideo Then
            Dim tb As New SmartPresenterSimple.VideoOpen(Editor)
            tb.ShowEdit(Editor.Selection.First)
        Else
            Editor.ItemsEditor.BeginEdit(Editor.Selection.First)
        End If
    End Sub
    Private Sub Vcircle_Click(sender As Object, e As System.EventArgs) Handles Vcircle.Click
        Dim Changes As New ChangeCollection
        ' Only lines can toggle circular mode; any other selection just beeps and records no
        ' change, so AddDone is skipped.
        If TypeOf Editor.Selection.First Is EditLine Then
            Dim tb As EditLine = Editor.Selection.First
            tb.IsCircular = Not tb.IsCircular
            Changes.Add(New EditorChange(Editor, "Action", "ChangeLineCircular", "NewValue", tb.IsCircular, "Item", tb))
        Else
            Beep()
        End If
        If Changes.Count > 0 Then Editor.ChangeManager.AddDone(Changes)
    End Sub
End Class
