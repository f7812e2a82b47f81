' Shared helpers for a WPF presenter app. They cover value and brush comparison, bitmap conversion
' and pixel comparison, shell and browser launching, dispatcher pumping, and small string and
' web-request helpers. BrushCompare and the Brush overload of BrushEquals feed gradient and image
' brushes into GradientStopsEqual and BitmapSourceEquals. The Object overload of BrushEquals
' compares Color values and the brush-data types by their own equality. Everything is stateless
' except what the dispatcher, the registry and the file system hold.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Media.Effects
Imports System.Windows.Input
Imports System.Net
Imports System.IO

Public Class Utility
    'https://social.msdn.microsoft.com/Forums/vstudio/en-US/a8b31b1a-7701-48f0-b489-d8a0d07ee0de/click-event-hanging?forum=wpf
    Friend Shared Function StringCompare(ByVal v1 As String, ByVal v2 As String) As Boolean
        Return v1 = v2
    End Function

    Friend Shared Function DoubleCompare(ByVal v1 As Double, ByVal v2 As Double) As Boolean
        Return v1 = v2
    End Function

    Friend Shared Function BoolCompare(ByVal v1 As Boolean, ByVal v2 As Boolean) As Boolean
        Return v1 = v2
    End Function

    ''' <summary>
    ''' The arguments are typed Brush, so this binds to the Brush overload of BrushEquals, not the
    ''' Object one.
    ''' </summary>
    Friend Shared Function BrushCompare(ByVal v1 As Brush, ByVal v2 As Brush) As Boolean
        Return BrushEquals(v1, v2)
    End Function

    ''' <summary>
    ''' Does nothing if the file does not exist, and swallows any launch error, so callers get no
    ''' feedback either way.
    ''' </summary>
    Public Shared Sub SelectFileInExplorer(ByVal file As String)
        Try
            Dim argument As String
            Dim filePath As String = file
            If Not System.IO.File.Exists(filePath) Then Return
            ' The path is wrapped in quotes so paths with spaces stay one argument; /select makes
            ' Explorer open the folder with the file highlighted.
            argument = "/e, /select, """ + filePath + """"
            Process.Start("explorer", argument)
        Catch ex As Exception
        End Try
    End Sub


    Public Shared Function IsShiftPressed() As Boolean
        ' The If yields 1 or 0, which converts to True or False on return; either Shift key
        ' counts.
        Return If(Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift), 1, 0)
    End Function

    Public Shared Function IsCtrlPressed() As Boolean
        Return If(Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl), 1, 0)
    End Function

    Public Shared Function GradientStopsEqual(ByVal stops1 As GradientStopCollection,
                                              ByVal stops2 As GradientStopCollection) As Boolean
        ' Two Nothing collections compare as unequal here, unlike BitmapSourceEquals where two
        ' Nothing values are equal.
        If stops1 Is Nothing OrElse stops2 Is Nothing Then Return False
        If stops1.Count <> stops2.Count Then Return False
        For i As Integer = 0 To stops1.Count - 1
            ' Stops are compared position by position, so the same stops in a different order are
            ' unequal.
            If stops1(i).Color <> stops2(i).Color OrElse stops1(i).Offset <> stops2(i).Offset Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Both images are converted to Bgra32 so differing source pixel formats compare by their
    ''' resulting colors. The fast flag picks a byte-sampling pattern, not an approximate metric.
    ''' </summary>
    Public Shared Function BitmapSourceEquals(ByVal obj1 As BitmapSource, ByVal obj2 As BitmapSource, ByVal fast As Boolean) As Boolean
        If obj1 Is Nothing AndAlso obj2 Is Nothing Then Return True
        If obj1 Is Nothing Then Return False
        If obj2 Is Nothing Then Return False
        If obj1.PixelWidth <> obj2.PixelWidth Then Return False
        If obj1.PixelHeight <> obj2.PixelHeight Then Return False
        If obj1.Width <> obj2.Width Then Return False
        If obj1.Height <> obj2.Height Then Return False

        Dim pixels1 As Byte() = New Byte(obj1.PixelWidth * obj1.PixelHeight * 4 - 1) {}
        Dim pixels2 As Byte() = New Byte(obj2.PixelWidth * obj2.PixelHeight * 4 - 1) {}

        ' One stride serves both buffers because the pixel widths were already checked equal.
        Dim stride As Integer = obj1.PixelWidth * 4
        Call New FormatConvertedBitmap(obj1, PixelFormats.Bgra32, Nothing, 0).CopyPixels(pixels1, stride, 0)
        Call New FormatConvertedBitmap(obj2, PixelFormats.Bgra32, Nothing, 0).CopyPixels(pixels2, stride, 0)

        If fast Then
            ' The offsets i*10 + j*100 run 0, 10, ..., 990, and each repeats every 1000 bytes, so
            ' exactly every 10th byte is checked; e.g. a 100x100 image has 40000 bytes, so 4000
            ' are compared.
            For i As Integer = 0 To 9
                For j As Integer = 0 To 9
                    For p As Integer = 0 + i * 10 + j * 100 To pixels1.Length - 1 Step 1000
                        If pixels1(p) <> pixels2(p) Then Return False
                    Next
                Next
            Next
        Else
            ' The offsets i + j*10 + k*100 cover 0 through 999, so with the 1000 step every byte
            ' is compared once, in an interleaved order that spreads early checks across the
            ' image.
            For i As Integer = 0 To 9
                For j As Integer = 0 To 9
                    For k As Integer = 0 To 9
                        For p As Integer = i + j * 10 + k * 100 To pixels1.Length - 1 Step 1000
                            If pixels1(p) <> pixels2(p) Then Return False
                        Next
                    Next
                Next
            Next
        End If

        Return True
    End Function

    Public Shared Function BitmapSourceToBitmap(ByVal src As BitmapSource) As System.Drawing.Bitmap
        ' The new bitmap is sized from Width and Height (device-independent units), truncated by
        ' CInt.
        Return BitmapSourceToBitmap(src, New System.Drawing.Bitmap(CInt(src.Width), CInt(src.Height)))
    End Function

    Public Shared Function BitmapSourceToBitmap(ByVal src As BitmapSource, ByVal bitmap As System.Drawing.Bitmap) _
        As System.Drawing.Bitmap
        ' The bitmap is locked as 32bpp ARGB, and the source pixels are copied straight into its
        ' memory. The buffer size is width*height*4 and the row stride is width*4.
        Dim data As System.Drawing.Imaging.BitmapData = bitmap.LockBits(New System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height),
                                                                System.Drawing.Imaging.ImageLockMode.ReadWrite,
                                                                System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        src.CopyPixels(New Int32Rect(0, 0, CInt(src.Width), CInt(src.Height)), data.Scan0, CInt(src.Width * src.Height * 4), CInt(src.Width * 4))
        bitmap.UnlockBits(data)

        Return bitmap
    End Function

    Public Shared Function BrushEquals(ByVal b1 As Brush, ByVal b2 As Brush) As Boolean
        ' Each branch needs both brushes to be the same type. A matching type whose values differ
        ' falls through to the final Return False, and so does Nothing on either side.
        If TypeOf b1 Is SolidColorBrush Then
            If TypeOf b2 Is SolidColorBrush Then
                If DirectCast(b1, SolidColorBrush).Color = DirectCast(b2, SolidColorBrush).Color Then Return True
            End If
        End If
        If TypeOf b1 Is LinearGradientBrush Then
            If TypeOf b2 Is LinearGradientBrush Then
                Dim brush1 As LinearGradientBrush = DirectCast(b1, LinearGradientBrush)
                Dim brush2 As LinearGradientBrush = DirectCast(b2, LinearGradientBrush)

                If Not GradientStopsEqual(brush1.GradientStops, brush2.GradientStops) Then Return False
                ' Only the stops and the two axis points take part; other LinearGradientBrush
                ' properties are not compared.
                If brush1.StartPoint <> brush2.StartPoint Then Return False
                If brush1.EndPoint <> brush2.EndPoint Then Return False
                Return True
            End If
        End If
        If TypeOf b1 Is RadialGradientBrush Then
            If TypeOf b2 Is RadialGradientBrush Then
                Dim brush1 As RadialGradientBrush = DirectCast(b1, RadialGradientBrush)
                Dim brush2 As RadialGradientBrush = DirectCast(b2, RadialGradientBrush)

                If Not GradientStopsEqual(brush1.GradientStops, brush2.GradientStops) Then Return False
                ' Only the stops, Center and GradientOrigin decide equality here.
                If brush1.Center <> brush2.Center Then Return False
                If brush1.GradientOrigin <> brush2.GradientOrigin Then Return False
                Return True
            End If
        End If
        If TypeOf b1 Is ImageBrush Then
            If TypeOf b2 Is ImageBrush Then
                Dim ib1 As ImageBrush = CType(b1, ImageBrush)
                Dim ib2 As ImageBrush = CType(b2, ImageBrush)

                ' TryCast yields Nothing for image sources that are not bitmaps. If both are
                ' Nothing, BitmapSourceEquals reports them equal, so two image brushes with
                ' non-bitmap sources compare as equal.
                Dim source1 As BitmapSource = TryCast(ib1.ImageSource, BitmapSource)
                Dim source2 As BitmapSource = TryCast(ib2.ImageSource, BitmapSource)

                ' The full byte-by-byte comparison is used here, not the sampled one.
                If Utility.BitmapSourceEquals(source1, source2, False) Then Return True
            End If
        End If
        Return False
    End Function

    Public Shared Function BrushEquals(ByVal b1 As Object, ByVal b2 As Object) As Boolean
        ' This overload handles the plain-data forms (Color and the brush-data types), not WPF
        ' Brush objects. Mixed or unknown types return False.
        If TypeOf b1 Is Color AndAlso TypeOf b2 Is Color Then
            ' Both operands are Object, so = is resolved at run time against the boxed Color
            ' values.
            Return b1 = b2
        End If
        If TypeOf b1 Is LinearBrushData AndAlso TypeOf b2 Is LinearBrushData Then
            Return CType(b1, LinearBrushData) = CType(b2, LinearBrushData)
        End If
        If TypeOf b1 Is RadialBrushData AndAlso TypeOf b2 Is RadialBrushData Then
            Return CType(b1, RadialBrushData) = CType(b2, RadialBrushData)
        End If
        If TypeOf b1 Is ImageBrushData AndAlso TypeOf b2 Is ImageBrushData Then
            Return ImageBrushData.BrushEquals(CType(b1, ImageBrushData), CType(b2, ImageBrushData))
        End If
        Return False
    End Function

    ''' <summary>
    ''' This pumps the dispatcher queue without returning to the message loop. The nested frame runs
    ''' until ExitFrame executes. That callback is posted at Background priority, so queued work of
    ''' higher priority, such as rendering and input, is processed first.
    ''' </summary>
    Public Shared Sub DoEvents()
        Dim frame As New System.Windows.Threading.DispatcherFrame()
        Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background,
                                                                   New System.Windows.Threading.DispatcherOperationCallback(
                                                                       AddressOf ExitFrame), frame)
        Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

    Public Shared Function ExitFrame(f As Object) As Object
        ' Setting Continue to False ends the PushFrame call in DoEvents.
        DirectCast(f, System.Windows.Threading.DispatcherFrame).[Continue] = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts FileName as a process. The shell resolves what it is, and Args is applied only when
    ''' not Nothing. Any exception becomes a False result.
    ''' </summary>
    Public Shared Function RunInBrowser(FileName As String, Args As String) _
        As Boolean
        Try
            Dim proc As New Process
            proc.StartInfo.FileName = FileName
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            If Args IsNot Nothing Then proc.StartInfo.Arguments = Args
            proc.Start()
            Return True
        Catch
            ' Return false if anything goes wrong
            Return False
        End Try
    End Function

    Public Shared ReadOnly Property DefaultWebBrowser() As String
        Get
            ' Reads the default value of the http open-command key, which holds the command line
            ' registered for http links.
            Dim keyName As String = "\http\shell\open\command"
            Using registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName)
                If registryKey IsNot Nothing Then
                    Dim value = TryCast(registryKey.GetValue(String.Empty), String)
                    If Not String.IsNullOrEmpty(value) Then
                        ' A quoted command yields the text between the first pair of quotes;
                        ' otherwise everything before the first space. For example, "C:\B\b.exe"
                        ' -- "%1" gives C:\B\b.exe. Nothing is returned when the key or value is
                        ' missing or empty.
                        If value.First() = """"c Then
                            Return value.Split(""""c)(1)
                        Else
                            Return value.Split(" "c)(0)
                        End If
                    End If
                End If
            End Using
            Return Nothing
        End Get
    End Property

    Public Shared Function GetMatrixString(ByVal m As Matrix) As String
        ' InvariantCulture keeps a dot as the decimal separator, so the numbers stay valid in the
        ' matrix(a,b,c,d,e,f) transform syntax. The order is M11, M12, M21, M22, OffsetX, OffsetY.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "matrix({0},{1},{2},{3},{4},{5})", m.M11, m.M12, m.M21, m.M22, m.OffsetX, m.OffsetY)
    End Function

    Public Shared Function ImageToBase64String(image As BitmapSource) As String
        Dim ms As New MemoryStream()
        Dim enc As New PngBitmapEncoder()
        enc.Frames.Add(BitmapFrame.Create(image))
        enc.Save(ms)
        ' The result is the bare Base64 payload; Base64Png supplies the prefix needed to make it a
        ' data URI.
        Return Convert.ToBase64String(ms.ToArray())
    End Function

    Public Shared Function ByteToHex(b As Byte) As String
        Dim bytes = New Byte() {b}
        Dim str = BitConverter.ToString(bytes)
        ' BitConverter gives two uppercase hex digits per byte (10 becomes "0A"); for a single
        ' byte there is no dash to remove, so the Replace leaves it unchanged.
        Return str.Replace("-", "")
    End Function

    Public Shared Sub CallOnUiThread(ByVal action As Action)
        ' Runs synchronously either way: inline when already on the UI thread, otherwise Invoke
        ' blocks the caller until the action finishes.
        If Application.Current.Dispatcher.CheckAccess() Then
            action.Invoke()
        Else
            Application.Current.Dispatcher.Invoke(action)
        End If
    End Sub

    Public Shared ReadOnly Property URL(str As String) As String
        Get
            ' Appends the given path unchanged to a fixed base address; str is not escaped.
            Return "http://branonor.example/" & str
        End Get
    End Property
    Public Shared ReadOnly Property Version() As String
        Get
            Return "0.9.1 beta"
        End Get
    End Property
    Public Shared Sub SetRequestString(request As WebRequest, data As String)
        ' ContentLength must be the byte count, not the character count, and must be set before
        ' GetRequestStream. For example, "é" is one character but two UTF-8 bytes.
        Dim bytes = Text.Encoding.UTF8.GetBytes(data)
        request.ContentLength = bytes.Length
        request.ContentType = "utf8"
        Dim writer As Stream = request.GetRequestStream()
        writer.Write(bytes, 0, bytes.Length)
        ' Closing the stream completes the request body.
        writer.Close()
    End Sub

    Public Shared Function Base64Png() As String
        Return "data:image/png;base64,"
    End Function

    Public Shared Sub SaveImagePng(fileName As String, src As BitmapSource)
        Dim E As New PngBitmapEncoder
        E.Frames.Add(BitmapFrame.Create(src))

        Dim Dir = IO.Path.GetDirectoryName(fileName)
        ' Missing parent folders are created first, so the FileStream can open a path in a new
        ' directory.
        If Not IO.Directory.Exists(Dir) Then IO.Directory.CreateDirectory(Dir)

        ' FileMode.Create replaces any existing file, and SetLength(0) leaves it empty before the
        ' PNG is written.
        Dim fs As New FileStream(fileName, FileMode.Create)
        fs.SetLength(0)
        E.Save(fs)
        fs.Close()
    End Sub

End Class
