''' <summary>
''' Shows a hover popup with a thumbnail of an animation effect's target, placed to the left of that
''' effect's item. Showing waits 350 ms after BeginShow, and hiding waits 150 ms after the mouse
''' leaves the item or the popup. Either step is cancelled if the mouse moves away first. From the
''' popup, the settings button opens the animation settings for the item, and clicking the thumbnail
''' fits the target to the screen.
''' </summary>
Public Class VAnimationTarget
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Friend WithEvents StartTimer As New Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(350)}
    Friend WithEvents endTim As New Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(150)}

    Public ReadOnly DropDown As New WPFControls.Primitives.PopUp
    Friend WithEvents _Panel As Windows.Controls.StackPanel
    Friend WithEvents _Editor As Editor
    ''' <summary>
    ''' Setting the editor also caches its animation pane's panel; a null editor clears that cached
    ''' panel.
    ''' </summary>
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
            If _Editor IsNot Nothing Then
                _Panel = _Editor.APane.Panel
            Else
                _Panel = Nothing
            End If
        End Set
    End Property

    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles endTim.Tick
        endTim.Stop()
        Hide(_Item)
    End Sub
    Private Sub StartTimer_Tick(sender As Object, e As System.EventArgs) Handles StartTimer.Tick
        StartTimer.Stop()
        If _BeginShowItem IsNot Nothing Then Show(_BeginShowItem)
    End Sub
    Private Sub VRemove_Click(sender As Object, e As EventArgs) Handles VRemove.Click
        Hide(True)
    End Sub
    ''' <summary>
    ''' A forced hide closes at once with no animation. A normal hide fades out, but is skipped
    ''' while the mouse is over this control.
    ''' </summary>
    Public Sub Hide(force As Boolean)
        If force Then
            DropDown.PopupAnimation = Windows.Controls.Primitives.PopupAnimation.None
            endTim.Stop()
            DropDown.Hide()
        Else
            If Me.IsMouseOver Then Exit Sub
            DropDown.PopupAnimation = Windows.Controls.Primitives.PopupAnimation.Fade
            endTim.Stop()
            DropDown.Hide()
        End If
        ' Cancels a pending delayed show only when it is for the item being hidden.
        If _Item Is _BeginShowItem Then StartTimer.Stop()
    End Sub
    ''' <summary>
    ''' The item argument is not used; this runs the normal, non-forced hide.
    ''' </summary>
    Public Sub Hide(item As VAnimationEffect)
        Hide(False)
    End Sub
    Friend WithEvents _Item As VAnimationEffect
    Public Sub Show(item As VAnimationEffect)
        StartTimer.Stop()
        endTim.Stop()
        _Item = item
        ' The popup appears only while the preview renderer is active and no path is being edited;
        ' otherwise any open popup is closed.
        If Editor.IsPreviewRendererActive AndAlso Not Editor.PRenderer.IsEditingPath Then
            ' The thumbnail is looked up by the target's index among the editor's children and
            ' rendered at 100 by 80.
            VImage.Source = Editor.ThumbnailManager.GetItemImage(Editor.Editor.Children.IndexOf(item.Target), New Windows.Size(100, 80))
            DropDown.StaysOpen = True
            DropDown.Hide()
            DropDown.Show(Me, _Item, Windows.Controls.Primitives.PlacementMode.Left, Windows.Controls.Primitives.PopupAnimation.Fade, _
                          New Windows.Point(0, -25))
        Else
            Hide(True)
        End If
    End Sub
    Friend WithEvents _BeginShowItem As VAnimationEffect
    Public Sub BeginShow(item As VAnimationEffect)
        Hide(True)
        _BeginShowItem = item
        StartTimer.Stop()
        ' Stopping and then starting the timer restarts the 350 ms delay, so quick hovering shows
        ' only the last item.
        StartTimer.Start()
    End Sub

    Private Sub VSettings_Click(sender As Object, e As System.EventArgs) Handles VSettings.Click
        Hide(True)
        ' If the settings panel is already visible, the selection becomes just this item;
        ' otherwise the item is added to the selection.
        If Editor.AnimationSettings.IsVisible Then
            Editor.APane.SetSelection(_Item)
        Else
            If Not _Item.Selected Then Editor.APane.AddSelection(_Item)
        End If
        Editor.AnimationSettings.Show()
    End Sub

    Private Sub _Item_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles _Item.MouseLeave
        endTim.Start()
    End Sub

    Private Sub _BeginShowItem_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles _BeginShowItem.MouseLeave
        StartTimer.Stop()
    End Sub

    Private Sub VAnimationTarget_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        endTim.Stop()
        ' Restarting the timer gives a full 150 ms before the popup hides.
        endTim.Start()
    End Sub

    Private Sub VImage_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles VImage.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            e.Handled = True
            ' Capturing the mouse makes the matching MouseUp arrive here even if the button is
            ' released elsewhere.
            VImage.CaptureMouse()
        End If
    End Sub
    Private Sub VImage_MouseUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles VImage.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left AndAlso VImage.IsMouseCaptured Then
            e.Handled = True
            VImage.ReleaseMouseCapture()
            If _Item IsNot Nothing Then
                ' Releasing outside the image cancels the click.
                If VImage.IsMouseOver Then
                    Hide(True)
                    Editor.FitToScreen(_Item.Target)
                End If
            End If
        End If
    End Sub

End Class
