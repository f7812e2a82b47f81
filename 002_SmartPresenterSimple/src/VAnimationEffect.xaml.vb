' Shows one animation effect as a row in the animation panel: the effect name, a colour swatch for
' its type, an icon for how it starts and the name of the object it animates. The owner fills the
' row with SetTarget and SetData, and the data-carrier Refresh later redraws the swatch and icon
' from the held AnimationEffectData. Changes to enabled, focus, capture, visibility and hover
' state all lead to the visual Refresh, which picks the border and background colours. Clicks,
' drags, right clicks and the remove button are handed to the editor's APane, which handles
' multi-row selection, dragging and removal, and removals are passed to ChangeManager.AddDone.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Interaction logic for VAnimationEffect.xaml
''' </summary>
Public Class VAnimationEffect
    Implements IAnimationPanelItem
    Implements IAnimationEffectDataCarrier

    ''' <summary>
    ''' Set only by the two-argument SetTarget. The mouse handlers reach APane through it, so that
    ''' overload must run before the row takes input.
    ''' </summary>
    Friend _Editor As Editor
    Friend _Target As Object
    ''' <summary>
    ''' Replaced by SetData. Update, HasShapeData and the shape-data accessors read it, so SetData
    ''' must run before any of them.
    ''' </summary>
    Friend _Data As AnimationEffectData

    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' AfterPrevious and WithPrevious each have their own icon, and every other start mode falls
    ''' back to the click icon. Each call builds a new BitmapImage.
    ''' </summary>
    Public Shared Function GetImage(ByVal start As AnimationStartMode)
        If start = AnimationStartMode.AfterPrevious Then
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/safter previous.png"))
        ElseIf start = AnimationStartMode.WithPrevious Then
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/swith previous.png"))
        Else
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/sclick.png"))
        End If
    End Function
    ''' <summary>
    ''' For example, Motion gives a new blue brush. A type not listed returns the shared transparent
    ''' brush, so the swatch shows nothing.
    ''' </summary>
    Shared Function GetTypeBrush(ByVal type As EffectType)
        Select Case type
            Case effecttype.Basic
                Return New SolidColorBrush(Colors.Violet)
            Case effecttype.Emphasis
                Return New SolidColorBrush(Colors.Yellow)
            Case effecttype.Enterance
                Return New SolidColorBrush(Colors.Green)
            Case effecttype.Leave
                Return New SolidColorBrush(Colors.Red)
            Case effecttype.Motion
                Return New SolidColorBrush(Colors.Blue)
            Case effecttype.Pizzaz
                Return New SolidColorBrush(Colors.Black)
            Case Else
                Return Brushes.Transparent
        End Select
    End Function
    ''' <summary>
    ''' Re-reads the type and start mode from the current data. Unlike SetData, it leaves the effect
    ''' name label as it is.
    ''' </summary>
    Sub Update()
        VType.Fill = GetTypeBrush(Data.Getter.Type)
        VStart.Source = GetImage(Data.StartMode)
    End Sub
    ''' <summary>
    ''' The carrier's refresh request maps to Update, not to the visual-state Refresh below.
    ''' </summary>
    Private Sub IAnimationEffectDataCarrier_Refresh() Implements IAnimationEffectDataCarrier.Refresh
        Update()
    End Sub
    Public ReadOnly Property Editor As Editor Implements IAnimationPanelItem.Editor
        Get
            Return _Editor
        End Get
    End Property
    Public ReadOnly Property Target As Object Implements IAnimationPanelItem.Target
        Get
            Return _Target
        End Get
    End Property
    Public ReadOnly Property Data As AnimationEffectData Implements IAnimationPanelItem.Data, IAnimationEffectDataCarrier.Data
        Get
            Return _Data
        End Get
    End Property
    ''' <summary>
    ''' The change collection is not read; the new data is applied exactly as SetData applies it.
    ''' </summary>
    Friend Sub SetDataChanged(ByVal data As AnimationEffectData, ByVal changes As ChangeCollection) Implements IAnimationEffectDataCarrier.SetDataChanged
        SetData(data)
    End Sub
    ''' <summary>
    ''' Only motion effects keep shape data, stored in the data under the "ShapeData" key.
    ''' </summary>
    Public Function HasShapeData() As Boolean
        If _Data.Getter.Type = EffectType.Motion Then Return True
        Return False
    End Function
    ''' <summary>
    ''' For effects that are not motion effects, this returns the default ShapeData value without
    ''' touching the data.
    ''' </summary>
    Public Function GetShapeData() As ShapeData
        Dim res As ShapeData
        If HasShapeData() Then
            Return _Data("ShapeData")
        End If
        Return res
    End Function
    Public Sub SetShapeData(ByVal data As ShapeData, ByVal updateRenderer As Boolean)
        If HasShapeData() = False Then Return
        _Data("ShapeData") = data
    End Sub
    Public Sub SetTarget(ByVal target As Object, ByVal editor As Editor) Implements IAnimationPanelItem.SetTarget
        _Target = target
        _Editor = editor
        ' EditorName is resolved late-bound on Object; the targets are the editor's items.
        VTarget.Content = _Target.EditorName
    End Sub
    ''' <summary>
    ''' This overload keeps the editor already held, so it only retargets a row that was set up
    ''' earlier.
    ''' </summary>
    Public Sub SetTarget(ByVal target As Object) Implements IAnimationPanelItem.SetTarget
        _Target = target
        VTarget.Content = _Target.EditorName
    End Sub
    ''' <summary>
    ''' Fills the three data-driven parts of the row together. The target label is set separately by
    ''' SetTarget.
    ''' </summary>
    Public Sub SetData(ByVal data As AnimationEffectData) Implements IAnimationPanelItem.SetData
        _Data = data
        VEffect.Content = data.Getter.Name
        VType.Fill = GetTypeBrush(data.Getter.Type)
        VStart.Source = GetImage(data.StartMode)
    End Sub
    Public Event SelectedChanged As EventHandler Implements SmartPresenterSimple.IAnimationPanelItem.SelectedChanged
    Friend _Selected As Object = False
    Public Property Selected As Boolean Implements IAnimationPanelItem.Selected
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            SetSelected(value, True)
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when the state actually changed. With eventRaise False, the colours still
    ''' update but no SelectedChanged event is raised.
    ''' </summary>
    Public Function SetSelected(ByVal value As Boolean, ByVal eventRaise As Boolean) As Boolean Implements IAnimationPanelItem.SetSelected
        If _Selected = value Then Return False
        _Selected = value
        Refresh()
        If eventRaise Then RaiseEvent SelectedChanged(Me, Nothing)
        Return True
    End Function
    ''' <summary>
    ''' Takes the first matching state, in this order: disabled, mouse captured, hovered or focused,
    ''' then plain. For example, a selected row under the pointer gets a 2-pixel blue border on an
    ''' orange background. The same row with the pointer elsewhere drops the border but stays
    ''' orange.
    ''' </summary>
    Public Sub Refresh() Implements IAnimationPanelItem.Refresh
        ' Hidden rows are skipped. IsVisibleChanged calls Refresh again when the row appears, so
        ' it catches up then.
        If IsVisible = False Then Return
        If IsEnabled = False Then
            BackBorder.BorderThickness = New Thickness(0)
            BackBrush.Color = Colors.White
        ElseIf IsMouseCaptured = True Then
            BackBorder.BorderThickness = New Thickness(0)
            BackBrush.Color = Colors.DarkOrange
            BorderBrush.Color = Colors.Orange
        ElseIf IsMouseOver = True OrElse IsKeyboardFocused Then
            BackBorder.BorderThickness = New Thickness(2)
            If Me.Selected = True Then
                BorderBrush.Color = System.Windows.Media.Color.FromArgb(255, 25, 161, 225)
                BackBrush.Color = Colors.Orange
            Else
                BorderBrush.Color = System.Windows.Media.Color.FromArgb(255, 25, 161, 225)
                BackBrush.Color = Colors.White
            End If
        Else
            BackBorder.BorderThickness = New Thickness(0)
            If Me.Selected = True Then
                BackBrush.Color = Colors.Orange
            Else
                BackBrush.Color = Colors.White
            End If
        End If
    End Sub
    Private Sub VAnimationEffect_IsEnabledChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Refresh()
    End Sub

    Private Sub VAnimationEffect_IsKeyboardFocusedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsKeyboardFocusedChanged
        Refresh()
    End Sub

    Private Sub VAnimationEffect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        Refresh()
    End Sub

    Private Sub VAnimationEffect_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub
    ''' <summary>
    ''' UIElement has no IsMouseOverChanged event, so hover changes are caught through this general
    ''' property hook.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property.Equals(UIElement.IsMouseOverProperty) Then Refresh()
    End Sub
    Private Sub VAnimationEffect_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
    End Sub
    ''' <summary>
    ''' A double click hides the animation target. For EditItem targets it also selects the target
    ''' in the editor, unless the transition editor is showing, and then fits the target on screen.
    ''' A single left click applies Ctrl or Shift selection through APane, or makes this row the
    ''' only selection if it was not selected. It then takes focus and captures the mouse.
    ''' </summary>
    Private Sub VAnimationEffect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                Editor.APane.AnimationTarget.Hide(True)
                If TypeOf _Target Is EditItem Then
                    If Not Editor.Editor.VFrame.Child Is Editor.TransitionEditor Then
                        Editor.Selection.SetSelection(Target)
                    End If
                    Editor.FitToScreen(_Target)
                End If
            Else
                If IsCtrlPressed() Then
                    If Not Selected Then
                        Editor.APane.AddSelection(Me)
                    Else
                        Editor.APane.RemoveSelection(Me)
                    End If
                ElseIf IsShiftPressed() Then
                    If Not Selected Then
                        Editor.APane.ShiftSelect(Me)
                    Else
                        Editor.APane.ShiftUnSelect(Me)
                    End If
                ElseIf Not Selected Then
                    Editor.APane.SetSelection(Me)
                End If
                Me.Focus()
                ' Capture keeps MouseMove events arriving after the pointer leaves the row, which
                ' is how a drag is detected.
                Me.CaptureMouse()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub VAnimationEffect_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        ' Hovering asks the panel to start showing the animation target and reveals the remove
        ' button, which MouseLeave collapses again.
        Editor.APane.AnimationTarget.BeginShow(Me)
        VRemove.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub VAnimationEffect_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        VRemove.Visibility = Windows.Visibility.Collapsed
    End Sub
    Private Sub VAnimationEffect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            Dim r As Point = e.GetPosition(Me)
            ' A drag starts only once the pointer leaves the row vertically. With ActualHeight 30,
            ' a Y of -1 or 29.5 starts it, while a Y of 15 does not; horizontal movement never
            ' does.
            If r.Y < 0 OrElse r.Y > ActualHeight - 1 Then Editor.APane.StartDrag(Me)
            e.Handled = True
        End If
    End Sub
    Private Sub VAnimationEffect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' Finishes a press that began on this row. Releasing without modifiers narrows the
        ' selection to this row, so a plain click on one of several selected rows selects just
        ' that row.
        If e.ChangedButton = MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            If IsCtrlPressed() = False AndAlso IsShiftPressed() = False Then Editor.APane.SetSelection(Me)
            e.Handled = True
        ElseIf e.ChangedButton = MouseButton.Right AndAlso IsMouseCaptured = False Then
            If Not Selected Then
                If IsCtrlPressed() Then
                    Editor.APane.AddSelection(Me)
                Else
                    Editor.APane.SetSelection(Me)
                End If
            End If
            Editor.APane.ShowRightClick(Me)
            e.Handled = True
        End If
    End Sub
    Public Function AsFW() As System.Windows.FrameworkElement Implements IAnimationPanelItem.AsFW
        Return Me
    End Function
    Public ReadOnly Property PanelType As AnimationPanelItemType Implements IAnimationPanelItem.PanelType
        Get
            Return AnimationPanelItemType.Animation
        End Get
    End Property
    ''' <summary>
    ''' Does nothing when no editor is set. A selected row removes every selected item, otherwise
    ''' just this row. The collected changes reach ChangeManager only when something was actually
    ''' removed.
    ''' </summary>
    Private Sub VRemove_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles VRemove.Click
        If _Editor Is Nothing = False Then
            Dim changes As New ChangeCollection
            If Selected Then
                _Editor.APane.RemoveSelectedItems(changes)
            Else
                _Editor.APane.Remove(Me, changes)
            End If
            If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
End Class
