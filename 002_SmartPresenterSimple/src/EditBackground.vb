' Builds and keeps up the background drawn behind an RR editor. It is a rectangle filled with a
' solid or radial colour, with an optional image drawn on top through a scale, rotate, translate
' and centring transform. SetEditor attaches the single DrawingGroup DG to the editor's
' BackgroundDrawing. The editor's visibility, size and Transformed events then keep the rectangle
' size, the centre and the image transform in step. With ApplyFullTransform the image copies the
' editor's scale, rotation and translation; otherwise its scale is compressed logarithmically and
' its translation is damped. Settings leave as BackgroundData or a RunBackground and come back
' through SetData.
Imports System.Windows
Imports System.Windows.Media
Imports WPFControls

Public Class EditBackground
    Public ReadOnly GeoDrawing As New GeometryDrawing, ImgDrawing As New ImageDrawing
    Public ReadOnly ImgT As New TransformGroup, ImgG As New DrawingGroup
    Public ReadOnly DG As New DrawingGroup
    Friend ReadOnly Center As New TranslateTransform
    Public Sub New()
        GeoDrawing.Geometry = New RectangleGeometry
        ' RefreshTransform reads ImgT children by position: 0 scale, 1 rotate, 2 translate, 3
        ' Center. WPF applies them in that order, so the origin-centred image is scaled and
        ' rotated about its own middle before it is moved to the editor centre.
        ImgT.Children.Add(New ScaleTransform)
        ImgT.Children.Add(New RotateTransform)
        ImgT.Children.Add(New TranslateTransform)
        ImgT.Children.Add(Center)
        ImgG.Children.Add(ImgDrawing)
        ImgG.Transform = ImgT
        DG.Children.Add(GeoDrawing)
        DG.Children.Add(ImgG)
        Refresh()
    End Sub
    Friend WithEvents DEditor As RR
    Friend WithEvents _Editor As Editor
    Public ReadOnly Property Editor As Editor
        Get
            Return _Editor
        End Get
    End Property
    ''' <summary>
    ''' Passing the same editor again does nothing. Otherwise the old editor's background children
    ''' are cleared first so DG is not left drawn there. Reassigning the WithEvents field DEditor
    ''' moves the event handlers to the new editor, and passing Nothing detaches completely.
    ''' </summary>
    Public Sub SetEditor(ByVal value As Editor)
        If Object.ReferenceEquals(_Editor, value) Then

        Else
            If _Editor IsNot Nothing Then
                _Editor.Editor.BackgroundDrawing.Children.Clear()
            End If
            _Editor = value
            DEditor = If(_Editor IsNot Nothing, _Editor.Editor, Nothing)
            RefreshEditorSize()

            Refresh()
        End If
    End Sub
    Public Sub Refresh()
        If _Editor Is Nothing Then Return
        ' Clearing before adding keeps DG the only child, so repeated Refresh calls never stack
        ' copies.
        DEditor.BackgroundDrawing.Children.Clear()
        DEditor.BackgroundDrawing.Children.Add(DG)
        Dim mawr As Double = Editor.Editor.MaxTrans
        Dim maxTrans As Double
        Dim range As New Size(_Size, _Size)
        ' The image area starts as a _Size by _Size square, and its shorter side is shrunk to the
        ' image's aspect ratio. For an 800 by 400 image and _Size 0.5 this gives 0.5 by 0.25,
        ' which the 1400 factor below turns into 700 by 350.
        If ImgDrawing.ImageSource IsNot Nothing Then
            If ImgDrawing.ImageSource.Width > ImgDrawing.ImageSource.Height Then
                range.Height *= ImgDrawing.ImageSource.Height / ImgDrawing.ImageSource.Width
            Else
                range.Width *= ImgDrawing.ImageSource.Width / ImgDrawing.ImageSource.Height
            End If
        End If
        If _ApplyFullTransform Then
            range.Width *= (mawr * 2)
            range.Height *= (mawr * 2)
            maxTrans = Math.Max(range.Width, range.Height)
        Else
            range.Width *= 1400
            range.Height *= 1400
            maxTrans = Math.Max(range.Width, range.Height)
        End If
        ' The rect is centred on the origin, for example (-350, -175, 700, 350), so the scale and
        ' rotate transforms pivot on the image centre.
        ImgDrawing.Rect = New Rect(-range.Width / 2, -range.Height / 2, range.Width, range.Height)
        RefreshEditorSize()
        RefreshTransform()

    End Sub
    ''' <summary>
    ''' Log base 1.1 of 62500, the top of the mapped range. Since 62500 is 250 squared, an editor
    ''' scale of 1 maps to exactly 0.5 below, and a scale of 250 maps to 1.
    ''' </summary>
    Public MaxLog As Double = Math.Log(62500, 1.1)
    Friend _MinScale As Double = 1
    Friend _maxScale As Double = 15

    Public Sub RefreshTransform()
        If DEditor Is Nothing Then Return
        Dim scale As Double = DEditor.Scale
        Dim trans As Point
        Dim valMax As Double, valmin As Double, fValue As Double
        If Not _ApplyFullTransform Then
            ' scale becomes log base 1.1 of scale*250 divided by MaxLog, so each doubling of the
            ' editor zoom adds the same step. The result is reshaped by BezierInterPolate4 and
            ' then stretched over _MinScale to _maxScale, which is 1 to 15 by default.
            scale = Math.Log(scale * 250, 1.1) ' logarithmic increase spatially
            scale /= maxLog
            scale = Math2D.BezierInterPolate4(0, 0.3, 1, 1, scale)
            ' valMax and valmin use half the longer image side, so with a 700 by 350 rect they are
            ' 5250 and 350. fValue interpolates between them with the same eased ratio used for
            ' the scale; with no image the bounds are simply 15 and 1.
            valMax = _maxScale * If(ImgDrawing.ImageSource Is Nothing, 1, Math.Max(ImgDrawing.Rect.Width, ImgDrawing.Rect.Height) / 2)
            valmin = _MinScale * If(ImgDrawing.ImageSource Is Nothing, 1, Math.Max(ImgDrawing.Rect.Width, ImgDrawing.Rect.Height) / 2)
            fValue = valmin + (valMax - valmin) * scale
            scale = _MinScale + (_maxScale - _MinScale) * scale
            ' Translation is normalised by MaxTrans times the current zoom and by _Size, then
            ' rescaled by fValue, so the image moves differently from the editor content.
            Dim adding As Double = DEditor.MaxTrans * DEditor.Scale
            trans = New Point(DEditor.TransX / adding, DEditor.TransY / adding)
            trans.X /= _Size
            trans.Y /= _Size


        End If
        ' In full-transform mode the editor's raw scale and translation are used directly, and the
        ' values computed above are skipped.
        CType(ImgT.Children(0), ScaleTransform).ScaleX = scale
        CType(ImgT.Children(0), ScaleTransform).ScaleY = scale
        CType(ImgT.Children(1), RotateTransform).Angle = DEditor.Rotate
        CType(ImgT.Children(2), TranslateTransform).X = If(_ApplyFullTransform, DEditor.TransX, trans.X * fValue)
        CType(ImgT.Children(2), TranslateTransform).Y = If(_ApplyFullTransform, DEditor.TransY, trans.Y * fValue)
    End Sub

    ''' <summary>
    ''' Center puts the image origin at the middle of the editor, and the fill rectangle covers the
    ''' editor's full actual size. With no editor, only the centre is reset.
    ''' </summary>
    Public Sub RefreshEditorSize()
        If DEditor Is Nothing Then
            Center.X = 0
            Center.Y = 0
        Else
            Center.X = DEditor.ActualWidth / 2
            Center.Y = DEditor.ActualHeight / 2
            CType(GeoDrawing.Geometry, RectangleGeometry).Rect = New Rect(0, 0, DEditor.ActualWidth, DEditor.ActualHeight)
        End If
    End Sub
    Friend _Image As ImageBrushData
    ''' <summary>
    ''' The setter needs a non-Nothing value, since GetEditedImage is called on it, and it rebuilds
    ''' the image rect through Refresh.
    ''' </summary>
    Public Property Image() As ImageBrushData
        Get
            Return _Image
        End Get
        Set(ByVal value As ImageBrushData)
            _Image = value
            ImgDrawing.ImageSource = _Image.GetEditedImage
            Refresh()
        End Set
    End Property
    Friend _ApplyFullTransform As Boolean = False
    Public Property ApplyFullTransform() As Boolean
        Get
            Return _ApplyFullTransform
        End Get
        Set(ByVal value As Boolean)
            If _ApplyFullTransform = value Then Return
            _ApplyFullTransform = value
            Refresh()
        End Set
    End Property
    Friend _Size As Double = 0.5
    ''' <summary>
    ''' Unlike the other setters there is no equality check, so every assignment runs Refresh.
    ''' </summary>
    Public Property Size() As Double
        Get
            Return _Size
        End Get
        Set(ByVal value As Double)
            _Size = value
            Refresh()
        End Set
    End Property
    Friend _UseRadial As Boolean
    Public Property UseRadial() As Boolean
        Get
            Return _UseRadial
        End Get
        Set(ByVal value As Boolean)
            If _UseRadial = value Then Return
            _UseRadial = value
            UpdateGeometryBrush()
        End Set
    End Property

    Friend _BackColor1, _Backcolor2 As Color
    Public Property BackColor1() As Color
        Get
            Return _BackColor1
        End Get
        Set(ByVal value As Color)
            If _BackColor1 = value Then Return
            _BackColor1 = value
            UpdateGeometryBrush()
        End Set
    End Property
    Public Property BackColor2() As Color
        Get
            Return _Backcolor2
        End Get
        Set(ByVal value As Color)
            If _Backcolor2 = value Then Return
            _Backcolor2 = value
            UpdateGeometryBrush()
        End Set
    End Property
    ''' <summary>
    ''' A fully transparent colour means no brush at all, so the editor area is left unfilled. In
    ''' radial mode the brush is removed only when both colours are transparent. The 1.4 scale about
    ''' the centre widens the gradient circle from the default half-width radius so it reaches about
    ''' to the rectangle corners.
    ''' </summary>
    Friend Sub UpdateGeometryBrush()
        If Not UseRadial Then
            If BackColor1.A = 0 Then
                GeoDrawing.Brush = Nothing
            Else
                GeoDrawing.Brush = New SolidColorBrush(BackColor1)
            End If
        Else
            If BackColor1.A = 0 AndAlso BackColor2.A = 0 Then
                GeoDrawing.Brush = Nothing
            Else
                GeoDrawing.Brush = New RadialGradientBrush(BackColor1, BackColor2) With {.RelativeTransform = New ScaleTransform(1.4, 1.4, 0.5, 0.5)}
            End If
        End If
    End Sub
    ''' <summary>
    ''' A visibility change re-runs the full Refresh, so DG is re-added and sized from the editor's
    ''' current state.
    ''' </summary>
    Private Sub DEditor_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles DEditor.IsVisibleChanged
        Refresh()
    End Sub

    Private Sub DEditor_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles DEditor.SizeChanged
        RefreshEditorSize()
    End Sub

    Private Sub DEditor_Transformed(sender As Object, e As System.EventArgs) Handles DEditor.Transformed
        RefreshTransform()
    End Sub

    ''' <summary>
    ''' The copy takes the edited image source rather than the ImageBrushData, and Refresh runs only
    ''' after every value is set.
    ''' </summary>
    Public Function GetRunBackground() As RunBackground
        Dim n = New RunBackground
        n._Size = _Size
        n._ApplyFullTransform = ApplyFullTransform()
        n.Image = Image.GetEditedImage
        n.BackColor1 = BackColor1
        n.BackColor2 = BackColor2
        n.UseRadial = UseRadial
        n.Refresh()
        Return n
    End Function
    ''' <summary>
    ''' Size is written as a percentage, so 0.5 becomes 50; SetData divides by 100 to reverse it.
    ''' </summary>
    Friend Function GetData() As BackgroundData
        Return New BackgroundData(Image, UseRadial, Backcolor1, BackColor2, ApplyFullTransform, Size * 100)
    End Function
    ''' <summary>
    ''' Backing fields are set directly, so the brush is rebuilt once and Refresh runs once at the
    ''' end rather than after each property. data.ImageBrushData must not be Nothing, since
    ''' GetEditedImage is called on it.
    ''' </summary>
    Friend Sub SetData(ByVal data As BackgroundData)
        _Backcolor1 = data.BackColor1
        _Backcolor2 = data.BackColor2
        _UseRadial = data.UseRadial
        UpdateGeometryBrush()
        _Size = data.ImageSizeRatio / 100
        _Image = data.ImageBrushData
        ImgDrawing.ImageSource = _Image.GetEditedImage
        _ApplyFullTransform = data.ApplyFullTransform

        Refresh()
    End Sub
End Class
