' Makes a linear opacity mask whose opaque part sweeps across the area as Position goes from 0 to
' 1, with a soft edge 0.1 wide. The direction picks the sweep's start and end points, and
' PositionChanged moves the two gradient stops along that axis.
Imports System.Windows
Imports System.Windows.Media

Public Class LinearFadeOpacityMaslBrush : Inherits OpacityBrush

    '*******************************************************************
    Friend _Direction As Double
    ''' <summary>
    ''' Opacity grows from StartPoint toward EndPoint: 0 top to bottom, 1 top-right to bottom-left,
    ''' 2 right to left, 3 bottom-right to top-left, 4 bottom to top, 5 bottom-left to top-right, 6
    ''' left to right, 7 top-left to bottom-right. Any other value falls back to top to bottom.
    ''' </summary>
    Friend Sub SetDirection()
        Select Case _Direction
            Case 0
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 1)
            Case 1
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(1, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 1)
            Case 2
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(1, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 0)
            Case 3
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(1, 1)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 0)
            Case 4
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 1)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 0)
            Case 5
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 1)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(1, 0)
            Case 6
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(1, 0)
            Case 7
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(1, 1)
            Case Else
                CType(Me.Brush, LinearGradientBrush).StartPoint = New Point(0, 0)
                CType(Me.Brush, LinearGradientBrush).EndPoint = New Point(0, 1)
        End Select
    End Sub
    Friend Overrides Sub PositionChanged()
        ' At Position 0 the stops sit at -0.1 and 0, so the whole area is transparent; at Position
        ' 1 they sit at 1.0 and 1.1, so the whole area is opaque.
        Dim pos As Double = Me.Position * 1.1
        CType(Me.Brush, LinearGradientBrush).GradientStops(0).Offset = pos - 0.1
        CType(Me.Brush, LinearGradientBrush).GradientStops(1).Offset = pos
    End Sub

    Public Sub New()
        MyBase.New(New LinearGradientBrush)
        ' These starting offsets match what PositionChanged gives for Position 0.
        CType(Me.Brush, LinearGradientBrush).GradientStops.Add(New GradientStop(Colors.Black, -0.1))
        CType(Me.Brush, LinearGradientBrush).GradientStops.Add(New GradientStop(Colors.Transparent, 0))
        Me.SetDirection()
    End Sub

    Public Property direction As Integer
        Get
            Return CInt(Me._Direction)
        End Get
        Set(value As Integer)
            If Me._Direction = value Then Return
            Me._Direction = value
            Me.SetDirection()
        End Set
    End Property
End Class
