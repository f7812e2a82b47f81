' Stand-in for the AviFile library: writes a RIFF AVI with one video stream, as Motion-JPEG (MJPG)
' frames when the stream is compressed and as uncompressed 24-bit frames when it is not.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Writes one AVI file. The headers are written when the video stream is added, each frame as it
''' comes, and the index and the counts and sizes the headers leave open when the file is closed.
''' </summary>
Public Class AviManager
    ' Sizes of the header chunks' data in bytes.
    Const MAIN_HEADER_SIZE As Integer = 56
    Const STREAM_HEADER_SIZE As Integer = 56
    Const BITMAP_INFO_SIZE As Integer = 40
    ' A list counts its 4-byte type and, for each chunk in it, the 8-byte chunk head and the data.
    Const STREAM_LIST_SIZE As Integer = 4 + 8 + STREAM_HEADER_SIZE + 8 + BITMAP_INFO_SIZE
    Const HEADER_LIST_SIZE As Integer = 4 + 8 + MAIN_HEADER_SIZE + 8 + STREAM_LIST_SIZE

    ' AVIF_HASINDEX in the main header: the file ends with an "idx1" index.
    Const AVIF_HASINDEX As Integer = &H10
    ' AVIIF_KEYFRAME in the index: every frame, raw or JPEG, stands alone.
    Const AVIIF_KEYFRAME As Integer = &H10

    ' Positions of the fields that Close fills in. Everything before the frames has a fixed size:
    ' the RIFF size follows "RIFF", the main header's data starts at 32 with the frame count as its
    ' fifth field, the stream header's data starts at 108 with the length as its ninth field, and
    ' the "movi" list follows the "hdrl" list.
    Const RIFF_SIZE_POSITION As Integer = 4
    Const TOTAL_FRAMES_POSITION As Integer = 48
    Const STREAM_LENGTH_POSITION As Integer = 140
    Const MOVI_SIZE_POSITION As Integer = 12 + 8 + HEADER_LIST_SIZE + 4
    ' Index offsets count from the "movi" type, which follows the list's size.
    Friend Const MOVI_POSITION As Integer = MOVI_SIZE_POSITION + 4

    Friend Writer As BinaryWriter
    Private Stream As VideoStream

    ''' <summary>
    ''' Creates the file, replacing any file of that name. Appending to an existing file is not
    ''' supported.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal append As Boolean)
        If append Then Throw New NotSupportedException("append")
        Writer = New BinaryWriter(File.Create(fileName))
    End Sub

    ''' <summary>
    ''' Writes a four-character code such as "RIFF" or "MJPG" as its four ASCII bytes.
    ''' </summary>
    Friend Sub WriteFourCC(ByVal code As String)
        Writer.Write(System.Text.Encoding.ASCII.GetBytes(code))
    End Sub

    ''' <summary>
    ''' Writes the headers and firstFrame as frame 1. firstFrame sets the video's size, compressed
    ''' chooses MJPG frames over uncompressed ones, and frameRate is in frames per second. The
    ''' second argument is not used. Only one stream can be added.
    ''' </summary>
    Public Function AddVideoStream(ByVal compressed As Boolean, ByVal unused As Boolean, ByVal frameRate As Integer,
                                   ByVal firstFrame As Bitmap) As VideoStream
        If Stream IsNot Nothing Then Throw New NotSupportedException("one stream only")
        Stream = New VideoStream(Me, compressed, firstFrame.Width, firstFrame.Height)
        Dim width As Integer = firstFrame.Width
        Dim height As Integer = firstFrame.Height
        ' An uncompressed frame's size, which is also the most a JPEG frame is expected to take.
        Dim frameSize As Integer = Stream.RowSize * height
        ' Uncompressed frames are device-independent bitmaps; compressed ones are MJPG.
        Dim handler As String = If(compressed, "MJPG", "DIB ")

        ' The RIFF size is filled in by Close.
        WriteFourCC("RIFF")
        Writer.Write(0)
        WriteFourCC("AVI ")

        WriteFourCC("LIST")
        Writer.Write(HEADER_LIST_SIZE)
        WriteFourCC("hdrl")

        ' The main header. The frame count is filled in by Close.
        WriteFourCC("avih")
        Writer.Write(MAIN_HEADER_SIZE)
        Writer.Write(1000000 \ frameRate)
        Writer.Write(frameSize * frameRate)
        Writer.Write(0)
        Writer.Write(AVIF_HASINDEX)
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(1)
        Writer.Write(frameSize)
        Writer.Write(width)
        Writer.Write(height)
        ' Four reserved fields.
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(0)

        WriteFourCC("LIST")
        Writer.Write(STREAM_LIST_SIZE)
        WriteFourCC("strl")

        ' The stream header: one frame every 1/frameRate seconds. The length is filled in by Close.
        WriteFourCC("strh")
        Writer.Write(STREAM_HEADER_SIZE)
        WriteFourCC("vids")
        WriteFourCC(handler)
        Writer.Write(0)
        ' Priority and language, two 16-bit fields.
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(1)
        Writer.Write(frameRate)
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(frameSize)
        ' Quality -1 is the default; sample size 0 means frames differ in size.
        Writer.Write(-1)
        Writer.Write(0)
        ' The frame rectangle's left, top, right and bottom, 16 bits each.
        Writer.Write(CShort(0))
        Writer.Write(CShort(0))
        Writer.Write(CShort(width))
        Writer.Write(CShort(height))

        ' The stream format, a BITMAPINFOHEADER: one plane of 24-bit pixels. A positive height
        ' means uncompressed rows run bottom-up. The compression is 0 for uncompressed frames.
        WriteFourCC("strf")
        Writer.Write(BITMAP_INFO_SIZE)
        Writer.Write(BITMAP_INFO_SIZE)
        Writer.Write(width)
        Writer.Write(height)
        Writer.Write(CShort(1))
        Writer.Write(CShort(24))
        If compressed Then
            WriteFourCC(handler)
        Else
            Writer.Write(0)
        End If
        Writer.Write(frameSize)
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(0)
        Writer.Write(0)

        ' The frames follow; the list's size is filled in by Close.
        WriteFourCC("LIST")
        Writer.Write(0)
        WriteFourCC("movi")

        Stream.AddFrame(firstFrame)
        Return Stream
    End Function

    ''' <summary>
    ''' Writes the index, fills in the sizes and counts and closes the file. A RIFF file holds at
    ''' most 4 GB, so sizes and offsets are written as unsigned 32-bit values.
    ''' </summary>
    Public Sub Close()
        If Stream IsNot Nothing Then
            Dim moviEnd As Long = Writer.BaseStream.Position
            Dim frameCount As Integer = Stream.FrameOffsets.Count

            ' One 16-byte entry a frame: chunk ID, flags, offset from "movi" and data size.
            WriteFourCC("idx1")
            Writer.Write(frameCount * 16)
            For i As Integer = 0 To frameCount - 1
                WriteFourCC(Stream.ChunkId)
                Writer.Write(AVIIF_KEYFRAME)
                Writer.Write(CUInt(Stream.FrameOffsets(i)))
                Writer.Write(Stream.FrameSizes(i))
            Next
            Dim fileEnd As Long = Writer.BaseStream.Position

            Writer.Seek(RIFF_SIZE_POSITION, SeekOrigin.Begin)
            Writer.Write(CUInt(fileEnd - 8))
            Writer.Seek(TOTAL_FRAMES_POSITION, SeekOrigin.Begin)
            Writer.Write(frameCount)
            Writer.Seek(STREAM_LENGTH_POSITION, SeekOrigin.Begin)
            Writer.Write(frameCount)
            Writer.Seek(MOVI_SIZE_POSITION, SeekOrigin.Begin)
            Writer.Write(CUInt(moviEnd - MOVI_POSITION))
        End If
        Writer.Close()
    End Sub
End Class

''' <summary>
''' The video stream of an AviManager. Each frame is written as one chunk as soon as it is added.
''' </summary>
Public Class VideoStream
    Friend Manager As AviManager
    Friend Compressed As Boolean
    Friend Width As Integer
    Friend Height As Integer
    ' Uncompressed rows are 3 bytes a pixel, padded to a multiple of 4 bytes.
    Friend RowSize As Integer
    ' "dc" marks compressed video data, "db" uncompressed.
    Friend ChunkId As String
    ' Where each frame's chunk starts, counted from "movi", and its data size for the index.
    Friend FrameOffsets As New List(Of Long)
    Friend FrameSizes As New List(Of Integer)

    Friend Sub New(ByVal manager As AviManager, ByVal compressed As Boolean, ByVal width As Integer, ByVal height As Integer)
        Me.Manager = manager
        Me.Compressed = compressed
        Me.Width = width
        Me.Height = height
        RowSize = (width * 3 + 3) And Not 3
        ChunkId = If(compressed, "00dc", "00db")
    End Sub

    ''' <summary>
    ''' Writes bmp as the next frame: a JPEG image when the stream is compressed, otherwise its
    ''' pixels as 24-bit rows from the bottom row up. bmp must be the size of the first frame.
    ''' </summary>
    Public Sub AddFrame(ByVal bmp As Bitmap)
        Dim frame As Byte()
        If Compressed Then
            Using jpeg As New MemoryStream()
                bmp.Save(jpeg, ImageFormat.Jpeg)
                frame = jpeg.ToArray()
            End Using
        Else
            frame = New Byte(RowSize * Height - 1) {}
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            For y As Integer = 0 To Height - 1
                Marshal.Copy(data.Scan0 + (Height - 1 - y) * data.Stride, frame, y * RowSize, Width * 3)
            Next
            bmp.UnlockBits(data)
        End If

        Dim writer As BinaryWriter = Manager.Writer
        FrameOffsets.Add(writer.BaseStream.Position - AviManager.MOVI_POSITION)
        FrameSizes.Add(frame.Length)
        Manager.WriteFourCC(ChunkId)
        writer.Write(frame.Length)
        writer.Write(frame)
        ' Chunks start on even positions, so an odd-sized JPEG is followed by a pad byte.
        If frame.Length Mod 2 = 1 Then writer.Write(CByte(0))
    End Sub
End Class
