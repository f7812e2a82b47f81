' Keeps an undo stack and a redo stack of ChangeCollection batches, each a list of Change objects
' whose Do, UnDo and ReleaseData the manager calls. AddDone records work already carried out,
' clears the redo stack and drops the oldest batches beyond the limit, releasing their data. UnDo
' moves the newest batch to the redo stack and reverses it, and ReDo moves it back and reapplies
' it. ChangeParams supplies the three actions as delegates, with a key/value Data dictionary.
#Region "Change Manager"
Public Class ChangeManager
#Region "Events"
    Public Event Changed As EventHandler
    ''' <summary>
    ''' The Boolean is True when raised from UnDo and False when raised from ReDo.
    ''' </summary>
    Public Event UndoOrRedo(sender As Object, undo As Boolean)
#End Region
    ''' <summary>
    ''' Undo stack with the newest batch at the end; index 0 is the oldest and is trimmed first.
    ''' </summary>
    Public ChangeList As New List(Of ChangeCollection)
    Public ReDoList As New List(Of ChangeCollection)

#Region " Change Manager"
    Friend _MaxRetainedChangeCount As Integer = 30
#End Region


    Public Sub AddDone(ByVal change As Change)
        Dim Collect As New ChangeCollection
        Collect.Add(change)
        AddDone(Collect)
    End Sub
    Public Sub AddDone(ByVal change As ChangeCollection)
        ' Recording new work discards everything that could still be redone.
        Me.ReDoList.Clear()
        ' Trims to one below the limit before adding, so the list ends at most at the limit; with
        ' a limit of 30 and 30 stored batches, the oldest batch is released and removed, then the
        ' new one makes 30 again.
        Do While Me.ChangeList.Count > Me._MaxRetainedChangeCount - 1
            Dim DontRemoveMe As ChangeCollection = ChangeList.Item(0)
            For i = 0 To DontRemoveMe.Count - 1
                DontRemoveMe(i).ReleaseData()
            Next
            Me.ChangeList.RemoveAt(0)
        Loop
        Me.ChangeList.Add(change)

        RaiseEvent Changed(Me, Nothing)
    End Sub
    Public Function UnDo() As ChangeCollection ' Returns an array of Changes that are undone (start with the last change)
        Dim ChangeItem As ChangeCollection = Nothing
        If Me.ChangeList.Count > 0 Then
            ChangeItem = Me.ChangeList(Me.ChangeList.Count - 1)
            Me.ChangeList.RemoveAt(Me.ChangeList.Count - 1)
            ChangeItem.UnDo()
            Me.ReDoList.Add(ChangeItem)
            If ChangeItem Is Nothing = False Then
                RaiseEvent Changed(Me, Nothing)
                RaiseEvent UndoOrRedo(Me, True)
            End If
        End If
        Return ChangeItem

    End Function
    Public Sub ReDo()
        Dim ChangeItem As ChangeCollection = Nothing
        If Me.ReDoList.Count > 0 Then
            ChangeItem = Me.ReDoList(Me.ReDoList.Count - 1)
            Me.ReDoList.RemoveAt(Me.ReDoList.Count - 1)
            ChangeItem.Do()
            Me.ChangeList.Add(ChangeItem)
            If ChangeItem Is Nothing = False Then
                RaiseEvent Changed(Me, Nothing)
                RaiseEvent UndoOrRedo(Me, False)
            End If
        End If
    End Sub
    Public Function CanUndo() As Boolean
        Return Me.ChangeList.Count > 0
    End Function
    Public Function CanRedo() As Boolean
        Return Me.ReDoList.Count > 0
    End Function
    Public Property MaxRetainedChangeCount() As Integer
        Get
            MaxRetainedChangeCount = Me._MaxRetainedChangeCount
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 become 1. Shrinking from 30 stored batches to a limit of 10 releases
            ' the data of items 0 to 19 and removes those 20, keeping the 10 newest; a count equal
            ' to the limit leaves the list as is.
            If value < 1 Then value = 1
            If Me._MaxRetainedChangeCount = value Then Exit Property
            Me._MaxRetainedChangeCount = value
            If Me.ChangeList.Count >= Me._MaxRetainedChangeCount Then
                For i = 0 To Me.ChangeList.Count - Me._MaxRetainedChangeCount - 1
                    Me.ChangeList(i).ReleaseData()
                Next
                Me.ChangeList.RemoveRange(0, Me.ChangeList.Count - Me._MaxRetainedChangeCount)
            End If
        End Set
    End Property
End Class
Public Class ChangeCollection
    Inherits List(Of Change)
    Public Sub [Do]()
        For i = 0 To Me.Count - 1
            Me(i).Do()
        Next
    End Sub
    Public Sub UnDo()

        ' Runs backwards, undoing the batch in the reverse of the order Do applies it.
        For i = Me.Count - 1 To 0 Step -1
            Me(i).UnDo()
        Next
    End Sub
    Public Sub ReleaseData()
        For i = Me.Count - 1 To 0 Step -1
            Me(i).ReleaseData()
        Next
        GC.Collect()
    End Sub
End Class
Public MustInherit Class Change
    Public MustOverride Sub [Do]()
    Public MustOverride Sub UnDo()
    Public MustOverride Sub ReleaseData()
End Class
Public Class ChangeParams
    Inherits Change
    ''' <summary>
    ''' A Nothing dictionary is replaced by an empty one, so Data is never Nothing after any
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal Data As Dictionary(Of String, Object))
        Me.Data = Data
        If Me.Data Is Nothing Then Me.Data = New Dictionary(Of String, Object)
    End Sub
    Public Sub New()
        Me.Data = New Dictionary(Of String, Object)
    End Sub
    Public Sub New(ByVal ParamArray keyObjectpair As Object())
        Me.Data = New Dictionary(Of String, Object)
        ' key1, Object1, key2, object 2
        If (keyObjectpair.Length / 2) <> (keyObjectpair.Length \ 2) Then
            Throw New InvalidOperationException
        End If
        Dim Keys As New List(Of String)
        Dim Values As New List(Of Object)
        For i = 0 To keyObjectpair.Length - 1 Step 2
            Keys.Add(CType(keyObjectpair(i), String))
            Values.Add(keyObjectpair(i + 1))
        Next
        For i = 0 To Keys.Count - 1
            Me.Data.Add(Keys(i), Values(i))
        Next
    End Sub
    Public ReadOnly Data As Dictionary(Of String, Object)
    Public DoMethod As WPFControls.GlobalDeleg.MethodInvoker
    Public UndoMethod As WPFControls.GlobalDeleg.MethodInvoker
    Public ReleaseDataMethod As WPFControls.GlobalDeleg.MethodInvoker
    ''' <summary>
    ''' Each action is optional; an unset delegate makes the call do nothing.
    ''' </summary>
    Public Overrides Sub [Do]()
        If DoMethod Is Nothing = False Then DoMethod.Invoke()
    End Sub
    Public Overrides Sub UnDo()
        If UndoMethod Is Nothing = False Then UndoMethod.Invoke()
    End Sub
    Public Overrides Sub ReleaseData()
        If ReleaseDataMethod Is Nothing = False Then ReleaseDataMethod.Invoke()
    End Sub
End Class
#End Region
