''' <summary>
''' A run item that hosts an RVideo and passes the first three edit data entries as pen, poster
''' image and URL.
''' </summary>
Public Class RunVideo
    Inherits RunItem
    Public ReadOnly rvideo As New RVideo
    Public Sub New()
        Me.Content = rvideo
    End Sub
    Overrides Sub SetData(data As EditToRunData)
        SetEditData(data)
        rvideo.SetSources(data.Data(0), data.Data(1), data.Data(2))
    End Sub
End Class
