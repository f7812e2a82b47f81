' The partial Ribbon class is the editor's toolbar strip. It builds its drop-down panels (shapes,
' effects, background, file, edit, quicks) against one Editor and opens each one below its button
' in the Editor's shared DropDown. It also turns the choices made in those panels into change
' collections pushed onto the Editor's ChangeManager. SetEditor must run before any button
' handler, because nearly every handler dereferences Editor. An unsaved flag plus a two-minute
' DispatcherTimer make the save button pulse once edits stay unsaved. The TPanel preview handlers
' swallow keyboard and mouse input whenever the Editor reports input as disabled.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFControls

Partial Public Class Ribbon
    Friend WithEvents Editor As Editor

    Public Sub New()
        InitializeComponent()
        ' Any failure while loading the packed icons is swallowed, so the ribbon still constructs
        ' and the buttons are just left without images.
        Try
            BUndo.Image = New Imaging.BitmapImage(New Uri("pack://application:,,,/images\EditorIcons\leftarrow.png"))
            BRedo.Image = New Imaging.BitmapImage(New Uri("pack://application:,,,/images\EditorIcons\rightarrow.png"))
            ILogo.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/images\EditorIcons\myapp.png"))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The three colour pickers of the background editor share the Editor's recent-colours manager,
    ''' so a colour picked in one is offered in the others. Each call creates fresh selector and
    ''' background-editor instances and adds another Changed subscription to the Editor's
    ''' ChangeManager.
    ''' </summary>
    Friend Sub SetEditor(ByVal value As Editor)
        Editor = value
        _CommonEffectsSelector = New CommonEffectsSelector(Editor)
        _ShapesSelector = New ShapesSelector(Editor)
        _BackgroundEditor = New BackgroundEditor
        _BackgroundEditor.BackColorSelector1.Selector.Manager = value._RecentColors
        _BackgroundEditor.BackColorSelector2.Selector.Manager = value._RecentColors
        _BackgroundEditor.ImgSelector.SColor.Manager = value._RecentColors

        _BackgroundEditor.editor = Editor
        _Quicks.Editor = value
        _MFile.Editor = Editor
        _MEdit.Editor = Editor
        _BackgroundEditor.ImgSelector.HideOpactiy = True
        ' These two handlers hide the background drop-down while the image selector's dialog is
        ' open and bring it back afterwards; see BGE_PreOpenDialog.
        AddHandler _BackgroundEditor.ImgSelector.PreOpenDialog, AddressOf BGE_PreOpenDialog
        AddHandler _BackgroundEditor.ImgSelector.AfterCloseDialog, AddressOf BGE_AfterCloseDialog

        AddHandler Editor.ChangeManager.Changed, AddressOf ChangeManagerChanged
    End Sub
#Region "save handler"
    ''' <summary>
    ''' The timer stays idle until the first change after a saved state; it then fires once, two
    ''' minutes later.
    ''' </summary>
    Public WithEvents Savtim As New Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMinutes(2)}
    Friend _Saved As Boolean = True

    ''' <summary>
    ''' Only the transition from saved to unsaved starts the timer. Later changes do not restart it,
    ''' so the flash comes two minutes after the first unsaved change, not the last one.
    ''' </summary>
    Public Sub ChangeManagerChanged(sender As Object, e As EventArgs)
        If _Saved Then
            _Saved = False
            Savtim.Start()
        End If
    End Sub

    ''' <summary>
    ''' Replacing the background with a new steady blue brush also discards the animated brush set
    ''' by the tick handler, which ends the pulsing. The early return makes repeated calls cost
    ''' nothing.
    ''' </summary>
    Public Sub SetSaved()
        If _Saved Then Return
        _Saved = True
        Savtim.Stop()
        Dim bd As New SolidColorBrush(Color.FromArgb(255, 26, 161, 225))
        BSaveflash.Background = bd
    End Sub

    ''' <summary>
    ''' Stopping the timer makes the tick a one-shot. The ColorAnimation has a From value, so while
    ''' it runs it covers the red base colour. It eases from blue to dark orange over 2 s and back,
    ''' and repeats until SetSaved swaps the brush.
    ''' </summary>
    Private Sub Savtim_Tick(sender As Object, e As EventArgs) Handles Savtim.Tick
        Savtim.Stop()
        Dim bd As New SolidColorBrush(Colors.Red)
        BSaveflash.Background = bd
        Dim ca As New Animation.ColorAnimation(Color.FromArgb(255, 26, 161, 225), Colors.DarkOrange, New Duration(TimeSpan.FromMilliseconds(2000))) With {.AccelerationRatio = 0.5, .DecelerationRatio = 0.5, .RepeatBehavior = Animation.RepeatBehavior.Forever, .AutoReverse = True}
        bd.BeginAnimation(SolidColorBrush.ColorProperty, ca)
    End Sub
#End Region

    Friend WithEvents _ShapesSelector As ShapesSelector
    Public ReadOnly Property ShapesSelector As ShapesSelector
        Get
            Return _ShapesSelector
        End Get
    End Property
    Friend WithEvents _CommonEffectsSelector As CommonEffectsSelector
    Public ReadOnly Property CommonEffectsSelector As CommonEffectsSelector
        Get
            Return _CommonEffectsSelector
        End Get
    End Property
    Friend WithEvents _BackgroundEditor As BackgroundEditor
    Public ReadOnly Property BackgroundEditor As BackgroundEditor
        Get
            Return _BackgroundEditor
        End Get
    End Property
    ''' <summary>
    ''' Shows the transition editor inside the editor's VFrame in place of whatever was there.
    ''' </summary>
    Private Sub BEditTransitions_Click(sender As Object, e As EventArgs) Handles BTransitionEditor.Click
        Editor.Editor.VFrame.Child = Editor.TransitionEditor
    End Sub

    ''' <summary>
    ''' Scrolls the ribbon sideways by 20 px per wheel event by moving MainStack's left margin,
    ''' clamped to [-(MainStack width - LPanel width), 0]. Example: MainStack 900, LPanel 600,
    ''' margin -290, wheel down gives -310, which clamps to -300. When MainStack is narrower than
    ''' the panel, the Min with 0 keeps the margin at 0.
    ''' </summary>
    Private Sub LPanel_MouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles LPanel.MouseWheel
        If e.Delta > 0 Then
            Dim d As Double = Math.Min(0, Math.Max(-(MainStack.ActualWidth - LPanel.ActualWidth), MainStack.Margin.Left + 20))
            MainStack.Margin = New Thickness(d, MainStack.Margin.Top, 0, 0)
        Else
            Dim d As Double = Math.Min(0, Math.Max(-(MainStack.ActualWidth - LPanel.ActualWidth), MainStack.Margin.Left - 20))
            MainStack.Margin = New Thickness(d, MainStack.Margin.Top, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' mwidth is the combined width of both stacks plus a 10 px gap. When it overflows, the current
    ''' scroll offset is kept but clamped into the new range. Otherwise scrolling resets and LStack
    ''' is pushed right by the spare width. Example: panel 800 and mwidth 700 give LStack a left
    ''' margin of 110.
    ''' </summary>
    Private Sub LPanel_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles LPanel.SizeChanged
        Dim mwidth As Double = RStack.ActualWidth + LStack.ActualWidth + 10
        If mwidth > LPanel.ActualWidth Then
            Dim addx As Double = Math.Min(0, Math.Max(-(mwidth - LPanel.ActualWidth), MainStack.Margin.Left))
            MainStack.Margin = New Thickness(addx, MainStack.Margin.Top, 0, 0)
            LStack.Margin = New Thickness(10, LStack.Margin.Top, 0, 0)
        Else
            MainStack.Margin = New Thickness(0, MainStack.Margin.Top, 0, 0)
            LStack.Margin = New Thickness(10 + LPanel.ActualWidth - mwidth, LStack.Margin.Top, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Preview events tunnel before the ribbon's child controls see them, so marking them Handled
    ''' blocks the whole panel while the Editor refuses input. Key-down and mouse-down also call
    ''' OnNotifyEditorInput; the key-up, move, button-up and wheel handlers only swallow the event.
    ''' </summary>
    Private Sub TPanel_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TPanel.PreviewKeyDown
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
            Editor.OnNotifyEditorInput()
        Else

        End If
    End Sub

    Private Sub TPanel_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TPanel.PreviewKeyUp
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
        Else

        End If
    End Sub

    Private Sub TPanel_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TPanel.PreviewMouseDown
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
            Editor.OnNotifyEditorInput()
        Else

        End If
    End Sub

    Private Sub TPanel_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TPanel.PreviewMouseMove
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
        Else

        End If

    End Sub

    Private Sub TPanel_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TPanel.PreviewMouseUp
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
        Else

        End If
    End Sub

    Private Sub TPanel_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles TPanel.PreviewMouseWheel
        If Not Editor.InputEnabled(sender) Then
            e.Handled = True
        Else

        End If
    End Sub

    ''' <summary>
    ''' The preview renderer is switched off before redoing; the beep signals an empty redo stack.
    ''' </summary>
    Private Sub BRedo_Click(sender As Object, e As EventArgs) Handles BRedo.Click
        Editor.SetIsPreviewRendererActive(False)
        If Editor.ChangeManager.CanRedo Then
            Editor.ChangeManager.ReDo()
        Else
            Beep()
        End If

    End Sub

    ''' <summary>
    ''' Mirrors redo: the preview renderer is switched off first, and the beep signals that there is
    ''' nothing to undo.
    ''' </summary>
    Private Sub BUndo_Click(sender As Object, e As EventArgs) Handles BUndo.Click
        Editor.SetIsPreviewRendererActive(False)
        If Editor.ChangeManager.CanUndo Then
            Editor.ChangeManager.UnDo()
        Else
            Beep()
        End If

    End Sub

    Private Sub BAddTable_Click(sender As Object, e As EventArgs)
        Editor.BeginInsert.CustomShape()
    End Sub

    Private Sub BAddText_Click(sender As Object, e As EventArgs) Handles BAddText.Click
        Editor.SetIsPreviewRendererActive(False)
        Editor.BeginInsert.Text()
    End Sub

    Private Sub BAddPicture_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub BStart_Click(sender As Object, e As EventArgs) Handles BStart.Click
        Editor.Manager.Present(Nothing, -1)
    End Sub

    ''' <summary>
    ''' Every drop-down button follows this pattern: the panel is shown only if it is not already
    ''' the DropDown's LastChild. It opens below its button, 5 px lower, with TPanel passed along in
    ''' the array.
    ''' </summary>
    Private Sub BShapes_Click(sender As Object, e As EventArgs) Handles BShapes.Click
        Editor.SetIsPreviewRendererActive(False)
        If Not ReferenceEquals(Editor.DropDown.LastChild, _ShapesSelector) Then
            Editor.DropDown.Show(
                _ShapesSelector,
                BShapes,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(0, 5), {TPanel})
        End If

    End Sub
    ''' <summary>
    ''' The selection and the effect data must match one to one. The first entry's effect type
    ''' decides whether every item becomes a transition or an animation. An empty selection with
    ''' exactly one effect does nothing, and any other mismatch throws. APane.Add records its edits
    ''' into ch, which is committed only if it is non-empty.
    ''' </summary>
    Private Sub CommonEffectsSelector_Click(sender As Object, selection As IChild(), animationEffectData As AnimationEffectData()) Handles _CommonEffectsSelector.Click
        Dim ch As New ChangeCollection
        If selection.Count > 0 AndAlso selection.Count = animationEffectData.Count Then

            Dim d(selection.Count - 1) As IAnimationPanelItem
            For i As Integer = 0 To selection.Count - 1
                If animationEffectData(0).Getter.Type = EffectType.Transition Then
                    Dim t As New VTransitionEffect
                    t.SetTarget(selection(i), Editor)
                    t.SetData(animationEffectData(i))
                    d(i) = t
                Else
                    Dim t As New VAnimationEffect
                    t.SetTarget(selection(i), Editor)
                    t.SetData(animationEffectData(i))
                    d(i) = t
                End If
            Next


            Editor.APane.Add(d, ch)
        ElseIf selection.Count = 0 AndAlso animationEffectData.Count = 1 Then

        Else
            Throw New Exception
        End If
        If ch.Count > 0 Then Editor.ChangeManager.AddDone(ch)
    End Sub

    ''' <summary>
    ''' Before opening, the selector's target transition is cleared. The selector is limited to
    ''' transitions whenever the transition editor is currently visible.
    ''' </summary>
    Private Sub BAnimation_Click(sender As Object, e As EventArgs) Handles BAnimation.Click
        If Not ReferenceEquals(Editor.DropDown.LastChild, _CommonEffectsSelector) Then
            Editor.Ribbon.CommonEffectsSelector.SetTargetTransition(Nothing)
            CommonEffectsSelector.SetOnlyTransition(Editor.TransitionEditor.IsVisible)
            Editor.DropDown.Show(
                _CommonEffectsSelector,
                BAnimation,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(0, 5), {TPanel})
        End If

    End Sub

    Private Sub BBackground_Click(sender As Object, e As EventArgs) Handles BBackground.Click
        Editor.SetIsPreviewRendererActive(False)
        If Not ReferenceEquals(Editor.DropDown.LastChild, _BackgroundEditor) Then
            ' The panel is preloaded with the current background's data, or Nothing when no
            ' background exists yet.
            _BackgroundEditor.SetData(If(Editor.CurrentBackground IsNot Nothing, Editor.CurrentBackground.GetData, Nothing))


            Editor.DropDown.Show(
                _BackgroundEditor,
                BBackground,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(0, 5), {TPanel})
        End If
    End Sub

    ''' <summary>
    ''' A blank EditBackground is created first if none exists, so SetBackground always has a
    ''' target. The edits it records become one undoable step.
    ''' </summary>
    Private Sub _BackgroundEditor_Changed(sender As Object, e As EventArgs) Handles _BackgroundEditor.Changed
        Dim cc As New ChangeCollection
        If Editor.CurrentBackground Is Nothing Then Editor.CurrentBackground = New EditBackground
        Dim d As BackgroundData = _BackgroundEditor.GetData
        Editor.SetBackground(d, cc)

        If cc.Count > 0 Then Editor.ChangeManager.AddDone(cc)
    End Sub


    ''' <summary>
    ''' Set only when PreOpenDialog actually hid the drop-down, so AfterCloseDialog brings it back
    ''' only in that case and not after dialogs opened some other way.
    ''' </summary>
    Friend _ISClosingDialog As Boolean
    Friend Sub BGE_PreOpenDialog(sender As Object, e As EventArgs)
        If ReferenceEquals(Editor.DropDown.Child, _BackgroundEditor) AndAlso _BackgroundEditor.IsVisible Then
            _ISClosingDialog = True
            Editor.DropDown.Criticalhide()
        End If
    End Sub

    Friend Sub BGE_AfterCloseDialog(sender As Object, e As EventArgs)
        If _ISClosingDialog Then
            _ISClosingDialog = False
            Editor.DropDown.CriticalShow()
        Else

        End If
    End Sub

    Private iii As Integer = 0

    Private _MFile As New File
    Private Sub BFile_Click(sender As Object, e As EventArgs) Handles BFile.Click
        Editor.SetIsPreviewRendererActive(False)
        If Not ReferenceEquals(Editor.DropDown.LastChild, _MFile) Then
            Editor.DropDown.Show(
                _MFile,
                BFile,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(0, 5), {TPanel})
        End If
    End Sub
    ''' <summary>
    ''' The Quicks panel uses a -165 px horizontal offset, so it opens shifted left of its button
    ''' instead of aligned with it.
    ''' </summary>
    Friend WithEvents _Quicks As New Quicks
    Private Sub BLogo_Click(sender As Object, e As EventArgs) Handles BQuicks.Click
        If Not ReferenceEquals(Editor.DropDown.LastChild, _Quicks) Then
            Editor.DropDown.Show(
                _Quicks,
                BQuicks,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(-165, 5), {TPanel})
        End If
    End Sub
    Public _MEdit As New Edit
    Private Sub BEdit_Click(sender As Object, e As EventArgs) Handles BEdit.Click
        Editor.SetIsPreviewRendererActive(False)
        If Not ReferenceEquals(Editor.DropDown.LastChild, _MEdit) Then
            Editor.DropDown.Show(
                _MEdit,
                BEdit,
                Primitives.PlacementMode.Bottom, Primitives.PopupAnimation.Fade, New Point(0, 5), {TPanel})
        End If
    End Sub
    Private Sub BSave_Click(sender As Object, e As EventArgs) Handles BSave.Click
        ' Saving is skipped entirely when the Editor reports nothing to save.
        If Editor.RequireSave Then Editor.SaveFile(False)
    End Sub
End Class
