' The start page lists recently opened presentation files and installed templates, fills in their
' thumbnails lazily, and hands the window over to the editor when an item is chosen. The
' constructor builds the shared popup menu and reads both lists. Each time the page's visibility
' changes, a 100 ms timer starts, and each tick loads one file header, alternating between the two
' lists. The timer stops once the page is hidden or no unloaded item is left. Shared functions
' keep the recent-files text file, capped at 50 entries with the newest last, and update the live
' page's lists when one exists.
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects

Class StartPage


    ''' <summary>
    ''' Wraps the RC menu in a RectShadow and makes it the popup's only child. AllowsTransparency
    ''' lets the wrapper draw outside an opaque box, and StaysOpen = False closes the menu on any
    ''' outside click. The constructor runs this before any item exists, so item_OptionButtonClicked
    ''' never opens an empty popup.
    ''' </summary>
    Sub LoadRC()
        Dim rs As New WPFControls.Controls.RectShadow()
        rs.Children.Add(RC)
        DropDown.Child = rs
        DropDown.AllowsTransparency = True
        DropDown.Placement = Primitives.PlacementMode.Left
        DropDown.StaysOpen = False
    End Sub
    ''' <summary>
    ''' A DispatcherTimer ticks on the UI thread, so each tick does only one header read to keep the
    ''' page responsive between reads.
    ''' </summary>
    Public WithEvents LoaderTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
    ''' <summary>
    ''' These lists track the tiles held in WFiles and WTemplates, and they are the lists the
    ''' thumbnail loader scans. Their order need not match the panels' child order: inserted tiles
    ''' go to list index 0 but to panel index 1 or 2.
    ''' </summary>
    Public Files As New List(Of StartItem), Templates As New List(Of StartItem)
    Private Sub LoaderTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoaderTimer.Tick


        ' A hidden page stops loading. StartPage_IsVisibleChanged restarts the timer when the page
        ' is shown again.
        If IsVisible Then
        Else
            LoaderTimer.Stop()
            Exit Sub
        End If


        ' False means neither list has an item still in the NotLoaded state.
        If LoadNextTemplateOrFile() = False Then
            LoaderTimer.Stop()
        End If

    End Sub

    'loaders


    Sub LoadSimpleData()
        Files.Clear()
        Templates.Clear()
        ' The three fixed action tiles get their captions and icons. Their Bo element is collapsed
        ' and GT's margin is zeroed.
        BlankItem.SetData(New StartItemData("Blank Presentation", Nothing, New BitmapImage(New Uri("pack://application:,,,/images/editoricons/blank.png"))))
        OpenExistingFile.SetData(New StartItemData("Open File", Nothing, New BitmapImage(New Uri("pack://application:,,,/images/editoricons/open.png"))))
        DonwloadTemps.SetData(New StartItemData("Download Templates", Nothing, New BitmapImage(New Uri("pack://application:,,,/images/editoricons/download.png"))))
        BlankItem.Bo.Visibility = Visibility.Collapsed
        BlankItem.GT.Margin = New Thickness(0)
        OpenExistingFile.Bo.Visibility = Visibility.Collapsed
        OpenExistingFile.GT.Margin = New Thickness(0)
        DonwloadTemps.Bo.Visibility = Visibility.Collapsed
        DonwloadTemps.GT.Margin = New Thickness(0)
        ' The recent list holds one path per line, with AddFileToFilesList appending the newest
        ' last. Reversing the lines puts the newest tile first.
        Dim s As String = My.Application.Info.DirectoryPath & "\sp\My Files.txt"
        If IO.File.Exists(s) Then
            Dim t() As String = IO.File.ReadAllLines(s)
            Array.Reverse(t)
            For m = 0 To t.Length - 1
                ' Paths whose file no longer exists are skipped on screen but stay in the text
                ' file.
                If IO.File.Exists(t(m)) Then
                    Dim a As New StartItem()
                    WFiles.Children.Add(a)

                    Dim d As New StartITemData(IO.Path.GetFileNameWithoutExtension(t(m)), t(m), Nothing)
                    a.SetData(d)
                    a.Type = StartITemType.File
                    Files.Add(a)
                    a.UseToolTip = True
                    AddHandler a.Click, AddressOf FileItem_Click
                    ' Right-clicking a tile and pressing its options button both open the same
                    ' shared menu.
                    AddHandler a.MouseRightButtonUp, AddressOf item_OptionButtonClicked
                    AddHandler a.OptionsButtonClicked, AddressOf item_OptionButtonClicked
                End If
            Next m
        End If
        Dim tf As String = My.Application.Info.DirectoryPath & "\nres\templates\"
        If IO.Directory.Exists(tf) Then
            Dim l = IO.Directory.GetFiles(tf)
            Dim templates1 As New List(Of String)

            For m = 0 To l.Length - 1
                ' This match is case-sensitive, so a file ending in ".BRANONOR" is not listed.
                If l(m).EndsWith(".branonor") Then
                    templates1.Add(l(m))
                End If
            Next m
            For x = 0 To templates1.Count - 1
                Dim a As New StartItem()
                WTemplates.Children.Add(a)
                Dim d As New StartITemData(IO.Path.GetFileNameWithoutExtension(templates1(x)), templates1(x), Nothing)
                ' Marking the template NotLoaded queues it for LoadNextTemplate on a later timer
                ' tick.
                d.LoadState = LoadState.NotLoaded
                a.SetData(d)
                Templates.Add(a)
                a.Type = StartITemType.Template
                a.UseToolTip = True
                AddHandler a.Click, AddressOf TempItem_Click
                AddHandler a.MouseRightButtonUp, AddressOf item_OptionButtonClicked
                AddHandler a.OptionsButtonClicked, AddressOf item_OptionButtonClicked
            Next x
        End If
    End Sub

    Private Sub BlankItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BlankItem.Click
        ' LoadEditor must run first so that Current.Editor is set before it becomes the window
        ' content and starts a new document.
        MainWindowManager.LoadEditor()
        MainWindowManager.Current.Window.Content = MainWindowManager.Current.Editor
        MainWindowManager.Current.Editor.BeginNew()
    End Sub

    ''' <summary>
    ''' One popup and one menu serve every tile. item_OptionButtonClicked re-targets them to the
    ''' clicked item each time.
    ''' </summary>
    Friend DropDown As New Primitives.Popup, RC As New ItemMenu

    ''' <summary>
    ''' Returns True and shows the editor when Editor.OpenFile succeeds, and otherwise puts the
    ''' start page back as content. Exceptions thrown by OpenFile pass through to the caller, which
    ''' TryOpenFile catches.
    ''' </summary>
    Function LoadFile(ByVal file As String, ByVal template As Boolean) As Boolean
        MainWindowManager.LoadEditor()
        Dim a As Boolean = Editor.OpenFile(file, MainWindowManager.Current.Editor, template)
        If a Then
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.Editor
            Return True
        Else
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.StartPage
            Return False
        End If

    End Function

    Public Sub item_OptionButtonClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender must be a StartItem, or DirectCast throws. The menu is anchored to that
        ' item's Bo element and told which item it acts on.
        DropDown.PlacementTarget = DirectCast(sender, StartItem).Bo
        RC.SetCurrentItem(DirectCast(sender, StartItem))
        DropDown.IsOpen = True
    End Sub

    Friend Sub FileItem_Click(ByVal sender As StartItem, ByVal e As System.EventArgs)
        LoadFile(sender.Data.Source, False)
    End Sub
    Friend Sub TempItem_Click(ByVal sender As StartItem, ByVal e As System.EventArgs)
        TryOpenFile(sender.Data.Source, True)
    End Sub
    Public Sub TryOpenFile(ByVal source As String, ByVal template As Boolean)
        Try

            LoadFile(source, template)
        Catch ex As Exception
            MsgBox("Failed to load file")
            MainWindowManager.Current.ShowStartPage()
        End Try
    End Sub

    ''' <summary>
    ''' Toggled on every call of LoadNextTemplateOrFile to decide which list gets the first try.
    ''' </summary>
    Friend _LastFile As Boolean = True
    ''' <summary>
    ''' Loads at most one thumbnail per call, alternating between the file and template lists so
    ''' neither waits for the other. A False from the first loader, meaning nothing is left there,
    ''' moves on to the other list in the same call.
    ''' </summary>
    Function LoadNextTemplateOrFile() As Boolean
        ' With two files and one template, starting from True, the calls load F1, then T1, then
        ' F2. The fourth call flips the flag to True, finds no template and no file, and returns
        ' False, so the timer stops.
        If _LastFile Then
            _LastFile = False
            If Not loadNextFile() Then
                Return LoadNextTemplate()
            End If
        Else
            _LastFile = True
            If Not LoadNextTemplate() Then
                Return loadNextFile()
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads only the presentation header through FileZPP.LoadHeader and stores the header and its
    ''' thumbnail on the item. Any exception, including a missing file under FileMode.Open, marks
    ''' the item Failed, so the loaders never pick it again. OnChanged is raised only on success.
    ''' </summary>
    Function LoadData(ByVal visual As StartItem)
        Try


            Using x As New IO.FileStream(visual.Data.Source, IO.FileMode.Open)
                Dim head As ZPPHeader = FileZPP.LoadHeader(x)
                visual.Data.Data = head
                visual.Data.Image = head.Thumbnail
            End Using
            visual.Data.LoadState = LoadState.Loaded
            visual.Data.OnChanged()
        Catch ex As Exception
            visual.Data.LoadState = LoadState.Failed
            Return False
        End Try

        Return True
    End Function


    Function LoadNextTemplate() As Boolean
        ' Scans for the first NotLoaded template. It returns True even if LoadData fails, because
        ' the item leaves NotLoaded either way (Loaded or Failed), so the next scan moves past it.
        For n = 0 To Templates.Count - 1
            If Templates(n).Data.LoadState = LoadState.NotLoaded Then
                LoadData(Templates(n))
                Return True
            End If
        Next n
        Return False
    End Function
    Function loadNextFile() As Boolean
        For n = 0 To Files.Count - 1
            If Files(n).Data.LoadState = LoadState.NotLoaded Then
                LoadData(Files(n))
                Return True
            End If
        Next n
        Return False
    End Function
    ''' <summary>
    ''' Started on every visibility change. If the page is hidden, the first tick stops it again.
    ''' </summary>
    Sub BeginLoad()
        LoaderTimer.Start()
    End Sub


    ''' <summary>
    ''' InitializeComponent must come first because the later steps use named elements. The lists
    ''' are filled here, but thumbnails wait for the timer.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        FilesList.SB.StyleIndex = 1
        LoadRC()
        LoadSimpleData()
        Try

            ' A missing background image only shows a message. The page still finishes building.
            Grid2.Background = New ImageBrush(New BitmapImage(New Uri("pack://application:,,,/images/backs/back2.jpg")))
        Catch ex As Exception
            MsgBox("unable to load background")
        End Try
        UpdatetUserText()

    End Sub


    Sub UpdatetUserText()
        Dim s As String = LogWindow.GetUser
        ' An empty user name from LogWindow.GetUser shows a login prompt in place of a greeting.
        If s <> "" Then
            tUser.Content = "Hello " & s
        Else
            tUser.Content = "Log in."
        End If
    End Sub
    ''' <summary>
    ''' Compares paths case-insensitively and reloads each matching tile's header at once rather
    ''' than through the timer, so an edited file shows its new thumbnail.
    ''' </summary>
    Sub UpdateVisualOfPath(ByVal path As String)
        path = path.ToLower
        For m = 0 To Files.Count - 1
            If Files(m).Data.Source.ToLower = path Then
                Files(m).Data.LoadState = LoadState.NotLoaded
                LoadData(Files(m))
            End If
        Next m
    End Sub
    ''' <summary>
    ''' Returns False when the path was already listed (it is moved to the end as most recent) or
    ''' when the folder or file can't be made. It returns True only for a new entry. For example,
    ''' adding "b" to [a, b, c] writes [a, c, b]. The path is stored lowercased.
    ''' </summary>
    Public Shared Function AddFileToFilesList(ByVal path As String)
        path = path.ToLower
        Dim folder As String = My.Application.Info.DirectoryPath & "\sp"
        Dim fl As String = folder & "\my files.txt"
        Dim data As New List(Of String)
        Try

            If Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If
            ' Opening with OpenOrCreate and closing at once creates an empty list file if none
            ' exists, so ReadAllLines below has something to read.
            Dim i As New IO.FileStream(fl, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite)
            i.Close()
        Catch ex As Exception
            Return False
        End Try

        data.AddRange(IO.File.ReadAllLines(fl))
        For n = 0 To data.Count - 1
            If data(n).ToLower = path Then
                ' Removing inside the loop is fine because the branch returns before the loop
                ' continues.
                data.RemoveAt(n)
                data.Add(path)
                IO.File.WriteAllLines(fl, data.ToArray)
                If MainWindowManager.Current.StartPage IsNot Nothing Then
                    MainWindowManager.Current.StartPage.UpdateVisualOfPath(path)
                End If
                setLength(data)
                Return False

            End If
        Next n
        data.Add(path)
        ' Appending and then trimming keeps the 50 newest. With 50 entries, adding a 51st drops
        ' index 0, the oldest.
        setLength(data)
        Try
            IO.File.WriteAllLines(fl, data.ToArray)
        Catch ex As Exception
            Return False
        End Try

        If MainWindowManager.Current.StartPage IsNot Nothing Then
            With MainWindowManager.Current.StartPage


                Dim fp = path
                Dim a As New StartItem()
                ' The new tile goes to panel position 1 and list position 0, and its header is
                ' loaded at once rather than waiting for the timer.
                .WFiles.Children.Insert(1, a)
                Dim d As New StartITemData(IO.Path.GetFileNameWithoutExtension(fp), fp, Nothing)
                a.SetData(d)
                .Files.Insert(0, a)
                a.Type = StartITemType.File
                .LoadData(a)
                a.UseToolTip = True
                AddHandler a.Click, AddressOf .FileItem_Click
                AddHandler a.MouseRightButtonUp, AddressOf .item_OptionButtonClicked
                AddHandler a.OptionsButtonClicked, AddressOf .item_OptionButtonClicked

            End With
        End If
        Return True
    End Function
    ''' <summary>
    ''' Removes only the first case-insensitive match from the text file. It returns True if one was
    ''' found and False if none was, or if the folder or file can't be made.
    ''' </summary>
    Public Shared Function RemovePathFromFiles(ByVal path As String) As Boolean
        path = path.ToLower
        Dim folder As String = My.Application.Info.DirectoryPath & "\sp"
        Dim fl As String = folder & "\my files.txt"
        Dim data As New List(Of String)
        Try
            If Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If
            Dim i As New IO.FileStream(fl, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite)
            i.Close()
        Catch ex As Exception
            Return False
        End Try

        data.AddRange(IO.File.ReadAllLines(fl))
        For n = 0 To data.Count - 1
            If data(n).ToLower = path Then
                data.RemoveAt(n)
                IO.File.WriteAllLines(fl, data.ToArray)
                Return True
            End If
        Next n
        Return False
    End Function
    Public Shared Function AddNewTemplatefromItem(ByVal item As StartItem) As Boolean
        Dim folder As String = My.Application.Info.DirectoryPath & "\nres\templates\"
        ' The template's file name is the item's display text plus ".branonor" in the templates
        ' folder, so two items with the same text map to the same template.
        Dim fl As String = folder & item.Data.Text & ".branonor"
        Dim overwrite As Boolean = False
        If IO.File.Exists(fl) Then
            If MsgBox("A template with the same name exists.Overwrite ?", MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then
                Return False
            Else
                overwrite = True
            End If
        End If

        IO.Directory.CreateDirectory(folder)
        ' The copy overwrites because the user already confirmed above. CreateDirectory does
        ' nothing when the folder already exists.
        IO.File.Copy(item.Data.Source, fl, True)
        If overwrite Then
            Dim page = MainWindowManager.Current.StartPage
            If page IsNot Nothing Then
                Dim p As String = fl.ToLower
                For m = 0 To page.Templates.Count - 1
                    If page.Templates(m).Data.Source.ToLower = p Then
                        ' After an overwrite, the existing template tile for this path is reset
                        ' and reloaded so it shows the copied file's thumbnail instead of adding a
                        ' second tile.
                        page.Templates(m).Data._LoadState = LoadState.NotLoaded
                        page.LoadData(page.Templates(m))

                    End If
                Next m

            End If
        Else
            If MainWindowManager.Current.StartPage IsNot Nothing Then


                Dim page = MainWindowManager.Current.StartPage
                Dim a As New StartItem()
                ' A new template tile goes to panel position 2 and list position 0 and is loaded
                ' immediately.
                page.WTemplates.Children.Insert(2, a)
                Dim d As New StartITemData(item.Data.Text, fl, Nothing)
                a.SetData(d)
                page.Templates.Insert(0, a)
                a.Type = StartITemType.Template
                page.LoadData(a)
                a.UseToolTip = True

                AddHandler a.Click, AddressOf page.TempItem_Click
                AddHandler a.MouseRightButtonUp, AddressOf page.item_OptionButtonClicked
                AddHandler a.OptionsButtonClicked, AddressOf page.item_OptionButtonClicked

            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Drops the tile from the list, the panel and the recent-files text file. The presentation
    ''' file on disk is untouched.
    ''' </summary>
    Public Sub RemoveFile(ByVal item As StartItem)
        Files.Remove(item)
        WFiles.Children.Remove(item)
        RemovePathFromFiles(item.Data.Source)
    End Sub
    ''' <summary>
    ''' Removes the tile only from this page. The .branonor file stays in the templates folder, so
    ''' LoadSimpleData lists it again.
    ''' </summary>
    Public Sub RemoveTemplate(ByVal item As StartItem)
        Templates.Remove(item)
        WTemplates.Children.Remove(item)
    End Sub

    Private Sub StartPage_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

        ' Runs on both show and hide. When the page is hidden, the first tick sees IsVisible False
        ' and stops the timer.
        BeginLoad()

        If e.NewValue = True Then
            MainWindowManager.Current.Window.Title = "Branonor"
        End If

    End Sub

    Private Sub OpenExistingFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenExistingFile.Click
        Dim fd As New Microsoft.Win32.OpenFileDialog With {.Filter = "branonor|*.branonor"}
        If fd.ShowDialog = False Then
            Return
        End If
        ' The path is recorded before loading, so the tile appears or moves to the top even if
        ' opening then fails.
        AddFileToFilesList(fd.FileName)
        LoadFile(fd.FileName, False)

    End Sub
    ''' <summary>
    ''' Trims from the front so that only the last 50 entries remain. Lists of 50 or fewer are left
    ''' as they are.
    ''' </summary>
    Shared Sub setLength(ByVal l As List(Of String))
        If l.Count <= 50 Then
            Return
        End If
        l.RemoveRange(0, l.Count - 50)
    End Sub
    Private Sub BOexport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BOexport.Click
        Dim fd As New Microsoft.Win32.OpenFileDialog With {.Filter = "Exported Branonor files(.notzyx)|*.notzyx"}
        If fd.ShowDialog = False Then
            Return
        End If
        TryOpenExportedFile(fd.FileName)

    End Sub

    Sub TryOpenExportedFile(ByVal file As String)

        ' Closes the shared item menu in case it is open before another file is shown.
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        Dim fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
        ' The Finally block closes the read-only stream even when presenting throws. The exception
        ' still reaches the caller.
        Try
            MainWindowManager.Current.PresentZPPFFile(fs, file)
        Finally
            fs.Close()
        End Try
    End Sub

    Private Sub Grid5_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Grid5.MouseDown
        ' Only a left click opens the Utility.URL address. Marking the event handled stops it from
        ' reaching parent elements.
        If e.ChangedButton = Input.MouseButton.Left Then
            System.Diagnostics.Process.Start(Utility.URL(""))
            e.Handled = True
        End If
    End Sub
    Private Sub Grid5_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Grid5.MouseEnter
    End Sub

    Private Sub tUser_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tUser.MouseDown
        LogWindow.EditLogData(Me)
    End Sub

    Private Sub BRate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BRate.Click
        winDonate.ShowOnly()

    End Sub

    Private Sub DonwloadTemps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DonwloadTemps.Click
        System.Diagnostics.Process.Start(Utility.URL("templates.php"))
    End Sub

    Private Sub BAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BAbout.Click
        MainWindowManager.Current.ShowAbout()
    End Sub

    Private Sub BAbout_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BAbout.Loaded
    End Sub

    Private Sub StartPage_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        ' Below a width of 600, the guide link is collapsed to save room and shown again once the
        ' page is wider.
        If Me.ActualWidth < 600 Then
            tguide.Visibility = Windows.Visibility.Collapsed

        Else
            tguide.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    Private Sub StartPage_StylusDown(ByVal sender As Object, ByVal e As System.Windows.Input.StylusDownEventArgs) Handles Me.StylusDown

    End Sub

    Private Sub tguide_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tguide.MouseDown
        System.Diagnostics.Process.Start(Utility.URL("userguide/userguide.nres"))
    End Sub
End Class
