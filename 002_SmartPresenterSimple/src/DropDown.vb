' A popup that shows a caller-supplied element beside a target element and closes itself on most
' outside interaction. While it is open it watches the Editor's preview mouse and key events, the
' host Window's activation, focus, move and resize, and application deactivation. Mouse input on
' the Editor is swallowed unless the pointer is over one of the exclusion elements passed to Show.
' Every Show overload fills in defaults (Bottom placement, Slide animation, zero offset) and ends
' in the six-argument version. After the popup closes, LastChild still reports the closed child
' for one 200 ms timer tick.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class DropDown : Inherits Popup

    ''' <summary>
    ''' A one-shot timer that only runs while the popup is closed. Its first tick stops it and
    ''' clears _LastChild.
    ''' </summary>
    Friend WithEvents Tim As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
    Public WithEvents Window As Window
    Public WithEvents Editor As Editor

    ''' <summary>
    ''' Holds the elements under which mouse input is let through while the popup is open. The list
    ''' is replaced on every call to the full Show.
    ''' </summary>
    Friend _LastExclusions As New List(Of FrameworkElement)

    Public Sub New(editor As Editor)
        Me.Editor = editor
        AllowsTransparency = True
        Me.Width = Double.NaN
        Me.Height = Double.NaN
        ' StaysOpen turns off the built-in close on outside click, so all closing is done by the
        ' handlers below.
        StaysOpen = True
    End Sub
    Private Sub Editor_PreviewMouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles Editor.PreviewMouseMove
        If IsOpen AndAlso Not HavePermission() Then e.Handled = True
    End Sub
    Private Sub Editor_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Editor.PreviewMouseDown
        ' Both statements belong to the single-line If, so they run only while the popup is open.
        ' A click on the Editor closes the popup and is then swallowed unless it lands over an
        ' exclusion, since the exclusion list is still filled after closing.
        If IsOpen Then IsOpen = False : If Not HavePermission() Then e.Handled = True
    End Sub
    Private Sub Editor_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Editor.PreviewMouseWheel
        If IsOpen AndAlso Not HavePermission() Then e.Handled = True
    End Sub

    Private Sub EWindow_Activated(sender As Object, e As EventArgs) Handles Window.Activated
        If IsOpen Then IsOpen = False
    End Sub
    Friend Sub App_Deactivated(sender As Object, e As EventArgs)
        If IsOpen Then IsOpen = False
    End Sub
    Private Sub Editor_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Editor.PreviewKeyDown
        ' The colon keeps e.Handled inside the If. A key press while the popup is open only closes
        ' it, and the key never reaches the Editor.
        If IsOpen Then IsOpen = False : e.Handled = True
    End Sub

    Private Sub Window_IsKeyboardFocusWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Window.IsKeyboardFocusWithinChanged
        ' The popup closes only when keyboard focus moves into the window (NewValue True), not
        ' when focus leaves it.
        If IsOpen AndAlso e.NewValue = True Then IsOpen = False
    End Sub

    Private Sub Window_LocationChanged(sender As System.Object, e As System.EventArgs) Handles Window.LocationChanged
        If IsOpen Then IsOpen = False
    End Sub

    Private Sub Window_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Window.SizeChanged
        If IsOpen Then IsOpen = False
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement)
        Show(child, targetVisual, PlacementMode.Bottom, PopupAnimation.Slide, New Point(0, 0))
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, transformPoint As Point)
        Show(child, targetVisual, PlacementMode.Bottom, PopupAnimation.Slide, transformPoint)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode)
        Show(child, targetVisual, placement, PopupAnimation.Slide, New Point(0, 0))
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, transformPoint As Point)
        Show(child, targetVisual, placement, PopupAnimation.Slide, transformPoint)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, anim As PopupAnimation)
        Show(child, targetVisual, placement, anim, New Point(0, 0))
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, ParamArray Exclusions() As FrameworkElement)
        Show(child, targetVisual, PlacementMode.Bottom, PopupAnimation.Slide, New Point(0, 0), Exclusions)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, transformPoint As Point, ParamArray Exclusions() As FrameworkElement)
        Show(child, targetVisual, PlacementMode.Bottom, PopupAnimation.Slide, transformPoint, Exclusions)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, ParamArray Exclusions() As FrameworkElement)
        Show(child, targetVisual, placement, PopupAnimation.Slide, New Point(0, 0), Exclusions)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, transformPoint As Point, ParamArray Exclusions() As FrameworkElement)
        Show(child, targetVisual, placement, PopupAnimation.Slide, transformPoint, Exclusions)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, anim As PopupAnimation, ParamArray Exclusions() As FrameworkElement)
        Show(child, targetVisual, placement, anim, New Point(0, 0), Exclusions)
    End Sub

    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, anim As PopupAnimation, transformPoint As Point)
        Show(child, targetVisual, placement, anim, transformPoint, Nothing)
    End Sub
    Public Sub Show(child As FrameworkElement, targetVisual As FrameworkElement, placement As PlacementMode, anim As PopupAnimation, transformPoint As Point, ParamArray exclusions() As FrameworkElement)
        LastExclusions.Clear()
        ' Overloads without exclusions pass Nothing, and in that case the list simply stays empty.
        If exclusions IsNot Nothing Then LastExclusions.AddRange(exclusions)
        Me.PopupAnimation = anim
        Me.Placement = placement

        Me.Width = Double.NaN
        Me.Height = Double.NaN
        Me.HorizontalOffset = transformPoint.X
        Me.VerticalOffset = transformPoint.Y

        Me.Margin = New Thickness(0, 0, 0, 0)

        ' Rect.Empty makes placement use the full bounds of PlacementTarget, with the offsets
        ' added on top.
        Me.PlacementRectangle = Rect.Empty
        Me.Child = child
        Me.PlacementTarget = targetVisual
        Me.UpdateLayout()
        Me.IsOpen = True
    End Sub

    Public Sub Hide()
        ' Hide fades the popup out. Criticalhide and CriticalShow switch animation off so the
        ' change is immediate. CriticalShow reopens with whatever child and target are already
        ' set.
        Me.PopupAnimation = PopupAnimation.Fade
        Me.IsOpen = False
    End Sub
    Public Sub Criticalhide()
        Me.PopupAnimation = PopupAnimation.None
        Me.IsOpen = False
    End Sub
    Public Sub CriticalShow()
        Me.PopupAnimation = PopupAnimation.None
        Me.IsOpen = True
    End Sub

    Public Function HavePermission() As Boolean
        ' Returns True when the pointer is over any exclusion. With no exclusions the loop is
        ' skipped and the function returns its default value, False.
        For i As Integer = 0 To _LastExclusions.Count - 1
            If _LastExclusions(i).IsMouseOver Then Return True
        Next
    End Function
    Public ReadOnly Property LastExclusions As List(Of FrameworkElement)
        Get
            Return _LastExclusions
        End Get
    End Property

    Public Event IsOpenChanged As EventHandler

    Friend _LastChild As FrameworkElement

    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Every dependency property change records Child again, so _LastChild tracks the current
        ' child while the popup is in use.
        _LastChild = Child
        If e.Property.Equals(Popup.IsOpenProperty) Then
            RaiseEvent IsOpenChanged(Me, Nothing)
        End If
    End Sub

    Public ReadOnly Property LastChild As FrameworkElement
        Get
            Return _LastChild
        End Get
    End Property

    Private Sub DropDown_IsOpenChanged(sender As Object, e As System.EventArgs) Handles Me.IsOpenChanged
        ' IsOpenChanged fires only on a real change of IsOpen, so the add and remove of the
        ' deactivation handler stay paired. Closing restarts the timer so LastChild lasts about
        ' 200 ms. Opening stops the timer, so a quick reopen keeps LastChild.
        If Not IsOpen Then
            RemoveHandler Application.Current.Deactivated, AddressOf App_Deactivated
            _LastChild = Child
            Tim.Stop() : Tim.Start()
        Else
            AddHandler Application.Current.Deactivated, AddressOf App_Deactivated
            Tim.Stop()
        End If
    End Sub
    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles Tim.Tick
        Tim.Stop() : _LastChild = Nothing
    End Sub
End Class
