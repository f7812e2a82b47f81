' Hosts an image picker with optional recolor and brightness/contrast adjustments plus an opacity
' slider, keeping the loaded original in _Bitmap and the adjusted copy in _EditedBitmap. Loading
' from a file or clearing goes through SetBitmap, which builds a default ImageBrushData and hands
' it to SetData to restore every control; GetData packs the control state back into the same
' shape. Check and slider changes other than opacity call RefreshImage, which rebuilds the edited
' bitmap through ImageEnhancer and updates the preview. Changed tells listeners the brush data
' differs, and the dialog events bracket the file dialog.
Imports WPFControls.CheckValue
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports WPFControls
Public Class Image_Brush
	Public Event PreOpenDialog As EventHandler
	Public Event AfterCloseDialog As EventHandler
    Public Event Changed As EventHandler
    ''' <summary>
    ''' Original image as loaded or restored; Nothing when the control is empty.
    ''' </summary>
    Friend _Bitmap As BitmapSource
    ''' <summary>
    ''' Adjusted copy produced by RefreshImage, or Nothing when neither adjustment is on, in which
    ''' case the preview shows _Bitmap instead.
    ''' </summary>
    Friend _EditedBitmap As BitmapSource
    ''' <summary>
    ''' Backing field of HideOpactiy, read by SetData when deciding whether the opacity slider is
    ''' shown.
    ''' </summary>
    Friend _HideOpactiy As Boolean
    Public Sub New()
        InitializeComponent()
        CBC.DisableFixedMode = True
        CRecolor.DisableFixedMode = True
        ' A missing icon resource is ignored so the control still constructs, just without the
        ' clear button image.
        Try
            ClearImage.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/remove.png"))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds _EditedBitmap from the current slider values when at least one adjustment check is
    ''' not None, otherwise drops it so the original is shown.
    ''' </summary>
    Public Sub RefreshImage(ByVal raiseChanged As Boolean)
        If CRecolor.Checked <> None OrElse CBC.Checked <> None Then
            ' The enhancer is given 32-bit BGRA pixels: other formats are converted first, while
            ' Bgra32, Pbgra32 or a missing bitmap pass through unchanged.
            Dim source As BitmapSource = If(_Bitmap Is Nothing OrElse _Bitmap.Format = PixelFormats.Bgra32 OrElse _Bitmap.Format = PixelFormats.Pbgra32, _Bitmap, New FormatConvertedBitmap(_Bitmap, PixelFormats.Bgra32, Nothing, 0))
            ' Slider values are divided by 100, so a saturation of 50 becomes 0.5; a switched-off
            ' adjustment gets the fixed value 3 in place of its fraction, while brightness is
            ' passed either way.
            Dim result = ImageEnhancer.EnhanceImage(source, SColor.Color, If(CRecolor.Checked <> None, SSat.Value / 100, 3), If(CBC.Checked <> None, SContrast.Value / 100, 3), SBrightness.Value / 100)
            _EditedBitmap = result
        Else
            _EditedBitmap = Nothing
        End If
        If _EditedBitmap Is Nothing Then
            VImage.Image = _Bitmap
        Else
            VImage.Image = _EditedBitmap
        End If
        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Shows the brightness/contrast panel only in the Checked state but recomputes the image for
    ''' any state change.
    ''' </summary>
    Private Sub CBC_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBC.CheckedChanged
        If CBC.Checked = Checked Then
            VBC.Visibility = Windows.Visibility.Visible
        Else
            VBC.Visibility = Windows.Visibility.Collapsed
        End If
        RefreshImage(True)
    End Sub
    Private Sub CRecolor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CRecolor.CheckedChanged
        If CRecolor.Checked = Checked Then
            VRecolor.Visibility = Windows.Visibility.Visible
        Else
            VRecolor.Visibility = Windows.Visibility.Collapsed
        End If
        RefreshImage(True)
    End Sub
    Public ReadOnly Property Bitmap As BitmapSource
        Get
            Return _Bitmap
        End Get
    End Property
    Public ReadOnly Property EditedBitmap As BitmapSource
        Get
            Return _EditedBitmap
        End Get
    End Property
    ''' <summary>
    ''' Loads a new original with default settings: opacity 100 and the out-of-range values 255, 127
    ''' and 255, which SetData reads as both adjustments switched off.
    ''' </summary>
    Public Sub SetBitmap(ByVal value As BitmapSource, ByVal raiseChanged As Boolean)
        SetData(New ImageBrushData(value, Nothing, 100, Colors.Transparent, 255, 127, 255), raiseChanged)
    End Sub
    ''' <summary>
    ''' Restores the whole editor from saved data without recomputing pixels; the stored edited
    ''' image is shown as it is.
    ''' </summary>
    Public Sub SetData(ByVal data As ImageBrushData, ByVal raiseChanged As Boolean)
        If data.GetEditedImage IsNot Nothing Then
            VImage.Image = data.GetEditedImage
            _Bitmap = data.OriginalImage
            _EditedBitmap = data.EditedImage
            If Not _HideOpactiy Then SOpacity.Visibility = Windows.Visibility.Visible
            GChecked.Visibility = Windows.Visibility.Visible
            ' A hidden opacity slider is forced to 100, so GetData later reports full opacity.
            If _HideOpactiy Then
                SOpacity.Visibility = Windows.Visibility.Collapsed
                SOpacity.Set__Value(100)
            Else
                SOpacity.Visibility = Windows.Visibility.Visible
                SOpacity.Set__Value(data.Opacity)
            End If
            SOpacity.IsEnabled = True
            VImage.Opacity = data.Opacity / 100
            ' A luminance outside 0 to 200, such as the 255 written by GetData or SetBitmap, marks
            ' recolor as off and resets its controls to neutral values.
            If data.Luminance > 200 OrElse data.Luminance < 0 Then
                SSat.Set__Value(100)
                SColor.SetColor(Colors.White)
                VRecolor.Visibility = Windows.Visibility.Collapsed
                CRecolor.SetChecked(WPFControls.CheckValue.None)
            Else
                SSat.Set__Value(data.Luminance)
                SColor.SetColor(data.Color)
                VRecolor.Visibility = Windows.Visibility.Visible
                CRecolor.SetChecked(WPFControls.CheckValue.Checked)
            End If
            ' Contrast follows the same 0 to 200 rule, resetting contrast to 100 and brightness to
            ' 0 when out of range.
            If data.Contrast > 200 OrElse data.Contrast < 0 Then
                SContrast.Set__Value(100)
                SBrightness.Set__Value(0)
                VBC.Visibility = Windows.Visibility.Collapsed
                CBC.SetChecked(WPFControls.CheckValue.None)
            Else
                SContrast.Set__Value(data.Contrast)
                SBrightness.Set__Value(data.Brightness)
                VBC.Visibility = Windows.Visibility.Visible
                CBC.SetChecked(WPFControls.CheckValue.Checked)
            End If
        Else
            ' No image: clear both bitmaps, hide every adjustment panel and disable opacity at 0.
            _Bitmap = Nothing
            _EditedBitmap = Nothing
            VImage.Image = Nothing
            VRecolor.Visibility = Windows.Visibility.Collapsed
            VBC.Visibility = Windows.Visibility.Collapsed
            SOpacity.Visibility = Windows.Visibility.Collapsed
            GChecked.Visibility = Windows.Visibility.Collapsed
            SOpacity.IsEnabled = False
            CRecolor.SetChecked(WPFControls.CheckValue.None)
            CBC.SetChecked(WPFControls.CheckValue.None)
            SOpacity.Set__Value(0)
        End If
        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Disabled adjustments are written as 255 luminance, 127 brightness and 255 contrast so that
    ''' SetData switches them off again on reload.
    ''' </summary>
    Public Function GetData() As ImageBrushData
        Dim result = New ImageBrushData(Me.Bitmap, Me.EditedBitmap, SOpacity.Value, SColor.Color, If(CRecolor.Checked <> None, SSat.Value, 255), If(CBC.Checked <> None, SBrightness.Value, 127), If(CBC.Checked <> None, SContrast.Value, 255))
        Return result
    End Function
    Private Sub SBrightness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SBrightness.ValueChanged
        RefreshImage(True)
    End Sub
    Private Sub SColor_ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SColor.ColorChanged
        RefreshImage(True)
    End Sub
    Private Sub SContrast_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SContrast.ValueChanged
        RefreshImage(True)
    End Sub
    ''' <summary>
    ''' Opacity is applied to the preview element rather than baked into the pixels, so no
    ''' RefreshImage is needed.
    ''' </summary>
    Private Sub SOpacity_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SOpacity.ValueChanged
        VImage.Opacity = SOpacity.Value / 100
        RaiseEvent Changed(Me, Nothing)
    End Sub
    Private Sub SSat_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SSat.ValueChanged
        RefreshImage(True)
    End Sub
    ''' <summary>
    ''' Cancelling, a dialog failure or an unreadable file leave the current image unchanged.
    ''' </summary>
    Friend Sub SelectbitmapFromfile()
        Dim fd As New Microsoft.Win32.OpenFileDialog
        fd.Filter = "Image Files (*.bmp, *.png, *.jpg)|*.bmp;*.png;*.jpg;*.jpeg|All Files|*.*"
        ' AfterCloseDialog is raised from the Finally block, so it follows PreOpenDialog even on
        ' cancel or exception.
        RaiseEvent PreOpenDialog(Me, Nothing)

        Try
            If fd.ShowDialog = False Then Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            RaiseEvent AfterCloseDialog(Me, Nothing)
        End Try
        Dim bmp As BitmapImage
        Try
            bmp = New BitmapImage(New Uri(fd.FileName))
        Catch ex As Exception
            MsgBox("Cannot open file.")
            Exit Sub
        End Try
        SetBitmap(bmp, True)
        GC.SuppressFinalize(fd)
        GC.Collect()
    End Sub
    Private Sub VVImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles VVImage.MouseDown
        ' Only a left-button double-click on the preview opens the file dialog.
        If e.ClickCount = 2 AndAlso e.ChangedButton = Windows.Input.MouseButton.Left Then
            SelectbitmapFromfile()
        End If
    End Sub
    Private Sub ClearImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearImage.Click
        ' Clearing an already empty control raises no event; otherwise Changed is raised once here
        ' because SetBitmap is told not to.
        If Me.Bitmap Is Nothing Then
        Else
            SetBitmap(Nothing, False)
            RaiseEvent Changed(Me, Nothing)
        End If
    End Sub
    Private Sub SelectImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectImage.Click
        SelectbitmapFromfile()
    End Sub
    ''' <summary>
    ''' Passes through to the color picker's recent-colors manager; assigning one instance to
    ''' several controls lets them share it.
    ''' </summary>
    Public Property ColorManager As RecentColorsManager
        Get
            Return SColor.Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            SColor.Manager = value
        End Set
    End Property
    ''' <summary>
    ''' The opacity slider is shown only when not hidden and a bitmap is loaded, matching SetData.
    ''' </summary>
    Public Property HideOpactiy As Boolean
        Get
            Return _HideOpactiy
        End Get
        Set(ByVal value As Boolean)
            _HideOpactiy = value
            If _HideOpactiy Then
                SOpacity.Visibility = Windows.Visibility.Collapsed
            Else
                If Me.Bitmap IsNot Nothing Then
                    SOpacity.Visibility = Windows.Visibility.Visible
                Else
                    SOpacity.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        End Set
    End Property
End Class
