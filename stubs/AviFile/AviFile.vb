' Stand-in for the AviFile library: writes an uncompressed 24-bit RIFF AVI with one video stream.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Public Class AviManager
    Friend w As BinaryWriter, v As VideoStream

    Public Sub New(fileName As String, append As Boolean)
        If append Then Throw New NotSupportedException("append")
        w = New BinaryWriter(File.Create(fileName))
    End Sub

    Friend Sub W4(ParamArray a() As Object)
        For Each x In a
            If TypeOf x Is String Then w.Write(System.Text.Encoding.ASCII.GetBytes(x)) Else w.Write(CInt(x))
        Next
    End Sub

    ' compressed is ignored (always uncompressed); frameRate is frames per second; firstFrame sets the size and is frame 1.
    Public Function AddVideoStream(compressed As Boolean, unused As Boolean, frameRate As Integer, firstFrame As Bitmap) As VideoStream
        If v IsNot Nothing Then Throw New NotSupportedException("one stream only")
        v = New VideoStream(Me, firstFrame.Width, firstFrame.Height)
        Dim wd = firstFrame.Width, ht = firstFrame.Height, sz = v.rb * ht
        W4("RIFF", 0, "AVI ", "LIST", 192, "hdrl", "avih", 56, 1000000 \ frameRate, sz * frameRate, 0, &H10, 0, 0, 1, sz, wd, ht, 0, 0, 0, 0,
           "LIST", 116, "strl", "strh", 56, "vids", "DIB ", 0, 0, 0, 1, frameRate, 0, 0, sz, -1, 0, 0, wd Or (ht << 16),
           "strf", 40, 40, wd, ht, &H180001, 0, sz, 0, 0, 0, 0, "LIST", 0, "movi")
        v.AddFrame(firstFrame)
        Return v
    End Function

    Public Sub Close()
        If v IsNot Nothing Then
            Dim moviEnd = w.BaseStream.Position, n = v.idx.Count
            W4("idx1", n * 16)
            For Each o In v.idx
                W4("00db", &H10, o, v.rb * v.ht)
            Next
            Dim len = w.BaseStream.Position
            For Each p In {4, 48, 140, 216}
                w.Seek(p, SeekOrigin.Begin) : W4(If(p = 4, len - 8, If(p = 216, moviEnd - 220, n)))
            Next
        End If
        w.Close()
    End Sub
End Class

Public Class VideoStream
    Friend m As AviManager, wd, ht, rb As Integer, idx As New List(Of Integer)

    Friend Sub New(m As AviManager, wd As Integer, ht As Integer)
        Me.m = m : Me.wd = wd : Me.ht = ht : rb = (wd * 3 + 3) And Not 3
    End Sub

    Public Sub AddFrame(bmp As Bitmap)
        Dim d = bmp.LockBits(New Rectangle(0, 0, wd, ht), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb), buf(rb * ht - 1) As Byte
        For y = 0 To ht - 1
            Marshal.Copy(d.Scan0 + (ht - 1 - y) * d.Stride, buf, y * rb, wd * 3)
        Next
        bmp.UnlockBits(d)
        idx.Add(CInt(m.w.BaseStream.Position) - 220)
        m.W4("00db", buf.Length) : m.w.Write(buf)
    End Sub
End Class
