' Shows a change from one image to another in horizontal bands. A bottom surface holds the first
' image, a top surface shows the part of the second image already revealed, and one band just
' below it shows the second image through a tilt effect driven by four points. SetImages fills the
' brushes, and SetPoints passes the four corners to the effect. SetSplit sizes the surfaces from a
' band count and a progress ratio, and it stores both values so that a size change can repeat the
' layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class SplitTiltTransitionEffectVisual
    Inherits UserControl

    Friend B1 As New ImageBrush
    Friend B2 As New ImageBrush
    Friend PSEffect As New TiltEffect

    Public Grid As New Grid
    Public Surface1 As New Border
    Public Surface2A As New Border
    Public Surface2B As New Border

    Friend _Count As Double
    Friend _Ratio As Double

    Public Sub New()
        HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        VerticalAlignment = System.Windows.VerticalAlignment.Stretch

        Width = Double.NaN
        Height = Double.NaN
        Margin = New Thickness(0)

        Content = Grid

        Grid.Children.Add(Surface1)
        Grid.Children.Add(Surface2A)
        Grid.Children.Add(Surface2B)

        Surface2B.Effect = PSEffect

        PSEffect.Color = Color.FromArgb(0, 0, 0, 0)
        PSEffect.Black = 1

        Surface1.Background = B1
        ' Each upper surface gets its own copy of the second brush so that each can carry a
        ' different transform, so SetImages must also set the copies' sources.
        Surface2A.Background = B2.Clone
        Surface2B.Background = B2.Clone

        Surface2A.Background.Transform = New ScaleTransform

        Surface2B.Background.Transform = New TransformGroup
        CType(Surface2B.Background.Transform, TransformGroup).Children.Add(New ScaleTransform)
        CType(Surface2B.Background.Transform, TransformGroup).Children.Add(New TranslateTransform)

    End Sub

    Public Sub SetImages(ByVal img1 As ImageSource, ByVal img2 As ImageSource)
        B1.ImageSource = img1
        B2.ImageSource = img2

        CType(Surface2A.Background, ImageBrush).ImageSource = img2
        CType(Surface2B.Background, ImageBrush).ImageSource = img2
    End Sub

    Public Sub SetSplit(ByVal count As Integer, ByVal ratio As Double)
        ' A count of zero is ignored, so a resize before the first call does nothing, because the
        ' stored count starts at 0.
        If count = 0 Then Exit Sub

        _Count = count
        _Ratio = ratio

        Dim h = ActualHeight / count

        ' Example: height 600, count 4 and ratio 0.6 give a band height of 150 and two whole bands
        ' revealed. The top surface is then 300 tall, and the tilted band covers rows 300 to 450.
        Dim r = CInt(Fix(ratio * count))
        Dim hFrame = CInt(r * h)

        Surface2A.VerticalAlignment = VerticalAlignment.Top
        Surface2A.Height = hFrame

        Surface2B.VerticalAlignment = VerticalAlignment.Top
        Surface2B.Margin = New Thickness(0, hFrame, 0, 0)
        Surface2B.Height = h

        If Not Surface2A.Background Is Nothing Then
            ' Each brush is scaled by the full height divided by its surface's height, so each
            ' surface shows its own slice of the second image at the whole control's scale. The
            ' band's offset of minus hFrame moves the image up so the band shows the rows it
            ' covers.
            CType(Surface2A.Background.Transform, ScaleTransform).ScaleY = ActualHeight / hFrame
            CType(CType(Surface2B.Background.Transform, TransformGroup).Children(0), ScaleTransform).ScaleY = ActualHeight / h
            CType(CType(Surface2B.Background.Transform, TransformGroup).Children(1), TranslateTransform).Y = -hFrame
        End If
    End Sub

    Public Sub SetPoints(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal p4 As Point)
        PSEffect.Pt1 = p1
        PSEffect.Pt2 = p2
        PSEffect.Pt3 = p3
        PSEffect.Pt4 = p4
    End Sub

    Friend Sub AdjustForVideo()
        ' Drops the tilt, so the moving band is drawn flat.
        Surface2B.Effect = Nothing
    End Sub

    Friend Sub DisposeImages()
        CType(Surface2A.Background, ImageBrush).ImageSource = Nothing
        CType(Surface2B.Background, ImageBrush).ImageSource = Nothing

        Dim img = B1.ImageSource
        If Not img Is Nothing Then
            B1.ImageSource = Nothing
            GC.SuppressFinalize(img)
            img = Nothing
            GC.Collect()
        End If
        img = B2.ImageSource
        If Not img Is Nothing Then
            B2.ImageSource = Nothing
            GC.SuppressFinalize(img)
            img = Nothing
            GC.Collect()
        End If
    End Sub

    Private Sub CubeTransitionEffectVisual_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Repeats the last split at the new size, because the surface heights come from
        ' ActualHeight.
        SetSplit(_Count, _Ratio)
    End Sub

End Class
