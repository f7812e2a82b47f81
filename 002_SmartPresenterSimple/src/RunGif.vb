' Shows an animated GIF by displaying one decoded frame at a time in a stretched Image that fills
' the item. Setting ImgData shows the first frame, and changes to ImageAnimationProperty are
' mapped onto a frame index. SetBitmapByIndex does the lookup and clamps the index.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class RunGif
	Inherits RunItem

	Public ReadOnly ImageAnimationProperty As New AnimatableProperty

	Sub New()
		Image = New Image
		Image.Stretch = Stretch.Fill
		Content = Image

		''투명 처리 (알파값 0)
		Background = Brushes.Transparent

		RenderTransformOrigin = New Point(0.5, 0.5)

		ImageAnimationProperty.SetValue(0D)
		ImageAnimationProperty.IsEqual = AddressOf DoubleCompare
		AddHandler ImageAnimationProperty.ValueChanged, AddressOf ImageAnimationProperty_ValueChanged
	End Sub
	''' <summary>
	''' Scales the animation value by the last frame index. For example, 11 frames and a value of
	''' 0.5 give 0.5 × 10 = 5, so the sixth frame is shown. Values outside the frame range are
	''' clamped by SetBitmapByIndex.
	''' </summary>
	Friend Sub ImageAnimationProperty_ValueChanged(sender As Object, e As EventArgs)

		''설정되지 않았거나 프레임이 0이면
		If ImgData.Frames Is Nothing OrElse ImgData.Frames.Count <= 0 Then Exit Sub

		''Using에 따른 프로퍼티값. EX) 0~1, 0~10
		''Using에 따른 이미지 인덱스 값. EX) 0~1000 => 0~10 (Step : 0.01, DataCount : 1000)
		''이미지 인덱스 * (프레임 개수 - 1) = 프레임 인덱스. EX) 1~10 x (1000-1) = 1~10000
		Me.SetBitmapByIndex(ImageAnimationProperty.Value * (ImgData.Frames.Count - 1))
	End Sub


	Friend WithEvents Image As Image

	Public Overrides Sub SetData(data As EditToRunData)
		MyBase.SetEditData(data)
		ImgData = data.Data(0)
	End Sub

	Friend _ImgData As GifImageData
	Public Property ImgData As GifImageData
		Get
			Return _ImgData
		End Get
		Set(value As GifImageData)
			' Frames are compared by reference, so assigning data with the same frame list keeps
			' the current frame instead of rewinding to the first one.
			If _ImgData.Frames Is value.Frames Then Exit Property
			_ImgData = value

			SetBitmapByIndex(0)
		End Set
	End Property

	Public Sub SetBitmapByIndex(index As Integer)
		If ImgData.Frames IsNot Nothing AndAlso ImgData.Frames.Count > 0 Then
			Image.Source = ImgData.Frames(Math.Max(0, Math.Min(ImgData.Frames.Count - 1, index)))
		Else ''설정되지 않았거나 프레임이 0이면
			Image.Source = Nothing

			''투명 처리 (알파값 0)
			Background = Brushes.Transparent
		End If
	End Sub

	Public Overrides Sub ResetItem()
		ImageAnimationProperty.ValueSetters.Clear()
		ImageAnimationProperty.SetValue(0)
		MyBase.ResetItem()
	End Sub
End Class
