' Turns serialized editor objects read from a stream into EditToRunData. Each Get*RunData method
' first checks a type tag. It then reads a common header of identifier, alpha, zoom, size,
' position and a fixed flag, followed by the fields of its own object kind in a fixed order. The
' stream must therefore sit at the tag on entry, and it ends past the object's last field. Stored
' brush records become WPF brushes through BrushDataHelper.GetBrush.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media

Public MustInherit Class ByteToRunData

    Public Shared Function GetShapeRunData(ByVal s As Stream) As EditToRunData

        ' Any tag other than the expected one throws an Exception with the message "Error" before
        ' anything else is read, so passing a line record here fails at once instead of misreading
        ' fields.
        If FileIO.ReadString(s) <> "OBJ_EditShape" Then Throw New Exception("Error")

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadBool(s)

        Dim BrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenBrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenCapStartType As Byte
        Dim PenCapEndType As Byte
        Dim PenStartLineOffset As Single
        Dim PenEndLineOffset As Single
        Dim PenDashOffset As Integer
        Dim Shape As ShapeData

        ' Cap types, line offsets, dash offset and shape data must be read in exactly this order.
        ' Here the pen thickness follows the shape data, whereas in the line record it comes
        ' before the points.
        PenCapStartType = FileIO.ReadByte(s)
        PenStartLineOffset = FileIO.ReadSingle(s)
        PenCapEndType = FileIO.ReadByte(s)
        PenEndLineOffset = FileIO.ReadSingle(s)
        PenDashOffset = FileIO.ReadInt32(s)
        Shape = FileIO.ReadShapeData(s)

        Dim PenThickness As Double = FileIO.ReadDouble(s)

        Dim B As Brush = BrushDataHelper.GetBrush(BrushObject)
        Dim Pen As Brush = BrushDataHelper.GetBrush(PenBrushObject)

        ' The point passed on is the position plus half the size. For example, position (10, 20)
        ' with size 100 x 50 gives (60, 45). The pen is built from the converted pen brush and the
        ' thickness.
        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing, B, New System.Windows.Media.Pen(Pen, PenThickness), Shape, PenCapStartType, PenCapEndType, PenStartLineOffset, PenEndLineOffset)

    End Function

    ''' <summary>
    ''' A line record has, after the header and both brush records, cap types and offsets, pen
    ''' thickness, three points and a draw-left flag. Only the pen brush is converted and passed on,
    ''' together with the points and the flag.
    ''' </summary>
    Public Shared Function GetLineRunData(ByVal s As Stream) As EditToRunData

        If FileIO.ReadString(s) <> "OBJ_EditLine" Then Throw New Exception("Error")

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadByte(s)

        Dim BrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenBrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenCapStartType As Byte
        Dim PenCapEndType As Byte
        Dim PenStartLineOffset As Single
        Dim PenEndLineOffset As Single
        Dim PenThickness As Double

        PenCapStartType = FileIO.ReadByte(s)
        PenStartLineOffset = FileIO.ReadSingle(s)
        PenCapEndType = FileIO.ReadByte(s)
        PenEndLineOffset = FileIO.ReadSingle(s)
        PenThickness = FileIO.ReadDouble(s)
        Dim LP As Point = FileIO.ReadPoint(s)
        Dim RP As Point = FileIO.ReadPoint(s)
        Dim LTP As Point = FileIO.ReadPoint(s)
        Dim DrawLeft As Boolean = FileIO.ReadBool(s)

        Dim PenBrush As Brush = BrushDataHelper.GetBrush(PenBrushObject)

        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing, New System.Windows.Media.Pen(PenBrush, PenThickness), LP, RP, LTP, DrawLeft, PenCapStartType, PenCapEndType, PenStartLineOffset, PenEndLineOffset)

    End Function

    ''' <summary>
    ''' A rectangle record holds only the header and the fill and pen brush records. The converted
    ''' pen brush is passed as a Brush, not wrapped in a Pen as in the shape record.
    ''' </summary>
    Public Shared Function GetRectRunData(ByVal s As Stream) As EditToRunData

        If FileIO.ReadString(s) <> "OBJ_EditRect" Then Throw New Exception("Error")

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadByte(s)

        Dim BrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenCapStartType As Byte
        Dim PenStartLineOffset As Single

        Dim PenBrushObject As Object = FileIO.ReadEditBrushData(s)

        Dim PenCapEndType As Byte
        Dim PenEndLineOffset As Single

        Dim B As Brush = BrushDataHelper.GetBrush(BrushObject)
        Dim Pen As Brush = BrushDataHelper.GetBrush(PenBrushObject)

        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing, B, Pen, PenCapStartType, PenCapEndType, PenStartLineOffset, PenEndLineOffset)

    End Function

    ''' <summary>
    ''' The filename is the path of the file being loaded, and exported decides whether video paths
    ''' beginning with the media folder are resolved against it.
    ''' </summary>
    Public Shared Function GetVideoRunData(ByVal s As Stream, ByVal filename As String, ByVal exported As Boolean) As EditToRunData

        If FileIO.ReadString(s) <> "OBJ_EditVideo" Then Throw New Exception("Error")

        Dim Bitmap As System.Windows.Media.Imaging.BitmapImage = Nothing

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadByte(s)

        Dim BrushObject As Object = FileIO.ReadEditBrushData(s)
        Dim PenBrushObject As Object = FileIO.ReadEditBrushData(s)
        Dim PenThickness As Double = FileIO.ReadDouble(s)

        Dim B As Brush = BrushDataHelper.GetBrush(BrushObject)
        Dim Pen As Brush = BrushDataHelper.GetBrush(PenBrushObject)

        ' The preview bitmap is optional and is preceded by a Boolean flag. When the flag is
        ' False, no bitmap data is read and Nothing is passed on.
        Dim BitmapAvailable As Boolean = FileIO.ReadBool(s)
        If BitmapAvailable Then
            Bitmap = FileIO.ReadBitmap(s)
        End If
        Dim videopath As String = FileIO.ReadString(s)
        ' For exported files only, a path starting with "media\" is joined to the loaded file's
        ' folder: C:\talk\show.dat with media\clip.mp4 gives C:\talk\media\clip.mp4. The test is
        ' case-sensitive, so "Media\" stays as stored.
        If exported AndAlso videopath.StartsWith("media\") = True Then
            videopath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(filename), videopath)
        End If

        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing, New System.Windows.Media.Pen(Pen, PenThickness), Bitmap, videopath)

    End Function

    ''' <summary>
    ''' An invisible object carries only the header, so the result has position, size, alpha and
    ''' zoom and nothing else.
    ''' </summary>
    Public Shared Function GetInvisibleRunData(ByVal s As Stream) As EditToRunData

        If FileIO.ReadString(s) <> "OBJ_EditInv" Then Throw New Exception("Error")

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadByte(s)

        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' In a text record the text color comes right after the header, and the document data after
    ''' both brush records. The result carries the document data and the text color.
    ''' </summary>
    Public Shared Function GetTextRunData(ByVal s As Stream) As EditToRunData

        If FileIO.ReadString(s) <> "OBJ_EditText" Then Throw New Exception("Error")

        Dim identifier As String = FileIO.ReadString(s)

        Dim Alpha As Double = FileIO.ReadDouble(s)
        Dim Zoom As Double = FileIO.ReadDouble(s)
        Dim Size As Size = FileIO.ReadSize(s)
        Dim Pos As Point = FileIO.ReadPoint(s)
        Dim Fixed As Boolean = FileIO.ReadByte(s)

        Dim TextColor As System.Windows.Media.Color = FileIO.ReadColor(s)

        Dim BrushObject As Object = FileIO.ReadEditBrushData(s)
        Dim PenBrushObject As Object = FileIO.ReadEditBrushData(s)
        Dim DocumentData As SPTBox.DocumentData = FileIO.ReadDocumentData(s)

        Dim B As Brush = BrushDataHelper.GetBrush(BrushObject)
        Dim Pen As Brush = BrushDataHelper.GetBrush(PenBrushObject)

        Return New EditToRunData(New Point(Pos.X + Size.Width / 2, Pos.Y + Size.Height / 2), Size, Alpha, Zoom, Nothing, Nothing, DocumentData, TextColor)

    End Function

End Class
