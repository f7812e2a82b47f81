' Keeps one value that a list of PropertyValue setters can drive. Inserting a setter binds it to
' this property and routes its Changed event into SetValue, and removing it undoes both. A setter
' whose _Property is already set has insert cleared before it is added. SetValue takes the value
' of the first or last running setter, chosen by _SelectionDirection, or else its argument. The
' Value setter raises ValueChanged unless IsEqual reports no change.
Imports WPFControls
Imports Microsoft.VisualBasic.CompilerServices

Public Class AnimatableProperty
    Public Event ValueChanged As EventHandler
    Friend _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            ' With no IsEqual, every assignment raises ValueChanged, even one with an equal value.
            If IsEqual IsNot Nothing AndAlso IsEqual(_Value, value) = True Then Exit Property
            _Value = value
            RaiseEvent ValueChanged(Me, Nothing)
        End Set
    End Property
    Public IsEqual As IsEqualDeleg
    Public Delegate Function IsEqualDeleg(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
    Friend WithEvents _ValueSetters As New Collection(Of PropertyValue)
    Public ReadOnly Property ValueSetters As Collection(Of PropertyValue)
        Get
            Return _ValueSetters
        End Get
    End Property

    Private Sub _ValueSetters_ItemInserted(sender As Object, index As Integer, item As PropertyValue) Handles _ValueSetters.ItemInserted
        item.SetProperty(Me)
        AddHandler item.Changed, AddressOf Item_Changed
    End Sub

    Private Sub _ValueSetters_ItemRemoved(sender As Object, index As Integer, item As PropertyValue) Handles _ValueSetters.ItemRemoved
        item.SetProperty(Nothing)
        RemoveHandler item.Changed, AddressOf Item_Changed
    End Sub

    Private Sub _ValueSetters_PreInsertItem(sender As Object, index As Integer, item As PropertyValue, ByRef insert As Boolean) Handles _ValueSetters.PreInsertItem
        If item._Property IsNot Nothing Then insert = False
    End Sub
    ''' <summary>
    ''' With the default Last, the latest running setter wins: running setters holding 5 then 9 give
    ''' 9, while First gives 5. With none running, the argument is used.
    ''' </summary>
    Public Sub SetValue(ByVal value As Object)
        If _SelectionDirection = SelectionDirection.First Then
            For i = 0 To _ValueSetters.Count - 1
                If _ValueSetters(i).IsRunning Then
                    Me.Value = _ValueSetters(i).Value
                    Exit Sub
                End If
            Next
        Else
            For i = _ValueSetters.Count - 1 To 0 Step -1
                If _ValueSetters(i).IsRunning Then
                    Me.Value = _ValueSetters(i).Value
                    Exit Sub
                End If
            Next
        End If
        Me.Value = value
    End Sub
    Friend _SelectionDirection As SelectionDirection = SelectionDirection.Last
    Friend Sub Item_Changed(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetValue(DirectCast(sender, PropertyValue).Value)
    End Sub
End Class
