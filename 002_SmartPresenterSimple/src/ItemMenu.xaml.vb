''' <summary>
''' Acts as the options menu for one start page tile, with actions to open, present, copy, delete,
''' reveal or remove the file or template behind it. SetCurrentItem stores the tile in CurrentItem
''' and shows or hides the file-only buttons by its type. Every click handler then reads that shared
''' CurrentItem, so SetCurrentItem must be called with a non-null item before any button is used.
''' Each handler first closes the start page drop-down. Most handlers then stop with a message if
''' the item's data failed to load, and otherwise act on Data.Source.
''' </summary>
Public Class ItemMenu
    Friend CurrentItem As StartItem
    Public Sub SetCurrentItem(item As StartItem)
        CurrentItem = item

        ' A null item returns before any visibility change, so the buttons keep the state set for
        ' the previous item.
        If CurrentItem Is Nothing Then
            Exit Sub
        End If


        ' Types other than File and Template leave the buttons unchanged.
        If CurrentItem.Type = StartITemType.File Then
            SetForFile()
        ElseIf CurrentItem.Type = StartITemType.Template Then
            SetFortemplate()
        End If

    End Sub
    ''' <summary>
    ''' Only these four buttons are toggled by type. BNewPresent, BCopy, BDelete and BOpenInFolder
    ''' stay visible for both types.
    ''' </summary>
    Public Sub SetFortemplate()
        BPresent.Visibility = Windows.Visibility.Collapsed
        BOpenInEditor.Visibility = Windows.Visibility.Collapsed
        BRemove.Visibility = Windows.Visibility.Collapsed
        BAddTemp.Visibility = Windows.Visibility.Collapsed

    End Sub
    Public Sub SetForFile()
        BPresent.Visibility = Windows.Visibility.Visible
        BOpenInEditor.Visibility = Windows.Visibility.Visible
        BRemove.Visibility = Windows.Visibility.Visible
        BAddTemp.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub BOpen_Click(sender As Object, e As EventArgs) Handles BOpenInEditor.Click
        ' The drop-down is closed before any check, so the menu is gone even when the handler
        ' exits early with a message.
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        If CurrentItem.Data.LoadState = LoadState.Failed Then
            MsgBox("Failed to load Data")
            Exit Sub
        End If
        ' The editor is loaded first because OpenFile is handed MainWindowManager.Current.Editor
        ' as its target.
        MainWindowManager.LoadEditor()

        If SmartPresenterSimple.Editor.OpenFile(CurrentItem.Data.Source, MainWindowManager.Current.Editor, False) = True Then
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.Editor
        Else
            ' If opening fails, the window shows the start page instead of an empty editor.
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.StartPage
        End If
    End Sub

    Private Sub BNewPresent_Click(sender As Object, e As EventArgs) Handles BNewPresent.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        If CurrentItem.Data.LoadState = LoadState.Failed Then
            MsgBox("Failed to load Data")
            Exit Sub
        End If
        MainWindowManager.LoadEditor()
        ' The same flow as BOpen_Click, except OpenFile gets True as its third argument.
        If SmartPresenterSimple.Editor.OpenFile(CurrentItem.Data.Source, MainWindowManager.Current.Editor, True) = True Then
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.Editor
        Else
            MainWindowManager.Current.Window.Content = MainWindowManager.Current.StartPage
        End If

    End Sub

    Private Sub BAddTemp_Click(sender As Object, e As EventArgs) Handles BAddTemp.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        If CurrentItem.Data.LoadState = LoadState.Failed Then
            MsgBox("Failed to load Data")
            Exit Sub
        End If
        StartPage.AddNewTemplatefromItem(CurrentItem)
    End Sub

    Private Sub BCopy_Click(sender As Object, e As EventArgs) Handles BCopy.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        If CurrentItem.Data.LoadState = LoadState.Failed Then
            MsgBox("Failed to load Data")
            Exit Sub
        End If

        Dim D As New Microsoft.Win32.SaveFileDialog
        D.Filter = "branonor|*.branonor"
        ' The copy dialog suggests the source file's own name, limited by the filter to the
        ' .branonor extension.
        D.FileName = System.IO.Path.GetFileName(CurrentItem.Data.Source)

        ' ShowDialog returns a nullable Boolean. Cancel gives False and ends the copy here.
        If D.ShowDialog = False Then
            Exit Sub
        End If
        Try

            ' Overwrite is True, so an existing file at the chosen path is replaced. Any exception
            ' ends the handler before the list is updated.
            IO.File.Copy(CurrentItem.Data.Source, D.FileName, True)
        Catch ex As Exception
            MsgBox("Cannot copy file to this folder.")
            Exit Sub
        End Try
        ' This line is reached only after a successful copy, so the list never gets a path that
        ' failed to copy.
        StartPage.AddFileToFilesList(D.FileName)


    End Sub

    Private Sub BDelete_Click(sender As Object, e As EventArgs) Handles BDelete.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        ' Any type other than File takes the template branch.
        If CurrentItem.Type = StartITemType.File Then

            If MsgBox("Are you sure you want to delete file from your computer.", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            If IO.File.Exists(CurrentItem.Data.Source) = True Then
                Try

                    ' The file is deleted before the tile is removed, so a failed delete leaves
                    ' the tile in place. If the file no longer exists, neither step runs.
                    IO.File.Delete(CurrentItem.Data.Source)
                    MainWindowManager.Current.StartPage.RemoveFile(CurrentItem)
                Catch ex As Exception
                    MsgBox("Unable To Delete the file.")
                End Try

            End If

        Else
            If MsgBox("Are you sure you want to delete template from your computer.", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            If IO.File.Exists(CurrentItem.Data.Source) = True Then
                Try

                    IO.File.Delete(CurrentItem.Data.Source)
                    MainWindowManager.Current.StartPage.RemoveTemplate(CurrentItem)
                Catch ex As Exception
                    MsgBox("Unable To Delete the template.")
                End Try
            End If
        End If
    End Sub


    Private Sub BOpenInFolder_Click(sender As Object, e As EventArgs) Handles BOpenInFolder.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        ' No load-state check is made here, since only the path is needed to show the file in
        ' Explorer.
        Utility.SelectFileInExplorer(CurrentItem.Data.Source)
    End Sub

    Private Sub BPresent_Click(sender As Object, e As EventArgs) Handles BPresent.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        If CurrentItem.Data.LoadState = LoadState.Failed Then
            MsgBox("Failed to load Data")
            Exit Sub
        End If
        ' The stream is opened before the Try, so Finally closes it only if it exists.
        ' FileMode.Open throws if the file is missing.
        Dim fs As New System.IO.FileStream(CurrentItem.Data.Source, IO.FileMode.Open)
        Try
            MainWindowManager.Current.PresentZPPFile(fs)
        Finally
            fs.Close()
        End Try
    End Sub

    Private Sub BRemove_Click(sender As Object, e As EventArgs) Handles BRemove.Click
        MainWindowManager.Current.StartPage.DropDown.IsOpen = False
        ' This removes only the tile from the list. The file on disk is not touched.
        If MsgBox("Are you sure you want to remove file tile from Notzy.", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        MainWindowManager._Current.StartPage.RemoveFile(CurrentItem)

    End Sub

End Class
