' Renders thumbnails of a region of the editor's live canvas, centred either on a transition frame
' or on one of the editor's child items, into frozen bitmaps. Both capture methods share one
' VisualBrush that paints the editor's renderer and one DrawingVisual that the bitmap renders.
' Each call overwrites the brush's viewbox and rotation, so the brush reflects only the latest
' capture. CalculateLimb supplies the side length of the square region to capture.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports PdfSharp
Public Class ThumbnailManager
    Public Event Changed As EventHandler
    Friend Editor As Editor
    Sub New(ByVal editor As Editor)
        Me.Editor = editor
        ' Because the brush paints the renderer itself, every capture reflects what the canvas
        ' currently shows.
        Me.ItemImageCapturer.Visual = Me.Editor.Editor.Renderer
    End Sub
    Public ItemImageCapturer As New VisualBrush
    ''' <summary>
    ''' Returns Nothing when the requested size has a zero dimension. Otherwise it captures a square
    ''' region around the frame's centre and rotates it so the frame appears upright in the
    ''' thumbnail.
    ''' </summary>
    Public Function GetImage(frame As CustomTransitionFrame, size As Size) As BitmapSource
        ItemImageCapturer.ViewboxUnits = BrushMappingMode.Absolute

        ' Combines the frame's own scale with the editor zoom, so the captured area matches the
        ' frame's on-screen size.
        Dim scale As Double = frame.Scale * Editor.Editor.Scale

        Dim linkSize As Size = size
        Dim itemSize As New Size(frame.Size.Width, frame.Size.Height)
        If linkSize.Width = 0 OrElse linkSize.Height = 0 Then
            Return Nothing
        End If
        Dim bmp As New RenderTargetBitmap(size.Width, size.Height, 96, 96, PixelFormats.Pbgra32)
        Dim newItemSize As New Size(itemSize.Width * scale, itemSize.Height * scale)
        Dim limb As Double = CalculateLimb(newItemSize, linkSize)
        Dim itemCenter As Point = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back).Transform(frame.Center)
        ' The region is square, so turning it about its centre keeps the same area in view.
        Dim boundingBox As New Rect(itemCenter.X - limb * 0.5, itemCenter.Y - limb * 0.5, limb, limb)
        ItemImageCapturer.Viewbox = boundingBox
        Dim rt As New RotateTransform
        Dim rotate As Double = Editor.Editor.Rotate + frame.Rotation
        ' The angle is negated so the combined editor and frame rotation is undone. A centre of
        ' 0.5,0.5 in relative units turns the brush about its middle.
        rt.Angle = -rotate
        rt.CenterX = 0.5
        rt.CenterY = 0.5
        ItemImageCapturer.RelativeTransform = rt
        Dim dc As DrawingContext = ItemCaptureRenderer.RenderOpen
        itemCenter = New Point(linkSize.Width / 2, linkSize.Height / 2)
        ' Dividing by 0.7071 (about 1/√2) enlarges the rectangle so that the rotated square still
        ' covers the bitmap's corners.
        Dim brushSize As New Size(linkSize.Width / 0.7071, linkSize.Height / 0.7071)
        ' Stretches the shorter side to match the longer one. For example, a 100x50 output gives
        ' 141.4x70.7, which becomes a 141.4 square centred at (50,25).
        If brushSize.Width > brushSize.Height Then
            brushSize.Height *= (brushSize.Width / brushSize.Height)
        ElseIf brushSize.Height > brushSize.Width Then
            brushSize.Width *= (brushSize.Height / brushSize.Width)
        End If
        dc.DrawRectangle(ItemImageCapturer, Nothing, New Rect(itemCenter.X - brushSize.Width / 2, itemCenter.Y - brushSize.Height / 2,
                                                                             brushSize.Width, brushSize.Height))
        dc.Close()
        bmp.Render(ItemCaptureRenderer)
        ' Freezing makes the bitmap immutable, so it can be handed to other threads.
        bmp.Freeze()
        Return bmp
    End Function
    ''' <summary>
    ''' Follows the same steps as GetImage, but for the child at the given index. It uses the item's
    ''' actual size, and its midpoint mapped into Back as the centre.
    ''' </summary>
    Public Function GetItemImage(index As Integer, size As Size) As BitmapSource
        ItemImageCapturer.ViewboxUnits = BrushMappingMode.Absolute

        Dim item As EditItem
        item = Editor.Editor.Children(index)
        Dim scale As Double = item.Scale * Editor.Editor.Scale

        Dim linkSize As Size = size
        Dim itemSize As New Size(item.ActualWidth, item.ActualHeight)
        If linkSize.Width = 0 OrElse linkSize.Height = 0 Then
            Return Nothing
        End If
        Dim bmp As New RenderTargetBitmap(size.Width, size.Height, 96, 96, PixelFormats.Pbgra32)
        Dim newItemSize As New Size(itemSize.Width * scale, itemSize.Height * scale)
        Dim limb As Double = CalculateLimb(newItemSize, linkSize)
        Dim itemCenter As Point = item.TransformToVisual(Editor.Editor.Back).Transform(New Point(itemSize.Width / 2, itemSize.Height / 2))
        Dim boundingBox As New Rect(itemCenter.X - limb * 0.5, itemCenter.Y - limb * 0.5, limb, limb)
        ItemImageCapturer.Viewbox = boundingBox
        Dim rt As New RotateTransform
        Dim rotate As Double = Editor.Editor.Rotate + item.Rotation
        rt.Angle = -rotate
        rt.CenterX = 0.5
        rt.CenterY = 0.5
        ItemImageCapturer.RelativeTransform = rt
        Dim dc As DrawingContext = ItemCaptureRenderer.RenderOpen
        itemCenter = New Point(linkSize.Width / 2, linkSize.Height / 2)
        Dim brushSize As New Size(linkSize.Width / 0.7071, linkSize.Height / 0.7071)
        If brushSize.Width > brushSize.Height Then
            brushSize.Height *= (brushSize.Width / brushSize.Height)
        ElseIf brushSize.Height > brushSize.Width Then
            brushSize.Width *= (brushSize.Height / brushSize.Width)
        End If
        dc.DrawRectangle(ItemImageCapturer, Nothing, New Rect(itemCenter.X - brushSize.Width / 2, itemCenter.Y - brushSize.Height / 2,
                                                                             brushSize.Width, brushSize.Height))
        dc.Close()
        bmp.Render(ItemCaptureRenderer)
        bmp.Freeze()
        Return bmp
    End Function
    ''' <summary>
    ''' Grows the item size to the output aspect ratio, then takes the larger side divided by
    ''' 0.7071. For example, item 200x100 with output 100x100 gives ratios 2 and 1, so the region is
    ''' 200x200 and the result is about 282.8. Returns 0 if any dimension is zero.
    ''' </summary>
    Public Shared Function CalculateLimb(ByVal itemsize As Size, resSize As Size) As Double
        Dim finalSize As Size
        Dim itemCenter As New Point(itemsize.Width / 2, itemsize.Height / 2)
        If itemsize.Width = 0 OrElse itemsize.Height = 0 OrElse
           resSize.Width = 0 OrElse resSize.Height = 0 Then
            Dim boundingBox As New Rect(itemCenter.X, itemCenter.Y, 0, 0)
            Return 0
        End If
        Dim imageSize As New Size(itemsize.Width, itemsize.Height)
        Dim WindowSize As New Size(resSize.Width, resSize.Height)


        Dim res As Double
        If imageSize.Width / WindowSize.Width > imageSize.Height / WindowSize.Height Then
            finalSize.Width = imageSize.Width
            finalSize.Height = imageSize.Width / (WindowSize.Width / WindowSize.Height)
        Else
            finalSize.Height = imageSize.Height
            finalSize.Width = imageSize.Height / (WindowSize.Height / WindowSize.Width)
        End If

        finalSize.Width = Math.Max(finalSize.Width, finalSize.Height) / 0.7071
        res = finalSize.Width
        Return res
    End Function
    ''' <summary>
    ''' Reused by every capture, because RenderOpen replaces its previous drawing.
    ''' </summary>
    Private ItemCaptureRenderer As New DrawingVisual
End Class
