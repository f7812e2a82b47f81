' Serves as the base class for items shown at run time. SetEditData copies position, size, scale,
' rotation and parent/child links from edit data into the shared ItemTransform. ResetItem clears
' the animation setters and restores neutral transform and opacity values. Mouse handlers either
' pass a left press straight to the runner or capture the mouse, pass the press on once the
' pointer moves, and raise Click on release.
Imports WPFControls
Imports WPFControls.Controls
Imports System.Windows
Imports System.Windows.Input

Public Class RunItem
	Inherits MetroUI

	Public Event Click As EventHandler

	Friend WithEvents Runner As IRunRenderer
	Friend Sub SetRunner(value As IRunRenderer)
		Runner = value
	End Sub

	Friend _EditSourceItem As EditItem
	ReadOnly Property EditSourceItem As EditItem
		Get
			Return _EditSourceItem
		End Get
	End Property
	Sub SetEditSourceItem(value As EditItem)
		_EditSourceItem = value
	End Sub

	Sub SetEditData(data As EditToRunData)
		ECenter = data.Center
		ESize = data.Size
		EScale = data.Scale
		ERotation = data.Rotation
		ParentFriend = data.ParentFriend
		Friends = data.Friends

		' Puts the top-left corner at minus half the size, so the item's middle sits at the
		' origin. For example, 200×100 gives (-100,-50).
		Location = New Point(-ESize.Width / 2, -ESize.Height / 2)
		Width = ESize.Width
		Height = ESize.Height

		' The parent's transform is set before the item's own scale, rotation and center, so an
		' item without a parent uses only its own edit transform.
		If ParentFriend IsNot Nothing Then
			Transform.SetParentTransform(ParentFriend.Transform.Value)
		End If
		Transform.SetEditTransform(EScale, ERotation, ECenter)
	End Sub


	Public Overridable Sub SetData(data As EditToRunData)

	End Sub
	Public Overridable Sub SetData(data As Byte())

	End Sub

	''' <summary>
	''' Each property's setters are cleared before its value is reset, so a setter left over from
	''' earlier cannot overwrite the default.
	''' </summary>
	Public Overridable Sub ResetItem()
		Transform.TranslationProp.ValueSetters.Clear()
		Transform.RotationProp.ValueSetters.Clear()
		Transform.SkewProp.ValueSetters.Clear()
		Transform.ScaleProp.ValueSetters.Clear()
		ItemOpacity.OpacityProp.ValueSetters.Clear()

		Transform.TranslationProp.SetValue(New Point(0, 0))
		Transform.RotationProp.SetValue(0)
		Transform.SkewProp.SetValue(New Point(0, 0))
		Transform.ScaleProp.SetValue(New Point(1, 1))
		ItemOpacity.OpacityProp.SetValue(1)

		ItemOpacity.VisibleProp.SetValue(True)

		OpacityMask = Nothing
	End Sub

	Public ESize As Size
	Public ECenter As Point
	Public EScale As Double
	Public ERotation As Double
	Public ParentFriend As RunItem
	Public Friends() As RunItem

	Public ReadOnly Transform As New ItemTransform(Me)
	Public ReadOnly ItemOpacity As New ItemOpacity(Me)

	Public Sub New()
		HorizontalAlignment = Windows.HorizontalAlignment.Left
		VerticalAlignment = Windows.VerticalAlignment.Top

		RenderTransformOrigin = New Point(0.5, 0.5)
		RenderTransform = Transform.Value
	End Sub



	''' <summary>
	''' Passes the notification down recursively through the Friends array, so every item below in
	''' that chain is told.
	''' </summary>
	Public Overridable Sub ParentTransformed()
		If Friends IsNot Nothing Then
			For i = 0 To Friends.Count - 1
				Friends(i).ParentTransformed()
			Next
		End If
	End Sub
	Public Overridable Sub PreviewParentTransformed()

	End Sub

#Region "Mouse Interactivity"

	Dim p As Point

	Private Sub RunItem_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
		If e.ChangedButton = MouseButton.Left Then

			p = e.GetPosition(Me) ''mouseDown 시 MouseMove Event로 들어갔을 때 마우스 움직인것 파악하기 위한 변수
			e.Handled = True
			' When the runner is a RunRenderer that is not in mouse mode, the press goes straight
			' to it in the runner's coordinates. Otherwise the mouse is captured, and the move and
			' up handlers take over.
			If Runner IsNot Nothing AndAlso TypeOf Runner Is RunRenderer AndAlso Not DirectCast(Runner, RunRenderer).RunLayout.MouseMode Then
				Runner.BeginMouseDown(TransformToVisual(Runner).Transform(p)) ''Render 부분
			Else
				CaptureMouse()
			End If
		End If
	End Sub
	Private Sub RunItem_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
		If e.LeftButton = MouseButtonState.Pressed AndAlso IsMouseCaptured Then
			Dim de As Point = e.GetPosition(Me)

			' The press position p is never updated, so each move that ends away from it sends the
			' original press point to the runner again.
			If p <> de Then
				If Runner IsNot Nothing Then ''Render 부분
					Runner.BeginMouseDown(TransformToVisual(Runner).Transform(p))
				End If
			End If


			e.Handled = True
		End If
	End Sub
	Private Sub RunItem_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
		' Requiring capture means Click is raised only for presses that took the capture branch,
		' not for presses passed straight to the runner.
		If e.ChangedButton = MouseButton.Left AndAlso IsMouseCaptured Then
			e.Handled = True
			ReleaseMouseCapture()

			RaiseEvent Click(Me, Nothing)
		End If
	End Sub

	''Item 정보 변화
	Public Event PropertyChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
	Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
		MyBase.OnPropertyChanged(e)
		RaiseEvent PropertyChanged(Me, e)
	End Sub
#End Region
End Class

Public Class RunChart

End Class
