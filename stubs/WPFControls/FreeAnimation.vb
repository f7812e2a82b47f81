' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Threading

Public Class GlobalDeleg
    Public Delegate Sub MethodInvoker()
End Class

Public Enum AnimationState
    [Stop]
    Play
End Enum

' A tick loop: while playing, Progress is called every Interval; with AutoStop set, the loop stops
' when Progress returns False. Speed is only stored, for the Progress callback to read.
Public Class FreeAnimation
    Public Delegate Function Progressdeleg() As Boolean

    Public AnimationStarted As GlobalDeleg.MethodInvoker
    Public AnimationEnded As GlobalDeleg.MethodInvoker
    Public Progress As Progressdeleg
    Public AutoStop As Boolean
    Public Speed As Double = 0.01
    Private WithEvents Timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}
    Private _State As AnimationState = AnimationState.Stop

    Public Property Interval As TimeSpan
        Get
            Return Timer.Interval
        End Get
        Set(value As TimeSpan)
            Timer.Interval = value
        End Set
    End Property

    Public ReadOnly Property State As AnimationState
        Get
            Return _State
        End Get
    End Property

    ' Starts, or restarts when already playing; AnimationStarted runs each time.
    Public Sub Start()
        _State = AnimationState.Play
        If AnimationStarted IsNot Nothing Then AnimationStarted()
        Timer.Start()
    End Sub

    Public Sub [Stop]()
        Timer.Stop()
        If _State = AnimationState.Stop Then Exit Sub
        _State = AnimationState.Stop
        If AnimationEnded IsNot Nothing Then AnimationEnded()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        Dim goOn = True
        If Progress IsNot Nothing Then goOn = Progress()
        If Not goOn AndAlso AutoStop AndAlso _State = AnimationState.Play Then [Stop]()
    End Sub

End Class
