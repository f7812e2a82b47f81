' Shows an exception in a modal dialog from which the user can exit, restart, or post the error to
' a server. ShowError builds the dialog, stores the exception with LoadException, then blocks in
' ShowDialog. The send handler reads that stored exception. Sending always ends in a restart.
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized
Imports System.Windows

Public Class ExceptionHandle

    ''' <summary>
    ''' Set by LoadException; BSend_Click dereferences it, so it must be set before sending.
    ''' </summary>
    Public Ex As Exception
    Public Sub LoadException(ByVal ex As Exception)
        Me.Ex = ex

    End Sub

    Public Shared Sub ShowError(ByVal exception As Exception)
        Dim obj As New ExceptionHandle
        obj.LoadException(exception)
        obj.ShowDialog()
    End Sub


    Private Sub BExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BExit.Click
        Application.Current.Shutdown()
    End Sub

    Private Sub BRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BRestart.Click
        Restart()
    End Sub
    Public Shared Sub Restart()
        ' Starts a new instance from the running assembly's path before shutting this one down.
        System.Diagnostics.Process.Start(Application.ResourceAssembly.Location)
        Application.Current.Shutdown()
    End Sub

    Private Sub BSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BSend.Click

        Dim myUrl As String = Utility.URL("err_log.php")

        ' Create a new WebClient instance.
        Dim myWebClient As New WebClient()
        Dim myParameters As New NameValueCollection()

        Dim res As String
        Dim msg As String = Ex.Message
        If msg = "" Then
            msg = ""
        End If

        Dim ext As String = Trim(TextBox1.Text)

        If ext = "" Then
            ext = ""
        End If

        Dim sttrace As String = Ex.StackTrace

        If sttrace = "" Then
            sttrace = ""
        End If

        ' Add necessary parameter/value pairs to the name/value container.
        myParameters.Add("user", AppSettings.user)
        myParameters.Add("mail", AppSettings.mail)
        myParameters.Add("msg", msg)
        myParameters.Add("sttrace", sttrace)
        myParameters.Add("ext", ext)
        Try
            ' Posts the five fields form-encoded and decodes the response body as UTF-8.
            Dim responseArray As Byte() = myWebClient.UploadValues(myUrl, "POST", myParameters)
            res = System.Text.Encoding.UTF8.GetString(responseArray)
        Catch ex As Exception
            ' Any upload failure becomes a fixed message, so the user still sees a result before
            ' restarting.
            res = "Unable to send data to server."
        End Try

        MsgBox(res)
        Restart()

    End Sub


End Class
