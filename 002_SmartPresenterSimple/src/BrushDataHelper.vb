' Converts between the program's brush descriptions and WPF brushes, and turns those descriptions
' into SVG attribute or element strings. A brush description is a Color or a LinearBrushData,
' RadialBrushData or ImageBrushData value, passed around as Object. GetBrush and GetData map these
' to and from SolidColorBrush, LinearGradientBrush, RadialGradientBrush and ImageBrush.
' GetSVGBrushString hands gradient and image data to their own GetSVGString methods. Every member
' is shared.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public MustInherit Class BrushDataHelper

    ''' <summary>
    ''' Orders gradient stops by ascending Offset, for use as a sort comparison; stops with equal
    ''' offsets compare as 0.
    ''' </summary>
    Public Shared Function compareStops(v1 As GradientStop, v2 As GradientStop) As Integer
        Return v1.Offset.CompareTo(v2.Offset)
    End Function

    ''' <summary>
    ''' Private and throwing, so together with MustInherit no instance can be created and only the
    ''' shared members are usable.
    ''' </summary>
    Private Sub New()
        Throw New System.Exception()
    End Sub


    ''' <summary>
    ''' Defaults to embedding images with an empty directory, so image data is inlined rather than
    ''' written to disk on this path.
    ''' </summary>
    Public Shared Function GetSVGBrushString(prop As String, data As Object, rect As Rect, _
                                       t As String, premultiply As String, id As String) As String()
        Return GetSVGBrushString(prop, data, rect, t, premultiply, id, True, "")
    End Function
    ''' <summary>
    ''' Solid colors, and Nothing (treated as fully transparent black), yield three strings: s1 left
    ''' as Nothing, s2 setting prop and prop-opacity, and s3 setting fill and fill-opacity. Alpha is
    ''' scaled to 0..1, so A=128 gives 128/255, about 0.502. Gradient and image data return whatever
    ''' their own GetSVGString produces. Any other type returns three Nothing entries.
    ''' </summary>
    Public Shared Function GetSVGBrushString(prop As String, data As Object, rect As Rect, _
                                   t As String, premultiply As String, id As String, embedImages As Boolean, currentdirectory As String) As String()
        Dim s1 As String = Nothing
        Dim s2 As String = Nothing
        Dim s3 As String = Nothing
        If data Is Nothing Then
            Dim c = CType(data, Color)
            s2 = " " & prop & "='rgb(" & 0 & "," & 0 & "," & 0 & ")' " & prop & "-opacity='" & 0 & "'"
            s3 = " fill='rgb(" & 0 & "," & 0 & "," & 0 & ")' fill-opacity='" & 0 & "'"
        ElseIf TypeOf data Is Color Then
            Dim c = CType(data, Color)
            s2 = " " & prop & "='rgb(" & c.R & "," & c.G & "," & c.B & ")' " & prop & "-opacity='" & c.A / 255 & "'"
            s3 = " fill='rgb(" & c.R & "," & c.G & "," & c.B & ")' fill-opacity='" & c.A / 255 & "'"
        ElseIf TypeOf data Is LinearBrushData Then
            Dim d = CType(data, LinearBrushData)
            Return d.GetSVGString(prop, t, id)
        ElseIf TypeOf data Is RadialBrushData Then
            Dim d = CType(data, RadialBrushData)
            ' premultiply arrives as text and must be a value CBool accepts, such as "True" or
            ' "False", or the conversion throws.
            Return d.GetSVGString(prop, t, CBool(premultiply), id)
        ElseIf TypeOf data Is ImageBrushData Then
            Dim d = CType(data, ImageBrushData)
            Return d.GetSVGString(prop, rect, id, embedImages, currentdirectory)
        End If
        Return {s1, s2, s3}
    End Function

    ''' <summary>
    ''' Inverse of GetData: builds a WPF brush from a brush description, or returns Nothing for any
    ''' other type.
    ''' </summary>
    Public Shared Function GetBrush(data As Object) As Brush
        If TypeOf data Is Color Then
            Dim c = CType(data, Color)
            Return New SolidColorBrush(c)
        ElseIf TypeOf data Is LinearBrushData Then
            Dim d = CType(data, LinearBrushData)
            Return d.GetBrush
        ElseIf TypeOf data Is RadialBrushData Then
            Dim d = CType(data, RadialBrushData)
            Return d.GetBrush
        ElseIf TypeOf data Is ImageBrushData Then
            Dim d = CType(data, ImageBrushData)
            Dim brush = New ImageBrush(d.GetEditedImage)
            ' Opacity is stored as a percentage, so 100 becomes 1.0 and 50 becomes 0.5.
            brush.Opacity = CType(data, ImageBrushData).Opacity / 100
            Return brush
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Image brushes come back with the constructor's default filter values (opacity 100), so the
    ''' brush's own opacity is not carried over. Their ImageSource must be a BitmapSource or the
    ''' cast throws.
    ''' </summary>
    Public Shared Function GetData(brush As Brush) As Object
        If TypeOf brush Is SolidColorBrush Then
            Return CType(brush, SolidColorBrush).Color
        ElseIf TypeOf brush Is LinearGradientBrush Then
            Dim lb = CType(brush, LinearGradientBrush)
            ' Linear brushes are reduced to their stops plus an angle derived from the start and
            ' end points.
            Dim value = New LinearBrushData(lb.GradientStops, LinearBrushData.GetAngleFrombrush(lb.StartPoint, lb.EndPoint))
            Return value
        ElseIf TypeOf brush Is RadialGradientBrush Then
            Dim rb = CType(brush, RadialGradientBrush)
            Dim value = New RadialBrushData(rb.GradientStops, rb.GradientOrigin)
            Return value
        ElseIf TypeOf brush Is ImageBrush Then
            Dim value = New ImageBrushData(CType(CType(brush, ImageBrush).ImageSource, BitmapSource))
            Return value
        Else
            Return Nothing
        End If
    End Function
End Class
