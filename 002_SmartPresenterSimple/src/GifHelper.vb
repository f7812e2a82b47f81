' Decodes every frame of a multi-frame image from a stream into frozen WPF BitmapSources. Each
' frame is selected through System.Drawing, redrawn into a 32-bit premultiplied ARGB bitmap, and
' its locked pixels are copied into a BitmapSource. The frames are returned in order inside a
' GifImageData.
Imports System.Windows.Media.Imaging
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows.Media

Public MustInherit Class GifHelper
    Private Sub New()
        Throw New System.Exception()
    End Sub
    Public Shared Function GetImageData(ByVal stream As System.IO.Stream) As GifImageData

        Dim LFrames As New System.Collections.Generic.List(Of BitmapSource)

        Dim N As Image = Image.FromStream(stream)
        Dim dimension As New FrameDimension(N.FrameDimensionsList(0))
        Dim frameCount As Integer = N.GetFrameCount(dimension)

        For i As Integer = 0 To frameCount - 1
            N.SelectActiveFrame(dimension, i)

            ' Redrawing converts any source pixel format into one known 32-bit layout, so the raw
            ' copy below can use a fixed stride.
            Dim frame As New Bitmap(N.Width, N.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)

            Dim GR As Graphics = Graphics.FromImage(frame)
            GR.DrawImage(N, 0, 0, N.Width, N.Height)
            GR.Dispose()

            Dim hBitmap As System.Drawing.Bitmap = frame
            Dim bitmapData As BitmapData = hBitmap.LockBits(New Rectangle(0, 0, frame.Width, frame.Height), ImageLockMode.[ReadOnly], System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            ' Create copies Stride times Height bytes from Scan0, which is only valid while the
            ' bits are locked. That is why UnlockBits and Dispose come afterwards.
            Dim writeableBmp As BitmapSource = BitmapSource.Create(frame.Width, frame.Height, 96, 96, PixelFormats.Bgra32, BitmapPalettes.Gray256Transparent, bitmapData.Scan0, bitmapData.Stride * bitmapData.Height, bitmapData.Stride)
            frame.UnlockBits(bitmapData)
            frame.Dispose()

            ' Freezing makes each frame immutable, so it can be used from threads other than the
            ' one that built it.
            writeableBmp.Freeze()
            LFrames.Add(writeableBmp)
        Next

        N.Dispose()

        Dim GID As New GifImageData(LFrames.ToArray)
        Return GID
    End Function

End Class
Public Structure GifImageData
    Public Frames() As BitmapSource
    Friend Sub New(ByVal frames() As BitmapSource)
        Me.Frames = frames
    End Sub
    Friend Sub New(ByVal frames() As BitmapSource, ByVal framedelay As Single)
        Me.Frames = frames
    End Sub
End Structure
