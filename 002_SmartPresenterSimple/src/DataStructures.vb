' Value types holding editable appearance settings: an image brush with its source and filter
' values, a background, and a stroke style. ImageBrushData keeps the source image beside an
' optional edited copy and produces a WPF ImageBrush or SVG image markup from whichever is
' current. BackgroundData writes and reads itself through FileIO field by field, including its
' nested image brush data. The equality operators compare settings first and use
' Utility.BitmapSourceEquals only when the two sources are different objects.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Structure ImageBrushData

    ''' <summary>
    ''' The source image, fixed after construction; EditedImage, when set, is used in its place for
    ''' display and export.
    ''' </summary>
    Public ReadOnly OriginalImage As BitmapSource
    Public EditedImage As BitmapSource

    'filters
    Public ReadOnly Brightness As SByte
    Public ReadOnly Contrast As Byte
    Public ReadOnly Color As Color
    Public ReadOnly Luminance As Byte
    Public ReadOnly Opacity As Byte

#Region "Constructors"
    ''' <summary>
    ''' Sets opacity 100 percent, luminance 255, brightness 0 and contrast 200; Color and
    ''' EditedImage stay at their default values.
    ''' </summary>
    Public Sub New(original As BitmapSource)
        OriginalImage = original
        Opacity = 100
        Luminance = 255
        Brightness = 0
        Contrast = 200
    End Sub

    Public Sub New(original As BitmapSource, edited As BitmapSource, opacity As Byte, color As Color, luminance As Byte, brightness As SByte, contrast As Byte)
        OriginalImage = original
        EditedImage = edited
        Me.Opacity = opacity
        Me.Color = color
        Me.Luminance = luminance
        Me.Brightness = brightness
        Me.Contrast = contrast
    End Sub

#End Region

    ''' <summary>
    ''' Prefers the edited image; otherwise returns a clone of the original, so changes to the
    ''' result do not reach the stored source. Returns Nothing when neither image is set.
    ''' </summary>
    Public Function GetEditedImage() As BitmapSource
        If EditedImage IsNot Nothing Then
            Return EditedImage
        ElseIf OriginalImage IsNot Nothing Then
            Return OriginalImage.Clone
        End If
        Return Nothing
    End Function

    Public Function GetBrush() As ImageBrush
        ' Opacity is a percentage, so 100 maps to 1.0.
        Dim ib As New ImageBrush With {.ImageSource = GetEditedImage, .Opacity = Opacity / 100}
        Return ib
    End Function

    ''' <summary>
    ''' Two values without an original image are never equal, not even a value compared with itself.
    ''' Filter settings are compared first, and the same image object counts as equal without
    ''' further checks. EditedImage is not compared. The only difference from = is the third
    ''' argument passed to BitmapSourceEquals: True here, False there.
    ''' </summary>
    Public Shared Function BrushEquals(obj1 As ImageBrushData, obj2 As ImageBrushData) As Boolean
        If obj1.OriginalImage Is Nothing OrElse obj2.OriginalImage Is Nothing Then
            Return False
        ElseIf obj1.Opacity <> obj2.Opacity Then
            Return False
        ElseIf obj1.Contrast <> obj2.Contrast Then
            Return False
        ElseIf obj1.Brightness <> obj2.Brightness Then
            Return False
        ElseIf obj1.Luminance <> obj2.Luminance Then
            Return False
        ElseIf obj1.Color <> obj2.Color Then
            Return False
        ElseIf ReferenceEquals(obj1.OriginalImage, obj2.OriginalImage) Then
            Return True
        ElseIf Not Utility.BitmapSourceEquals(obj1.OriginalImage, obj2.OriginalImage, True) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Operator =(obj1 As ImageBrushData, obj2 As ImageBrushData) As Boolean
        If obj1.OriginalImage Is Nothing OrElse obj2.OriginalImage Is Nothing Then
            Return False
        ElseIf obj1.Opacity <> obj2.Opacity Then
            Return False
        ElseIf obj1.Contrast <> obj2.Contrast Then
            Return False
        ElseIf obj1.Brightness <> obj2.Brightness Then
            Return False
        ElseIf obj1.Luminance <> obj2.Luminance Then
            Return False
        ElseIf obj1.Color <> obj2.Color Then
            Return False
        ElseIf ReferenceEquals(obj1.OriginalImage, obj2.OriginalImage) Then
            Return True
        ElseIf Not Utility.BitmapSourceEquals(obj1.OriginalImage, obj2.OriginalImage, False) Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Plain negation of =, so it returns True whenever either original image is Nothing.
    ''' </summary>
    Public Shared Operator <>(obj1 As ImageBrushData, obj2 As ImageBrushData) As Boolean
        Return Not obj1 = obj2
    End Operator

    ''' <summary>
    ''' Returns two strings: an empty s1 and an SVG image element stretched over rect
    ''' (preserveAspectRatio none), clipped by the clip path whose id equals the id argument. With
    ''' embedImages, the PNG is inlined as a base64 data URI. Otherwise it is saved as
    ''' htmlimgs\img&lt;id&gt;.png under currentdirectory and linked by that relative path, so two
    ''' images sharing an id overwrite the same file.
    ''' </summary>
    Public Function GetSVGString(prop As String, rect As Rect, id As String, embedImages As Boolean, currentdirectory As String) As String()
        Dim b = GetEditedImage()
        Dim s1 As String = ""
        Dim s2 As String

        If embedImages Then
            s2 = "<image xlink:href='data:image/png;base64," & Utility.ImageToBase64String(b) & _
      "' x='" & rect.Left & "' y='" & rect.Top & "' width='" & rect.Width & "' height='" & rect.Height & _
      "' clip-path='url(#" & id & ") ' preserveAspectRatio='none'/>"
        Else
            Utility.SaveImagePng(currentdirectory & "\htmlimgs\img" & id & ".png", b)
            s2 = "<image xlink:href='htmlimgs/img" & id & ".png" & _
      "' x='" & rect.Left & "' y='" & rect.Top & "' width='" & rect.Width & "' height='" & rect.Height & _
      "' clip-path='url(#" & id & ") ' preserveAspectRatio='none'/>"
        End If

        Return {s1, s2}
    End Function


End Structure


''' <summary>
''' Background settings: two colors with a UseRadial switch, an image brush with a size ratio, and a
''' transform flag.
''' </summary>
Public Structure BackgroundData

    Public UseRadial As Boolean
    Public ImageBrushData As ImageBrushData
    Public BackColor1 As Color
    Public BackColor2 As Color
    Public ApplyFullTransform As Boolean
    Public ImageSizeRatio As Double

    Public Sub New(imageBrushData As ImageBrushData, useRadial As Boolean, backColor1 As Color, backColor2 As Color, applyFullTransform As Boolean, imageSizeRatio As Double)
        Me.ImageBrushData = imageBrushData
        Me.BackColor1 = backColor1
        Me.BackColor2 = backColor2
        Me.UseRadial = useRadial
        Me.ImageSizeRatio = imageSizeRatio
        Me.ApplyFullTransform = applyFullTransform
    End Sub

    ''' <summary>
    ''' Reads fields in exactly the order WriteBackgroundData writes them: two booleans, two colors,
    ''' a double, then brush data. Changing either method alone breaks reading of saved streams. The
    ''' brush data read must convert to ImageBrushData.
    ''' </summary>
    Public Shared Function ReadBackgroundData(s As System.IO.Stream) As BackgroundData
        Dim bd As New BackgroundData
        bd.UseRadial = FileIO.ReadBool(s)
        bd.ApplyFullTransform = FileIO.ReadBool(s)
        bd.BackColor1 = FileIO.ReadColor(s)
        bd.BackColor2 = FileIO.ReadColor(s)
        bd.ImageSizeRatio = FileIO.ReadDouble(s)
        bd.ImageBrushData = CType(FileIO.ReadEditBrushData(s), ImageBrushData)
        Return bd
    End Function

    ''' <summary>
    ''' Always returns Nothing, so callers gain nothing from the result.
    ''' </summary>
    Public Function WriteBackgroundData(s As System.IO.Stream) As Object
        FileIO.WriteBool(s, UseRadial)
        FileIO.WriteBool(s, ApplyFullTransform)
        FileIO.WriteColor(s, BackColor1)
        FileIO.WriteColor(s, BackColor2)
        FileIO.WriteDouble(s, ImageSizeRatio)
        FileIO.WriteEditBrushData(s, ImageBrushData)
        Return Nothing
    End Function

End Structure

Public Structure StrokeStyleData
    Public Thickness As Double
    Public StartCapSize As Double
    Public EndCapSize As Double
    Public StartCap As CapType
    Public EndCap As CapType
    Public IsClosedPath As Boolean
    ''' <summary>
    ''' Not set by the constructor and ignored by the equality operators.
    ''' </summary>
    Public LastCahngedProperty As String

    ''' <summary>
    ''' Never assigned, so it holds the structure's default field values.
    ''' </summary>
    Public Shared ReadOnly Empty As StrokeStyleData

    Public Sub New(thickness As Double, startCap As CapType, startCapSize As Double, endCap As CapType, endCapSize As Double, isClosedPath As Boolean)
        Me.Thickness = thickness
        Me.StartCap = startCap
        Me.StartCapSize = startCapSize
        Me.EndCap = endCap
        Me.EndCapSize = endCapSize
        Me.IsClosedPath = isClosedPath
    End Sub

    ''' <summary>
    ''' Equal when thickness, both caps, both cap sizes and the closed-path flag all match. Doubles
    ''' are compared exactly, so even tiny differences make two styles unequal.
    ''' </summary>
    Public Shared Operator =(s1 As StrokeStyleData, s2 As StrokeStyleData) As Boolean
        Return Not (s1.Thickness <> s2.Thickness OrElse s1.StartCap <> s2.StartCap OrElse s1.StartCapSize <> s2.StartCapSize OrElse s1.EndCap <> s2.EndCap OrElse s1.EndCapSize <> s2.EndCapSize OrElse s1.IsClosedPath <> s2.IsClosedPath)
    End Operator

    Public Shared Operator <>(s1 As StrokeStyleData, s2 As StrokeStyleData) As Boolean
        Return Not s1 = s2
    End Operator

End Structure
