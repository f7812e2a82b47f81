' Provides a placeholder item that has no visible content of its own. While a preview is on, it
' draws an outline whose thickness stays fixed on screen. ShowPreview builds a grid of eight
' rectangles: four dark blue 1-unit edges, followed by four transparent 5-unit bands along the
' same sides. RefreshPreview finds those rectangles by child index and rescales them against the
' current transform to the preview renderer. It reruns when the item's visibility, size or render
' transform changes, and when a parent transform is reported.
Imports WPFControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class RunInvisible
	Inherits RunItem

	Public Sub New()
		RenderTransformOrigin = New Point(0.5, 0.5)
	End Sub

	Public Overrides Sub SetData(data As EditToRunData)
		SetEditData(data)
		UpdateLayout()
	End Sub

	''' <summary>
	''' This flag is true only between ShowPreview and HidePreview. RefreshPreview relies on it to
	''' know that Content holds the eight-rectangle grid and that _PRenderer is set.
	''' </summary>
	Friend _ShowPreview As Boolean
	Friend _PRenderer As PreviewRenderer

	Public Sub HidePreview()
		_ShowPreview = False
		Content = Nothing
		_PRenderer = Nothing
	End Sub
	Public Sub ShowPreview(renderer As PreviewRenderer)
		_ShowPreview = True
		_PRenderer = renderer

		Dim tofuCnt As New Grid
		Content = tofuCnt
		Dim sideTop As New Rectangle
		Dim sideBottom As New Rectangle
		Dim sideLeft As New Rectangle
		Dim sideRight As New Rectangle
		Dim sideFillTop As New Rectangle
		Dim sideFillBottom As New Rectangle
		Dim sideFillLeft As New Rectangle
		Dim sideFillRight As New Rectangle

		' The order in which children are added is relied on by RefreshPreview: indexes 0 to 3 are
		' the edges and 4 to 7 are the bands, in top, bottom, left, right order.
		tofuCnt.Children.Add(sideTop)
		tofuCnt.Children.Add(sideBottom)
		tofuCnt.Children.Add(sideLeft)
		tofuCnt.Children.Add(sideRight)

		tofuCnt.Children.Add(sideFillTop)
		tofuCnt.Children.Add(sideFillBottom)
		tofuCnt.Children.Add(sideFillLeft)
		tofuCnt.Children.Add(sideFillRight)


		''사이드바 윗면
		sideTop.Fill = Brushes.DarkBlue
		sideTop.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
		sideTop.VerticalAlignment = Windows.VerticalAlignment.Top

		sideTop.Height = 1

		' Each rectangle scales from the corner or side it is aligned to, so shrinking it keeps it
		' against the item's border. The bottom one uses (0,1) and the right one uses (1,0).
		sideTop.RenderTransformOrigin = New Point(0, 0)
		sideTop.RenderTransform = New ScaleTransform

		''사이드바 윗면 채우기
		sideFillTop.Fill = Brushes.Transparent
		sideFillTop.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
		sideFillTop.VerticalAlignment = Windows.VerticalAlignment.Top

		sideFillTop.Height = 5

		sideFillTop.RenderTransformOrigin = New Point(0, 0)
		sideFillTop.RenderTransform = New ScaleTransform

		''사이드바 하단
		sideBottom.Fill = Brushes.DarkBlue
		sideBottom.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
		sideBottom.VerticalAlignment = Windows.VerticalAlignment.Bottom

		sideBottom.Height = 1

		sideBottom.RenderTransformOrigin = New Point(0, 1)
		sideBottom.RenderTransform = New ScaleTransform

		''사이드바 하단 채우기
		sideFillBottom.Fill = Brushes.Transparent
		sideFillBottom.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
		sideFillBottom.VerticalAlignment = Windows.VerticalAlignment.Bottom

		sideFillBottom.Height = 5

		sideFillBottom.RenderTransformOrigin = New Point(0, 1)
		sideFillBottom.RenderTransform = New ScaleTransform

		''사이드바 좌측
		sideLeft.Fill = Brushes.DarkBlue
		sideLeft.HorizontalAlignment = Windows.HorizontalAlignment.Left
		sideLeft.VerticalAlignment = Windows.VerticalAlignment.Stretch

		sideLeft.Width = 1

		sideLeft.RenderTransformOrigin = New Point(0, 0)
		sideLeft.RenderTransform = New ScaleTransform

		''사이드바 좌측 채우기
		sideFillLeft.Fill = Brushes.Transparent
		sideFillLeft.HorizontalAlignment = Windows.HorizontalAlignment.Left
		sideFillLeft.VerticalAlignment = Windows.VerticalAlignment.Stretch

		sideFillLeft.Width = 5

		sideFillLeft.RenderTransformOrigin = New Point(0, 0)
		sideFillLeft.RenderTransform = New ScaleTransform

		''사이드바 우측
		sideRight.Fill = Brushes.DarkBlue
		sideRight.HorizontalAlignment = Windows.HorizontalAlignment.Right
		sideRight.VerticalAlignment = Windows.VerticalAlignment.Stretch

		sideRight.Width = 1

		sideRight.RenderTransformOrigin = New Point(1, 0)
		sideRight.RenderTransform = New ScaleTransform

		''사이드바 우측 채우기
		sideFillRight.Fill = Brushes.Transparent
		sideFillRight.HorizontalAlignment = Windows.HorizontalAlignment.Right
		sideFillRight.VerticalAlignment = Windows.VerticalAlignment.Stretch

		sideFillRight.Width = 5

		sideFillRight.RenderTransformOrigin = New Point(1, 0)
		sideFillRight.RenderTransform = New ScaleTransform

		RefreshPreview()


	End Sub
	Public Sub RefreshPreview()
		' The other guard makes sure Content is the preview grid, so the Grid cast and the child
		' indexes below are valid.
		If Not IsVisible Then Exit Sub
		If Not _ShowPreview Then Exit Sub
		Dim sideTop As New Rectangle
		Dim sideBottom As New Rectangle
		Dim sideLeft As New Rectangle
		Dim sideRight As New Rectangle
		Dim sideFillTop As New Rectangle
		Dim sideFillBottom As New Rectangle
		Dim sideFillLeft As New Rectangle
		Dim sideFillRight As New Rectangle

		Dim tofuCnt As Grid = Content
		sideTop = tofuCnt.Children(0)
		sideBottom = tofuCnt.Children(1)
		sideLeft = tofuCnt.Children(2)
		sideRight = tofuCnt.Children(3)

		sideFillTop = tofuCnt.Children(4)
		sideFillBottom = tofuCnt.Children(5)
		sideFillLeft = tofuCnt.Children(6)
		sideFillRight = tofuCnt.Children(7)

		Dim mainToCorner As Transform = TransformToVisual(_PRenderer)
		Dim cornerV As Point = mainToCorner.Transform(New Point(0, 0))
		' The distance between local points (0,0) and (0,1) in renderer space is the number of
		' renderer pixels per local unit. For example, if the item is drawn at 4× size, the
		' distance is 4 and pixelVal is 0.25, so a 1-unit edge scaled by 0.25 shows as one
		' renderer pixel.
		Dim cornerH As Point = mainToCorner.Transform(New Point(0, 1))

		''1픽셀 뺀만큼의 비율값
		Dim distance As Double = Math2D.GetDistance(cornerV, cornerH)
		Dim pixelVal As Double = 1 / distance
		Dim pixelValH As Double = pixelVal

		''숫자를 줄이면 컨트롤이 커진다.

		''사이드바 좌우 넓이, 1픽셀 변환용
		pixelVal = Math.Min(ActualWidth, pixelVal)
		pixelValH = Math.Min(ActualHeight, pixelValH)

		''윗 사이드바 크기 설정
		DirectCast(sideTop.RenderTransform, ScaleTransform).ScaleX = 1
		DirectCast(sideTop.RenderTransform, ScaleTransform).ScaleY = pixelValH

		''아래 사이드바 크기 설정
		DirectCast(sideBottom.RenderTransform, ScaleTransform).ScaleX = 1
		DirectCast(sideBottom.RenderTransform, ScaleTransform).ScaleY = pixelValH

		''좌 사이드바 크기 설정
		DirectCast(sideLeft.RenderTransform, ScaleTransform).ScaleX = pixelVal
		DirectCast(sideLeft.RenderTransform, ScaleTransform).ScaleY = 1

		''우 사이드바 크기 설정
		DirectCast(sideRight.RenderTransform, ScaleTransform).ScaleX = pixelVal
		DirectCast(sideRight.RenderTransform, ScaleTransform).ScaleY = 1

		''채우기 부분
		''사이드바 좌우 넓이, 1픽셀 변환용
		pixelVal = Math.Min(ActualWidth / 5, pixelVal)
		pixelValH = Math.Min(ActualHeight / 5, pixelValH)

		''윗 사이드바 크기 설정
		DirectCast(sideFillTop.RenderTransform, ScaleTransform).ScaleX = 1
		DirectCast(sideFillTop.RenderTransform, ScaleTransform).ScaleY = pixelValH

		''아래 사이드바 크기 설정
		DirectCast(sideFillBottom.RenderTransform, ScaleTransform).ScaleX = 1
		DirectCast(sideFillBottom.RenderTransform, ScaleTransform).ScaleY = pixelValH

		''좌 사이드바 크기 설정
		DirectCast(sideFillLeft.RenderTransform, ScaleTransform).ScaleX = pixelVal
		DirectCast(sideFillLeft.RenderTransform, ScaleTransform).ScaleY = 1

		''우 사이드바 크기 설정
		DirectCast(sideFillRight.RenderTransform, ScaleTransform).ScaleX = pixelVal
		DirectCast(sideFillRight.RenderTransform, ScaleTransform).ScaleY = 1
	End Sub

	Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
		MyBase.OnPropertyChanged(e)

		If _ShowPreview Then
			' The edge thickness depends on this item's own transform, so a change to it has to
			' trigger a recalculation.
			If e.Property.Equals(RenderTransformProperty) Then
				RefreshPreview()
			End If
		End If
	End Sub

	Private Sub RunInvesible_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
		RefreshPreview()
	End Sub

	Private Sub RunInvesible_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
		RefreshPreview()
	End Sub


	Public Overrides Sub PreviewParentTransformed()
		RefreshPreview()
	End Sub

End Class
