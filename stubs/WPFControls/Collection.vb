' Stand-in for the WPFControls control library, written from the program's callers.
' A Collection(Of T) that reports inserts and removals; a PreInsertItem handler can refuse an insert.
Public Class Collection(Of T)
    Inherits System.Collections.ObjectModel.Collection(Of T)

    Public Event PreInsertItem(sender As Object, index As Integer, item As T, ByRef insert As Boolean)
    Public Event ItemInserted(sender As Object, index As Integer, item As T)
    Public Event ItemRemoved(sender As Object, index As Integer, item As T)

    Private Function CanInsert(index As Integer, item As T) As Boolean
        Dim ok = True
        RaiseEvent PreInsertItem(Me, index, item, ok)
        Return ok
    End Function

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        If Not CanInsert(index, item) Then Exit Sub
        MyBase.InsertItem(index, item)
        RaiseEvent ItemInserted(Me, index, item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item = Me(index)
        MyBase.RemoveItem(index)
        RaiseEvent ItemRemoved(Me, index, item)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
        If Not CanInsert(index, item) Then Exit Sub
        Dim old = Me(index)
        MyBase.SetItem(index, item)
        RaiseEvent ItemRemoved(Me, index, old)
        RaiseEvent ItemInserted(Me, index, item)
    End Sub

    ' Items are removed one by one from the end, so each raises ItemRemoved.
    Protected Overrides Sub ClearItems()
        For i = Count - 1 To 0 Step -1
            RemoveItem(i)
        Next
    End Sub

End Class
