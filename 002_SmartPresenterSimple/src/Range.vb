''' <summary>
''' Pairs a value of any type with a length stored as UInteger.
''' </summary>
Public Class Range(Of TValue)
    Public Sub New(ByVal length As Integer, ByVal value As TValue)
        Me.Length = length
        Me.Value = value
    End Sub
    Public Length As UInteger
    Public Value As TValue
End Class
