' Shows a donation window whose browser control loads a page built from the version and the log
' window's mail and user, and whose button opens that page externally. ShowAndCloseApp makes
' closing the window end the application.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports PresenterControl
Imports System.Windows.Threading

Partial Public Class winDonate

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Shared Sub ShowAndCloseApp()
        Dim w As New winDonate
        w.ShowInTaskbar = True
        w.Show()
        w.CloseAfter = True
    End Sub

    Public Shared Sub ShowOnly()
        Dim w As New winDonate
        w.Owner = MainWindowManager.Current.Window
        w.Show()
        w.CloseAfter = False
    End Sub

    Dim CloseAfter As Boolean
    ''' <summary>
    ''' With CloseAfter set, closing shuts down the application and End stops the process at once.
    ''' </summary>
    Private Sub winDonate_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If CloseAfter Then
            Application.Current.Shutdown()
            End
        End If
    End Sub

    Function GetUrl() As String
        ' Mail and user are escaped so characters such as & or spaces cannot break the query.
        Return "online.php?version=" & Utility.Version & "&mail=" & Uri.EscapeDataString(LogWindow.GetMail()) & "&user=" & Uri.EscapeDataString(LogWindow.GetUser())
    End Function

    Private Sub winDonate_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim s As String = Utility.URL(GetUrl())
        wb1.Navigate(New Uri(s))
    End Sub

    Private Sub bdb_Click(sender As Object, e As EventArgs) Handles bdb.Click
        Process.Start(Utility.URL(GetUrl()))
    End Sub

End Class
