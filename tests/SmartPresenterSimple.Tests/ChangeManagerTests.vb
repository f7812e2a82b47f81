''' <summary>The undo and redo history of the editor (ChangeManager, ChangeCollection).</summary>
Public Class ChangeManagerTests
    ''' <summary>
    ''' Records each call so that the order of Do, UnDo and ReleaseData can be read back.
    ''' </summary>
    Private Class RecordedChange
        Inherits Change
        Public ReadOnly Name As String
        ''' <summary>
        ''' One log is shared by all the changes in a test, so it shows the order of calls across
        ''' them.
        ''' </summary>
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

        ' AddDone takes a change that is already done and doesn't call Do, so the log starts with
        ' the undo.
        manager.UnDo()
        Assert.Equal({"undo b"}, log)
        Assert.True(manager.CanRedo)

        manager.ReDo()
        Assert.Equal({"undo b", "do b"}, log)
        Assert.False(manager.CanRedo)
        ' Redo moves back through history without removing anything, so both changes stay listed.
        Assert.Equal(2, manager.ChangeList.Count)
    End Sub

    <Fact>
    Public Sub GroupIsUndoneInReverseAndRedoneInOrder()
        Dim log As New List(Of String)
        Dim manager As New ChangeManager
        Dim group As New ChangeCollection From {New RecordedChange("a", log), New RecordedChange("b", log), New RecordedChange("c", log)}
        manager.AddDone(group)

        ' UnDo returns the change it undid; a group counts as one entry and undoes its members
        ' last to first.
        Assert.Same(group, manager.UnDo())
        manager.ReDo()
        Assert.Equal({"undo c", "undo b", "undo a", "do a", "do b", "do c"}, log)
    End Sub

    <Fact>
    Public Sub NewChangeDropsTheRedoHistory()
        Dim log As New List(Of String)
        Dim manager As New ChangeManager
        manager.AddDone(New RecordedChange("a", log))
        manager.UnDo()
        ' Adding after an undo throws away the redo history. The log shows that the discarded
        ' change is neither redone nor released.
        manager.AddDone(New RecordedChange("b", log))

        Assert.False(manager.CanRedo)
        manager.ReDo()
        Assert.Equal({"undo a"}, log)
        Assert.Equal(1, manager.ChangeList.Count)
    End Sub

    <Fact>
    Public Sub HistoryKeepsTheNewest30AndReleasesTheDroppedOne()
        Dim log As New List(Of String)
        Dim manager As New ChangeManager
        ' 31 changes go in with the default limit of 30, so the oldest one is released and
        ' dropped.
        For i = 0 To 30
            manager.AddDone(New RecordedChange(CStr(i), log))
        Next
        Assert.Equal(30, manager.ChangeList.Count)
        Assert.Equal({"release 0"}, log)

        ' The limit can't go below 1, and lowering it trims the history down to the newest change.
        manager.MaxRetainedChangeCount = 0
        Assert.Equal(1, manager.MaxRetainedChangeCount)
        Assert.Single(manager.ChangeList)
        manager.UnDo()
        Assert.Equal("undo 30", log.Last())
        Assert.False(manager.CanUndo)
    End Sub

    <Fact>
    Public Sub EveryDroppedChangeIsReleasedOnce()
        Dim log As New List(Of String)
        Dim manager As New ChangeManager
        manager.MaxRetainedChangeCount = 2
        ' When a dropped entry is a group, each member is released once. Lowering the limit
        ' releases the dropped entries right away.
        manager.AddDone(New ChangeCollection From {New RecordedChange("a", log), New RecordedChange("b", log)})
        manager.AddDone(New RecordedChange("c", log))
        manager.AddDone(New RecordedChange("d", log))
        Assert.Equal({"release a", "release b"}, log)

        manager.MaxRetainedChangeCount = 1
        Assert.Equal({"release a", "release b", "release c"}, log)
    End Sub

    <Fact>
    Public Sub EveryStepRaisesChangedAndUndoOrRedoTellsWhich()
        Dim events As New List(Of String)
        Dim manager As New ChangeManager
        AddHandler manager.Changed, Sub(s, e) events.Add("changed")
        AddHandler manager.UndoOrRedo, Sub(s, undo) events.Add(If(undo, "undo", "redo"))

        ' Undo and redo on an empty history return Nothing and raise no events.
        Assert.Null(manager.UnDo())
        manager.ReDo()
        Assert.Empty(events)

        manager.AddDone(New RecordedChange("a", New List(Of String)))
        manager.UnDo()
        manager.ReDo()
        ' Adding raises Changed. Undo and redo each raise Changed first and then UndoOrRedo, with
        ' True for undo.
        Assert.Equal({"changed", "changed", "undo", "changed", "redo"}, events)
    End Sub
End Class
