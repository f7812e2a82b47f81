' Serializes presentation data to and from a stream as a flat sequence of fixed-width fields, with
' no tags or headers except a one-byte state tag on brush values. Because of this, every Read
' method must be called in exactly the same order as its matching Write method. Helpers for
' primitive values (Int32, Double, Bool, Byte, Color, Size, Point, Rect) are combined into writers
' for shapes, animation frames, gradients, brushes and formatted text documents. Variable-length
' data such as strings and PNG images share one length-prefixed layout: a 4-byte Int32 count
' followed by that many bytes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Timers

Public Class FileIO

    ''' <summary>
    ''' Shared, mutable format name taken from WPF's DataFormats.XamlPackage constant.
    ''' </summary>
    Public Shared dataFormat As String = DataFormats.XamlPackage

#Region "Mount data"

    ''' <summary>
    ''' Writes a length-prefixed blob: the 4-byte Int32 length in the native byte order BitConverter
    ''' produces, then the bytes. An empty array produces just four zero bytes, which ReadMountData
    ''' turns back into an empty array. Flush only runs when a payload was written.
    ''' </summary>
    Public Shared Sub WriteMountData(ByVal stream As Stream, ByVal data() As Byte)
        stream.Write(BitConverter.GetBytes(data.Length), 0, 4) 'MountData lenght
        If data.Length > 0 Then
            stream.Write(data, 0, data.Length) 'MountData
            stream.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Reads the layout written by WriteMountData, and a length of zero or less yields an empty
    ''' array. On seekable streams the declared length is checked against the bytes left before
    ''' allocating, so a corrupt prefix such as 2,000,000,000 raises EndOfStreamException instead of
    ''' a huge allocation. Non-seekable streams are read in bounded chunks, so memory grows only as
    ''' data actually arrives.
    ''' </summary>
    Public Shared Function ReadMountData(ByVal stream As Stream) As Byte()
        ' The buffer starts as zeros, so bytes the read does not fill stay zero; at end of stream
        ' the length decodes as 0 and an empty array is returned.
        Dim mountlenghtB() As Byte = {0, 0, 0, 0}
        stream.Read(mountlenghtB, 0, 4)
        Dim mountlenght As Integer = BitConverter.ToInt32(mountlenghtB, 0)
        If mountlenght > 0 Then
            If stream.CanSeek Then
                If mountlenght > stream.Length - stream.Position Then Throw New EndOfStreamException()
                ' The prefix buffer is reused as the payload buffer; ReDim to length minus one
                ' gives exactly mountlenght elements.
                ReDim mountlenghtB(mountlenght - 1)
                stream.Read(mountlenghtB, 0, mountlenght)
            Else
                mountlenghtB = ReadChunked(stream, mountlenght)
            End If
        Else
            ' ReDim to -1 makes a zero-length array rather than Nothing, so callers can test
            ' Length directly.
            ReDim mountlenghtB(-1)
        End If
        Return mountlenghtB
    End Function

    Private Shared Function ReadChunked(ByVal stream As Stream, ByVal count As Integer) As Byte()
        ' The scratch buffer is capped at 81920 bytes, so a 200000-byte request takes at least
        ' three reads (81920, 81920, 36160), each appended to the MemoryStream.
        Dim chunk(Math.Min(count, 81920) - 1) As Byte
        Using memory As New MemoryStream
            Dim remaining As Integer = count
            While remaining > 0
                Dim read As Integer = stream.Read(chunk, 0, Math.Min(remaining, chunk.Length))
                ' A Read returning 0 means the stream ended before count bytes arrived.
                If read <= 0 Then Throw New EndOfStreamException()
                memory.Write(chunk, 0, read)
                remaining -= read
            End While
            Return memory.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' List variant of the writer: inserts the 4-byte length at currentIndex and the payload right
    ''' after it, shifting any existing bytes from currentIndex onward to the right by data.Length +
    ''' 4. The next item therefore starts at currentIndex + 4 + data.Length.
    ''' </summary>
    Public Shared Sub WriteMountData(ByVal list As List(Of Byte), ByVal data() As Byte, ByVal currentIndex As Integer)
        list.InsertRange(currentIndex, BitConverter.GetBytes(data.Length)) 'MountData lenght
        list.InsertRange(currentIndex + 4, data) 'MountData
    End Sub

    ''' <summary>
    ''' Reads a blob at currentIndex without moving any index; the payload spans currentIndex + 4
    ''' through currentIndex + 3 + length. GetRange throws ArgumentException when the declared
    ''' length runs past the end of the list, and a non-positive length yields an empty array.
    ''' </summary>
    Public Shared Function ReadMountData(ByVal list As List(Of Byte), ByVal currentIndex As Integer) As Byte()
        Dim mountlenght As Integer = BitConverter.ToInt32(list.GetRange(currentIndex, 4).ToArray, 0)
        If mountlenght > 0 Then
            Return list.GetRange(currentIndex + 4, mountlenght).ToArray
        Else
            Dim data(-1) As Byte
            Return data
        End If
    End Function

    ''' <summary>
    ''' Array variant: copies the four prefix bytes by hand, then checks the declared length against
    ''' the bytes after the prefix. For a 10-byte array and currentIndex 2, at most 10 - 2 - 4 = 4
    ''' payload bytes are accepted; a larger length throws ArgumentException.
    ''' </summary>
    Public Shared Function ReadMountData(ByVal list() As Byte, ByVal currentIndex As Integer) As Byte()
        Dim mountlenghtB(3) As Byte
        mountlenghtB(0) = list(currentIndex + 0)
        mountlenghtB(1) = list(currentIndex + 1)
        mountlenghtB(2) = list(currentIndex + 2)
        mountlenghtB(3) = list(currentIndex + 3)
        Dim mountlenght As Integer = BitConverter.ToInt32(mountlenghtB, 0)
        If mountlenght > 0 Then
            If mountlenght > list.Length - currentIndex - 4 Then Throw New ArgumentException()
            Dim data(mountlenght - 1) As Byte
            Array.Copy(list, currentIndex + 4, data, 0, mountlenght)
            Return data
        Else
            Dim data(-1) As Byte
            Return data
        End If
    End Function

#End Region

#Region "String data"

    ''' <summary>
    ''' Encodes as UTF-16 little-endian through Encoding.Unicode, two bytes per UTF-16 code unit,
    ''' with no byte-order mark. In Visual Basic both an empty string and Nothing compare equal to
    ''' "", so either returns an empty array.
    ''' </summary>
    Public Shared Function StringToBytes(ByVal str As String) As Byte()
        If str = "" Then Return {}

        Return System.Text.Encoding.Unicode.GetBytes(str)
    End Function

    ''' <summary>
    ''' Inverse of StringToBytes; Nothing or an empty array both give "", so a string written as
    ''' Nothing comes back as "" rather than Nothing.
    ''' </summary>
    Public Shared Function BytesToString(ByVal B() As Byte) As String
        If B Is Nothing OrElse B.Length = 0 Then Return ""

        Return System.Text.Encoding.Unicode.GetString(B)
    End Function

    ''' <summary>
    ''' The length prefix counts bytes, not characters: "abc" is stored as the Int32 6 followed by
    ''' six bytes.
    ''' </summary>
    Public Shared Sub WriteString(ByVal stream As Stream, ByVal value As String)

        'Get data
        Dim data() As Byte = StringToBytes(value)

        'Write data
        WriteMountData(stream, data)
    End Sub

    Public Shared Function ReadString(ByVal stream As Stream) As String
        Dim data() As Byte = ReadMountData(stream)
        Return BytesToString(data)
    End Function

#End Region

#Region "Boolean data"

    ''' <summary>
    ''' Uses one byte. CByte(True) is 255 in Visual Basic and CByte(False) is 0, so a stored True
    ''' reads back through the &gt; 0 test in ReadBool.
    ''' </summary>
    Public Shared Sub WriteBool(ByVal s As Stream, ByVal c As Boolean)
        s.WriteByte(CByte(c)) 'Bool
    End Sub

    Public Shared Function ReadBool(ByVal s As Stream) As Boolean
        ' Any nonzero byte reads as True, while the -1 that ReadByte returns at end of stream
        ' reads as False.
        Return s.ReadByte > 0
    End Function

#End Region

#Region "Color data"

    ''' <summary>
    ''' Stores four bytes in B, G, R, A order, so ReadColor has to reverse the mapping when it calls
    ''' Color.FromArgb, which takes alpha first.
    ''' </summary>
    Public Shared Sub WriteColor(ByVal s As Stream, ByVal c As Color)
        Dim data(3) As Byte
        'Color
        data(0) = c.B
        data(1) = c.G
        data(2) = c.R
        data(3) = c.A
        s.Write(data, 0, 4)
    End Sub

    Public Shared Function ReadColor(ByVal s As Stream) As Color
        Dim data(3) As Byte
        s.Read(data, 0, 4)
        ' Alpha comes from the last byte: for stored bytes 0, 128, 255, 200 the result is A=200,
        ' R=255, G=128, B=0.
        Return Color.FromArgb(data(3), data(2), data(1), data(0))
    End Function

#End Region

#Region "Size data"

    ''' <summary>
    ''' Writes sixteen bytes, with the 8-byte double Width at offset 0 and Height at offset 8; both
    ''' are copied pairwise in one loop because both BitConverter arrays are eight bytes long.
    ''' </summary>
    Public Shared Sub WriteSize(ByVal s As Stream, ByVal c As Size)
        Dim Data(15) As Byte

        Dim width() As Byte = BitConverter.GetBytes(c.Width)
        Dim height() As Byte = BitConverter.GetBytes(c.Height)

        For i As Integer = 0 To 7 Step 1
            Data(i) = width(i)
            Data(i + 8) = height(i)
        Next
        s.Write(Data, 0, Data.Length)
    End Sub

    ''' <summary>
    ''' Decodes the two doubles from the offsets WriteSize used. The WPF Size constructor rejects
    ''' negative dimensions, so a corrupt record can throw here.
    ''' </summary>
    Public Shared Function ReadSize(ByVal s As Stream) As Size
        Dim Data(15) As Byte
        s.Read(Data, 0, 16)

        'Get params
        Dim width As Double = BitConverter.ToDouble(Data, 0)
        Dim height As Double = BitConverter.ToDouble(Data, 8)

        Dim sz As New Size(width, height)
        Return sz
    End Function

#End Region

#Region "Single data"

    ''' <summary>
    ''' Four-byte IEEE single in native byte order.
    ''' </summary>
    Public Shared Sub WriteSingle(ByVal s As Stream, ByVal c As Single)
        Dim bs() As Byte = BitConverter.GetBytes(c)
        s.Write(bs, 0, 4)
    End Sub

    Public Shared Function ReadSingle(ByVal s As Stream) As Single
        Dim bs(4) As Byte
        s.Read(bs, 0, 4)
        Return BitConverter.ToSingle(bs, 0)
    End Function

#End Region

#Region "Byte data"

    Public Shared Sub WriteByte(ByVal s As Stream, ByVal value As Byte)
        s.WriteByte(value)
    End Sub

    Public Shared Function ReadByte(ByVal s As Stream) As Byte
        Return s.ReadByte()
    End Function

#End Region

#Region "ShapeData Data"

    ''' <summary>
    ''' Layout is one IsClosed byte, an Int32 node count, then for each node three 16-byte points
    ''' (Point, PrePoint, PostPoint) and one NodeType byte, so each node takes 49 bytes.
    ''' </summary>
    Public Shared Sub WriteShapeData(ByVal s As Stream, ByVal value As ShapeData)
        s.WriteByte(CByte(value.IsClosed)) 'IsClosed
        WriteInt32(s, value.PathNodes.Count) 'PathNodes Count
        For i As Integer = 0 To value.PathNodes.Count - 1 Step 1
            WritePoint(s, value.PathNodes(i).Point) 'Point
            WritePoint(s, value.PathNodes(i).PrePoint) 'PrePoint
            WritePoint(s, value.PathNodes(i).PostPoint) 'PostPoint
            WriteByte(s, value.PathNodes(i).NodeType) 'NodeType
        Next
    End Sub

    Public Shared Function ReadShapeData(ByVal s As Stream) As ShapeData

        Dim value As ShapeData = New ShapeData(s.ReadByte) 'IsClosed
        ' The node list is replaced after construction, so the result holds only the nodes read
        ' below.
        value.PathNodes = New List(Of PathNode)

        Dim count As Integer = ReadInt32(s) 'PathNodes Count
        For i As Integer = 0 To count - 1 Step 1
            ' Visual Basic evaluates arguments left to right, so the three ReadPoint calls consume
            ' Point, PrePoint and PostPoint in the order they were written, and the NodeType byte
            ' comes last.
            value.PathNodes.Add(New PathNode(ReadPoint(s), ReadPoint(s), ReadPoint(s), ReadByte(s))) 'Point  | PrePoint  | PostPoint  | NodeType
        Next

        Return value
    End Function

#End Region

#Region "Int32 data"

    Public Shared Sub WriteInt32(ByVal s As Stream, ByVal int As Integer)
        s.Write(BitConverter.GetBytes(int), 0, 4)
    End Sub

    Public Shared Function ReadInt32(ByVal s As Stream) As Integer
        ' Zero-filled so that bytes the stream does not supply decode as zero.
        Dim bs() As Byte = {0, 0, 0, 0}
        s.Read(bs, 0, 4)
        Return BitConverter.ToInt32(bs, 0)
    End Function

#End Region

#Region "Double data"

    Public Shared Sub WriteDouble(ByVal s As Stream, ByVal c As Double)
        s.Write(BitConverter.GetBytes(c), 0, 8)
    End Sub

    Public Shared Function ReadDouble(ByVal s As Stream) As Double
        Dim bs(7) As Byte
        s.Read(bs, 0, 8)
        Return BitConverter.ToDouble(bs, 0)
    End Function

#End Region

#Region "Point data"

    ''' <summary>
    ''' Writes X then Y, 16 bytes; ReadPoint relies on left-to-right argument evaluation to read
    ''' them back in that order.
    ''' </summary>
    Public Shared Sub WritePoint(ByVal s As Stream, ByVal c As Point)
        WriteDouble(s, c.X)
        WriteDouble(s, c.Y)
    End Sub

    Public Shared Function ReadPoint(ByVal s As Stream) As Point
        Dim p As New Point(ReadDouble(s), ReadDouble(s))
        Return p
    End Function

#End Region

#Region "Rect data"

    ''' <summary>
    ''' Writes 32 bytes: X, Y, Width and Height as doubles. The WPF Rect constructor rejects a
    ''' negative width or height, so ReadRect can throw on corrupt data.
    ''' </summary>
    Public Shared Sub WriteRect(ByVal s As Stream, ByVal value As Rect)
        WriteDouble(s, value.X) 'X
        WriteDouble(s, value.Y) 'Y
        WriteDouble(s, value.Width) 'Width
        WriteDouble(s, value.Height) 'Height
    End Sub

    Public Shared Function ReadRect(ByVal s As Stream) As Rect
        Dim r As New Rect(ReadDouble(s), ReadDouble(s), ReadDouble(s), ReadDouble(s))
        Return r
    End Function

#End Region

#Region "Bitmap data"

    ''' <summary>
    ''' Encodes the bitmap as PNG in memory and writes it as a length-prefixed blob. A missing
    ''' bitmap is written as a bare zero length, the same four bytes WriteMountData emits for an
    ''' empty array, so ReadBitmap returns Nothing for it.
    ''' </summary>
    Public Shared Sub WriteBitmap(ByVal stream As Stream, ByVal bitmap As BitmapSource)
        If bitmap Is Nothing Then
            WriteInt32(stream, 0) 'BitmapSource data length
            Exit Sub
        End If

        'Read data
        Dim encoder As New PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(bitmap))
        Dim memory As New MemoryStream
        encoder.Save(memory)
        ' The position must be rewound after Save; otherwise the Read below would start at the end
        ' and copy nothing.
        memory.Position = 0
        Dim data(memory.Length - 1) As Byte
        memory.Read(data, 0, memory.Length)

        'Write data
        WriteMountData(stream, data) 'PngBitmapEncoder data length + data
        memory.Dispose()
    End Sub

    ''' <summary>
    ''' Reverses WriteBitmap: an empty blob means Nothing; otherwise the PNG bytes are decoded
    ''' through a BitmapImage backed by a fresh MemoryStream.
    ''' </summary>
    Public Shared Function ReadBitmap(ByVal stream As Stream) As BitmapSource
        Dim data() As Byte = ReadMountData(stream)

        'Return data
        If data.Length > 0 Then
            'Create stream
            Dim M As New MemoryStream
            M.Write(data, 0, data.Length)
            M.Position = 0

            'Create BitmapImage
            Dim bimg As New BitmapImage 'Some bug need an stream to prevent errors restoring the pictures...., Funny
            bimg.BeginInit()
            ' OnLoad makes EndInit decode the whole image immediately, which is what allows M to
            ' be disposed a few lines later while the image stays usable.
            bimg.CacheOption = BitmapCacheOption.OnLoad
            bimg.StreamSource = M
            bimg.EndInit()
            ' Freezing makes the bitmap read-only and lets it be used from threads other than the
            ' one that loaded it.
            bimg.Freeze()

            M.Dispose()

            Return bimg
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "CustomTransitionFrame data"

    ''' <summary>
    ''' Writes the Scale and Rotation doubles, the Center point, then a 16-byte Size, 48 bytes in
    ''' all.
    ''' </summary>
    Public Shared Sub WriteCustomTransitionFrame(ByVal s As Stream, ByVal c As CustomTransitionFrame)
        WriteDouble(s, c.Scale) 'Scale
        WriteDouble(s, c.Rotation) 'Rotation
        WritePoint(s, c.Center) 'Center
        WriteSize(s, c.Size) 'Width | Height
    End Sub

    Public Shared Function ReadCustomTransitionFrame(ByVal s As Stream) As CustomTransitionFrame
        ' Arguments evaluate left to right, which matches the write order.
        Return New CustomTransitionFrame(ReadDouble(s), ReadDouble(s), ReadPoint(s), ReadSize(s))
        'Scale | Rotation | Center | Width | Height 
    End Function

#End Region

#Region "AnimationFrame data"

    ''' <summary>
    ''' Writes four doubles, 32 bytes, in the order the AnimationFrame constructor below reads them.
    ''' </summary>
    Public Shared Sub WriteAnimationFrame(ByVal s As Stream, ByVal c As AnimationFrame)
        WriteDouble(s, c.Scale) 'Scale
        WriteDouble(s, c.Rotation) 'Rotation
        WriteDouble(s, c.TransX) 'X
        WriteDouble(s, c.TransY) 'Y
    End Sub

    Public Shared Function ReadAnimationFrame(ByVal s As Stream) As AnimationFrame
        Return New AnimationFrame(ReadDouble(s), ReadDouble(s), ReadDouble(s), ReadDouble(s))
        'Scale | Rotation | TransX | TransY 
    End Function

#End Region

#Region "Gradient collection data"

    ''' <summary>
    ''' Writes an Int32 stop count, then for each stop four color bytes and an eight-byte offset, 12
    ''' bytes per stop; a three-stop gradient takes 4 + 36 = 40 bytes.
    ''' </summary>
    Public Shared Sub WriteGradientCollection(ByVal stream As Stream, ByVal value As GradientStopCollection)

        stream.Write(BitConverter.GetBytes(value.Count), 0, 4)

        For i As Integer = 0 To value.Count - 1 Step 1

            WriteColor(stream, value(i).Color) 'Color
            WriteDouble(stream, value(i).Offset) 'Offset

        Next

    End Sub

    Public Shared Function ReadGradientcollection(ByVal stream As Stream) As GradientStopCollection

        Dim GradSTOPCount As Integer = ReadInt32(stream)
        Dim gradSTOPcol As New GradientStopCollection

        For i As Integer = 0 To GradSTOPCount - 1 Step 1

            ' Color is read before Offset because constructor arguments are evaluated left to
            ' right.
            gradSTOPcol.Add(New GradientStop(ReadColor(stream), ReadDouble(stream)))

        Next

        Return gradSTOPcol

    End Function

#End Region

#Region "Brush data"

    ''' <summary>
    ''' Writes a one-byte state tag followed by fields chosen by the runtime type: 0 for Nothing, 1
    ''' for Color, 2 for LinearBrushData, 3 for RadialBrushData, 4 for ImageBrushData and 5 for
    ''' anything else. No further bytes follow tags 0 and 5. Because value is an Object, passing it
    ''' to WriteColor or assigning it to a typed variable is converted late-bound at run time.
    ''' </summary>
    Public Shared Sub WriteEditBrushData(ByVal stream As IO.Stream, ByVal value As Object)
        If value Is Nothing Then
            'Empty
            stream.WriteByte(0) 'State
        ElseIf TypeOf value Is Color Then
            '[INFO !!!]
            'Color is value type, when it returns from helper as generic object it doesn´t return the same instance
            'so is passed to the key of the dictionary but it doesn´t find the entry.

            'Solid color
            stream.WriteByte(1) 'State
            WriteColor(stream, value)
        ElseIf TypeOf value Is LinearBrushData Then
            'LinearBrushData
            Dim bd As LinearBrushData = value
            stream.WriteByte(2) 'State
            WriteGradientCollection(stream, bd.Stops) 'GradientStopCollection
            WriteDouble(stream, bd.Angle) 'Double
        ElseIf TypeOf value Is RadialBrushData Then
            'RadialBrushData
            Dim bd As RadialBrushData = value
            stream.WriteByte(3) 'BrushState
            WriteGradientCollection(stream, bd.Stops) 'GradientStopCollection
            WritePoint(stream, bd.Center) 'Point
        ElseIf TypeOf value Is ImageBrushData Then
            'ImageBrushData
            stream.WriteByte(4) 'State
            Dim bd As ImageBrushData = value
            WriteBitmap(stream, bd.OriginalImage) 'Bitmap
            ' A flag byte records whether the edited image follows, so the reader knows whether a
            ' second bitmap blob is present.
            WriteBool(stream, bd.EditedImage IsNot Nothing) 'Bool
            If bd.EditedImage IsNot Nothing Then WriteBitmap(stream, bd.EditedImage) 'Bitmap
            ' Opacity, luminance, brightness and contrast are each stored as a full four-byte
            ' Int32.
            WriteInt32(stream, bd.Opacity) 'Integer | Byte
            WriteColor(stream, bd.Color) 'Color
            WriteInt32(stream, bd.Luminance) 'Integer | SByte
            WriteInt32(stream, bd.Brightness) 'Integer | SByte
            WriteInt32(stream, bd.Contrast) 'Integer | Byte
        Else
            'Error unknow brushdata
            stream.WriteByte(5) 'State
        End If
    End Sub

    ''' <summary>
    ''' Reads the tag written by WriteEditBrushData and rebuilds the matching object. Tag 0, tag 5
    ''' and any unknown tag return Nothing without consuming further bytes.
    ''' </summary>
    Public Shared Function ReadEditBrushData(ByVal stream As IO.Stream) As Object

        Select Case CByte(stream.ReadByte)

            Case 0 'Nothing

                Return Nothing

            Case 1 'Color

                Return ReadColor(stream)

            Case 2 'LinearBrushData

                Return New LinearBrushData(ReadGradientcollection(stream), ReadDouble(stream))
                'GradientStopCollection | Angle

            Case 3 'RadialBrushData

                Return New RadialBrushData(ReadGradientcollection(stream), ReadPoint(stream))
                'GradientStopCollection | Center

            Case 4 'ImageBrushData

                ' The fields are read into locals in write order before the constructor call, so
                ' the optional edited bitmap is read only when its flag byte was nonzero.
                Dim originalImage As BitmapSource = ReadBitmap(stream)
                Dim editedImageExists As Boolean = ReadBool(stream)
                Dim editedImage As BitmapSource
                If editedImageExists Then editedImage = ReadBitmap(stream) Else editedImage = Nothing
                Dim opacity As Integer = ReadInt32(stream) 'Byte
                Dim color As Color = ReadColor(stream) 'Color
                Dim luminance As Integer = ReadInt32(stream) 'SByte
                Dim brightness As Integer = ReadInt32(stream) 'SByte
                Dim contrast As Integer = ReadInt32(stream) 'Byte

                Return New ImageBrushData(originalImage, editedImage, opacity, color, luminance, brightness, contrast)

            Case 5 'Error

                Return Nothing

            Case Else

                Return Nothing

        End Select

    End Function

#End Region

#Region "DocumentData"

    ''' <summary>
    ''' Layout is the Width double, an Int32 line count, then for each line its text blob,
    ''' LineProperties and TextFormatting in that order.
    ''' </summary>
    Public Shared Sub WriteDocumentData(ByVal stream As IO.Stream, ByVal data As SPTBox.DocumentData)
        WriteDouble(stream, data.Width) 'Width
        WriteInt32(stream, data.Lines.Count) 'Lines count
        For i As Integer = 0 To data.Lines.Count - 1 Step 1
            WriteString(stream, data.Lines(i).Text) 'Text
            WriteLineProperties(stream, data.Lines(i).Properties) 'Properties
            WriteTextFormatting(stream, data.Lines(i).Format) 'Textformat
        Next
    End Sub

    Public Shared Function ReadDocumentData(ByVal stream As IO.Stream) As SPTBox.DocumentData
        Dim value As New SPTBox.DocumentData

        value.Width = ReadDouble(stream)  'Width
        Dim count As Integer = ReadInt32(stream) 'Lines count
        ' Lines is replaced with a fresh list, so the result holds exactly count lines whatever
        ' the DocumentData constructor set up.
        value.Lines = New List(Of SPTBox.LineData)
        For i As Integer = 0 To count - 1 Step 1
            Dim l As New SPTBox.LineData
            l.Text = ReadString(stream) 'Text
            l.Properties = ReadLineProperties(stream) 'Properties
            l.Format = ReadTextFormattingData(stream) 'Textformat
            value.Lines.Add(l)
        Next

        Return value
    End Function

#End Region

#Region "LineProperties"

    ''' <summary>
    ''' Writes Indent as an Int32, IsListItem as a byte, Alignment as an Int32 and IsRightToLeft as
    ''' a byte, 10 bytes in all; Alignment is converted to Integer on the way to WriteInt32.
    ''' </summary>
    Public Shared Sub WriteLineProperties(ByVal stream As IO.Stream, ByVal data As SPTBox.LineProperties)
        WriteInt32(stream, data.Indent) 'Indent
        WriteBool(stream, data.IsListItem) 'Is a list item
        WriteInt32(stream, data.Alignment) 'Alignment
        WriteBool(stream, data.IsRightToLeft) 'Is RightToLeft
    End Sub

    Public Shared Function ReadLineProperties(ByVal stream As System.IO.Stream) As SPTBox.LineProperties
        ' Object initializer members are assigned in the order listed, and that order has to match
        ' the write order above.
        Return New SPTBox.LineProperties() With _
               {.Indent = ReadInt32(stream),
                .IsListItem = ReadBool(stream),
                .Alignment = ReadInt32(stream),
                .IsRightToLeft = ReadBool(stream)}
    End Function

#End Region

#Region "TextFormatting"

    ''' <summary>
    ''' Writes the start format first (family string, size double, three bool bytes, brush record),
    ''' then six run lists in the fixed order Family, Size, Bold, Italic, UnderLine, Foreground.
    ''' Each list is an Int32 count followed by pairs of an Int32 length and a value. For example,
    ''' Bold runs of 5 True then 3 False become count 2, then 5 and byte 255, then 3 and byte 0.
    ''' </summary>
    Public Shared Sub WriteTextFormatting(ByVal stream As IO.Stream, ByVal data As SPTBox.TextFormatting)
        WriteString(stream, data._StartFormat.Family) 'String
        WriteDouble(stream, data._StartFormat.Size) 'Double
        WriteBool(stream, data._StartFormat.Bold) 'Bool
        WriteBool(stream, data._StartFormat.Italic) 'Bool
        WriteBool(stream, data._StartFormat.Underline) 'Bool
        ' The brush passes through BrushDataHelper.GetData, and its result is tagged by type in
        ' WriteEditBrushData.
        WriteEditBrushData(stream, BrushDataHelper.GetData(data._StartFormat.Foreground)) 'BrushData (editor) object

        WriteInt32(stream, data.Family.Ranges.Count) 'Integer
        For f As Integer = 0 To data.Family.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.Family.Ranges(f).Length) 'Integer
            WriteString(stream, data.Family.Ranges(f).Value) 'String value
        Next

        WriteInt32(stream, data.Size.Ranges.Count) 'Integer
        For s As Integer = 0 To data.Size.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.Size.Ranges(s).Length) 'Integer
            WriteDouble(stream, data.Size.Ranges(s).Value) 'Double value
        Next

        WriteInt32(stream, data.Bold.Ranges.Count) 'Integer
        For b As Integer = 0 To data.Bold.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.Bold.Ranges(b).Length) 'Integer
            WriteBool(stream, data.Bold.Ranges(b).Value) 'Bool value
        Next

        WriteInt32(stream, data.Italic.Ranges.Count) 'Integer
        For i As Integer = 0 To data.Italic.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.Italic.Ranges(i).Length) 'Integer
            WriteBool(stream, data.Italic.Ranges(i).Value) 'Bool value
        Next

        WriteInt32(stream, data.UnderLine.Ranges.Count) 'Integer
        For u As Integer = 0 To data.UnderLine.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.UnderLine.Ranges(u).Length) 'Integer
            WriteBool(stream, data.UnderLine.Ranges(u).Value) 'Bool value
        Next

        WriteInt32(stream, data.Foreground.Ranges.Count) 'Integer
        For fo As Integer = 0 To data.Foreground.Ranges.Count - 1 Step 1
            WriteInt32(stream, data.Foreground.Ranges(fo).Length) 'Integer
            WriteEditBrushData(stream, BrushDataHelper.GetData(data.Foreground.Ranges(fo).Value)) 'Brush value
        Next


    End Sub

    ''' <summary>
    ''' Rebuilds the structure in the exact order WriteTextFormatting used. Each RangeCollection is
    ''' created with a comparison delegate from Utility before its ranges are appended directly as
    ''' Range items.
    ''' </summary>
    Public Shared Function ReadTextFormattingData(ByVal stream As IO.Stream) As SPTBox.TextFormatting
        Dim value As New SPTBox.TextFormatting

        Dim startFormat As New SPTBox.CharFormat

        startFormat.Family = ReadString(stream)  'String
        startFormat.Size = ReadDouble(stream) 'Double
        startFormat.Bold = ReadBool(stream) 'Bool
        startFormat.Italic = ReadBool(stream) 'Bool
        startFormat.Underline = ReadBool(stream) 'Bool
        startFormat.Foreground = BrushDataHelper.GetBrush(ReadEditBrushData(stream)) 'Brush value
        value.SetStartFromat(startFormat)

        value.Family = New RangeCollection(Of String)(New RangeCollection(Of String).Equal(AddressOf Utility.StringCompare))
        Dim count As Integer = ReadInt32(stream)   'Integer
        For f As Integer = 0 To count - 1 Step 1
            ' The length is read before the value because arguments evaluate left to right,
            ' matching the length-then-value pairs written earlier.
            Dim item As New Range(Of String)(ReadInt32(stream), ReadString(stream))
            value.Family.Ranges.Add(item)
        Next

        value.Size = New RangeCollection(Of Double)(New RangeCollection(Of Double).Equal(AddressOf Utility.DoubleCompare))
        count = ReadInt32(stream)   'Integer
        For s As Integer = 0 To count - 1 Step 1
            Dim size As New Range(Of Double)(ReadInt32(stream), ReadDouble(stream))
            value.Size.Ranges.Add(size)
        Next


        value.Bold = New RangeCollection(Of Boolean)(New RangeCollection(Of Boolean).Equal(AddressOf Utility.BoolCompare))
        count = ReadInt32(stream)   'Integer
        For b As Integer = 0 To count - 1 Step 1
            Dim bold As New Range(Of Boolean)(ReadInt32(stream), ReadBool(stream))
            value.Bold.Ranges.Add(bold)
        Next

        value.Italic = New RangeCollection(Of Boolean)(New RangeCollection(Of Boolean).Equal(AddressOf Utility.BoolCompare))
        count = ReadInt32(stream)   'Integer
        For i As Integer = 0 To count - 1 Step 1
            Dim italic As New Range(Of Boolean)(ReadInt32(stream), ReadBool(stream))
            value.Italic.Ranges.Add(italic)
        Next

        value.UnderLine = New RangeCollection(Of Boolean)(New RangeCollection(Of Boolean).Equal(AddressOf Utility.BoolCompare))
        count = ReadInt32(stream)   'Integer
        For u As Integer = 0 To count - 1 Step 1
            Dim underline As New Range(Of Boolean)(ReadInt32(stream), ReadBool(stream))
            value.UnderLine.Ranges.Add(underline)
        Next

        value.Foreground = New RangeCollection(Of Brush)(New RangeCollection(Of Brush).Equal(AddressOf Utility.BrushCompare))
        count = ReadInt32(stream)   'Integer
        For fo As Integer = 0 To count - 1 Step 1
            ' The decoded brush-data object goes through BrushDataHelper.GetBrush, the counterpart
            ' of the GetData call used when writing.
            Dim foreground As New Range(Of Brush)(ReadInt32(stream), BrushDataHelper.GetBrush(ReadEditBrushData(stream)))
            value.Foreground.Ranges.Add(foreground)
        Next

        Return value
    End Function

#End Region

End Class
