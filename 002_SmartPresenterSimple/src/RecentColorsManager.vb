' Keeps a bounded list of recently used opaque colors, oldest first and newest last, and raises
' Changed when AddColor updates it.
Imports System.Windows.Media
Public Class RecentColorsManager
	Public ReadOnly Max As Integer
    Friend Colors As List(Of Color)
    Public Event Changed As EventHandler
    Public ReadOnly Property Count As Integer
        Get
            Return Colors.Count
        End Get
    End Property
    ''' <summary>
    ''' Keeps only the last max input colors with alpha forced to 255; with max 3 and five colors,
    ''' indices 2 to 4 are copied.
    ''' </summary>
    Public Sub New(ByVal max As Integer, ByVal colors As IEnumerable(Of Color))
        Me.Max = max
        Me.Colors = New List(Of Color)(max)
        Dim cmax = colors.Count
        If colors.Count > max Then cmax = max
        For i = colors.Count - cmax To colors.Count - 1
            Me.Colors.Add(Color.FromArgb(255, colors(i).R, colors(i).G, colors(i).B))
        Next
    End Sub
    Public Sub AddColor(ByVal value As Color)
        AddColor(value, True)
    End Sub
    ''' <summary>
    ''' Alpha is forced to 255 so colors differing only in alpha count as one; an existing color
    ''' moves to the end, otherwise the oldest is dropped once the list holds Max.
    ''' </summary>
    Public Sub AddColor(ByVal value As Color, ByVal raiseChanged As Boolean)
        value = Color.FromArgb(255, value.R, value.G, value.B)
        If Colors.Remove(value) Then
            Colors.Add(value)
        ElseIf Colors.Count >= Max Then
            Colors.RemoveAt(0)
            Colors.Add(value)
        Else
            Colors.Add(value)
        End If
        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub
End Class
