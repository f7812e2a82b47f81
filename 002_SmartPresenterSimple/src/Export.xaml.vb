' Implements the export dialog, which writes the open presentation from its Editor into a folder
' named after the chosen name, inside the chosen parent folder. Show stores the editor before the
' dialog opens, because Export_Loaded reads it to fill the folder and name boxes. The checkboxes
' switch the OK button and the frame-source choice on and off. Bok_Click checks the inputs and
' passes the checkbox states to Export. Export then writes, in order: the player package, the
' media copies, the player executables, the PDF and/or PNG images, and finally the HTML files.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Windows.Controls

Public Class Export

    Dim editor As Editor

    ''' <summary>
    ''' The editor must be set before ShowDialog, since Export_Loaded and every later handler read
    ''' it.
    ''' </summary>
    Public Overloads Sub Show(editor As Editor)
        Me.editor = editor
        ShowDialog()
    End Sub

    ''' <summary>
    ''' Validates the inputs and calls Export. The window closes only when Export returns True, so a
    ''' failed export leaves the dialog open for another try.
    ''' </summary>
    Private Sub Bok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bok.Click
        If Not System.IO.Directory.Exists(tBox1.Text) Then
            MsgBox("Folder doesn't exist.")
            tBox1.Focus()
            Return
        End If
        If tName.Text = "" Then
            MsgBox("Please enter a name.")
            Return
        End If
        If System.IO.Directory.Exists(System.IO.Path.Combine(tBox1.Text, tName.Text)) Then
            If MsgBox("Directory Exists. If ypu proceed Branonor may overwrite some files.", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return
        End If
        ' Player and HTML formats need exactly Checked, while PDF and images accept any state
        ' other than None. When [call] is checked, 0 is passed (export every slide); otherwise 1
        ' (export only slides targeted by animation effects).
        If Me.Export(CWin7.Checked = WPFControls.CheckValue.Checked, CWin8.Checked = WPFControls.CheckValue.Checked, CHTML5.Checked = WPFControls.CheckValue.Checked, CHTML5NotEmbeded.Checked = WPFControls.CheckValue.Checked, If([call].Checked = WPFControls.CheckValue.Checked, 0, 1), CPDF.Checked <> WPFControls.CheckValue.None, CImgs.Checked <> WPFControls.CheckValue.None) Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the output folder cannot be created or the player package cannot be
    ''' written; the other formats report problems in a message box, or not at all, and still return
    ''' True.
    ''' </summary>
    Public Function Export(win7 As Boolean, win8 As Boolean, html5 As Boolean, html5NotEmbeded As Boolean, sourceFrames As Integer, savepdf As Boolean, saveimages As Boolean) As Boolean
        editor.FreeForAction()
        Dim path = System.IO.Path.Combine(tBox1.Text, tName.Text)
        If Not System.IO.Directory.Exists(path) Then
            Try
                System.IO.Directory.CreateDirectory(path)
            Catch ex As Exception
                MsgBox("Unable to create directory '" & path & "'")
                Return False
            End Try
        End If
        ' Output files sit inside a folder named after the presentation, e.g. parent folder, name
        ' "Talk" gives Talk\Talk.notzyx, Talk\Talk.pdf and Talk\Talk.html.
        Dim file = System.IO.Path.Combine(path, tName.Text)
        Dim fileNotzyx = file
        If Not fileNotzyx.ToLower.EndsWith(".notzyx") Then
            fileNotzyx += ".notzyx"
        End If
        ' The package file is needed by both player executables, so it is written when either one
        ' is selected.
        If win7 OrElse win8 Then
            Dim stream = New System.IO.FileStream(fileNotzyx, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
            If Not stream.CanWrite Then
                stream.Close()
                MsgBox("Unable to write exported files.")
                Return False
            End If
            stream.SetLength(0)

            Dim header = ZPPHeader.FromEditor(editor)
            header.Export = True
            If Not FileZPP.SaveTo(stream, header, editor) Then
                MsgBox("Sorry. An Error occured while exporting file.")
                Return False
            Else
                stream.Flush()
                stream.Close()
            End If
        End If
        ' Media files are renamed by position: 0 is always reserved for the background sound, even
        ' if that file does not exist, and videos follow from 1 in child order. The counter
        ' advances even for a missing video file, so with two videos they always become media\1
        ' and media\2 plus their own extensions.
        If win7 OrElse win8 OrElse html5 OrElse html5NotEmbeded Then
            'copy media
            Dim nmedia As Integer = 0
            If System.IO.File.Exists(editor.BackSound) Then
                My.Computer.FileSystem.CopyFile(editor.BackSound, System.IO.Path.Combine(path, "media\" & nmedia & System.IO.Path.GetExtension(editor.BackSound)), True)
            End If
            nmedia += 1
            For i = 0 To editor.Editor.Children.Count - 1
                If TypeOf editor.Editor.Children.Item(i) Is EditVideo Then
                    Dim ev = DirectCast(editor.Editor.Children.Item(i), EditVideo)
                    If System.IO.File.Exists(ev.Uri) Then
                        Dim p2 = System.IO.Path.Combine(path, "media\" & nmedia & System.IO.Path.GetExtension(ev.Uri))
                        My.Computer.FileSystem.CopyFile(ev.Uri, p2, True)
                    End If
                    nmedia += 1
                End If
            Next
        End If

        ' The player executable is copied out of an embedded resource. The stream length is set to
        ' the data length so that a longer, older file is cut down to size.
        If win7 Then
            Try
                Dim stream = New System.IO.FileStream(path & "\Branonor Player win 7.exe", System.IO.FileMode.OpenOrCreate)
                Dim data = HTML5Exporter.ReadEmbededResourceBytes("Branonor Player win 7.exe")
                stream.SetLength(data.Length)
                stream.Write(data, 0, data.Length)
                stream.Close()
            Catch ex As Exception
                MsgBox("Unable to export presentation for win 7.")
            End Try
        End If

        If win8 Then
            Try
                Dim stream = New System.IO.FileStream(path & "\Branonor Player win 8.exe", System.IO.FileMode.OpenOrCreate)
                Dim data = HTML5Exporter.ReadEmbededResourceBytes("Branonor Player win 8.exe")
                stream.SetLength(data.Length)
                stream.Write(data, 0, data.Length)
                stream.Close()
            Catch ex As Exception
                MsgBox("Unable to export presentation for win 8.")
            End Try
        End If

        ' Text items are switched into capture mode before any slide is rendered and switched back
        ' after the last image and the PDF are done. The reset loop must stay after the capture
        ' loop.
        If savepdf OrElse saveimages Then
            For i = 0 To editor.Editor.Children.Count - 1
                If TypeOf editor.Editor.Children.Item(i) Is EditText Then
                    Dim item = DirectCast(editor.Editor.Children.Item(i), EditText)
                    item.SetForImageCapture()
                End If
            Next

            ' Pages and images are 1024 by 756, or 1280 by 720 when the ribbon aspect setting is
            ' 2.
            Dim visualSize As New Size(1024, 756)
            If editor.Ribbon._Quicks.Aspect = 2 Then visualSize = New Size(1280, 720)
            Dim pdfDocument As PdfDocument = Nothing
            If savepdf Then
                pdfDocument = New PdfDocument()
            End If
            Dim slidesToExport = New List(Of Integer)
            ' With 1, slides follow the order of the animation pane, and a slide targeted by
            ' several effects is exported once per effect. Any other value leaves the list empty,
            ' so only the overview is produced.
            If sourceFrames = 0 Then
                For j = 0 To editor.Editor.Children.Count - 1
                    slidesToExport.Add(j)
                Next
            ElseIf sourceFrames = 1 Then
                For j = 0 To editor.APane.Panel.Children.Count - 1
                    If TypeOf editor.APane.Panel.Children.Item(j) Is VTransitionEffect Then
                        Dim tff = DirectCast(editor.APane.Panel.Children.Item(j), VTransitionEffect)
                        If TypeOf tff.Target Is EditItem Then slidesToExport.Add(editor.Editor.Children.IndexOf(tff.Target))
                    End If
                Next
            End If
            If saveimages Then
                System.IO.Directory.CreateDirectory(path & "/imgs/")
            End If
            ' Index -1 renders the overview image first, saved as overview.png. Later images are
            ' named by their position in slidesToExport, not by child index, e.g. slides [3, 5]
            ' become 0.png and 1.png.
            For i = -1 To slidesToExport.Count - 1
                Dim image As BitmapSource
                If i = -1 Then
                    image = editor.Overview.GetOverviewImage(visualSize)
                Else
                    image = editor.ThumbnailManager.GetItemImage(slidesToExport.Item(i), visualSize)
                End If
                If savepdf Then
                    ' Each page is sized to the capture size, so the image fills it exactly from
                    ' the origin.
                    Dim page = pdfDocument.AddPage()
                    page.Width = visualSize.Width
                    page.Height = visualSize.Height
                    Dim gfx = XGraphics.FromPdfPage(page)
                    DrawImage(gfx, image, 0, 0, CInt(visualSize.Width), CInt(visualSize.Height))
                End If
                If saveimages Then
                    Dim png As New PngBitmapEncoder()
                    png.Frames.Add(BitmapFrame.Create(image))
                    Dim s = New System.IO.FileStream(path & "/imgs/" & If(i = -1, "overview", i.ToString) & ".png", System.IO.FileMode.Create)
                    s.SetLength(0)
                    png.Save(s)
                    s.Close()
                End If
            Next
            If pdfDocument IsNot Nothing Then pdfDocument.Save(file + ".pdf")
            For i = 0 To editor.Editor.Children.Count - 1
                If TypeOf editor.Editor.Children.Item(i) Is EditText Then
                    Dim item = DirectCast(editor.Editor.Children.Item(i), EditText)
                    item.ResetStateAfterImageCapture()
                End If
            Next
        End If

        ' The third argument selects embedded images for the single-file HTML. The separate-images
        ' variant also receives the output folder to write alongside.
        If html5 Then
            Dim stream = New System.IO.FileStream(file + ".html", System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
            stream.SetLength(0)
            HTML5Exporter.WriteHTML5(editor, stream, True, "")
            stream.Flush()
            stream.Close()
        End If

        If html5NotEmbeded Then
            Dim stream = New System.IO.FileStream(file + "-separateImages.html", System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
            stream.SetLength(0)
            HTML5Exporter.WriteHTML5(editor, stream, False, path)
            stream.Flush()
            stream.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' PdfSharp cannot draw a WPF BitmapSource directly, so the image is first encoded as PNG into
    ''' a memory stream and then loaded as an XImage.
    ''' </summary>
    Private Shared Sub DrawImage(ByVal gfx As XGraphics, ByVal source As BitmapSource, ByVal x As Int32, ByVal y As Int32, ByVal width As Int32, ByVal height As Int32)
        Dim png As New PngBitmapEncoder
        png.Frames.Add(BitmapFrame.Create(source))
        Dim ms As New System.IO.MemoryStream
        png.Save(ms)
        ' Rewound, as the image is read from the stream's position.
        ms.Position = 0
        Dim xsource = XImage.FromStream(ms)
        gfx.DrawImage(xsource, x, y, width, height)
    End Sub

    Private Sub BSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BSelect.Click
        Dim f As New System.Windows.Forms.FolderBrowserDialog
        If f.ShowDialog() <> Forms.DialogResult.OK Then Return
        tBox1.Text = f.SelectedPath
    End Sub

    ''' <summary>
    ''' Fills in the last saved file's folder and base name. A new presentation instead gets a
    ''' default name and a subfolder of My Documents, created on a best-effort basis with errors
    ''' ignored.
    ''' </summary>
    Private Sub Export_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If editor.CurrentFileName <> "" Then
            tBox1.Text = System.IO.Path.GetDirectoryName(editor.CurrentFileName)
            tName.Text = System.IO.Path.GetFileNameWithoutExtension(editor.CurrentFileName)
        Else
            Dim folder = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Branonor"
            Try
                If Not System.IO.Directory.Exists(folder) Then System.IO.Directory.CreateDirectory(folder)
            Catch ex As Exception

            End Try
            tName.Text = "Presentation1"
            tBox1.Text = folder
        End If
    End Sub

    Private Sub CImgs_CheckedChanged(sender As Object, e As EventArgs) Handles CImgs.CheckedChanged
        UpdateOk()
        UpdateCAll()
    End Sub

    Private Sub CPDF_CheckedChanged(sender As Object, e As EventArgs) Handles CPDF.CheckedChanged
        UpdateOk()
        UpdateCAll()
    End Sub

    ''' <summary>
    ''' The frame-source choice only matters for PDF and image export, so it is shown only while one
    ''' of them is checked. The IsLoaded guard skips changes that fire before the window has loaded.
    ''' </summary>
    Sub UpdateCAll()
        If Not IsLoaded Then Return
        If CPDF.Checked = WPFControls.CheckValue.Checked OrElse CImgs.Checked = WPFControls.CheckValue.Checked Then
            [call].Visibility = Windows.Visibility.Visible
        Else
            [call].Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub CHTML5_CheckedChanged(sender As Object, e As EventArgs) Handles CHTML5.CheckedChanged
        UpdateOk()
    End Sub

    Private Sub CHTML5NotEmbeded_CheckedChanged(sender As Object, e As EventArgs) Handles CHTML5NotEmbeded.CheckedChanged
        UpdateOk()
    End Sub

    Private Sub CWin7_CheckedChanged(sender As Object, e As EventArgs) Handles CWin7.CheckedChanged
        UpdateOk()
    End Sub

    Private Sub CWin8_CheckedChanged(sender As Object, e As EventArgs) Handles CWin8.CheckedChanged
        UpdateOk()
    End Sub

    ''' <summary>
    ''' OK is enabled only while at least one format is fully Checked.
    ''' </summary>
    Sub UpdateOk()
        If Not IsLoaded Then Return
        If CWin7.Checked = WPFControls.CheckValue.Checked OrElse _
            CWin8.Checked = WPFControls.CheckValue.Checked OrElse _
            CHTML5.Checked = WPFControls.CheckValue.Checked OrElse _
            CHTML5NotEmbeded.Checked = WPFControls.CheckValue.Checked OrElse _
            CPDF.Checked = WPFControls.CheckValue.Checked OrElse _
            CImgs.Checked = WPFControls.CheckValue.Checked Then
            Bok.IsEnabled = True
        Else
            Bok.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Video export needs at least one animation-pane entry. This dialog closes before the video
    ''' dialog opens modally, so the two are never shown together.
    ''' </summary>
    Private Sub BVideo_Click(sender As Object, e As EventArgs) Handles BVideo.Click
        If editor.APane.Panel.Children.Count = 0 Then
            MsgBox("There is no animation to record.")
            Return
        End If
        Me.Close()
        Dim v As New ExportVideo(editor)
        v.ShowDialog()
    End Sub
End Class
