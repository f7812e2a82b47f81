' Adds an item by letting the user drag a rectangle and reporting the end of the drag as OnAddItem
' or OnAbort. A left press records the start point p and captures the mouse. Each move redraws the
' rubber-band rectangle in Dg and looks up the item under it with GetFriend, which then outlines
' that item's bounds in Path. Releasing the left button drops the capture, and the capture-change
' handler picks the event. GetData reports the last rectangle r. While the control is loaded,
' editor transforms repeat the lookup.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class VAddInvisible : Implements IAdd

    Friend WithEvents Editor As Editor

    Public Sub New(ownerEditor As Editor)
        Me.Editor = ownerEditor
        InitializeComponent()

        Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
        Path.Stroke = New SolidColorBrush(Colors.White)
        Path.StrokeThickness = 1
    End Sub

    ''' <summary>
    ''' Dg holds the rubber-band rectangle that OnRender draws; p is the drag start, r the last
    ''' rectangle and bb its fill.
    ''' </summary>
    Dim Dg As New DrawingGroup()
    Dim p As Point
    Dim bb As New SolidColorBrush(Color.FromArgb(100, 255, 255, 255))
    Dim r As Rect
  
    Private Sub UserControl1_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles UserControl1.Loaded
        If Me.Editor IsNot Nothing Then
            AddHandler Me.Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    ''' <summary>
    ''' Removing the handler on Unload keeps a control that has left the tree from reacting to later
    ''' editor transforms.
    ''' </summary>
    Private Sub UserControl1_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles UserControl1.Unloaded
        If Me.Editor IsNot Nothing Then
            RemoveHandler Me.Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    Public Sub ME_EditorTransformed(ByVal sender As Object, ByVal e As EventArgs)

        ' GetFriend clones lastGeometry, so the lookup only runs once a rectangle has been set;
        ' the geometry cache is cleared first.
        If lastGeometry IsNot Nothing Then


            Editor.Editor.CacheGeometries(Nothing)

            GetFriend()
        End If
    End Sub

    Public Event OnAbort As System.EventHandler Implements IAdd.OnAbort
    Public Event OnAddItem As System.EventHandler Implements IAdd.OnAddItem
    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform

    Friend lastGeometry As Geometry
    Friend lastfriend As IVisual

    Public Sub PrepareToNewAdd()

        ' With lastfriend Nothing, ResetGeometry asks GetBoundGeometry for Nothing's bounds.
        lastfriend = Nothing
        lastGeometry = Nothing
        p = New Point
        Me.Path.Data = Nothing
        Me.lastfriend = Nothing

        ResetGeometry()


        Dg.Children.Clear()
        Editor.Editor.CacheGeometries(Nothing)
    End Sub

    Protected Overrides Sub OnRender(ByVal context As DrawingContext)
        MyBase.OnRender(context)
        context.DrawDrawing(Dg)
    End Sub

    Private Sub VAddRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue = False Then

            ' Capture loss ends the drag: releasing where it started, e.g. press and release at
            ' (10,10), aborts; releasing at (40,30) adds the item.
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

            Me.CaptureMouse()
            SetRect(New Rect(p, p))

            GetFriend()
        Else

        End If
        ' The press is marked handled for every button, not only the left one.
        e.Handled = True
    End Sub

    Sub VAddRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove


        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed And Me.IsMouseCaptured Then
            Dim pm = e.GetPosition(Me)
            e.Handled = True
            SetRect(New Rect(p, pm))
            GetFriend()
        End If

    End Sub


    Private Sub VAddRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True
            Dg.Children.Clear()

            Me.ReleaseMouseCapture()
        Else
            ' Releasing any other button aborts, even during a left drag.
            RaiseEvent OnAbort(Me, Nothing)
            e.Handled = True
        End If
    End Sub

    Public Sub SetRect(ByVal area As System.Windows.Rect)
        Me.r = area

        ' Opening the DrawingGroup replaces its previous children, so only the current rectangle
        ' is drawn.
        Dim dc = Dg.Open()

        ' Guidelines at half-pixel offsets snap the 1-pixel border to device pixels so it stays
        ' sharp.
        dc.PushGuidelineSet(New GuidelineSet(
                        {r.X + 0.5, r.Right + 0.5}, {r.Y + 0.5, r.Bottom + 0.5}))


        dc.DrawRectangle(bb, New Pen(Brushes.DarkGray, 1), area)

        Me.lastGeometry = New RectangleGeometry(area)
        dc.Close()
    End Sub

    Public Function GetData() As Object Implements IAdd.GetData

        Dim Result As New Dictionary(Of String, Object)

        ' For r = (10,20,30,40), CenterPoint is (10+15, 20+20) = (25,40).
        Result.Add("CenterPoint", New Point(r.X + r.Width / 2, r.Top + r.Height / 2))

        Result.Add("Rect", r)
        Result.Add("Size", r.Size)

        Return Result
    End Function

    Public Sub GetFriend()

        Dim tg = New TransformGroup
       

        ' Cloning keeps lastGeometry's own Transform untouched; tg has no children, so its Value
        ' is the identity and the product keeps the clone's existing transform.
        Dim gm As Geometry = lastGeometry.Clone
        gm.Transform = New MatrixTransform(gm.Transform.Value * tg.Value)

        lastfriend = Me.Editor.Editor.GetAvailableFriendAt(gm, False)

        ResetGeometry()
    End Sub

    Public Sub ResetGeometry()

        ' The Path outline follows whatever lastfriend is now, so any change to it has to be
        ' followed by this call.
        Dim gm As Geometry = Me.Editor.Editor.GetBoundGeometry(Me.lastfriend)

        Me.Path.Data = gm
    End Sub


    Private Sub VAddRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Refreshes the outline whenever the control's size changes.
        ResetGeometry()
    End Sub
End Class
