''' <summary>Character runs that hold text formatting (RangeCollection): insert, remove, set, slice and look-up.</summary>
Public Class RangeCollectionTests
    ' Builds runs from "A3 B2" style text, with the same equality the text formatting passes.
    Private Shared Function Runs(text As String) As RangeCollection(Of String)
        ' The default value is what a look-up returns when there are no runs; the comparer decides
        ' which neighbouring runs may merge.
        Dim c As New RangeCollection(Of String)("default", Function(a, b) a = b)
        For Each part In text.Split(" "c)
            ' Each part is appended at the current end: its first character is the value and the
            ' rest is the length, so "B2" adds two characters of B.
            c.InsertRange(c.GetLength(), CUInt(part.Substring(1)), part.Substring(0, 1))
        Next
        Return c
    End Function

    Private Shared Function Text(c As RangeCollection(Of String)) As String
        Return String.Join(" ", c.Ranges.Select(Function(r) r.Value & r.Length))
    End Function

    <Fact>
    Public Sub InsertSplitsARunAndJoinsEqualNeighbours()
        Dim c = Runs("A5")
        ' Inserting inside a run splits it. Inserting a value equal to a neighbour merges into
        ' that neighbour, a start past the end appends, and a zero-length insert changes nothing.
        c.InsertRange(2UI, 2UI, "B")
        Assert.Equal("A2 B2 A3", Text(c))
        c.InsertRange(4UI, 1UI, "A")
        Assert.Equal("A2 B2 A4", Text(c))
        c.InsertRange(2UI, 1UI, "C")
        Assert.Equal("A2 C1 B2 A4", Text(c))
        c.InsertRange(99UI, 1UI, "D")
        Assert.Equal("A2 C1 B2 A4 D1", Text(c))
        c.InsertRange(0UI, 0UI, "E")
        Assert.Equal(10UI, c.GetLength())
    End Sub

    <Fact>
    Public Sub RemoveCutsAcrossRunsAndJoinsWhatMeets()
        Dim c = Runs("A3 B2 A3")
        ' Removing B2 leaves two A runs next to each other, and they merge into A6.
        c.RemoveRange(3, 2UI)
        Assert.Equal("A6", Text(c))

        c = Runs("A3 B2 C3")
        c.RemoveRange(2, 4UI)
        Assert.Equal("A2 C2", Text(c))

        c = Runs("A5")
        ' Only the part of the range inside the text is removed: from -2, three characters reach
        ' just the first one.
        c.RemoveRange(-2, 3UI)
        Assert.Equal("A4", Text(c))
    End Sub

    <Fact>
    Public Sub SetOverwritesInPlaceAndRestoresASingleRun()
        Dim c = Runs("A5")
        ' Overwriting the middle splits A5 into three runs. Setting those characters back to A
        ' merges everything into one run again.
        c.SetRange(1UI, 3UI, "B")
        Assert.Equal("A1 B3 A1", Text(c))
        For i = 1 To 3
            c.SetRange(CUInt(i), 1UI, "A")
        Next
        Assert.Equal("A5", Text(c))
    End Sub

    <Fact>
    Public Sub SliceIsRebasedToZero()
        Dim c = Runs("A3 B5")
        ' Characters 2 to 5 of A3 B5 are one A and three Bs, and the slice counts them from 0.
        Dim slice = c.GetRanges(2, 4)
        Assert.Equal("A1 B3", Text(slice))
        Assert.Equal("A", slice(0UI))
        Assert.Equal("B", slice(1UI))
    End Sub

    <Fact>
    Public Sub SlicePastTheEndStopsAtTheLastRun()
        ' A hang fails the test after 5 s instead of blocking it. A slice from 6 asking for 4 gets
        ' only the 2 remaining characters.
        Dim slice = Threading.Tasks.Task.Run(Function() Text(Runs("A3 B5").GetRanges(6, 4)))
        Assert.True(slice.Wait(5000))
        Assert.Equal("B2", slice.Result)
    End Sub

    <Fact>
    Public Sub RemoveFromAnEmptyCollectionDoesNothing()
        Dim c As New RangeCollection(Of String)("default", Function(a, b) a = b)
        ' The empty collection has nothing to cut, and its length stays 0.
        c.RemoveRange(0, 2UI)
        Assert.Equal(0UI, c.GetLength())
    End Sub

    <Fact>
    Public Sub LookUpFindsTheCoveringRunAndClampsPastTheEnd()
        Dim c = Runs("A3 B5")
        ' A look-up returns the run that covers the character. Past the end it clamps to the last
        ' run, and run 1 starts at offset 3.
        Assert.Equal("A", c(2UI))
        Assert.Equal("B", c(3UI))
        Assert.Equal("B", c(50UI))
        Assert.Equal(3UI, c.GetRangeOffset(1UI))

        Dim offset, index As Integer
        c.GetRangeIndexOffset(4, offset, index)
        Assert.Equal({3, 1}, {offset, index})
        ' A position past the end clamps to the last run, giving offset 3 and index 1.
        c.GetRangeIndexOffset(20, offset, index)
        Assert.Equal({3, 1}, {offset, index})

        c.Clear()
        ' With no runs left, a look-up returns the default value given to the constructor.
        Assert.Equal("default", c(0UI))
    End Sub
End Class
