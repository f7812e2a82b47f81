' Builds a linear opacity mask of ten parallel stripes that turn opaque one by one, in the
' shuffled order in rs. It uses the same two-unit alpha ramp per stripe as CirclesOpacityBrush.
' The direction sets the axis the stripes lie across.
Imports System.Windows
Imports System.Windows.Media

Public Class LinesOpacityBrush : Inherits OpacityBrush

    Friend Shared rs() As Integer = New Integer(9) {3, 8, 5, 0, 9, 6, 1, 7, 2, 4}

    '*******************************************************************
    Private B As New LinearGradientBrush
    Sub New()
        MyBase.New(New LinearGradientBrush)
        B = Me.Brush
        ' SetDirection writes through B, so B must already point at Me.Brush; it sets only the
        ' axis points, so it can run before the stops are added.
        Me.SetDirection()
        For i = 0 To 9
            ' The stops sit at the stripe centres, 0.05 through 0.95, so alpha blends smoothly
            ' between neighbouring stripes.
            B.GradientStops.Add(New GradientStop(Colors.Transparent, (i + 0.5) / 10))
        Next
    End Sub
    Friend Overrides Sub PositionChanged()
        For i As Integer = 0 To rs.Length - 1
            Dim pos = -1 + Me.Position * 11
            Dim G = B.GradientStops(rs(i))
            Dim A = pos - i
            If A < -1 Then G.Color = Color.FromArgb(0, 0, 0, 0) : Continue For
            If A > 1 Then G.Color = Color.FromArgb(255, 0, 0, 0) : Continue For

            A = (A + 1) / 2
            G.Color = Color.FromArgb(Math.Round(255 * A), 0, 0, 0)
        Next
    End Sub


    '*******************************************************************
    Friend _Direction As Integer = 0
    Public Property direction As Integer
        Get
            Return Me._Direction
        End Get
        Set(value As Integer)
            If Me._Direction = value Then Return
            Me._Direction = value
            Me.SetDirection()
        End Set
    End Property
    ''' <summary>
    ''' The axes are 0 left to right, 1 top to bottom, and 2 and 3 the two diagonals; any other
    ''' value falls back to left to right.
    ''' </summary>
    Friend Sub SetDirection()
        Select Case Me._Direction
            Case 0
                Me.B.StartPoint = New Point(0, 0)
                Me.B.EndPoint = New Point(1, 0)
            Case 1
                Me.B.StartPoint = New Point(0, 0)
                Me.B.EndPoint = New Point(0, 1)
            Case 2
                Me.B.StartPoint = New Point(0, 0)
                Me.B.EndPoint = New Point(1, 1)
            Case 3
                Me.B.StartPoint = New Point(0, 1)
                Me.B.EndPoint = New Point(1, 0)
            Case Else
                Me.B.StartPoint = New Point(0, 0)
                Me.B.EndPoint = New Point(1, 0)
        End Select
    End Sub
End Class
