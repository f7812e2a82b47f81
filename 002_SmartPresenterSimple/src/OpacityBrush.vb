' Pairs a read-only brush with a Position kept within 0 to 1. NaN and infinities become 0, and
' out-of-range values are clamped. Subclasses override PositionChanged, which runs only when the
' stored value actually changes.
Imports System.Windows.Media

Public MustInherit Class OpacityBrush
    Friend _Position As Double = 0
    Public Property Position() As Double
        Get
            Return _Position
        End Get
        Set(ByVal value As Double)
            If Double.IsNaN(value) Then value = 0
            If Double.IsInfinity(value) Then value = 0
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            If _Position = value Then Exit Property
            _Position = value
            PositionChanged()
        End Set
    End Property

    Friend Overridable Sub PositionChanged()
        'nothing
    End Sub

    Friend ReadOnly Brush As System.Windows.Media.Brush
    Friend Sub New(ByVal brush As System.Windows.Media.Brush)
        Me.Brush = brush
    End Sub

End Class
