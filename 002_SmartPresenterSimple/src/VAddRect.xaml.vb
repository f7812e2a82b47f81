' Lets the user drag out a rectangle over an editor, drawing a live preview and outlining whatever
' item the editor reports under it. A left press stores the anchor and captures the mouse. Each
' move rebuilds the rectangle from the anchor to the pointer. A left release clears the preview
' and drops capture, and the capture-change handler then raises OnAddItem; a release of any other
' button raises OnAbort instead. The finished rectangle is read back through GetData, and
' PrepareToNewAdd must run between adds so the old anchor, geometry and outline do not carry over.
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class VAddRect : Inherits UserControl : Implements IAdd
	Friend WithEvents Editor As Editor

	'so that i can remove the temp item every draw
	Dim Dg As New DrawingGroup
	''' <summary>
	''' Anchor of the current drag in this control's coordinates; on release it is compared with the
	''' pointer to tell a click from a drag.
	''' </summary>
	Dim p As Point
	Dim r As Rect

	Public Sub New(ByVal editorView As Editor)
		Me.Editor = editorView

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
		' The XAML Path shows the outline of the found item: black fill at alpha 200 of 255 with a
		' white 1px stroke.
		Path.Stroke = New SolidColorBrush(Colors.White)
		Path.StrokeThickness = 1
	End Sub

	Private Sub UserControl1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UserControl1.Loaded
		If Editor IsNot Nothing Then
			' Paired with the removal on Unloaded so the editor stops calling this control once it
			' leaves the tree.
			AddHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
		End If
	End Sub

	Private Sub UserControl1_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UserControl1.Unloaded
		If Editor IsNot Nothing Then
			RemoveHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
		End If
	End Sub

	Public Sub ME_EditorTransformed(ByVal sender As Object, ByVal e As System.EventArgs)
		' Skipped until a rectangle has been set, because GetFriend clones lastGeometry and would
		' throw on Nothing.
		If lastGeometry IsNot Nothing Then
			Editor.Editor.CacheGeometries(Nothing)
			GetFriend()
		End If
	End Sub

#Region "drawing stuff"

	Public Sub PrepareToNewAdd()
		lastfriend = Nothing
		'set path to nothing
		p = Nothing
		lastGeometry = Nothing
		Path.Data = Nothing
		lastfriend = Nothing
		ResetGeometry()
		Dg.Children.Clear()

		Editor.Editor.CacheGeometries(Nothing)

	End Sub

	Friend lastGeometry As Geometry
	Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
		MyBase.OnRender(drawingContext)
		' SetRect reopens this same DrawingGroup, so new preview content shows here without
		' another OnRender pass.
		drawingContext.DrawDrawing(Dg)
	End Sub

	Private Sub VAddRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
		'fix for when  selecting the rect....
		If e.NewValue = False Then
			' A release at the exact press point is a click, so the rectangle becomes 100x100
			' centred on it; for example p=(200,150) gives Rect(150,100,100,100). In both branches
			' OnAddItem is raised once.
			If p = Mouse.GetPosition(Me) Then
				Me.SetRect(New Rect(p.X - 50, p.Y - 50, 100, 100))
				GetFriend()
				RaiseEvent OnAddItem(Me, Nothing)
			Else
				RaiseEvent OnAddItem(Me, Nothing)
			End If
		End If
	End Sub
	Private Sub VAddRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
		If e.ChangedButton = Input.MouseButton.Left Then
			p = e.GetPosition(Me)
			e.Handled = True
			CaptureMouse()
			Me.SetRect(New Rect(p, p))
			GetFriend()
		End If
		e.Handled = True
	End Sub
	Private Sub VAddRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
		If e.LeftButton = Input.MouseButtonState.Pressed And IsMouseCaptured Then
			Dim mp As Point = e.GetPosition(Me)
			e.Handled = True
			' Rect(Point, Point) orders the corners, so dragging up or left still gives a positive
			' size: p=(10,10) with the mouse at (4,20) gives Rect(4,10,6,10).
			Me.SetRect(New Rect(p, mp))
			GetFriend()
		End If
	End Sub
	Private Sub VAddRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
		If e.ChangedButton = Input.MouseButton.Left Then
			e.Handled = True
			Dg.Children.Clear() 'remove temp item
			' Losing capture fires IsMouseCapturedChanged, which is where the add is completed.
			ReleaseMouseCapture()
		Else
			RaiseEvent OnAbort(Me, Nothing)
			e.Handled = True
		End If
	End Sub
	''' <summary>
	''' sets a  rect passed down
	''' </summary>
	''' <param name="area"></param>
	''' <remarks></remarks>
	Public Sub SetRect(ByVal area As Rect)
		r = area
		Dim dc As DrawingContext = Dg.Open
		' The half-pixel guidelines snap the 1px pen to device pixels, so the edges stay sharp
		' instead of spreading over two pixels.
		dc.PushGuidelineSet(New GuidelineSet(New Double() {r.X + 0.5, r.Right + 0.5}, New Double() {r.Y + 0.5, r.Bottom + 0.5}))

		dc.DrawRectangle(Brushes.Red, New Pen(Brushes.Green, 1), area)

		dc.Close()
		lastGeometry = New RectangleGeometry(r)
	End Sub
#End Region

	Public Event OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Implements IAdd.OnAbort

	Public Function GetData() As Object Implements IAdd.GetData
		Dim list As New Dictionary(Of String, Object)
		' Rect(150,100,100,100) gives CenterPoint (200,150) and Size 100x100.
		list.Add("CenterPoint", New Point(r.X + (r.Width / 2), r.Top + r.Height / 2))
		list.Add("Rect", r)
		list.Add("Size", r.Size)

		Return list
	End Function
	Public Event OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Implements IAdd.OnAddItem

	Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform
	Friend lastfriend As IVisual
	''' <summary>
	''' The empty TransformGroup has the identity value, so the clone keeps its own transform. The
	''' item returned by GetAvailableFriendAt is kept in lastfriend, and ResetGeometry then shows
	''' its bounds in Path.
	''' </summary>
	Public Sub GetFriend()
		Dim sg As New TransformGroup
		Dim xfrm As Geometry = lastGeometry.Clone
		xfrm.Transform = New MatrixTransform(xfrm.Transform.Value * sg.Value)
		lastfriend = Editor.Editor.GetAvailableFriendAt(xfrm, False)

		ResetGeometry()
	End Sub

	Public Sub ResetGeometry()
		Dim xfrm As Geometry = Editor.Editor.GetBoundGeometry(lastfriend)
		Path.Data = xfrm
	End Sub
	Private Sub VAddRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
		ResetGeometry()
	End Sub

End Class
