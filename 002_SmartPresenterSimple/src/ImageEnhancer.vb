' Recolours a bitmap and adjusts its contrast and brightness by working on a raw
' four-bytes-per-pixel buffer. The BitmapSource overload copies the pixels into a BitData, runs
' the BitData overload on it in place, and rebuilds a Bgra32 bitmap from the same bytes. The
' thresholds on colorBrightness and contrast decide whether tint, contrast, or both are applied.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

Public Class ImageEnhancer
    Public Shared Function EnhanceImage(ByVal bit As BitmapSource, ByVal color As Color, ByVal colorBrightness As Single, ByVal contrast As Single, ByVal Brightness As Single) As BitmapSource
        ' Four bytes per pixel, so a 10x5 image needs 200 bytes; the copy below uses a stride of
        ' PixelWidth*4 to match.
        Dim data As Byte() = New Byte(bit.PixelWidth * bit.PixelHeight * 4 - 1) {}
        bit.CopyPixels(New Int32Rect(0, 0, bit.PixelWidth, bit.PixelHeight), data, bit.PixelWidth * 4, 0)
        Dim bmpData As New BitData(data, bit.PixelWidth, bit.PixelHeight)
        bmpData = EnhanceImage(bmpData, color, colorBrightness, contrast, Brightness)
        ' The result is always written as Bgra32 at 96 DPI, whatever the source's format or DPI.
        Dim Destination As BitmapSource = BitmapSource.Create(bmpData.Width, bmpData.Height, 96, 96, PixelFormats.Bgra32, BitmapPalettes.Halftone252Transparent, bmpData.Data, bit.PixelWidth * 4)
        Return Destination
    End Function

    Public Shared Function EnhanceImage(ByVal data As BitData, ByVal color As Color, ByVal colorBrightness As Single, ByVal contrast As Single, ByVal Brightness As Single) As BitData
        Dim r1, g1, b1, r, g, b, a As Single
        Dim luma As Single
        Dim samples As Single
        r1 = color.R
        g1 = color.G
        b1 = color.B

        ' 255*255*3 = 195075, so a white pixel tinted with white gives luma equal to
        ' colorBrightness before clamping.
        samples = 65025.0F * 3.0F

        Dim pos As Integer = 0
        ' A negative contrast is treated as 0, which flattens every channel to the brightness
        ' level.
        Dim contr As Single = Math.Max(contrast, 0.0F)
        ' Brightness 0 gives 0.5, the mid point the contrast step pivots around, so contrast 1 and
        ' Brightness 0 leave channels unchanged.
        Dim bright As Single = CSng(0.5 + Brightness)
        ' Both at most 2 applies tint then contrast; otherwise contrast alone when contrast is at
        ' most 2, tint alone when only colorBrightness is, and nothing when both exceed 2.
        If colorBrightness <= 2 AndAlso contrast <= 2 Then


            For y As Integer = 0 To data.Height - 1
                For x As Integer = 0 To data.Width - 1

                    a = data.Data(pos + 3)
                    r = data.Data(pos + 2)
                    g = data.Data(pos + 1)
                    b = data.Data(pos + 0)

                    ' With colour (255,0,0), a pixel with r=255 and colorBrightness 1 gives
                    ' 65025/195075, so luma is about 0.33.
                    luma = r * r1 + g * g1 + b * b1
                    luma *= colorBrightness / samples
                    If luma > 1.0F Then luma = 1.0F
                    If luma < 0.0F Then luma = 0.0F

                    r = r1 * luma
                    g = g1 * luma
                    b = b1 * luma

                    ' Dividing by alpha scales channels to roughly 0..1; r=255, a=255 gives 1.0,
                    ' which contrast 1 and bright 0.5 keep at 1.0.
                    If a = 0 Then ' Premultiplied alpha -> Nonpremultiplied alpha
                        r = 0.0F
                        g = 0.0F
                        b = 0.0F
                    Else
                        r /= a
                        g /= a
                        b /= a
                    End If

                    'contrast
                    r = (r - 0.5F) * contr + bright
                    g = (g - 0.5F) * contr + bright
                    b = (b - 0.5F) * contr + bright

                    ' Multiplying by alpha returns the value to the 0..255 byte range before
                    ' clamping.
                    r *= a
                    g *= a
                    b *= a

                    'clamping
                    If r > 255 Then r = 255
                    If g > 255 Then g = 255
                    If b > 255 Then b = 255
                    If r < 0 Then r = 0
                    If g < 0 Then g = 0
                    If b < 0 Then b = 0

                    'backbuffer
                    data.Data(pos + 2) = CByte(r)
                    data.Data(pos + 1) = CByte(g)
                    data.Data(pos + 0) = CByte(b)

                    'advance
                    pos += 4

                Next
            Next

        Else
            ' Reached when colorBrightness exceeds 2, so the tint step is skipped and only
            ' contrast is applied.
            If contrast <= 2 Then


                For y As Integer = 0 To data.Height - 1
                    For x As Integer = 0 To data.Width - 1

                        a = data.Data(pos + 3)
                        r = data.Data(pos + 2)
                        g = data.Data(pos + 1)
                        b = data.Data(pos + 0)

                        If a = 0 Then ' Premultiplied alpha -> Nonpremultiplied alpha
                            r = 0.0F
                            g = 0.0F
                            b = 0.0F
                        Else
                            r /= a
                            g /= a
                            b /= a
                        End If

                        'contrast
                        r = (r - 0.5F) * contr + bright
                        g = (g - 0.5F) * contr + bright
                        b = (b - 0.5F) * contr + bright

                        r *= a
                        g *= a
                        b *= a

                        'clamping
                        If r > 255 Then r = 255
                        If g > 255 Then g = 255
                        If b > 255 Then b = 255
                        If r < 0 Then r = 0
                        If g < 0 Then g = 0
                        If b < 0 Then b = 0

                        'backbuffer
                        data.Data(pos + 2) = CByte(r)
                        data.Data(pos + 1) = CByte(g)
                        data.Data(pos + 0) = CByte(b)

                        'advance
                        pos += 4

                    Next
                Next

            Else
                ' Contrast exceeds 2 here, so only the tint is applied, without reading or
                ' dividing by alpha.
                If colorBrightness <= 2 Then


                    For y As Integer = 0 To data.Height - 1
                        For x As Integer = 0 To data.Width - 1


                            r = data.Data(pos + 2)
                            g = data.Data(pos + 1)
                            b = data.Data(pos + 0)


                            luma = r * r1 + g * g1 + b * b1
                            luma *= colorBrightness / samples
                            If luma > 1.0F Then luma = 1.0F
                            If luma < 0.0F Then luma = 0.0F

                            ' luma is clamped to 1, so each product stays within 0..255 and CByte
                            ' cannot overflow.
                            data.Data(pos + 2) = CByte(r1 * luma)
                            data.Data(pos + 1) = CByte(g1 * luma)
                            data.Data(pos + 0) = CByte(b1 * luma)


                            'advance
                            pos += 4

                        Next
                    Next

                End If
            End If
        End If

        ' The same array that came in has been changed in place.
        Return data
    End Function
End Class
''' <summary>
''' Holds a pixel buffer in B, G, R, A byte order with rows of Width*4 bytes, as EnhanceImage reads
''' it.
''' </summary>
Public Structure BitData
    Public Data As Byte()
    Public Width As Integer
    Public Height As Integer

    Public Sub New(ByVal data As Byte(), ByVal width As Integer, ByVal height As Integer)
        Me.Width = width
        Me.Height = height
        Me.Data = data
    End Sub
End Structure
