''' <summary>
''' The undo and redo history of the editor (ChangeManager, ChangeCollection).
''' </summary>
Public Class ChangeManagerTests
    ''' <summary>
    ''' Records each call so that the order of Do, UnDo and ReleaseData can be read back.
    ''' </summary>
    Private Class RecordedChange
        Inherits Change
        Public ReadOnly Name As String
        Public ReadOnly Log As List(Of String)
        Public Sub New(name As String, log As List(Of String))
            Me.Name = name
            Me.Log = log
        End Sub
        Public Overrides Sub [Do]()
            Log.Add("do " & Name)
        End Sub
        Public Overrides Sub UnDo()
            Log.Add("undo " & Name)
        End Sub
        Public Overrides Sub ReleaseData()
            Log.Add("release " & Name)
        End Sub
    End Class

    <Fact>
    Public Sub UndoThenRedoReplaysTheLastChange()
        Dim log As New List(Of String)
        Dim manager As New ChangeManager
        manager.AddDone(New RecordedChange("a", log))
        manager.AddDone(New RecordedChange("b", log))

        manager.UnDo()
        Assert.Equal({"undo b"}, log)
        Assert.True(manager.CanRedo)

        manager.ReDo()
        Assert.Equal({"undo b", "do b"}, log)
        Assert.False(manager.CanRedo)
        Assert.Equal(2, manager.ChangeList.Count)
    End Sub
End Class
