Imports System.Windows.Input
Public Class AboutVisual

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Friend LastObject As Object
    Friend Sub SetLastObject(ByVal value As Object)
        LastObject = value
    End Sub

    ''' <summary>
    ''' Restores the content saved by SetLastObject. If none was saved, the window is left empty.
    ''' </summary>
    Private Sub BClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BClose.Click
        MainWindowManager.Current.Window.Content = LastObject
    End Sub

    Private Sub BOnlineAbout_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles BOnlineAbout.MouseDown
        System.Diagnostics.Process.Start(Utility.URL("index.html"))
    End Sub
End Class
