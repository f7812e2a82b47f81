''' <summary>
''' Keeps a bounded most-recently-used list of linear and radial gradient data, newest at the end,
''' and raises Changed after an addition when the caller asks for it.
''' </summary>
Public Class RecentGradientsManager
    Public ReadOnly Max As Integer
    Friend Gradients As New List(Of Object)

    Sub New(ByVal max As Integer)
        Me.Max = max
    End Sub

    Public Event Changed As EventHandler

    Public Overloads Sub AddGradient(value As LinearBrushData, ByVal raiseChanged As Boolean)
        ' Gradients without stops are ignored and raise no event.
        If value.Stops Is Nothing OrElse value.Stops.Count = 0 Then Exit Sub
        InternalAddGradient(value, raiseChanged)
    End Sub

    Public Overloads Sub AddGradient(value As RadialBrushData, ByVal raiseChanged As Boolean)
        If value.Stops Is Nothing OrElse value.Stops.Count = 0 Then Exit Sub
        InternalAddGradient(value, raiseChanged)
    End Sub

    ''' <summary>
    ''' An equal entry of the same type is moved to the end; otherwise, once Count reaches Max, the
    ''' oldest entry at index 0 is dropped first. With Max 3, [A,B,C] plus D gives [B,C,D], and
    ''' adding B then gives [C,D,B].
    ''' </summary>
    Friend Sub InternalAddGradient(value As Object, ByVal raiseChanged As Boolean)
        Dim FoundIndex As Integer = -1
        For i = 0 To Gradients.Count - 1
            If Gradients(i).GetType.Equals(value.GetType) AndAlso value = Gradients(i) Then
                FoundIndex = i
                Exit For
            End If
        Next
        If FoundIndex >= 0 Then
            Gradients.RemoveAt(FoundIndex)
            Gradients.Add(value)
        Else
            If Gradients.Count >= Max Then
                Gradients.RemoveAt(0)
                Gradients.Add(value)
            Else
                Gradients.Add(value)
            End If
        End If

        If raiseChanged Then
            RaiseEvent Changed(Me, Nothing)
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Gradients.Count
        End Get
    End Property

End Class
