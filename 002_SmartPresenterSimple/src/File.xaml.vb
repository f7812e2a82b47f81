'Interaction logic for File.xaml
Public Partial Class File

    Friend _Editor As Editor

    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
        End Set
    End Property

    Private Sub BStart_Click(sender As Object, e As EventArgs) Handles BStart.Click
        Editor.DropDown.Hide()
        ' The start page is created on first use, before the save prompt. If the user declines,
        ' the new page stays cached but the window content is not switched.
        If MainWindowManager.Current.StartPage Is Nothing Then
            MainWindowManager.Current._StartPage = New StartPage
        End If
        If Not Editor.SaveConfirmedByUser Then Return
        MainWindowManager.Current.Window.Content = MainWindowManager.Current.StartPage
    End Sub

    Private Sub BOpen_Click(sender As Object, e As EventArgs) Handles BOpen.Click
        Editor.DropDown.Hide()
        Dim d As New System.Windows.Forms.OpenFileDialog
        ' The dialog lists only .branonor files. The save confirmation runs after a file is
        ' chosen, so cancelling either step leaves the current document open.
        d.Filter = "branonor|*.branonor"
        If d.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return
        If Not Editor.SaveConfirmedByUser Then Return
        Editor.OpenFile(d.FileName, Editor, False)
    End Sub

    Private Sub BSave_Click(sender As Object, e As EventArgs) Handles BSave.Click
        Editor.DropDown.Hide()
        ' Save writes only when RequireSave reports pending changes. Save As below always calls
        ' SaveFile, passing True instead of False.
        If Editor.RequireSave Then Editor.SaveFile(False)
    End Sub

    Private Sub BSaveAs_Click(sender As Object, e As EventArgs) Handles BSaveAs.Click
        Editor.DropDown.Hide()
        Editor.SaveFile(True)
    End Sub

    Private Sub BExit_Click(sender As Object, e As EventArgs) Handles BExit.Click
        Editor.DropDown.Hide()
        MainWindowManager.Current.EndApp()
    End Sub

    Private Sub BExport_Click(sender As Object, e As EventArgs) Handles BExport.Click
        Editor.DropDown.Hide()
        Dim f As New Export
        ' Export opens a new Export window each time it is clicked, handing it the current editor.
        f.Show(Editor)
    End Sub
End Class
