' Shows a dialog where the user picks or types a video address, previews it, and on OK either
' inserts a new video item into the editor or updates an existing one. ShowAdd or ShowEdit sets
' the mode flag and the preview, then blocks in ShowDialog. BOk_Click reads that flag to choose
' its branch. Both branches snapshot the preview through GetFinalBitmap and record their work in a
' ChangeCollection handed to the editor's change manager. Editing the address reloads the preview,
' and moving the progress slider seeks it.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports IO = System.IO

#End Region 'Imports 

Public Class VideoOpen

#Region " Constructors "

    Public Sub New(ByVal editor As Editor)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Editor = editor

    End Sub

#End Region 'Constructors 

#Region " Properties "

    Public ReadOnly Property Editor As Editor
        Get
            Return _Editor
        End Get
    End Property
    Friend _Editor As Editor

    Public ReadOnly Property IsAdd As Boolean
        Get
            Return _IsAdd
        End Get
    End Property
    Friend _IsAdd As Boolean = False

#End Region 'Properties 

#Region " Methods "

    ''' <summary>
    ''' Keeps the item in _EditItem for the edit branch of BOk_Click. An address that cannot be
    ''' parsed as a Uri leaves the preview empty instead of throwing.
    ''' </summary>
    Public Function ShowEdit(ByVal item As EditVideo)

        _IsAdd = False

        tUrl.Text = item.Uri
        Media.Source = Nothing
        Try
            Media.Source = New Uri(item.Uri)
        Catch ex As Exception
            Media.Source = Nothing
        End Try

        _EditItem = item
        ShowDialog()

    End Function
    Friend _EditItem As EditVideo

    ''' <summary>
    ''' Clearing the text raises tUrl_TextChanged, which stops playback if the box held text.
    ''' </summary>
    Public Function ShowAdd()

        _IsAdd = True

        tUrl.Text = ""
        Media.Source = Nothing
        ShowDialog()

    End Function

#End Region 'Methods 

#Region " Events Handlers "


    Private Sub BPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BPause.Click

        Media.Pause()

    End Sub

    Private Sub BPlay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BPlay.Click

        Media.Play()

    End Sub

    Private Sub BCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BCancel.Click

        Close()

    End Sub

    Private Sub BOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BOk.Click

        Dim changes As New ChangeCollection
        Dim newData As New Dictionary(Of String, Object)

        If IsAdd = True Then

            Dim videoItem As New EditVideo
            videoItem.Name = Editor.BeginInsert.GetName("Video")
            ' Uses the inverse of the editor view, so at a view scale of 2 the item gets scale
            ' 0.5, and a view rotation of 30 gives an item rotation of -30.
            videoItem.Scale = 1 / Editor.Editor.Scale
            videoItem.Rotation = -Editor.Editor.Rotate
            newData("Image") = GetFinalBitmap()
            newData("Uri") = tUrl.Text
            Dim newsize As Size
            ' Size is half the background surface, and the offset below centres the item on the
            ' current frame. For example, an 800×600 background gives a 400×300 item placed at the
            ' frame centre plus (-200, -150).
            newsize = New Size(Editor.Editor.Back.ActualWidth / 2, Editor.Editor.Back.ActualHeight / 2)
            newData("Size") = newsize

            videoItem.Location = Editor.Editor.getFrameCenter(Editor.Editor.GetcurrentFrame) + New Point(-newsize.Width / 2, -newsize.Height / 2)
            videoItem.SetData(newData)

            ' Locked is True only when the insert-as-container toggle is unchecked.
            videoItem.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = WPFControls.CheckValue.None

            _Editor.Editor.Add(videoItem, changes)
            videoItem.UpdateLayout()
            ' The item must be added and laid out first so a friend parent can be found at its
            ' position. It is attached only if both checks pass.
            Dim newParent = CType(Editor.Editor.GetAvailableFriendAt(CType(videoItem, IChild), True), Media.Visual)
            If _Editor.Editor.CanChangeParent(videoItem) AndAlso _Editor.Editor.IsValidFriendParentValue(CType(newParent, EditItem)) Then _Editor.Editor.AddFriendToParent(videoItem, CType(newParent, IVisual), changes)
            BeginInsert.ProcessAddTransition(Editor, videoItem, changes)

        Else

            ' Both snapshots use the same three keys and are stored together in the EditorChange.
            ' The new size keeps the item's current rendered size.
            Dim oldData As New Dictionary(Of String, Object)
            oldData("Image") = _EditItem.VideoImage
            oldData("Uri") = _EditItem.Uri
            oldData("Size") = _EditItem.GetSize
            newData("Image") = GetFinalBitmap()
            newData("Uri") = tUrl.Text
            newData("Size") = New Size(_EditItem.ActualWidth, _EditItem.ActualHeight)

            _EditItem.SetData(newData)
            changes.Add(New EditorChange(Editor, "Action", "EditVideo", "Item", _EditItem, "OldData", oldData, "NewData", newData))

        End If

        ' Empty change sets are not recorded. The edit branch always adds one change.
        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)
        Close()

    End Sub

    Private Sub Media_MediaOpened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Media.MediaOpened

        ' The slider range is the duration in seconds, or 0 when the media reports no time span.
        mProgress.Maximum = If(Media.NaturalDuration.HasTimeSpan, Media.NaturalDuration.TimeSpan.TotalSeconds, 0)
        Media.Play()

    End Sub

    Private Sub tUrl_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tUrl.TextChanged

        If tUrl.Text = "" Then
            Media.Stop()
            Media.Source = Nothing
            mProgress.Maximum = 0
        Else
            Media.Stop()
            Try
                ' Partial or relative text throws while typing, which gives a beep and an empty
                ' preview. Every keystroke restarts loading.
                Media.Source = New Uri(tUrl.Text)
            Catch ex As Exception
                Beep()
                Media.Source = Nothing
            End Try
        End If

    End Sub

    Private Sub mProgress_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mProgress.ValueChanged

        ' Display VideoPosition
        If mProgress.Maximum > 0 Then
            Media.Position = TimeSpan.FromSeconds(mProgress.Value)
        End If

    End Sub

    Private Sub VideoOpen_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Playback stops on every visibility change, both when opening and when closing.
        Media.Stop()
        If e.NewValue = True Then Return
    End Sub

    ''' <summary>
    ''' One brush is reused across captures and is pointed at Media each time.
    ''' </summary>
    Dim videoCapture As New Media.VisualBrush()

    ''' <summary>
    ''' Draws a translucent black backdrop with alpha 100, then the live video stretched over it,
    ''' into a w×h Pbgra32 bitmap at 96 DPI.
    ''' </summary>
    Public Function CaptureBitmap(ByVal w As Integer, ByVal h As Integer) As BitmapSource
        Dim rtb As New RenderTargetBitmap(w, h, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        Dim dv As New Media.DrawingVisual()

        videoCapture.Visual = Media

        Dim dc As Media.DrawingContext

        dc = dv.RenderOpen()
        dc.DrawRectangle(New Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 0, 0, 0)), Nothing, New Rect(0, 0, w, h))
        dc.DrawRectangle(videoCapture, Nothing, New Rect(0, 0, w, h))
        dc.Close()

        rtb.Render(dv)
        Return rtb

    End Function

    Public Function GetFinalBitmap() As BitmapSource
        ' Without a video track it returns a 2×2 bitmap; otherwise it uses the native size, for
        ' example 1920×1080.
        If Media.HasVideo = False Then
            Return CaptureBitmap(2, 2)
        End If
        Return CaptureBitmap(Media.NaturalVideoWidth, Media.NaturalVideoHeight)
    End Function

    Private Sub BSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BSelect.Click

        Dim openFileDialog As New OpenFileDialog()
        openFileDialog.Filter = "Media files|*.mp4;*.wmv;*.avi|All Files|*.*"

        ' ShowDialog returns a nullable Boolean. Cancelling gives False, while choosing a file
        ' sets the text and triggers the preview load.
        If openFileDialog.ShowDialog() = False Then Return

        tUrl.Text = openFileDialog.FileName

    End Sub

#End Region 'Events Handlers 

End Class
