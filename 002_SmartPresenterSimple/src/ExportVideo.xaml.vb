' Records a slide animation into an AVI file. Clicking export sets up the window and the
' off-screen renderer, then writes a first frame to open the video stream. After that, the
' animation sequence starts together with a dispatcher timer. On each tick the timer captures a
' frame and then steps the story forward by a fixed amount. Recording ends when the sequence
' reports completion, on a tick error, or when the user confirms closing; each path closes the AVI
' manager.
Imports AviFile
Imports System.ComponentModel
Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows

Public Class ExportVideo
    Public Editor As Editor
    Public filePath As String
    Private aviManager As AviFile.AviManager
    Private aviStream As VideoStream
    Public V As New DrawingVisual()
    Public VB As New VisualBrush
    Public RTB As RenderTargetBitmap
    Private Bitmap As System.Drawing.Bitmap

    Public WithEvents Tim As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1), .IsEnabled = False}
    Public Sub New(ByVal ownerEditor As Editor)
        Me.Editor = ownerEditor
        InitializeComponent()
        Bwait.Visibility = Visibility.Collapsed
        ' A desktop default path is offered only when the editor's file name is the empty string.
        If Editor.CurrentFileName = "" Then
            TFile.Text = My.Computer.FileSystem.SpecialDirectories.Desktop & "\presentation1.avi"

        End If
    End Sub

    Private Sub BSelect_Click(sender As Object, e As System.EventArgs) Handles BSelect.Click
        Dim sd As New Microsoft.Win32.SaveFileDialog
        sd.Filter = ".avi|*.avi"
        If Not Editor.CurrentFileName Is Nothing Then
            ' Only the base name is suggested; the dialog filter supplies the .avi extension.
            sd.FileName = System.IO.Path.GetFileNameWithoutExtension(Editor.CurrentFileName)
        End If
        If sd.ShowDialog() = False Then Return
        Me.TFile.Text = sd.FileName

    End Sub
    Private Sub BExport_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BExport.Click
        Try
            If Trim(TFile.Text) = "" Then
                MsgBox("Select File First.")
                Return
            End If
            filePath = TFile.Text
            aviManager = New AviFile.AviManager(filePath, False)
            ' The same VisualBrush is used for the on-screen preview and for frame capture, so the
            ' preview shows exactly what gets recorded.
            VB.Visual = Me.VRenderer
            Preview.Background = VB
            VRenderer.ClipToBounds = True
            ConfigureWindow()
            ConfigureVRenderer()

            ' VRenderer is painted through the brush into V at the bitmap's full size, so each
            ' render of V scales the renderer to the chosen output resolution.
            Dim DC As DrawingContext = V.RenderOpen()
            DC.DrawRectangle(VB, Nothing, New Rect(0, 0, Me.RTB.Width, Me.RTB.Height))
            DC.Close()
            Me.RTB.Render(V)

            ' The first frame is needed to create the stream, which is why a render is done before
            ' the timer starts.
            Dim firstFrame As System.Drawing.Bitmap = Utility.BitmapSourceToBitmap(Me.RTB, Bitmap)
            Try
                aviStream = aviManager.AddVideoStream(True, False, 30, firstFrame)
            Catch ex As Exception
                aviManager.Close()
                aviManager = Nothing
                MsgBox("Unable To Create Compressed video.")
                Me.Close()
                Return
            End Try

            ' Stops here if the window was closed during setup, so no sequence or timer is
            ' started.
            If Not Me.IsVisible Then Return

            AddHandler VRenderer.AnimationSeq.OnReachComplete, AddressOf RecordComplete

        Catch ex As Exception
            If aviManager IsNot Nothing Then aviManager.Close()
            aviManager = Nothing
            MsgBox("Unable to Initailize video recording.")
            Me.Close()
            Return
        End Try
        VRenderer.AnimationSeq.Run()
        Tim.Start()
    End Sub

    Public Sub RecordComplete(sender As Object, e As EventArgs)
        EndRecording(False)
    End Sub

    Public Sub EndRecording(Optional canceled As Boolean = False)
        ' The timer's enabled state doubles as an is-recording flag, so later calls after
        ' recording has stopped do nothing.
        If Not Tim.IsEnabled Then Return
        Tim.Stop()
        ' Captures the final state of the animation before the file is closed.
        Me.RecordFrame()
        aviManager.Close()
        Me.Hide()
        If Not canceled Then
            MsgBox("Recording complete")
            Utility.SelectFileInExplorer(filePath)
        End If
    End Sub

    Private Sub Tim_Tick(sender As Object, e As System.EventArgs) Handles Tim.Tick
        Try
            Me.RecordFrame()
            ' The story is advanced by a fixed step after each capture rather than by wall-clock
            ' time, so the video's pacing does not depend on how long capture and encoding take.
            VRenderer.AnimationStory.Tick(33)

        Catch ex As Exception
            ' The timer is stopped before Close, so the EndRecording call from the Closing handler
            ' returns at once.
            Tim.Stop()
            aviManager.Close()
            Me.Close()
            MsgBox("An error occured while recording video.")

        End Try
    End Sub

    Public Sub RecordFrame()
        ' Forces layout so the captured frame reflects the latest animation step.
        VRenderer.UpdateLayout()
        Me.RTB.Render(V)
        aviStream.AddFrame(Utility.BitmapSourceToBitmap(Me.RTB, Bitmap))
        System.Threading.Thread.Sleep(10)
    End Sub

    Public Sub ConfigureWindow()
        G1.IsEnabled = False
        BExport.IsEnabled = False
        TFile.IsEnabled = False
        BSelect.IsEnabled = False
        Bwait.Visibility = Visibility.Visible
        Bwait.RenderTransformOrigin = New Point(0.5, 0.5)
        Dim rt As New RotateTransform(0)
        Bwait.RenderTransform = rt
        ' Spins the wait indicator once per second, with easing at both ends, until the window
        ' goes away.
        rt.BeginAnimation(RotateTransform.AngleProperty, New DoubleAnimation(0, 360, New Duration(TimeSpan.FromMilliseconds(1000))) With _
            {.AccelerationRatio = 0.5, .DecelerationRatio = 0.5, .RepeatBehavior = RepeatBehavior.Forever})
    End Sub

    Public Sub ConfigureVRenderer()
        If R1.IsChecked Then
            VRenderer.Width = 640
            VRenderer.Height = 480
            RTB = New RenderTargetBitmap(640, 480, 96, 96, PixelFormats.Pbgra32)
        End If
        If R2.IsChecked Then
            VRenderer.Width = 800
            VRenderer.Height = 600
            RTB = New RenderTargetBitmap(800, 600, 96, 96, PixelFormats.Pbgra32)
        End If
        If R3.IsChecked Then
            VRenderer.Width = 1024
            VRenderer.Height = 756
            RTB = New RenderTargetBitmap(1024, 756, 96, 96, PixelFormats.Pbgra32)
        End If
        If R4.IsChecked Then
            VRenderer.Width = 1280
            VRenderer.Height = 800
            RTB = New RenderTargetBitmap(1280, 800, 96, 96, PixelFormats.Pbgra32)
        End If

        ' One of the four size options must be checked; otherwise RTB stays Nothing, this line
        ' throws, and the export handler's outer catch reports the failure.
        Bitmap = New System.Drawing.Bitmap(CInt(RTB.Width), CInt(RTB.Height))

        VRenderer.UpdateLayout()

        MainWindowManager.LoadRunnerBackground(Editor, VRenderer)
        VRenderer.Aspect = Editor.Ribbon._Quicks.Aspect

        VRenderer.LoadRunnerFromEditor(Editor)
        VRenderer.StartSequence(MainWindowManager.GetSequenceFromEditor(Editor), MainWindowManager.GetTargetsFromPresenter(Editor, VRenderer), -1, True)
    End Sub

    Private Sub ExportVideo_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Every Close call, including the ones in error paths, passes through this prompt;
        ' answering No cancels the close.
        If MsgBox("Are You Sure you want to cancel recordig?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            EndRecording(True)
        Else
            e.Cancel = True
        End If
    End Sub
End Class
