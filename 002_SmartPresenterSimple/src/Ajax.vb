' Wraps one asynchronous web request. The constructor starts it at once with BeginGetResponse, and
' GetResponseCallback reads the whole response body into Result. It then hands sync to
' Utility.CallOnUiThread, which passes Result and Complete to the supplied StringCallBack if one
' was given. Each request reports once: Complete is True on success or False after any exception.
Imports System.Net
Imports System.IO
Public Class Ajax
    Public Result As String
    Public Complete As Boolean = False
    Public Request As WebRequest
    Public callback As StringCallBack
    Sub New(ByVal req As WebRequest, ByVal callback As StringCallBack)
        Request = req
        Me.callback = callback
        Request.BeginGetResponse(AddressOf GetResponseCallback, Request)
    End Sub
    Private Sub sync()
        If callback IsNot Nothing Then callback(Result, Complete)
    End Sub
    Private Sub GetResponseCallback(ByVal asynchronousResult As IAsyncResult)
        Try
            Using responce As WebResponse = Request.EndGetResponse(asynchronousResult)
                Dim response = CType(responce, HttpWebResponse)
                Dim datastream As Stream = response.GetResponseStream()
                Using reader As New StreamReader(datastream)
                    Result = reader.ReadToEnd()
                    Complete = True
                    datastream.Close()
                    reader.Close()
                    response.Close()
                End Using
            End Using
            Call Utility.CallOnUiThread(AddressOf sync)
        Catch
            ' Result is only assigned after ReadToEnd succeeds, so after a failure it may still be
            ' Nothing.
            Complete = False
            Call Utility.CallOnUiThread(AddressOf sync)
        End Try
    End Sub
    Delegate Sub StringCallBack(value As String, Complete As Boolean)
End Class
