' Draws a background behind an IRunRenderer: a rectangle filled with a solid or radial colour that
' covers the renderer, with an optional image on top that follows the renderer's pan, zoom and
' rotation. Everything sits in one DrawingGroup placed in the renderer's background drawing. The
' image passes through a fixed chain of scale, rotate, translate and centring transforms, and
' RefreshTransform reaches them by index. Refresh rebuilds the image rectangle and then updates
' the size and the transform. A renderer size change only re-centres, and a Transformed event only
' updates the transform.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports WPFControls
Imports System.Windows.Media

Public Class RunBackground


    Public ReadOnly GeoDrawing As New GeometryDrawing
    Public ReadOnly ImgDrawing As New ImageDrawing
    Public ReadOnly ImgT As New TransformGroup
    Public ReadOnly ImgG As New DrawingGroup
    Public ReadOnly DG As New DrawingGroup
    Friend ReadOnly Center As New TranslateTransform
    Sub New()
        GeoDrawing.Geometry = New RectangleGeometry

        ' The order here is relied on: RefreshTransform casts children 0, 1 and 2 to these types.
        ' Center comes last, so the image is moved to the middle of the renderer after it has been
        ' scaled, rotated and panned.
        ImgT.Children.Add(New ScaleTransform)
        ImgT.Children.Add(New RotateTransform)
        ImgT.Children.Add(New TranslateTransform)
        ImgT.Children.Add(Center)

        ImgG.Children.Add(ImgDrawing)
        ImgG.Transform = ImgT

        DG.Children.Add(GeoDrawing)
        DG.Children.Add(ImgG)

        _Size = 0.5
        ' With no renderer attached yet, this returns without doing anything.
        refresh()

    End Sub
    Friend WithEvents _Renderer As IRunRenderer
    Public ReadOnly Property Renderer As IRunRenderer
        Get
            Return _Renderer
        End Get
    End Property
    ''' <summary>
    ''' Dividing by this maps a renderer scale of 250 to 1 in RefreshTransform.
    ''' </summary>
    Public MaxLog As Double = Math.Log(62500, 1.1)
    Public Sub SetRenderer(value As Object)
        ' Re-setting the same renderer would detach and reattach the handlers for nothing, so it
        ' returns early.
        If Object.ReferenceEquals(_Renderer, value) Then
            Exit Sub
        End If
        If _Renderer IsNot Nothing Then
            RemoveHandler DirectCast(Renderer, UserControl).IsVisibleChanged, AddressOf Renderer_IsVisibleChanged
            RemoveHandler DirectCast(Renderer, UserControl).SizeChanged, AddressOf Renderer_SizeChanged

            ' Removes the group from the old renderer before switching. The renderer must be a
            ' UserControl for the casts above.
            _Renderer.GetBackgroundDrawing.Children.Clear()

        End If
        _Renderer = value
        If _Renderer IsNot Nothing Then
            AddHandler DirectCast(Renderer, UserControl).IsVisibleChanged, AddressOf Renderer_IsVisibleChanged
            AddHandler DirectCast(Renderer, UserControl).SizeChanged, AddressOf Renderer_SizeChanged
        End If
        Refresh()
    End Sub
    Friend _MinScale As Double = 1
    Friend _maxScale As Double = 15
    Friend _ApplyFullTransform As Boolean
    Public Sub Refresh()
        If _Renderer Is Nothing Then
            Exit Sub
        End If
        ' Clearing before adding keeps exactly one copy of the group in the renderer's background
        ' drawing.
        _Renderer.GetBackgroundDrawing.Children.Clear()
        _Renderer.GetBackgroundDrawing.Children.Add(DG)

        Dim maxtrans As Double = 700
        If _Renderer IsNot Nothing Then maxtrans = _Renderer.GetMaxTrans

        ' The longer side keeps the Size fraction and the shorter side shrinks by the image's
        ' aspect ratio. Example: Size 0.5 with an 800x400 image gives 0.5 by 0.25, which becomes
        ' 700 by 350 in the default mode.
        Dim size As New Size(_Size, _Size)
        If ImgDrawing.ImageSource IsNot Nothing Then
            If ImgDrawing.ImageSource.Width > ImgDrawing.ImageSource.Height Then
                size.Height *= ImgDrawing.ImageSource.Height / ImgDrawing.ImageSource.Width
            Else
                size.Width *= ImgDrawing.ImageSource.Width / ImgDrawing.ImageSource.Height
            End If

        End If
        Dim maxSize As Double
        If _ApplyFullTransform Then
            size.Width *= (maxtrans * 2)
            size.Height *= (maxtrans * 2)
            maxSize = Math.Max(size.Width, size.Height)

         Else
            size.Width *= 1400
            size.Height *= 1400

            maxSize = Math.Max(size.Width, size.Height)
        End If
        ' Centred on the origin, so the later transforms scale and rotate the image about its own
        ' middle.
        ImgDrawing.Rect = New Rect(-size.Width / 2, -size.Height / 2, size.Width, size.Height)

        RefreshRendererSize()
        RefreshTransform()
    End Sub
    Public Sub RefreshTransform()
        Dim scale As Double = _Renderer.Scale
        Dim maxScale As Double
        Dim minScale As Double
        Dim SubScale As Double
        Dim subtrans As Point
        If Not _ApplyFullTransform Then
            ' The log maps the renderer scale onto [0, 1] when it lies between 1/250 and 250: a
            ' scale of 1 gives ln 250 / ln 62500 = 0.5. The value is then reshaped by
            ' Math2D.BezierInterPolate4.
            scale = Math.Log(scale * 250, 1.1)
            scale /= Me.MaxLog

            scale = Math2D.BezierInterPolate4(0, 0.3, 1, 1.0, scale)
            ' With an image, both scale bounds are multiplied by half the longer side of the image
            ' rectangle, for example 350 in the 700x350 case.
            maxScale = _maxScale * If(ImgDrawing.ImageSource IsNot Nothing, Math.Max(ImgDrawing.Rect.Width, ImgDrawing.Rect.Height) / 2, 1)
            minScale = _MinScale * If(ImgDrawing.ImageSource Is Nothing, 1, (Math.Max(ImgDrawing.Rect.Width, ImgDrawing.Rect.Height) / 2))

            SubScale = minScale + (maxScale - minScale) * scale

            ' The image itself zooms only between _MinScale and _maxScale (1 to 15 by default), so
            ' it grows far less than the content does.
            scale = _MinScale + (_maxScale - _MinScale) * scale
            Dim MaxTrans As Double = _Renderer.GetMaxTrans * _Renderer.Scale
            ' The pan is turned into a fraction of the renderer's largest pan at its current zoom,
            ' divided by Size, and then multiplied by SubScale. In this mode the image therefore
            ' moves by a damped amount rather than one to one.
            subtrans = New Point(_Renderer.TransX / MaxTrans, _Renderer.TransY / MaxTrans)
            subtrans.X /= _Size
            subtrans.Y /= _Size
        End If
        DirectCast(ImgT.Children(0), ScaleTransform).ScaleX = scale
        DirectCast(ImgT.Children(0), ScaleTransform).ScaleY = scale

        ' Rotation always follows the renderer exactly, in both modes.
        DirectCast(ImgT.Children(1), RotateTransform).Angle = _Renderer.Roation

        DirectCast(ImgT.Children(2), TranslateTransform).X = If(_ApplyFullTransform, _Renderer.TransX, subtrans.X * SubScale)
        DirectCast(ImgT.Children(2), TranslateTransform).Y = If(_ApplyFullTransform, _Renderer.TransY, subtrans.Y * SubScale)
    End Sub
    Public Sub RefreshRendererSize()
        If _Renderer Is Nothing Then
            Center.X = 0
            Center.Y = 0
            Exit Sub
        End If
        ' Center feeds the last transform in ImgT, and the rectangle geometry is resized to cover
        ' the whole control.
        Center.X = DirectCast(_Renderer, UserControl).ActualWidth / 2
        Center.Y = DirectCast(_Renderer, UserControl).ActualHeight / 2
        DirectCast(GeoDrawing.Geometry, RectangleGeometry).Rect = New Rect(0, 0, DirectCast(_Renderer, UserControl).ActualWidth, DirectCast(_Renderer, UserControl).ActualHeight)

    End Sub
    Public Property Image As ImageSource
        Get
            Return ImgDrawing.ImageSource
        End Get
        Set(value As ImageSource)
            ImgDrawing.ImageSource = value
            Refresh()
        End Set
    End Property
    Public Property ApplyFullTransform As Boolean
        Get
            Return _ApplyFullTransform
        End Get
        Set(value As Boolean)
            ' Only a real change triggers a Refresh; the Size setter below refreshes every time.
            If _ApplyFullTransform = value Then Exit Property
            _ApplyFullTransform = value
            Refresh()
        End Set
    End Property
    Friend _Size As Double = 0.5
    Public Property Size As Double
        Get
            Return _Size
        End Get
        Set(value As Double)
            _Size = value
            Refresh()
        End Set
    End Property
    Friend _UseRadial As Boolean
    Public Property UseRadial As Boolean
        Get
            Return _UseRadial
        End Get
        Set(value As Boolean)
            If _UseRadial = value Then Exit Property
            _UseRadial = value
            UpdateGeometryBrush()
        End Set
    End Property
    Friend _BackColor1 As Color
    Public Property BackColor1 As Color
        Get
            Return _BackColor1
        End Get
        Set(value As Color)
            If _BackColor1 = value Then Exit Property
            _BackColor1 = value
            UpdateGeometryBrush()
        End Set
    End Property
    Friend _Backcolor2 As Color
    Public Property BackColor2 As Color
        Get
            Return _Backcolor2
        End Get
        Set(value As Color)
            If _Backcolor2 = value Then Exit Property
            _Backcolor2 = value
            UpdateGeometryBrush()
        End Set
    End Property

    Friend Sub UpdateGeometryBrush()
        If UseRadial Then
            ' With a radial fill, the geometry gets no brush only when both colours are fully
            ' transparent. The 1.4 scale about the middle stretches the radius from 0.5 to 0.7 of
            ' the box.
            If BackColor1.A = 0 AndAlso BackColor2.A = 0 Then
                GeoDrawing.Brush = Nothing
            Else
                GeoDrawing.Brush = New RadialGradientBrush(BackColor1, BackColor2) With {.RelativeTransform = New ScaleTransform(1.4, 1.4, 0.5, 0.5)}

            End If
        Else
            ' A solid fill uses only BackColor1, so BackColor2 has no effect here.
            If BackColor1.A = 0 Then
                GeoDrawing.Brush = Nothing
            Else
                GeoDrawing.Brush = New SolidColorBrush(BackColor1)
            End If
        End If
    End Sub
    Private Sub Renderer_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' A visibility change does a full Refresh. A size change (below) only updates the size and
        ' centre, and a Transformed event only updates the transform.
        refresh()
    End Sub
    Private Sub Renderer_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        RefreshRendererSize()
    End Sub
    Private Sub Renderer_Transformed(sender As Object, e As System.EventArgs) Handles _Renderer.Transformed
        refreshTransform()
    End Sub
    Friend Sub SetData(data As BackgroundData)
        ' The backing fields are written directly, so the whole set costs one brush update and one
        ' Refresh instead of one per property.
        _BackColor1 = data.BackColor1
        _Backcolor2 = data.BackColor2
        _UseRadial = data.UseRadial
        UpdateGeometryBrush()

        ' ImageSizeRatio is a percentage: 50 becomes the Size 0.5.
        _Size = data.ImageSizeRatio / 100

        ImgDrawing.ImageSource = data.ImageBrushData.GetEditedImage
        _ApplyFullTransform = data.ApplyFullTransform
        Refresh()
    End Sub


End Class
