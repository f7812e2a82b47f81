' Lets the user pick an image file, stores it as ImageBrushData and raises Changed after each
' accepted pick so a listener can read a copy through GetImage. ResetBack runs on load and on
' every resize to rescale TBackRects.
Imports Microsoft.Win32

Public Class ControlStyles

    Friend _Img As ImageBrushData
    Dim Dlg As New OpenFileDialog

    Private Sub ControlStyles_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dlg.Filter = "Image Files (*.bmp, *.jpg, *.png, *.gif)|*.bmp;*.jpg;*.jpeg;*.png;*.gif|All files|*.*"

        ResetBack()

    End Sub

    Private Sub ControlStyles_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ResetBack()
    End Sub

    Friend Sub ResetBack()
        ' A 500 by 250 control gives ScaleX 0.01 and ScaleY 0.02.
        TBackRects.ScaleX = 5 / ActualWidth
        TBackRects.ScaleY = 5 / ActualHeight
    End Sub

    Public Event Changed As EventHandler

    Private Sub SelectImage_Click(sender As Object, e As EventArgs) Handles SelectImage.Click

        Dim res As Boolean = Dlg.ShowDialog(MainWindowManager.Current.Window)

        If res Then

            Dim theimg = New BitmapImage(New Uri(Dlg.FileName))

            _Img = New ImageBrushData(theimg)

            RaiseEvent Changed(Me, Nothing)

        End If

    End Sub

    Public Function GetImage() As ImageBrushData

        ' Copies every field into a new instance, so callers cannot alter _Img through the result;
        ' _Img is Nothing until an image has been picked.
        Return New ImageBrushData(_Img.OriginalImage, _Img.EditedImage, _Img.Opacity,
                                  _Img.Color, _Img.Luminance, _Img.Brightness,
                                  _Img.Contrast)

    End Function

End Class
