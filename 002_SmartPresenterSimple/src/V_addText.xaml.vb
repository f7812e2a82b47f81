' Lets the user drag out a text area over an editor, previewing it and outlining the item the
' editor reports under it. It follows the same press, move and release cycle as the rectangle
' tool. A click without movement gives a 100x50 area whose top-left corner is the press point. The
' preview is an unfilled black outline with a violet inner line. Editor transform events are
' ignored while the control is hidden. GetData returns the centre, rectangle and size, and
' PrepareToNewAdd clears all drag state and the outline before the next add.
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class VAddTextArea : Inherits UserControl : Implements IAdd
	Friend WithEvents Editor As Editor

	'so that i can remove the temp item every draw
	Dim Dg As New DrawingGroup
	Dim p As Point
	Dim r As Rect

	Public Sub New(ByVal editorView As Editor)

		' This call is required by the designer.
		InitializeComponent()
		Me.Editor = editorView

		' Add any initialization after the InitializeComponent() call.
		Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
		Path.Stroke = New SolidColorBrush(Colors.White)
		' The Path shows the found item's bounds: translucent black fill and a white 1px stroke.
		Path.StrokeThickness = 1

	End Sub

	Private Sub UserControl1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		If Editor IsNot Nothing Then
			' Removed again on Unloaded, so the editor does not keep calling a detached control.
			AddHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
		End If
	End Sub

	Private Sub UserControl1_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
		If Editor IsNot Nothing Then
			RemoveHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
		End If
	End Sub

	Public Sub ME_EditorTransformed(ByVal sender As Object, ByVal e As System.EventArgs)
		' While hidden, no outline is visible, so the cache refresh and friend lookup are skipped.
		If Me.IsVisible Then
			If lastGeometry IsNot Nothing Then
				Editor.Editor.CacheGeometries(Nothing)

				GetFriend()
			End If
		End If
	End Sub

#Region "drawing stuff"

	Public Sub PrepareToNewAdd()
		' lastfriend is Nothing by the time ResetGeometry runs, so Path.Data takes whatever
		' GetBoundGeometry returns for Nothing.
		lastfriend = Nothing
		'set path to nothing
		p = Nothing
		Path.Data = Nothing
		lastfriend = Nothing
		lastGeometry = Nothing
		ResetGeometry()
		Dg.Children.Clear()

		Editor.Editor.CacheGeometries(Nothing)

	End Sub

	Friend lastGeometry As Geometry
	Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
		MyBase.OnRender(drawingContext)
		' Because SetRect rewrites this DrawingGroup in place, the preview updates without another
		' render pass.
		drawingContext.DrawDrawing(Dg)
	End Sub

	Private Sub VAddRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
		'fix for when  selecting the rect....
		If e.NewValue = False Then
			If p = Mouse.GetPosition(Me) Then
				' Here the click point is the top-left corner rather than the centre: p=(40,30)
				' gives Rect(40,30,100,50).
				Me.SetRect(New Rect(p.X, p.Y, 100, 50))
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
			' The corners are normalised, so dragging from (10,10) to (4,20) gives
			' Rect(4,10,6,10).
			Me.SetRect(New Rect(p, mp))
			GetFriend()
		End If
	End Sub
	Private Sub VAddRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
		If e.ChangedButton = Input.MouseButton.Left Then
			e.Handled = True
			Dg.Children.Clear() 'remove temp item
			' Releasing capture triggers IsMouseCapturedChanged, which raises OnAddItem.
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
		' Half-pixel guidelines keep the 1px outlines aligned to device pixels.
		dc.PushGuidelineSet(New GuidelineSet(New Double() {r.X + 0.5, r.Right + 0.5}, New Double() {r.Y + 0.5, r.Bottom + 0.5}))
		dc.DrawRectangle(Nothing, New Pen(Brushes.Black, 1), area)
		' The inner rectangle is inset by 1 on each side, so both sides must exceed 2 to keep a
		' positive size: a 10x6 area gives an 8x4 inner rectangle, and a 2x40 area gets none.
		If area.Width > 2 AndAlso area.Height > 2 Then dc.DrawRectangle(Nothing, New Pen(Brushes.Violet, 1), New Rect(area.Left + 1, area.Top + 1, area.Width - 2, area.Height - 2))
		lastGeometry = New RectangleGeometry(r)
		dc.Close()
	End Sub
#End Region

	Public Event OnAbort(ByVal sender As Object, ByVal e As System.EventArgs) Implements IAdd.OnAbort

	Public Function GetData() As Object Implements IAdd.GetData
		Dim list As New Dictionary(Of String, Object)
		' Rect(40,30,100,50) gives CenterPoint (90,55) and Size 100x50.
		list.Add("CenterPoint", New Point(r.X + (r.Width / 2), r.Top + r.Height / 2))
		list.Add("Rect", r)
		list.Add("Size", r.Size)

		Return list
	End Function
	Public Event OnAddItem(ByVal sender As Object, ByVal e As System.EventArgs) Implements IAdd.OnAddItem

	Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform
	Friend lastfriend As IVisual
	Public Sub GetFriend()
		Dim sg As New TransformGroup
		Dim xfrm As Geometry = lastGeometry.Clone
		' Multiplying by the empty group's identity matrix leaves the clone's transform unchanged.
		xfrm.Transform = New MatrixTransform(xfrm.Transform.Value * sg.Value)
		' Requires SetRect to have run first, since lastGeometry must be non-null for the Clone
		' above.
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
