' Lets the user drag out a rectangle and reports it to an IAdd host as a new item. Mouse down
' captures the mouse and starts the rectangle at p, mouse move stretches it, and mouse up releases
' capture, after which the capture-change handler decides between OnAbort and OnAddItem. Each
' rectangle change redraws the DrawingGroup rendered in OnRender, stores lastGeometry and looks up
' the neighbouring item, whose bound geometry is shown in Path. GetData then returns the final
' rectangle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class VAddInvisible : Inherits UserControl : Implements IAdd
    Friend WithEvents Editor As Editor
    Private Dg As New DrawingGroup
    Private p As Point
    Private bb As SolidColorBrush = New SolidColorBrush(Color.FromArgb(100, 255, 255, 255))
    Private r As Rect
    Public Event OnAbort As EventHandler Implements IAdd.OnAbort
    Public Event OnAddItem As EventHandler Implements IAdd.OnAddItem
    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform
    Friend lastGeometry As Geometry
    Public Sub New(ByVal editor As Editor)
        Me.Editor = editor
        InitializeComponent()
        Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
        Path.Stroke = New SolidColorBrush(Colors.White)
        Path.StrokeThickness = 1
    End Sub

    Private Sub UserControl1_Loaded(sender As Object, e As RoutedEventArgs) Handles UserControl1.Loaded
        If Editor IsNot Nothing Then
            ' The editor's Transformed event is handled only while the control is loaded, and only
            ' when Editor was set.
            AddHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub
    Private Sub UserControl1_Unloaded(sender As Object, e As RoutedEventArgs) Handles UserControl1.Unloaded
        If Editor IsNot Nothing Then
            RemoveHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub
    Public Sub ME_EditorTransformed(sender As Object, e As EventArgs)
        If lastGeometry IsNot Nothing Then
            ' After the view changes, the editor's cached geometries are refreshed before the
            ' neighbour is searched again.
            Editor.Editor.CacheGeometries(Nothing)
            GetFriend()
        End If
    End Sub
    Public Sub PrepareToNewAdd()
        lastfriend = Nothing
        lastGeometry = Nothing
        ' Nothing sets the point to its default of (0,0).
        p = Nothing
        Path.Data = Nothing
        lastfriend = Nothing
        ResetGeometry()
        Dg.Children.Clear()
        Editor.Editor.CacheGeometries(Nothing)
    End Sub
    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Draws the rubber-band rectangle that SetRect builds into Dg.
        drawingContext.DrawDrawing(Dg)
    End Sub
    Private Sub VAddRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue = False Then
            ' A release at the same position as the press is a plain click and aborts instead of
            ' adding a zero-size item.
            If p = Mouse.GetPosition(Me) Then
                RaiseEvent OnAbort(Me, Nothing)
            Else
                RaiseEvent OnAddItem(Me, Nothing)
            End If
        End If
    End Sub
    Private Sub VAddRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(Me)
            e.Handled = True
            CaptureMouse()
            SetRect(New Rect(p, p))
            GetFriend()
        End If
        ' Every mouse-down is marked handled, whatever the button, so it does not reach parent
        ' elements.
        e.Handled = True
    End Sub
    Private Sub VAddRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed And IsMouseCaptured Then
            Dim p2 As Point = e.GetPosition(Me)
            e.Handled = True
            SetRect(New Rect(p, p2))
            GetFriend()
        End If
    End Sub
    Private Sub VAddRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True
            Dg.Children.Clear()
            ' Releasing capture raises IsMouseCapturedChanged, which then raises OnAbort or
            ' OnAddItem.
            ReleaseMouseCapture()
        Else
            RaiseEvent OnAbort(Me, Nothing)
            e.Handled = True
        End If
    End Sub
    Public Sub SetRect(rect As Rect)
        Me.r = rect
        Dim dc As DrawingContext = Dg.Open
        With dc
            ' Guidelines at the half-pixel offsets snap the 1-pixel border to whole device pixels.
            .PushGuidelineSet(New GuidelineSet(New Double() {r.X + 0.5, r.Right + 0.5}, New Double() {r.Y + 0.5, r.Bottom + 0.5}))
            .DrawRectangle(bb, New Pen(Brushes.DarkGray, 1), rect)
            lastGeometry = New RectangleGeometry(rect)
            .Close()
        End With
    End Sub
    Public Function GetData() As Object Implements IAdd.GetData
        Dim Dic As New Generic.Dictionary(Of String, Object)
        ' For r at (10,20) with size 100x50, the centre is (60,45).
        Dic.Add("CenterPoint", New Point(r.X + r.Width / 2, r.Top + r.Height / 2))
        Dic.Add("Rect", r)
        Dic.Add("Size", r.Size)
        Return Dic
    End Function
    Friend lastfriend As IVisual
    Public Sub GetFriend()
        Dim Tg As TransformGroup = New TransformGroup
        Dim FriendGeometry As Geometry = Me.lastGeometry.Clone
        ' Tg is a new, empty group, so its value is the identity and the clone keeps its own
        ' transform.
        FriendGeometry.Transform = New MatrixTransform(FriendGeometry.Transform.Value * Tg.Value)
        ' The lookup uses the rectangle as drawn, with the flag False where the custom shape
        ' passes True.
        lastfriend = Editor.Editor.GetAvailableFriendAt(FriendGeometry, False)
        ResetGeometry()
    End Sub
    Public Sub ResetGeometry()
        ' Path shows the bounds of the current neighbour, or whatever the editor returns when
        ' there is none.
        Dim Geometry = Editor.Editor.GetBoundGeometry(lastfriend)
        Path.Data = Geometry
    End Sub

    Private Sub VAddRect_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ResetGeometry()
    End Sub
End Class
