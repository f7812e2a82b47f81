' Hosts the presentation editor control. Its constructor builds and wires the helper managers, and
' the class then routes keyboard and mouse input, switches between the editing surface and a
' preview renderer, and opens, saves and resets presentation files. The inner Editor element holds
' the edit items, the overlay frame VFrame and the view animation, while PRenderer holds run items
' built from those edit items. SetIsPreviewRendererActive swaps which of the two fills
' EditorRenderArea and copies the view transform across, and GetActiveRenderFrame and
' SetActiveRenderFrame send frame reads and writes to whichever one is shown. Key edits are
' gathered in a ChangeCollection and handed to ChangeManager as one undo step, and any
' ChangeManager change marks the file unsaved, which the window title shows with a trailing
' asterisk.
Imports System.Windows.Media.Effects
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Shapes
Imports Microsoft.VisualBasic.Interaction
Imports System.Windows.Documents
Partial Public Class Editor
    Inherits System.Windows.Controls.UserControl
#Region "Declarations"
    ''' <summary>
    ''' Created along with the control, but its Editor back-reference is assigned only in the
    ''' constructor, so clipboard operations depend on construction having finished.
    ''' </summary>
    Friend _EditClipboard As New EditClipBoard

    Public ReadOnly Property RecentColorsManager As RecentColorsManager
        Get
            Return _RecentColors
        End Get
    End Property
    Friend _RecentColors As RecentColorsManager
    Public ReadOnly Property RecentGradients As RecentGradientsManager
        Get
            Return _RecentGradients
        End Get
    End Property
    Friend _RecentGradients As RecentGradientsManager
    Public ReadOnly Property EditClipboard As EditClipBoard
        Get
            Return _EditClipboard
        End Get
    End Property
    Public ReadOnly Property RCMenus As RCMenus
        Get
            Return _RCMenus
        End Get
    End Property
    Friend _RCMenus As RCMenus
    ''' <summary>
    ''' Gets the change manager handling changes on this editor.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ChangeManager As ChangeManager
        Get
            Return _ChangeManager
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents so that _ChangeManager_Changed marks the file unsaved and
    ''' _ChangeManager_UndoOrRedo refreshes the indicators whenever the manager raises those events.
    ''' </summary>
    Friend WithEvents _ChangeManager As New ChangeManager
    Public ReadOnly Property AnimationSettings As AnimationSettings
        Get
            Return _AnimationSettings
        End Get
    End Property
    Friend _AnimationSettings As AnimationSettings
    Public ReadOnly Property EffectsManager As EffectsManager
        Get
            Return _EffectsManager
        End Get
    End Property
    Friend _EffectsManager As EffectsManager
    Public ReadOnly Property PropertiesEditor As PropEditor
        Get
            Return _PropertiesEditor
        End Get
    End Property
    Friend WithEvents _PropertiesEditor As PropEditor
    ''' <summary>
    ''' The setter also points the drop-down at the manager's window. _DropDown must therefore exist
    ''' and value must not be Nothing when this is assigned, which is why the constructor creates
    ''' DropDown before it sets Manager.
    ''' </summary>
    Public Property Manager As MainWindowManager
        Get
            Return _Manager
        End Get
        Set(value As MainWindowManager)
            _Manager = value
            _DropDown.Window = _Manager.Window
        End Set
    End Property
    Friend WithEvents _Manager As MainWindowManager
    Public ReadOnly Property ItemsEditor As ItemsEditor
        Get
            Return _ItemsEditor
        End Get
    End Property
    Friend _ItemsEditor As ItemsEditor
    Public ReadOnly Property TransitionEditor As TransitionEditor
        Get
            Return _TransitionEditor
        End Get
    End Property
    Friend WithEvents _TransitionEditor As TransitionEditor

    Public ReadOnly Property BeginInsert As BeginInsert
        Get
            Return _BeginInsert
        End Get
    End Property
    Friend _BeginInsert As BeginInsert

    Public ReadOnly Property Selection As Selection
        Get
            Return _Selection
        End Get
    End Property
    Friend _Selection As Selection
    Public ReadOnly Property Defaults As Defaults
        Get
            Return _Defaults
        End Get
    End Property
    Friend _Defaults As Defaults
    Public ReadOnly Property ReOrderer As ReOrderer
        Get
            Return _ReOrderer
        End Get
    End Property
    Friend _ReOrderer As ReOrderer
    Public ReadOnly Property DropDown As DropDown
        Get
            Return _DropDown
        End Get
    End Property
    Friend _DropDown As DropDown
    Public ReadOnly Property ShapeManager As ShapeManager
        Get
            Return _ShapeManager
        End Get
    End Property
    Friend _ShapeManager As ShapeManager
    Public ReadOnly Property ThumbnailManager As ThumbnailManager
        Get
            Return _ThumbnailManager
        End Get
    End Property
    Friend _ThumbnailManager As ThumbnailManager

    ''' <summary>
    ''' Pointer position recorded on a left press in APResizer or ClosePaneButton;
    ''' ClosePaneButton_MouseMove compares the current position against it to detect movement.
    ''' </summary>
    Dim p As Point
#End Region '''''''''''''''''''''''''''''''''''''''''''''''''

#Region "Closing , New And Reset"


    ''' ''' <summary>
    ''' Initializes the Editor and creats media and managers
    ''' </summary>
    ''' ''' <remarks></remarks>
    Sub New(ByVal manager As MainWindowManager)
        InitializeComponent()
        ' Set before any helper is created, so the inner element already points back to this
        ' control while the helpers below are built.
        Editor.Editor = Me
        _RecentColors = New RecentColorsManager(10, New List(Of Color))
        _RecentGradients = New RecentGradientsManager(5)
        _EffectsManager = New EffectsManager(Me)
        ' PRenderer is taken from the control's XAML resources rather than created here. It is
        ' placed into EditorRenderArea only when preview mode is switched on.
        PRenderer = CType(Me.Resources("PRenderer"), PreviewRenderer)
        PRenderer.Editor = Me
        Ribbon.SetEditor(Me)
        APane.Editor = Me
        _Defaults = New Defaults(Me)
        _BeginInsert = New BeginInsert(Me)
        _Selection = New Selection(Me)
        ' RR got the editor before Selection existed; it hears selection changes from here on.
        Editor._Editor_Selection = _Selection
        ' DropDown is built before Manager is assigned on the next line, because the Manager
        ' setter writes _DropDown.Window.
        _DropDown = New DropDown(Me)
        Me.Manager = manager
        _ShapeManager = New ShapeManager(Me)
        _ReOrderer = New ReOrderer(Me)
        _TransitionEditor = New TransitionEditor
        _TransitionEditor.Editor = Me
        _ItemsEditor = New ItemsEditor(Me)
        _ThumbnailManager = New ThumbnailManager(Me)
        _PropertiesEditor = New PropEditor
        _PropertiesEditor.Editor = Me
        _AnimationSettings = New AnimationSettings()
        _AnimationSettings.Editor = Me
        _RCMenus = New RCMenus
        _RCMenus.Editor = Me
        _EditClipboard.Editor = Me
        Overview.Editor = Me

        ' Starts with the animation panel collapsed and the render area's right margin at zero.
        ShowHidePanel(False)
        ' Seeds the default fill with a two-stop gradient that is half transparent at both stops
        ' (alpha 128) and the default stroke with an opaque colour. Defaults must already exist,
        ' which is why this comes last.
        Defaults.SetFill(New LinearBrushData(New GradientStopCollection(New GradientStop() {
                                                                        New GradientStop(System.Windows.Media.Color.FromArgb(128, 220, 230, 240), 0),
                                                                        New GradientStop(System.Windows.Media.Color.FromArgb(128, 35, 65, 95), 1)}), 90))
        Defaults.SetStroke(System.Windows.Media.Color.FromArgb(255, 0, 100, 180))
    End Sub

    ''' <summary>
    ''' Handles and resets all objects and changes if the renderPath is active during this operation,
    ''' or abandons an entetee the frame mode example clears the selection or finishes a text edit operation
    ''' tp make room for this editors action
    ''' </summary>
    ''' <remarks></remarks>
    Sub FreeForAction()
        ' Leaves preview mode first, so the checks below act on the editing surface and not on the
        ' preview renderer.
        If IsPreviewRendererActive Then SetIsPreviewRendererActive(False)
        ' Only one branch runs. A visible selection is cleared; otherwise, if VFrame holds an
        ' overlay, that overlay is closed.
        If Selection.IsSelectionVisible Then
            Selection.ClearSelection()
        ElseIf Editor.VFrame.Child IsNot Nothing Then
            ' A text edit is ended, and the selection is refreshed and laid out, before the
            ' selection is cleared; any other overlay is simply removed from VFrame.
            If TypeOf Editor.VFrame.Child Is TextEditor Then
                ItemsEditor.TextEditor.EndEditing()
                Selection.RefreshSelection()
                Editor.VFrame.UpdateLayout()
                Selection.ClearSelection()
            Else
                Editor.VFrame.Child = Nothing
                Selection.ClearSelection()
            End If
        End If
        Editor.UpdateLayout()
    End Sub
    ''' <summary>
    ''' Handles Cleaning up before closure of this edito
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CloseEditor() As Boolean
        ' False means the user cancelled the save prompt or the save did not complete. In that
        ' case the child windows stay open and the caller should keep the editor.
        If Not SaveConfirmedByUser() Then Return False
        DropDown.Hide()
        PropertiesEditor.CloseWindow()
        AnimationSettings.CloseWindow()
        Return True
    End Function
    ''' <summary>
    ''' Used to Reset editor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BeginNew()
        ' Clears the content, the undo and redo history, the indicators and the selection state,
        ' and resets the view to AnimationFrame(1, 0, 0, 0). OpenFile calls this before
        ' FileZPP.LoadTo, so every load starts from this empty state.
        APane.Panel.Children.Clear()
        ChangeManager.ChangeList.Clear()
        ChangeManager.ReDoList.Clear()
        Editor.Indicators.Children.Clear()
        Selection.SelectedItems.Clear()
        Selection.SelectionData.Clear()
        Selection._Rotation = 0
        Editor.SetCurrentFrame(New AnimationFrame(1, 0, 0, 0))
        Editor.Renderer.Children.Clear()
        Editor.VFrame.Child = Nothing
        ' The fields are written directly, bypassing the IsFileSaved and CurrentFileName setters,
        ' so the window title is not rebuilt at this point.
        _IsFileSaved = True
        CurrentBackground = Nothing
        _CurrentFileName = ""
        ' Called after the children are cleared; it returns at once if preview was already off.
        SetIsPreviewRendererActive(False)
        _BackSound = ""
        SetActiveRenderFrame(New AnimationFrame(1, 0, 0, 0))
        ' Ends by applying a ZPPHeader built from a blank frame and a new EditorSettings, so
        ' editor-wide settings come from that header rather than being reset one field at a time
        ' here.
        Dim h As New ZPPHeader(Me, Nothing, Nothing, New AnimationFrame(1, 0, 0, 0),
                               Nothing, Nothing, New EditorSettings(0, 0, 0, 255, False, New Rect(0, 0, 100, 100), 1000, 0, False, 0, 2))
        h.Apply(Me, False)
    End Sub
#End Region  ''''''''''''''''''''''''''''''''''''''''


#Region "Panel"


    ''' <summary>
    ''' Shows/Hides the aniamtion panel
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Friend Sub ShowHidePanel(ByVal value As Boolean)
        ' Showing the panel gives it a width of 160 and moves the right margins of the render area
        ' and the resizer to 160, so both sit left of the panel. Hiding collapses the panel and
        ' puts both right margins back to 0. Top and bottom margins are kept either way.
        If value Then
            AnimationPanel.Visibility = Windows.Visibility.Visible
            AnimationPanel.Width = 160
            Me.EditorRenderArea.Margin = New System.Windows.Thickness(Me.Editor.Margin.Left, EditorRenderArea.Margin.Top, 160, EditorRenderArea.Margin.Bottom)
            Me.APResizer.Margin = New Thickness(Me.APResizer.Margin.Left, Me.APResizer.Margin.Top, 160, APResizer.Margin.Bottom)
            ' Thumbnails are refreshed only when the panel is shown.
            APane.UpdateThumbs()

        Else
            AnimationPanel.Visibility = Windows.Visibility.Collapsed
            Me.EditorRenderArea.Margin = New System.Windows.Thickness(Me.Editor.Margin.Left, EditorRenderArea.Margin.Top, 0, EditorRenderArea.Margin.Bottom)
            AnimationPanel.UpdateLayout()
            Me.APResizer.Margin = New Thickness(Me.APResizer.Margin.Left, Me.APResizer.Margin.Top, 0, APResizer.Margin.Bottom)
            Me.APResizer.UpdateLayout()
        End If
    End Sub
    ''' <summary>
    ''' Checks if Panel Is Hidden Or Not
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsPanelVisible() As Boolean
        Return (AnimationPanel.Visibility = Windows.Visibility.Visible)
    End Function
    ''' <summary>
    ''' Handles Resizing the animation pane
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub APResizer_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles APResizer.MouseDown
        ' Captures the mouse so that MouseMove keeps arriving while the pointer is dragged away
        ' from the narrow resizer.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            p = e.GetPosition(sender)
            CType(sender, FrameworkElement).CaptureMouse()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Handles Resizing the AnimationPane
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub APResizer_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles APResizer.MouseMove
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed AndAlso CType(sender, FrameworkElement).IsMouseCaptured Then
            Dim t As Point = e.GetPosition(sender)
            ' The resizer acts as a toggle, not a continuous resize. While captured, dragging more
            ' than 80 units to its left shows the panel and more than 80 units to its right hides
            ' it. Example: with the panel hidden, a pointer at X = -95 opens it; with the panel
            ' shown, X = 50 does nothing.
            If Not IsPanelVisible() And t.X < -80 Then
                ShowHidePanel(True)
            ElseIf IsPanelVisible() And t.X > 80 Then
                ShowHidePanel(False)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Releases the capture taken in APResizer_MouseDown or handed over by
    ''' ClosePaneButton_MouseMove.
    ''' </summary>
    Private Sub APResizer_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles APResizer.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left AndAlso CType(sender, FrameworkElement).IsMouseCaptured Then
            CType(sender, FrameworkElement).ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A press on the close button captures the mouse and records its position for the movement
    ''' check in ClosePaneButton_MouseMove.
    ''' </summary>
    Private Sub ClosePaneButton_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ClosePaneButton.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            p = e.GetPosition(sender)
            ClosePaneButton.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub ClosePaneButton_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ClosePaneButton.MouseMove
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            ' Any movement at all while the button is pressed hands capture to the resizer and
            ' re-records the press point relative to it, so the gesture carries on through the
            ' APResizer handlers as a drag.
            If e.GetPosition(ClosePaneButton) <> p Then
                ClosePaneButton.ReleaseMouseCapture()
                p = e.GetPosition(APResizer)
                APResizer.CaptureMouse()
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub ClosePaneButton_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ClosePaneButton.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            ClosePaneButton.ReleaseMouseCapture()
            ' The panel toggles only if the release happens while the pointer is still over the
            ' button.
            If ClosePaneButton.IsMouseOver Then
                ShowHidePanel(Not IsPanelVisible)
            End If
            e.Handled = True
        End If
    End Sub
#End Region ''''''''''''''''''''''''''''''''''''''''''''


#Region "ExceptionControls Related"
    ''' <summary>
    ''' Raised when a preview handler refuses key down or mouse down input, so a listener can react
    ''' to the blocked attempt.
    ''' </summary>
    Public Event NotifyEditorInput As EventHandler
    Public Sub OnNotifyEditorInput()
        RaiseEvent NotifyEditorInput(Me, Nothing)
    End Sub
    Public EditorInputExceptions As New List(Of FrameworkElement)
    ''' <summary>
    ''' Replaces any earlier exception list. Passing Nothing leaves the list empty, so every checked
    ''' element is blocked.
    ''' </summary>
    Public Sub DisableEditorInput(ByVal exceptions As IEnumerable(Of FrameworkElement))
        EditorInputExceptions.Clear()
        If exceptions IsNot Nothing Then EditorInputExceptions.AddRange(exceptions)
        _EnabledEitorInput = False
    End Sub
    Friend _EnabledEitorInput As Boolean = True

    Public Sub EnableEditorInput()
        EditorInputExceptions.Clear()
        _EnabledEitorInput = True
    End Sub
    ''' <summary>
    ''' Returns True while input is enabled. Otherwise it returns True only for elements passed as
    ''' exceptions, matched by reference because DependencyObject equality is reference equality.
    ''' </summary>
    Public Function InputEnabled(ByVal obj As FrameworkElement) As Boolean
        If _EnabledEitorInput Then Return True
        If EditorInputExceptions.Contains(obj) Then Return True
        Return False
    End Function


#End Region

#Region "Input Events"
#End Region
#Region "APane Related Events"
    ''' <summary>
    ''' Preview handlers run before the element's own handlers, so marking the event handled stops
    ''' the input. Key down and mouse down also raise NotifyEditorInput, while key up, move, mouse
    ''' up and wheel events are dropped silently.
    ''' </summary>
    Private Sub APResizer_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles APResizer.PreviewKeyDown
        If Not InputEnabled(APResizer) Then e.Handled = True : RaiseEvent NotifyEditorInput(Me, Nothing) : Exit Sub
    End Sub

    Private Sub APResizer_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles APResizer.PreviewKeyUp
        If Not InputEnabled(APResizer) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub APResizer_PreviewMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles APResizer.PreviewMouseDown
        If Not InputEnabled(APResizer) Then e.Handled = True : RaiseEvent NotifyEditorInput(Me, Nothing) : Exit Sub
    End Sub

    Private Sub APResizer_PreviewMouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles APResizer.PreviewMouseMove
        If Not InputEnabled(APResizer) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub APResizer_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles APResizer.PreviewMouseUp
        If Not InputEnabled(APResizer) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub APResizer_PreviewMouseWheel(sender As System.Object, e As System.Windows.Input.MouseWheelEventArgs) Handles APResizer.PreviewMouseWheel
        If Not InputEnabled(APResizer) Then e.Handled = True : Exit Sub
    End Sub

    ''' <summary>
    ''' The same gating as the resizer, applied to the animation panel; tunnelling preview events
    ''' cover every element inside it.
    ''' </summary>
    Private Sub AnimationPanel_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles AnimationPanel.PreviewKeyDown
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : RaiseEvent NotifyEditorInput(Me, Nothing) : Exit Sub
    End Sub

    Private Sub AnimationPanel_PreviewKeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles AnimationPanel.PreviewKeyUp
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub AnimationPanel_PreviewMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles AnimationPanel.PreviewMouseDown
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : RaiseEvent NotifyEditorInput(Me, Nothing) : Exit Sub
    End Sub

    Private Sub AnimationPanel_PreviewMouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles AnimationPanel.PreviewMouseMove
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub AnimationPanel_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles AnimationPanel.PreviewMouseUp
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : Exit Sub
    End Sub

    Private Sub AnimationPanel_PreviewMouseWheel(sender As System.Object, e As System.Windows.Input.MouseWheelEventArgs) Handles AnimationPanel.PreviewMouseWheel
        If Not InputEnabled(AnimationPanel) Then e.Handled = True : Exit Sub
    End Sub
#End Region
#Region "PreviewRenderer Related"
    Public Event IsPreviewRendererActiveChanged As EventHandler
    Public WithEvents PRenderer As PreviewRenderer
    ''' <summary>
    ''' Changed only through SetIsPreviewRendererActive, which keeps the shown surface and this flag
    ''' in step.
    ''' </summary>
    Friend _IsPreviewRendererActive As Boolean
    Public ReadOnly Property IsPreviewRendererActive As Boolean
        Get
            Return _IsPreviewRendererActive
        End Get
    End Property
    Friend Sub SetIsPreviewRendererActive(ByVal value As Boolean)
        ' Returns early when the mode is unchanged, so the surface swap, the garbage collection
        ' and the event below happen only on a real switch.
        If _IsPreviewRendererActive = value Then Return

        _IsPreviewRendererActive = value

        ' Both view animations are stopped before the transforms are copied, so neither view keeps
        ' moving while the other takes over.
        Editor.Anim.Stop()
        PRenderer.Anim.Stop()

        If value Then
            ' Entering preview removes any overlay and puts PRenderer in place of the inner Editor
            ' element. PRenderer takes that element's scale, translation and rotation so the view
            ' does not jump, and LoadRunner then builds run items from the current edit items.
            Editor.VFrame.Child = Nothing
            EditorRenderArea.Child = PRenderer
            PRenderer.Scale = Editor.Scale
            PRenderer.Trans = Editor.Trans
            PRenderer.Roation = Editor.Rotate
            APane.AnimationTarget.Hide(True)
            LoadRunner()
            Me.UpdateLayout()
        Else
            ' Leaving preview clears the selection and puts the editing element back, which takes
            ' over whatever view the preview ended on. A full garbage collection is then forced
            ' and pending finalizers are awaited.
            Selection.ClearSelection()
            EditorRenderArea.Child = Editor
            Editor.Scale = PRenderer.Scale
            Editor.Trans = PRenderer.Trans
            Editor.Rotate = PRenderer.Roation
            Me.UpdateLayout()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
        RaiseEvent IsPreviewRendererActiveChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' When the preview renderer closes itself, the editor falls back to editing mode.
    ''' </summary>
    Private Sub _RunArea_Closed(sender As Object, e As EventArgs) Handles PRenderer.Closed
        SetIsPreviewRendererActive(False)
    End Sub
    ''' <summary>
    ''' Starts preview with the renderer in its editing-path state, which UpdateRenderFrame checks
    ''' before it allows zooming in preview.
    ''' </summary>
    Sub StartRunner()
        SetIsPreviewRendererActive(True)
        PRenderer.SetAsEditingPath()
    End Sub


    Sub LoadRunner()

        ' Rebuilds the preview from scratch each time: old run items are dropped, and the
        ' background and sound are copied from the editor.
        PRenderer.Children.Clear()
        LoadRunnerBackground()
        PRenderer.BackSound = BackSound

        ' Each edit item's TagValue becomes its child index; LoadRelatedFriends uses that index to
        ' find the run item built for a related edit item.
        For i = 0 To Editor.Children.Count - 1
            CType(Editor.Children(i), EditItem).TagValue = i
        Next
        ' Each of the six handled edit types is converted, in order, to its run type and given the
        ' same render cache hints. Invisible items are also passed to ShowPreview.
        For i = 0 To Editor.Children.Count - 1
            If TypeOf Editor.Children(i) Is EditRect Then
                Dim r As EditRect = Editor.Children(i)
                Dim rs As New RunRect
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            ElseIf TypeOf Editor.Children(i) Is EditInvesible Then
                Dim r As EditInvesible = Editor.Children(i)
                Dim rs As New RunInvisible
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                rs.ShowPreview(PRenderer)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            ElseIf TypeOf Editor.Children(i) Is EditText Then
                Dim r As EditText = Editor.Children(i)
                Dim rs As New RunText
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            ElseIf TypeOf Editor.Children(i) Is EditShape Then
                Dim r As EditShape = Editor.Children(i)
                Dim rs As New RunShape
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            ElseIf TypeOf Editor.Children(i) Is EditVideo Then
                Dim r As EditVideo = Editor.Children(i)
                Dim rs As New RunVideo
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            ElseIf TypeOf Editor.Children(i) Is EditLine Then
                Dim r As EditLine = Editor.Children(i)
                Dim rs As New RunLine
                rs.SetEditSourceItem(r)
                PRenderer.Children.Add(rs)
                RenderOptions.SetCacheInvalidationThresholdMaximum(rs, 3)
                RenderOptions.SetCacheInvalidationThresholdMinimum(rs, 0.33)
                RenderOptions.SetCachingHint(rs, CachingHint.Cache)
            End If
        Next
        ' Run item i is paired with editor child i, so this relies on every editor child having
        ' produced exactly one run item in the loop above. Links are resolved only now, after all
        ' run items exist, because a link may point to an item later in the list.
        For i = 0 To PRenderer.Children.Count - 1
            Dim data As EditToRunData = CType(Editor.Children(i), EditItem).GetRuntimeData
            LoadRelatedFriends(data, PRenderer, Editor)
            CType(PRenderer.Children(i), RunItem).SetData(data)
        Next

    End Sub
    ''' <summary>
    ''' Turns edit-side links into run-side ones by looking up the parent friend and each friend in
    ''' renderer.Children at the TagValue index set by LoadRunner. Example: a friend whose TagValue
    ''' is 3 becomes renderer.Children(3). An empty friend list leaves data.Friends untouched.
    ''' </summary>
    Friend Sub LoadRelatedFriends(ByVal data As EditToRunData, ByVal renderer As PreviewRenderer, ByVal editor As RR)
        If data.EditParentFriend IsNot Nothing Then data.ParentFriend =
            renderer.Children((CType(data.EditParentFriend, EditItem).TagValue))
        If data.EditFriends.Count > 0 Then
            Dim items(data.EditFriends.Count - 1) As RunItem
            For i = 0 To data.EditFriends.Count - 1
                items(i) = renderer.Children(CType(data.EditFriends(i), EditItem).TagValue)
            Next
            data.Friends = items
        End If
    End Sub
    ''' <summary>
    ''' With no editor background the preview background is cleared; otherwise it gets a run version
    ''' from GetRunBackground.
    ''' </summary>
    Sub LoadRunnerBackground()
        If CurrentBackground Is Nothing Then PRenderer.CurrentBackground = Nothing : Exit Sub
        PRenderer.CurrentBackground = CurrentBackground.GetRunBackground
    End Sub
#End Region
#Region "ActiveRenderFrame"
    ''' <summary>
    ''' Reads from whichever surface is shown, so callers need not know whether preview mode is on.
    ''' </summary>
    Function GetActiveRenderFrame() As AnimationFrame
        If IsPreviewRendererActive Then Return PRenderer.GetCurrentFrame Else Return Editor.GetcurrentFrame
    End Function
    Sub SetActiveRenderFrame(ByVal value As AnimationFrame)
        If IsPreviewRendererActive Then PRenderer.SetCurrentFrame(value) Else Editor.SetCurrentFrame(value)
    End Sub
#End Region
    
#Region "EditorState"


    ''' <summary>
    ''' Delegates to EditorState.GetCurrentState. SetEditorState restores the preview mode first,
    ''' then the editing-path state, then the frame, so the frame is written to the surface that is
    ''' active for that state.
    ''' </summary>
    Function GetEditorState() As EditorState
        Return EditorState.GetCurrentState(Me)
    End Function
    Sub SetEditorState(ByVal state As EditorState)
        SetIsPreviewRendererActive(state.PreviewRendererActive)
        If state.PreviewRendererActive Then PRenderer.SetAsEditingPath()
        SetActiveRenderFrame(state.ActiveRenderFrame)
    End Sub

#End Region
#Region "Background Things"
    ''' <summary>
    ''' Creats and sets a BackgroundData or a sets a backgroundData on current ones and records change of needed
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Friend Sub SetBackground(ByVal data As BackgroundData, ByVal c As ChangeCollection)
        ' Creates a background on first use. The old data is read only when a change collection is
        ' given; with Nothing, the change is applied but not recorded for undo.
        If CurrentBackground Is Nothing Then CurrentBackground = New EditBackground
        Dim orData As New BackgroundData
        If c IsNot Nothing Then
            orData = CurrentBackground.GetData
        End If
        CurrentBackground.SetData(data)
        ' In preview mode the run background is regenerated from the updated edit background, so
        ' the change shows at once.
        If IsPreviewRendererActive Then
            If PRenderer.CurrentBackground Is Nothing Then PRenderer.CurrentBackground = New RunBackground
            PRenderer.CurrentBackground = CurrentBackground.GetRunBackground
        End If
        ' The recorded change stores both the old and the new data under named keys, so either one
        ' can be reapplied.
        If c IsNot Nothing Then c.Add(New EditorChange(Me, New Object() {"Action", "ChangeBackground", "OldData", orData, "NewData", data}))
    End Sub


    Friend _CurrentBackground As EditBackground
    Public Property CurrentBackground As EditBackground
        Get
            Return _CurrentBackground
        End Get
        Set(value As EditBackground)
            ' Assigning the same instance again returns early. Otherwise the old background is
            ' detached from this editor before the new one is attached.
            If Object.ReferenceEquals(_CurrentBackground, value) Then Exit Property
            If _CurrentBackground IsNot Nothing Then _CurrentBackground.SetEditor(Nothing)
            _CurrentBackground = value
            If _CurrentBackground IsNot Nothing Then _CurrentBackground.SetEditor(Me)
        End Set
    End Property
#End Region
#Region "Background Sound"
    Friend _BackSound As String
    ''' <summary>
    ''' Copied into the preview renderer by LoadRunner; BeginNew sets it to an empty string.
    ''' </summary>
    Public Property BackSound As String
        Get
            Return _BackSound
        End Get
        Set(value As String)
            _BackSound = value
        End Set
    End Property
#End Region
#Region "PreviewAnimationBeforeApply"
    Friend _PreviewAnimationBeforeApply As Boolean = True
    Public Property PreviewAnimationBeforeApply As Boolean
        Get
            Return _PreviewAnimationBeforeApply
        End Get
        Set(value As Boolean)
            If _PreviewAnimationBeforeApply = value Then Exit Property
            _PreviewAnimationBeforeApply = value
        End Set
    End Property
#End Region
#Region "Opening and Saving Files"
    Public Shared Function OpenFile(ByVal file As String, ByVal editor As Editor, ByVal asTemplate As Boolean) As Boolean
        ' The main window is switched to this editor before the file is checked, so a missing or
        ' unreadable file still leaves this editor shown while False is returned.
        MainWindowManager.LoadEditor()
        MainWindowManager.Current.Window.Content = editor
        If Not IO.File.Exists(file) Then Return False
        Dim f As New FileStream(file, IO.FileMode.Open)
        If Not f.CanRead Then
            MsgBox("Unable to read file !")
            Return False
        End If

        ' The reset happens before loading, so a load that returns False does so after the
        ' previous content has already been cleared.
        editor.BeginNew()
        If Not FileZPP.LoadTo(f, editor, False) Then
            f.Close()
            Return False
        End If
        f.Close()
        ' A normal open records the path and adds it to the start page's list. A template is named
        ' Presentation1 and is not listed, so the next plain save asks for a path unless a file of
        ' that name exists in the working directory.
        If Not asTemplate Then
            editor.CurrentFileName = file
            StartPage.AddFileToFilesList(file)
        Else
            editor.CurrentFileName = "Presentation1"
            editor.UpdateWindowText()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Starts as True. The Changed event from ChangeManager sets it to False; a successful save, or
    ''' answering No at the save prompt, sets it back.
    ''' </summary>
    Friend _IsFileSaved As Boolean = True
    Public Property IsFileSaved As Boolean
        Get
            Return _IsFileSaved
        End Get
        Set(value As Boolean)
            ' The title is rebuilt only when the flag actually changes.
            If _IsFileSaved = value Then Exit Property
            _IsFileSaved = value
            UpdateWindowText()
        End Set
    End Property

    Friend _CurrentFileName As String
    Public Property CurrentFileName() As String
        Get
            Return _CurrentFileName
        End Get
        Set(ByVal value As String)
            _CurrentFileName = value
            UpdateWindowText()
        End Set
    End Property
    Friend _PresentationDescription As String
    Public Property PresentationDescription As String
        Get
            Return _PresentationDescription
        End Get
        Set(value As String)
            _PresentationDescription = value
        End Set
    End Property

    Public Function RequireSave() As Boolean
        Return Not _IsFileSaved
    End Function
    Private Sub _ChangeManager_Changed(sender As Object, e As EventArgs) Handles _ChangeManager.Changed
        IsFileSaved = False
    End Sub
    Public Function SaveFile(ByVal saveAs As Boolean) As Boolean
        ' Closes any pending edit, selection or preview first, so what is saved matches what the
        ' editor holds after those actions finish.
        FreeForAction()
        Ribbon.SetSaved()
        Dim p = CurrentFileName
        ' The dialog appears for Save As and whenever the current name is not an existing file,
        ' such as the empty name after BeginNew. Cancelling returns False without writing
        ' anything.
        If saveAs OrElse Not IO.File.Exists(p) Then
            Dim d As New SaveFileDialog
            d.Filter = "branonor|*.branonor"
            If d.ShowDialog() <> True Then Return False
            p = d.FileName()
        End If

        ' OpenOrCreate keeps an existing file's bytes, so the length is set to 0 to leave no old
        ' data after a shorter save.
        Dim f As New FileStream(p, FileMode.OpenOrCreate)
        f.SetLength(0)
        If Not f.CanWrite Then MsgBox("Unable to write file !") : f.Close() : Return False

        f.SetLength(0)
        ' A header is taken from the current editor and written together with the content by
        ' FileZPP.SaveTo. On failure, the path and the saved flag are left unchanged.
        Dim d1 = ZPPHeader.FromEditor(Me)
        If Not FileZPP.SaveTo(f, d1, Me) Then
            MsgBox("Sorry. An Error occured while saving file.")
            f.Close()
            Return False
        End If
        f.Close()
        ' Only after a successful write does the editor take the new path, clear the unsaved mark
        ' and add the file to the recent list.
        CurrentFileName = p
        IsFileSaved = True

        StartPage.AddFileToFilesList(p)
        Return True
    End Function
    ''' <summary>
    ''' Returns True when closing may go on: there is nothing to save, the user chose No (which
    ''' marks the file saved so the prompt does not appear again), or the save succeeded. Cancel, or
    ''' a failed or cancelled save, returns False.
    ''' </summary>
    Public Function SaveConfirmedByUser() As Boolean
        Ribbon.SetSaved()
        If Not RequireSave() Then Return True
        Dim result = MsgBox("File is not Saved.Save it ?", MsgBoxStyle.YesNoCancel)
        If result = MsgBoxResult.Cancel Then Return False
        If result = MsgBoxResult.No Then IsFileSaved = True : Return True
        If result = MsgBoxResult.Yes Then
            If Not SaveFile(False) Then
                Return False
            End If
            Return True
        End If
    End Function
#End Region
#Region "Runner function"
    Public Sub PresentFromSelectedIndex()
        ' Stays -1 when no selected item is a transition effect, which is the same value F5 passes
        ' to Present.
        Dim s As Integer = -1
        For i = 0 To APane.Panel.Children.Count - 1
            ' Selected items of other types are skipped; the first selected transition effect
            ' supplies the start index.
            If CType(APane.Panel.Children(i), IAnimationPanelItem).Selected Then
                If TypeOf APane.Panel.Children(i) Is VTransitionEffect Then
                    s = i
                    Exit For
                End If
            End If
        Next
        Manager.Present(Nothing, s)
    End Sub

#End Region
#Region "Event Handlers"
    ''' <summary>
    ''' A click takes keyboard focus so that Editor_KeyDown, which ignores keys unless focus is
    ''' within this control, receives later key presses. A failure to focus is ignored.
    ''' </summary>
    Private Sub Editor_PreviewMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If Not IsKeyboardFocusWithin Then
            Try
                Focus()
            Catch ex As Exception

            End Try
        End If
        ' A click also stops any running view animation.
        Editor.Anim.Stop()
    End Sub
    ''' <summary>
    ''' Each time the editor becomes visible, the property and animation windows are re-owned by the
    ''' current main window, and the title is refreshed to catch up on updates skipped while the
    ''' editor was hidden.
    ''' </summary>
    Private Sub Me_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            _PropertiesEditor.Owner = _Manager.Window
            AnimationSettings.Owner = _Manager.Window
            UpdateWindowText()
        End If
    End Sub
#End Region
#Region "Window Text"
    Public Sub UpdateWindowText()
        If Not IsVisible Then Exit Sub


        ' Empty and Nothing names both compare equal to Nothing here and give Presentation1;
        ' otherwise the file name without folder or extension is used. A fixed suffix follows, and
        ' an asterisk is added while the file is unsaved.
        MainWindowManager.Current.Window.Title = If(CurrentFileName = Nothing, "Presentation1", IO.Path.GetFileNameWithoutExtension(CurrentFileName)) & "-Notzy" & If(IsFileSaved, "", "*")
    End Sub
#End Region
#Region "KeyBoard Events"
    Private Sub Editor_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

    End Sub
    ''' <summary>
    ''' With rotate False, zooms the active surface one step in or out around the mouse; with rotate
    ''' True, rotates it one step. Increase picks the direction.
    ''' </summary>
    Function UpdateRenderFrame(ByVal Increase As Boolean, ByVal rotate As Boolean)
        Dim f As New AnimationFrame
        Dim targetItem As FrameworkElement
        If Not rotate Then
            If IsPreviewRendererActive Then PRenderer.Anim.Stop() Else Editor.Anim.Stop()
            targetItem = If(IsPreviewRendererActive, PRenderer.Renderer, Editor.Renderer)


            Dim b = If(IsPreviewRendererActive, PRenderer.Back, Editor.Back)
            Dim oldframe = If(IsPreviewRendererActive, PRenderer.GetCurrentFrame(), Editor.GetcurrentFrame())
            Dim maxScale As Double = If(IsPreviewRendererActive, PRenderer.MaxScale, Editor.MaxScale)

            Dim p = Mouse.GetPosition(targetItem)

            Dim pDrag = Mouse.GetPosition(b)

            ' Each zoom step divides or multiplies the scale by 0.9, clamps it to the range
            ' 1/maxScale to maxScale, and snaps anything strictly between 0.9 and 1.1 to exactly
            ' 1. Example: from 1.0, zooming in gives about 1.111 and zooming out again gives about
            ' 0.99999, which snaps to 1. With maxScale 10 the scale stays within 0.1 to 10.
            If Increase Then
                f.Scale = oldframe.Scale / 0.9
            Else
                f.Scale = oldframe.Scale * 0.9
            End If
            f.Scale = Math.Max(Math.Min(f.Scale, maxScale), 1 / maxScale)
            If 1.1 > f.Scale AndAlso f.Scale > 0.9 Then f.Scale = 1
            ' The mouse position in the content is scaled, passed through Math2D.GetPointAt with
            ' the current rotation, and offset by half the back element's size. Its difference
            ' from the mouse position on the back element becomes TransX and TransY.
            Dim p2 As New Point(p.X * f.Scale, p.Y * f.Scale)
            p2 = WPFControls.Math2D.GetPointAt(New Point(0, 0), p2, oldframe.Rotation, 1)
            p2 = p2 + New Point(b.ActualWidth / 2, b.ActualHeight / 2)
            f.TransX = pDrag.X - p2.X
            f.TransY = pDrag.Y - p2.Y

            f.Rotation = oldframe.Rotation
            ' In preview mode the zoom is applied only while the renderer is in its editing-path
            ' state; otherwise the computed frame is dropped.
            If IsPreviewRendererActive AndAlso PRenderer.IsEditingPath Then
                PRenderer.GoToFrame(f, 0, 400)
            ElseIf Not IsPreviewRendererActive Then
                Editor.GoToFrame(f, 0, 400)
            End If
        Else
            ' A rotation step adds or subtracts 5 from the frame's rotation and passes the
            ' translation through Math2D.GetPointAt with the same step. The result is set
            ' directly, and also as the target frame, without animation.
            Dim b = GetActiveRenderFrame()
            If Not IsPreviewRendererActive Then Editor.Anim.Stop() Else PRenderer.Anim.Stop()
            Dim p As New Point(b.TransX, b.TransY)
            b.Rotation += If(Increase, 5, -5)
            p = WPFControls.Math2D.GetPointAt(New Point(0, 0), p, If(Increase, 5, -5), 1)
            b.TransX = p.X
            b.TransY = p.Y
            SetActiveRenderFrame(b)
            If IsPreviewRendererActive Then PRenderer.TargetFrame = b Else Editor.TargetFrame = b


        End If
    End Function
    ''' <summary>
    ''' Escape leaves preview if it is active; otherwise it closes any overlay in VFrame and clears
    ''' the selection.
    ''' </summary>
    Sub Escape()
        If IsPreviewRendererActive Then
            SetIsPreviewRendererActive(False)
        Else
            Editor.VFrame.Child = Nothing
            Selection.ClearSelection()
        End If
    End Sub
    Private Sub Editor_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' Changes from paste, cut and delete are gathered in cc and committed at the end as one
        ' undo step; an empty collection adds nothing.
        Dim cc As New ChangeCollection
        ' Keys are ignored unless focus is inside this control and no element inside it holds the
        ' mouse capture.
        If Not IsKeyboardFocusWithin Then Exit Sub
        If IsMouseCaptureWithin Then Exit Sub
        ' Shortcuts run only when VFrame has no overlay, a selection is shown, or the transition
        ' editor is the overlay. With any other overlay, only Escape is handled here.
        If Editor.VFrame.Child Is Nothing OrElse Selection.IsSelectionVisible OrElse Object.ReferenceEquals(Editor.VFrame.Child, TransitionEditor) Then
            ' In preview mode, every key that reaches this branch produces a beep instead.
            If Not IsPreviewRendererActive Then
                If e.Key = Key.F5 Then
                    MainWindowManager.Current.Present(Nothing, -1)
                    Exit Sub
                ElseIf e.Key = Key.F6 Then
                    PresentFromSelectedIndex()
                    Exit Sub
                End If

                ' Undo and redo clear the selection first, and the key is marked handled even when
                ' there is nothing to undo or redo.
                If IsCtrlPressed() AndAlso e.Key = Key.Z Then
                    If ChangeManager.CanUndo Then Selection.ClearSelection() : _ChangeManager.UnDo() : e.Handled = True
                    e.Handled = True

                ElseIf IsCtrlPressed() AndAlso e.Key = Key.Y Then
                    If ChangeManager.CanRedo Then Selection.ClearSelection() : _ChangeManager.ReDo() : e.Handled = True
                    e.Handled = True

                ElseIf IsCtrlPressed() Then
                    ' Select all and the clipboard keys are skipped while the transition editor is
                    ' the overlay.
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, TransitionEditor) Then
                        If e.Key = Key.A Then
                            If Not (Selection.IsSelectionVisible OrElse Editor.VFrame.Child Is Nothing) Then Beep() : e.Handled = True : Exit Sub
                            Selection.SelectAll()
                            e.Handled = True
                        ElseIf e.Key = Key.C Then
                            If Not (Selection.IsSelectionVisible OrElse Editor.VFrame.Child Is Nothing) Then Beep() : e.Handled = True : Exit Sub
                            EditClipboard.Copy()
                            e.Handled = True
                        ElseIf e.Key = Key.V Then
                            If Not (Selection.IsSelectionVisible OrElse Editor.VFrame.Child Is Nothing) Then Beep() : e.Handled = True : Exit Sub
                            EditClipboard.Paste(cc)
                            e.Handled = True
                        ElseIf e.Key = Key.X Then
                            If Not (Selection.IsSelectionVisible OrElse Editor.VFrame.Child Is Nothing) Then Beep() : e.Handled = True : Exit Sub
                            EditClipboard.Cut(cc)
                            e.Handled = True
                        End If
                    End If
                ElseIf IsShiftPressed() Then
                    If e.Key = Key.Left Then
                        ' While a view animation plays, the step starts from its target frame
                        ' rather than the current frame, so quick repeated presses add up.
                        ' Example: starting from 0, two Shift+Right presses during playback give
                        ' target rotations of 5 and then 10.
                        Dim st = If(Editor.Anim.State = WPFControls.AnimationState.Play, Editor.TargetFrame, Editor.GetcurrentFrame)
                        Editor.Anim.Stop()
                        Dim r As Double = st.Rotation - 5

                        ' The new translation comes from GetDirectTranslationPoint, applied to the
                        ' old frame's centre with the new scale and rotation.
                        Dim p = Editor.getFrameCenter(st)
                        Dim t = Editor.GetDirectTranslationPoint(New Point(0, 0), p, st.Scale, r)
                        Editor.GoToFrame(New AnimationFrame(st.Scale, r, t.X, t.Y), 0, 400)

                        e.Handled = True

                    ElseIf e.Key = Key.Right Then
                        Dim st = If(Editor.Anim.State = WPFControls.AnimationState.Play, Editor.TargetFrame, Editor.GetcurrentFrame)
                        Editor.Anim.Stop()
                        Dim r = st.Rotation + 5

                        Dim p = Editor.getFrameCenter(st)
                        Dim t = Editor.GetDirectTranslationPoint(New Point(0, 0), p, st.Scale, r)

                        Editor.GoToFrame(New AnimationFrame(st.Scale, r, t.X, t.Y), 0, 400)
                        e.Handled = True
                    ElseIf e.Key = Key.Up Then
                        Dim st = If(Editor.Anim.State = WPFControls.AnimationState.Play, Editor.TargetFrame, Editor.GetcurrentFrame)
                        Editor.Anim.Stop()
                        ' Shift+Up multiplies the scale by 1.1 and Shift+Down divides it by 1.1;
                        ' unlike W and S, these steps are not clamped or snapped.
                        Dim s = st.Scale * 1.1
                        Dim p = Editor.getFrameCenter(st)
                        Dim t = Editor.GetDirectTranslationPoint(New Point(0, 0), p, s, st.Rotation)

                        Editor.GoToFrame(New AnimationFrame(s, st.Rotation, t.X, t.Y), 0, 400)

                        e.Handled = True
                    ElseIf e.Key = Key.Down Then
                        Dim st = If(Editor.Anim.State = WPFControls.AnimationState.Play, Editor.TargetFrame, Editor.GetcurrentFrame)
                        Editor.Anim.Stop()
                        Dim s = st.Scale / 1.1
                        Dim p = Editor.getFrameCenter(st)
                        Dim t = Editor.GetDirectTranslationPoint(New Point(0, 0), p, s, st.Rotation)

                        Editor.GoToFrame(New AnimationFrame(s, st.Rotation, t.X, t.Y), 0, 400)
                        e.Handled = True
                    End If
                ElseIf e.Key = Key.Escape Then
                    Escape()
                ElseIf e.Key = Key.W Then
                    ' W and S zoom in and out around the mouse, and D and A rotate by plus and
                    ' minus 5, through UpdateRenderFrame.
                    UpdateRenderFrame(True, False)
                    e.Handled = True
                ElseIf e.Key = Key.S Then
                    UpdateRenderFrame(False, False)
                    e.Handled = True
                ElseIf e.Key = Key.D Then
                    UpdateRenderFrame(True, True)
                    e.Handled = True
                ElseIf e.Key = Key.A Then
                    UpdateRenderFrame(False, True)
                    e.Handled = True
                ElseIf e.Key = Key.T Then
                    ' Each insert shortcut starts its tool only if that tool's overlay is not
                    ' already the VFrame child, so a repeated press does not restart it.
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddText) Then BeginInsert.Text()
                    e.Handled = True
                ElseIf e.Key = Key.I Then
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddText) Then BeginInsert.InvisibleElement()
                    e.Handled = True
                ElseIf e.Key = Key.L Then
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddLine) Then BeginInsert.Line()
                    e.Handled = True
                ElseIf e.Key = Key.C Then
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddCustomShape) Then BeginInsert.CustomShape()
                    e.Handled = True
                ElseIf e.Key = Key.E Then
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddPresetShape) Then _
                    BeginInsert.PresetShapeStroke(ShapeManager.GetEllipse())
                    e.Handled = True
                ElseIf e.Key = Key.R Then
                    If Not Object.ReferenceEquals(Editor.VFrame.Child, BeginInsert.VAddPresetShape) Then _
                    BeginInsert.PresetShape(1)
                    e.Handled = True
                ElseIf e.Key = Key.B Then
                    Ribbon._ShapesSelector.BeginInsertImage()
                    e.Handled = True
                ElseIf e.Key = Key.V Then
                    Ribbon._ShapesSelector.BeginInsertVideo()
                    e.Handled = True
                End If
            Else
                Beep()
            End If
        Else
            If e.Key = Key.Escape Then Escape()
        End If
        ' This block runs after the shortcuts above for any key that did not exit early, and acts
        ' only when keyboard focus is in the inner Editor element or in the animation panel.
        If Editor.IsKeyboardFocusWithin Then
            If IsCtrlPressed() Then
            ElseIf IsCtrlPressed() Then
            Else

                If Not IsMouseCaptureWithin Then
                    If e.Key = Key.Delete Then
                        If Not (Selection.IsSelectionVisible OrElse Editor.VFrame.Child Is Nothing) Then
                            e.Handled = True : Exit Sub
                        End If
                        ' Delete removes each selected item, passing its Locked flag, and records
                        ' the removals in cc.
                        If Selection.SelectedItems.Count > 0 Then
                            ' The selection is copied first because removing items changes
                            ' Selection.SelectedItems during the loop.
                            Dim c = Selection.SelectedItems.ToArray
                            For i = 0 To c.Count - 1
                                Editor.Remove(c(i), c(i).Locked, cc)
                            Next
                            Selection.ClearSelection()
                        End If
                    End If
                End If
            End If
        ElseIf APane.IsKeyboardFocusWithin Then
            If IsCtrlPressed() Then
            ElseIf IsCtrlPressed() Then
            Else
                If Not IsMouseCaptureWithin Then
                    If e.Key = Key.Delete Then
                        ' With focus in the animation panel, Delete removes the panel's selected
                        ' items instead, and these removals are also recorded in cc.
                        APane.RemoveSelectedItems(cc)
                    End If
                End If
            End If

        End If
        If cc.Count > 0 Then ChangeManager.AddDone(cc)
    End Sub

    Private Sub Editor_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        ' Ctrl+Shift+S is tested before Ctrl+S because the Ctrl+S test alone would also match it.
        ' Marking the key handled in this preview phase keeps Editor_KeyDown from also receiving
        ' S, which would otherwise zoom out.
        If IsCtrlPressed() AndAlso IsShiftPressed() AndAlso e.Key = Key.S Then
            e.Handled = True
            FreeForAction()
            SaveFile(True)
        ElseIf IsCtrlPressed() AndAlso e.Key = Key.S Then
            e.Handled = True
            FreeForAction()
            SaveFile(False)
        End If
    End Sub
#End Region
#Region "Fit To Screen"
    Public Sub FitToScreen(ByVal item As EditItem)
        ' The item's frame is always computed by the inner Editor element, even when the preview
        ' surface is the one that moves to it.
        Dim b = Editor.GetItemFrame(item)
        If IsPreviewRendererActive Then PRenderer.GoToFrame(b, 7) Else Editor.GoToFrame(b, 7)
    End Sub
    Public Sub FitToScreen(ByVal frame As CustomTransitionFrame)
        ' A custom transition frame is converted by whichever surface is active, and that surface
        ' then moves to the result.
        If IsPreviewRendererActive Then PRenderer.GoToFrame(PRenderer.GetCustomFrame(frame), 7) Else Editor.GoToFrame(Editor.GetCustomFrame(frame), 7)
    End Sub
#End Region
    Private Sub _ChangeManager_UndoOrRedo(sender As Object, undo As Boolean) Handles _ChangeManager.UndoOrRedo
        ' After every undo or redo, the indicators are redrawn.
        Editor.RefreshIndicators()
    End Sub
End Class
