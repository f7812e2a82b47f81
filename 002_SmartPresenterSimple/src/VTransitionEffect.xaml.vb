' Each instance is one row of an animation panel, representing a transition effect attached to a
' target, which is either an edit item or a custom transition frame. SetData copies the effect's
' name, start-mode icon and enable flag into the named controls, and SetTarget stores the target
' and loads its thumbnail once an editor is known. Mouse, focus and visibility changes repaint the
' row through Refresh and RefreshOpacity, while clicks are forwarded to the editor's APane for
' selection, dragging and the context menu. Edits are gathered in a ChangeCollection and handed to
' the editor's ChangeManager. A small structure at the end pairs an effect with its start line,
' path and end line geometries.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Input
Imports WPFControls.Controls
Imports SmartPresenterSimple.Transitions

''' <summary>
''' The single Data property satisfies both interfaces, so the panel and the effect-data carrier
''' always read the same AnimationEffectData instance.
''' </summary>
Public Class VTransitionEffect : Implements IAnimationEffectDataCarrier, IAnimationPanelItem


    ''' <summary>
    ''' Has no return type, so callers receive Object; True selects the true.png icon and False
    ''' selects false.png.
    ''' </summary>
    Public Shared Function GetEnableAnimationImage(value As Boolean)
        If value Then
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/true.png"))
        Else
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/false.png"))
        End If
    End Function
    ''' <summary>
    ''' Only AfterPrevious and WithPrevious have their own icons; every other start mode falls
    ''' through to the click icon.
    ''' </summary>
    Public Shared Function GetImage(start As AnimationStartMode)
        If start = AnimationStartMode.AfterPrevious Then
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/safter previous.png"))
        ElseIf start = AnimationStartMode.WithPrevious Then
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/swith previous.png"))
        Else
            Return New BitmapImage(New Uri("pack://application:,,,/images/editoricons/sclick.png"))
        End If
    End Function
    ''' <summary>
    ''' Each known type gets a new brush on every call, while an unlisted type gets the shared
    ''' transparent brush.
    ''' </summary>
    Public Shared Function GetTypeBrush(type As EffectType)
        Select Case type
            Case EffectType.Leave
                Return New SolidColorBrush(Colors.Violet)
            Case EffectType.Build
                Return New SolidColorBrush(Colors.Yellow)
            Case EffectType.Show
                Return New SolidColorBrush(Colors.Green)
            Case EffectType.Text
                Return New SolidColorBrush(Colors.Red)
            Case EffectType.Emphasis
                Return New SolidColorBrush(Colors.Blue)
            Case EffectType.Prepare
                Return New SolidColorBrush(Colors.Black)
            Case Else
                Return Brushes.Transparent
        End Select
    End Function


    Friend _Editor As Editor
    Friend _Target As Object
    ''' <summary>
    ''' The indicator is built as a field initializer, so it already points back at this row before
    ''' any constructor code runs.
    ''' </summary>
    Friend _Indicator As New IndexIndicator With {.Transition = Me}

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
    Public ReadOnly Property Indicator As IndexIndicator
        Get
            Return _Indicator
        End Get
    End Property


    Friend _Data As AnimationEffectData
    Public ReadOnly Property Data As AnimationEffectData Implements IAnimationPanelItem.Data, IAnimationEffectDataCarrier.Data
        Get
            Return _Data
        End Get
    End Property
    ''' <summary>
    ''' The change list is ignored; the whole row is redrawn from effectData by SetData.
    ''' </summary>
    Friend Overloads Sub SetDataChanged(effectData As AnimationEffectData, changes As ChangeCollection) Implements IAnimationEffectDataCarrier.SetDataChanged
        SetData(effectData)


    End Sub

    Friend _Num As Integer = 0
    Public ReadOnly Property Number As Integer
        Get
            Return _Num
        End Get
    End Property
    ''' <summary>
    ''' Index -1 shows a dash instead of a number. _Num is set first so that the indicator copies
    ''' the new value through Number.
    ''' </summary>
    Public Sub SetNumber(index As Integer)
        _Num = index
        If index = -1 Then
            VNum.Content = "-"
        Else
            VNum.Content = index
        End If
        Indicator.Number = Number
    End Sub

    ''' <summary>
    ''' Only the start-mode icon is redrawn, and Data is read without a null check, so SetData must
    ''' already have run.
    ''' </summary>
    Public Overloads Sub Update() Implements IAnimationEffectDataCarrier.Refresh
        VStart.Source = GetImage(Data.StartMode)

    End Sub
    ''' <summary>
    ''' Keeps the current editor, so no thumbnail appears until an editor has been supplied, for
    ''' example through the two-argument overload.
    ''' </summary>
    Public Overloads Sub SetTarget(newTarget As Object) Implements IAnimationPanelItem.SetTarget
        _Target = newTarget
        UpdateImage()
    End Sub
    Public Overloads Sub SetTarget(newTarget As Object, newEditor As Editor) Implements IAnimationPanelItem.SetTarget
        _Target = newTarget
        _Editor = newEditor
        UpdateImage()
    End Sub
    ''' <summary>
    ''' effectData is dereferenced straight away and must not be Nothing. RefreshOpacity runs last
    ''' so the row's dimming matches the new enable flag.
    ''' </summary>
    Public Sub SetData(effectData As AnimationEffectData) Implements IAnimationPanelItem.SetData
        Me._Data = effectData

        VEffectName.Content = effectData.Getter.Name
        VStart.Source = GetImage(effectData.StartMode)
        VEnableImg.Source = GetEnableAnimationImage(effectData("EnableAnimation"))
        RefreshOpacity()
    End Sub
    ''' <summary>
    ''' A missing target clears the thumbnail, but a missing editor leaves the old one in place. A
    ''' CustomTransitionFrame is passed to the thumbnail manager directly; any other target is
    ''' passed as its index in Editor.Editor.Children, and both requests ask for 100 by 80.
    ''' </summary>
    Public Sub UpdateImage()
        If Target Is Nothing Then
            VImage.Source = Nothing
            Exit Sub
        End If
        If Target Is Nothing Then
            Exit Sub
        End If
        If Editor Is Nothing Then
            Exit Sub
        End If
        If TypeOf (Target) Is CustomTransitionFrame Then
            VImage.Source = Editor.ThumbnailManager.GetImage(Target, New Size(100, 80))
        Else
            VImage.Source = Editor.ThumbnailManager.GetItemImage(Editor.Editor.Children.IndexOf(Target), New Size(100, 80))
        End If
    End Sub

    ''' <summary>
    ''' An enabled animation is drawn fully opaque. A disabled one is drawn at 0.5 while hovered and
    ''' 0.2 otherwise, and ShowHideButtons calls this on every hover change so the value is updated.
    ''' </summary>
    Public Sub RefreshOpacity()
        If Data Is Nothing Then
            Opacity = 1
            Return
        End If
        If Data("EnableAnimation") = True Then
            Opacity = 1
        ElseIf IsMouseOver Then
            Opacity = 0.5
        Else
            Opacity = 0.2
        End If
    End Sub

    Public Event SelectedChanged As EventHandler Implements IAnimationPanelItem.SelectedChanged

    ''' <summary>
    ''' Holds a boxed Boolean, so the getter converts with CBool and the comparison in SetSelected
    ''' is late-bound.
    ''' </summary>
    Friend _Selected As Object = False
    Public Property Selected As Boolean Implements IAnimationPanelItem.Selected
        Get
            Return CBool(_Selected)
        End Get
        Set(value As Boolean)
            SetSelected(value, True)
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when the state really changes. The row repaints before the event is
    ''' raised, and eventRaise False lets the panel change selection without notifications.
    ''' </summary>
    Public Function SetSelected(value As Boolean, eventRaise As Boolean) As Boolean Implements IAnimationPanelItem.SetSelected
        If _Selected = value Then
            Return False
        Else
            _Selected = value
            Refresh()
            If eventRaise Then
                RaiseEvent SelectedChanged(Me, Nothing)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks run in priority order: hidden rows are left untouched, then disabled, mouse-captured,
    ''' keyboard-focused and plain states. For example, a selected row with focus gets a 2-pixel
    ''' blue border and an orange background, while a captured row is dark orange whether selected
    ''' or not.
    ''' </summary>
    Public Sub Refresh() Implements IAnimationPanelItem.Refresh
        If Not IsVisible Then
        ElseIf Not IsEnabled Then
            BackBorder.BorderThickness = New Thickness(0)
            BackBrush.Color = Colors.White
        ElseIf IsMouseCaptured Then
            BackBorder.BorderThickness = New Thickness(0)
            BackBrush.Color = Colors.DarkOrange
            BorderBrush.Color = Colors.Orange
        ElseIf IsKeyboardFocused Then
            BackBorder.BorderThickness = New Thickness(2)
            If Selected Then
                BorderBrush.Color = Color.FromArgb(255, 25, 161, 225)
                BackBrush.Color = Colors.Orange
            Else
                BorderBrush.Color = Color.FromArgb(255, 25, 161, 225)
                BackBrush.Color = Colors.White
            End If
        Else
            BackBorder.BorderThickness = New Thickness(0)
            If Selected Then
                BackBrush.Color = Colors.Orange
            Else
                BackBrush.Color = Colors.White
            End If
        End If
    End Sub

    Private Sub VAnimationEffect_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Refresh()
    End Sub

    Private Sub VAnimationEffect_IsKeyboardFocusedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsKeyboardFocusedChanged
        Refresh()
    End Sub

    Private Sub VAnimationEffect_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        Refresh()
    End Sub

    ''' <summary>
    ''' A row that is hidden or shown again starts with its hover buttons collapsed.
    ''' </summary>
    Private Sub VAnimationEffect_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ShowHideButtons(False)
        Refresh()
    End Sub
    ''' <summary>
    ''' While hovered, the buttons and the enable toggle appear, and the effect label moves 20
    ''' pixels right to make room.
    ''' </summary>
    Public Sub ShowHideButtons(value As Boolean)
        If value = True Then
            VButtons.Visibility = Windows.Visibility.Visible
            VNumBack.Background = New SolidColorBrush(Color.FromArgb(255, 26, 161, 225))
            EnableFrameAnimation.Visibility = Windows.Visibility.Visible
            VEffect.Margin = New Thickness(20, 0, 0, 0)
        Else
            VButtons.Visibility = Windows.Visibility.Collapsed
            VNumBack.Background = Brushes.Transparent
            EnableFrameAnimation.Visibility = Windows.Visibility.Collapsed
            VEffect.Margin = New Thickness(0)
        End If
        RefreshOpacity()
    End Sub

    ''' <summary>
    ''' There is no IsMouseOverChanged event to handle, so hover is caught here, and the boxed new
    ''' value is passed straight to ShowHideButtons.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)

        If e.Property.Equals(UIElement.IsMouseOverProperty) Then
            ShowHideButtons(e.NewValue)
            Refresh()
        End If
    End Sub
    Private Sub VAnimationEffect_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick

    End Sub

    ''' <summary>
    ''' On a double-click, the animation target is hidden and the target is zoomed to fit. An
    ''' EditItem is also selected in the editor, unless the preview renderer is active or the
    ''' transition editor fills the frame. On a single click, Ctrl toggles membership and Shift
    ''' extends or shrinks the range. A plain click on an already selected row keeps the
    ''' multi-selection so it can be dragged. The row then takes focus and captures the mouse so
    ''' MouseMove and MouseUp keep reaching it.
    ''' </summary>
    Private Sub VAnimationEffect_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            If e.ClickCount = 2 Then
                Editor.APane.AnimationTarget.Hide(True)
                If TypeOf Target Is EditItem Then
                    If Editor.IsPreviewRendererActive = False Then
                        If Not Editor.Editor.VFrame.Child Is Editor.TransitionEditor Then
                            Editor.Selection.SetSelection(Target)
                        End If
                    End If
                    Editor.FitToScreen(Target)
                ElseIf TypeOf Target Is CustomTransitionFrame Then
                    Editor.FitToScreen(Target)
                End If

            Else
                If Utility.IsCtrlPressed Then
                    ' add to apane selection or remove if already added
                    If Not Selected Then
                        Editor.APane.AddSelection(Me)
                    Else
                        Editor.APane.RemoveSelection(Me)
                    End If
                ElseIf Utility.IsShiftPressed Then
                    If Not Selected Then
                        Editor.APane.ShiftSelect(Me)
                    Else
                        Editor.APane.ShiftUnSelect(Me)

                    End If
                Else
                    If Not Selected Then
                        Editor.APane.SetSelection(Me)
                    End If
                End If
                Focus()
                CaptureMouse()

            End If

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Dragging starts only after the captured pointer leaves the row vertically. For example, with
    ''' an ActualHeight of 40, a Y below 0 or above 39 calls StartDrag.
    ''' </summary>
    Private Sub VAnimationEffect_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso
         IsMouseCaptured Then
            Dim pos As Point = e.GetPosition(Me)
            If pos.Y < 0 OrElse
               pos.Y > ActualHeight - 1 Then
                Editor.APane.StartDrag(Me)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A plain left release narrows the selection to this row, which completes the choice deferred
    ''' in MouseDown. A right release first selects an unselected row, adding it to the selection
    ''' when Ctrl is held, and then opens the context menu.
    ''' </summary>
    Private Sub VAnimationEffect_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = System.Windows.Input.MouseButton.Left AndAlso
         IsMouseCaptured Then
            ReleaseMouseCapture()
            If Not Utility.IsCtrlPressed AndAlso Not Utility.IsShiftPressed Then
                Editor.APane.SetSelection(Me)
            End If
            e.Handled = True
        ElseIf e.ChangedButton = System.Windows.Input.MouseButton.Right AndAlso
         Not IsMouseCaptured Then
            If Not Selected Then
                If Utility.IsCtrlPressed Then
                    Editor.APane.AddSelection(Me)
                Else
                    Editor.APane.SetSelection(Me)
                End If
            End If
            Editor.APane.ShowRightClick(Me)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A selected row removes the whole selection, while an unselected row removes only itself. The
    ''' changes are recorded only if something was actually removed.
    ''' </summary>
    Private Sub BRemove_Click(sender As System.Object, e As System.EventArgs) Handles BRemove.Click
        If Not _Editor Is Nothing Then
            Dim changes As New ChangeCollection
            If Selected Then
                _Editor.APane.RemoveSelectedItems(changes)
            Else
                _Editor.APane.Remove(Me, changes)

            End If

            If changes.Count > 0 Then
                Editor.ChangeManager.AddDone(changes)
            End If
        End If

    End Sub

    ''' <summary>
    ''' If the settings are already open, this row becomes the only selection. If they are closed,
    ''' the row is added to the current selection instead.
    ''' </summary>
    Private Sub BSettings_Click(sender As System.Object, e As System.EventArgs) Handles BSettings.Click
        If Editor.AnimationSettings.IsVisible Then
            Editor.APane.SetSelection(Me)
        Else
            If Not Selected Then
                Editor.APane.AddSelection(Me)
            End If
        End If
        Editor.AnimationSettings.Show()
    End Sub

    Public Function AsFW() As System.Windows.FrameworkElement Implements IAnimationPanelItem.AsFW
        Return Me
    End Function
    Public ReadOnly Property PanelType As AnimationPanelItemType Implements IAnimationPanelItem.PanelType
        Get
            Return AnimationPanelItemType.Transition
        End Get
    End Property


    ''' <summary>
    ''' The common effects selector is pointed at this transition before it opens to the right of
    ''' the effect label.
    ''' </summary>
    Private Sub VEffect_click(sender As Object, e As System.EventArgs) Handles VEffect.click
        Editor.Ribbon.CommonEffectsSelector.SetTargetTransition(Me)
        Editor.DropDown.Show(Editor.Ribbon.CommonEffectsSelector, VEffect, PlacementMode.Right, PopupAnimation.Fade)
    End Sub
    ''' <summary>
    ''' The getter returns False when there is no data, but the setter writes to Data unchecked.
    ''' </summary>
    Public Property IsEnableAnimation As Boolean
        Get
            If Data Is Nothing Then Return False
            Return Data("EnableAnimation")
        End Get
        Set(value As Boolean)
            Data("EnableAnimation") = value
        End Set
    End Property
    ''' <summary>
    ''' The flag is flipped, and SetData(Data) then redraws the icon and opacity from the updated
    ''' data. The new value is recorded as one undoable change, and the panel renumbers its items
    ''' afterwards.
    ''' </summary>
    Private Sub EnableFrameAnimation_Click(sender As System.Object, e As System.EventArgs) Handles EnableFrameAnimation.click
        Dim changes As New ChangeCollection
        Dim newVal As Boolean = Not IsEnableAnimation
        IsEnableAnimation = newVal
        SetData(Data)
        changes.Add(New EditorChange(Editor, "Action", "EnableAnimation", "Transition", Me, "NewValue", newVal))
        Editor.ChangeManager.AddDone(changes)
        Editor.APane.UpdateNumbers()

    End Sub



End Class

''' <summary>
''' Pairs an effect with its start line, path and end line geometries. Copying the structure copies
''' only the references to these objects.
''' </summary>
Public Structure AnimationGeometryHolder
    Public Animation As VAnimationEffect
    Public Start As LineGeometry
    Public Path As Geometry
    Public [End] As LineGeometry
    Public Sub New(effect As VAnimationEffect, startLine As LineGeometry, pathGeometry As Geometry, endLine As LineGeometry)
        Me.Animation = effect
        Me.Start = startLine
        Me.Path = pathGeometry
        Me.[End] = endLine
    End Sub
End Structure
