' Shows a live view of an AnimationClickSequence. SetAnimation rebuilds the List panel with one
' row of three labels per child, giving the effect type, the target and the start mode, then
' starts a quarter-second timer. Each tick copies the sequence's _CurrentIndex into TC, so the
' display follows playback. Once seq is Nothing, the next tick stops the timer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class AnimWin
    Inherits Window

    Public WithEvents Tim As DispatcherTimer

    Public Sub New()
        InitializeComponent()
        Tim = New DispatcherTimer
    End Sub

    Public seq As AnimationClickSequence

    Public Sub SetAnimation(ByVal seq As AnimationClickSequence)
        Me.seq = seq
        List.Children.Clear()
        ' Passing Nothing only empties the list; a timer that is already running stops itself on
        ' its next tick.
        If seq Is Nothing Then
        Else
            For I = 0 To seq.Children.Count - 1
                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                With sp
                    Dim l As New Label, l2 As New Label, l3 As New Label
                    l.Width = 150
                    l2.Width = 200
                    l3.Width = 150
                    .Children.Add(l)
                    .Children.Add(l2)
                    .Children.Add(l3)
                    l.Content = seq.Children(I).Getter.Type.ToString
                    l2.Content = seq.Children(I).Target.ToString
                    l3.Content = seq.Children(I).StartMode.ToString
                End With
                List.Children.Add(sp)
            Next
            Tim.Interval = TimeSpan.FromSeconds(0.25)
            Tim.Start()
        End If
    End Sub

    Private Sub Tim_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tim.Tick
        If seq Is Nothing Then
            Tim.Stop()
        Else
            TC.Content = seq._CurrentIndex
        End If
    End Sub
End Class
