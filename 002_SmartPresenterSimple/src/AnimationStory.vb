' Drives a set of click sequences from a dispatcher timer. On each timer tick it measures the
' milliseconds since the previous tick and passes that delta to every child sequence that is not
' in the PreRunning state. Children live in an event-raising collection whose hooks attach this
' story as parent on insert, detach it on removal and reject a sequence that already has a parent.
' Start must run first so the last-tick time is seeded before ticks arrive.
Imports System.Windows
Imports System.Windows.Threading
Imports WPFControls

Public Class AnimationStory

    ''' <summary>
    ''' A 1 ms interval asks for a tick on every dispatcher pass, and the real elapsed time is
    ''' measured in tim_Tick rather than assumed.
    ''' </summary>
    Dim WithEvents tim As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1)}
    Friend _Renderer As IRunRenderer
    Public Property Renderer() As IRunRenderer
        Get
            Return _Renderer
        End Get

        Set(ByVal value As IRunRenderer)
            _Renderer = value
        End Set
    End Property

    Public Sub Start()
        ' Seeding the time here makes the first delta count from Start, not from construction or a
        ' previous Stop.
        _LastTime = Environment.TickCount
        tim.Start()
    End Sub
    Public Sub [Stop]()
        tim.Stop()
    End Sub
    Public Property Interval As TimeSpan
        Get

            Return tim.Interval
        End Get
        Set(value As TimeSpan)
            tim.Interval = value
        End Set
    End Property
    Friend WithEvents _Children As New Collection(Of AnimationClickSequence)
    Public ReadOnly Property Children() As Collection(Of AnimationClickSequence)
        Get
            Return _Children
        End Get
    End Property

    Private Sub _Children_ItemInserted(sender As Object, index As Integer, item As AnimationClickSequence) Handles _Children.ItemInserted
        item.SetParent(Me)
    End Sub

    Private Sub _Children_ItemRemoved(sender As Object, index As Integer, item As AnimationClickSequence) Handles _Children.ItemRemoved
        item.SetParent(Nothing)
    End Sub

    ''' <summary>
    ''' Rejecting an already-parented sequence keeps each sequence in at most one story, since
    ''' ItemInserted would otherwise overwrite its parent.
    ''' </summary>
    Private Sub _AnimationClickSequences_PreInsertItem(sender As Object, index As Integer, item As AnimationClickSequence, ByRef insert As Boolean) Handles _Children.PreInsertItem
        If item.Parent IsNot Nothing Then
            insert = False
            Throw New Exception("Unable to set 'Story'.")
        End If
    End Sub
    Friend _LastTime As Integer = 0
    ''' <summary>
    ''' Walks from the last child to the first, so a child removing itself during its own Tick does
    ''' not shift the children still to visit; the Count check ends the loop if the collection
    ''' empties.
    ''' </summary>
    Friend Sub Tick(time As Integer)
        Dim i As Integer
        i = _Children.Count - 1
        Do While i > -1 AndAlso _Children.Count > 0
            If _Children(i).State <> SequenceAnimationState.PreRunning Then
                _Children(i).Tick(time)
            End If
            i -= 1
        Loop
    End Sub
    Private Sub tim_Tick(sender As Object, e As EventArgs) Handles tim.Tick
        Dim t = Environment.TickCount
        ' Masking to 31 bits keeps the delta non-negative across the TickCount wrap: last
        ' 2147483646 and now -2147483648 give a 64-bit difference of -4294967294, which masks to
        ' 2.
        Dim dt = CInt((CLng(t) - _LastTime) And &H7FFFFFFFL)
        _LastTime = t
        Tick(dt)
    End Sub

    Private Sub _AnimationClickSequence_ItemRemoved(sender As Object, index As Integer, item As AnimationClickSequence) Handles _Children.ItemRemoved
        item.SetParent(Nothing)
    End Sub

    Private Sub _AnimationClickSequence_PreInsertItem(sender As Object, index As Integer, item As AnimationClickSequence, ByRef insert As Boolean) Handles _Children.PreInsertItem
        If item.Parent IsNot Nothing Then
            Throw New Exception("Unable to set 'Parent'.")
        End If
    End Sub

    Public Sub OnTransitionStarted()
    End Sub
End Class
