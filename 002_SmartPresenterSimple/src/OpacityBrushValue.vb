' Wraps an OpacityBrush so that its Position reads as Value; a wrapper holding no brush reports 1.
Imports System.Windows.Media

Public Structure OpacityBrushValue
    Public Sub New(ByVal brush As OpacityBrush)
        Me.OpacityBrush = brush
    End Sub
    Public ReadOnly OpacityBrush As OpacityBrush
    Public ReadOnly Property [Value] As Double
        Get
            If Me.OpacityBrush Is Nothing Then Return 1
            Return Me.OpacityBrush.Position
        End Get
    End Property
End Structure
