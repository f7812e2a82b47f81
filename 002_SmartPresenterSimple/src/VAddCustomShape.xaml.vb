' Lets the user draw a custom path in the embedded path editor PE1 and turns it into a new item
' for an IAdd host. Setting Editor first is required, since it hands the inner editor to PE1 and
' Complete reads that editor's frame, renderer and back layer. PE1's complete event runs Complete,
' which raises OnAddItem; its skip event raises OnAbort, and the host then reads the shape through
' GetData.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class VAddCustomShape : Inherits UserControl : Implements IAdd
    Friend WithEvents _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
            If _Editor IsNot Nothing Then
                PE1.Editor = _Editor.Editor
            Else
                ' Clearing Editor also clears PE1's editor rather than leaving it pointing at the
                ' old one.
                PE1.Editor = Nothing
            End If
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal Editor As Editor)
        MyClass.New()
        Me.Editor = Editor
    End Sub
    Public Function GetData() As Object Implements IAdd.GetData
        Dim Nodes As Generic.List(Of PathNode)
        Dim Shape As ShapeData = ShapeManager.NewCustom
        Shape.IsClosed = PE1.IsClosedPath
        ' The returned shape gets its own node list, built from PE1's current points.
        Nodes = New Generic.List(Of PathNode)
        Nodes.AddRange(PE1.Points)
        Shape.PathNodes = Nodes
        Return Shape
    End Function
    Public Event OnAbort As EventHandler Implements IAdd.OnAbort
    Public Event OnAddItem As EventHandler Implements IAdd.OnAddItem
    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform
    Friend lastfriend As EditItem
    Friend LockContainer As Boolean
    Public Sub Complete()
        ' Detaches this control from the frame only if it is still the frame's child.
        If Editor.Editor.VFrame.Child Is Me Then Editor.Editor.VFrame.Child = Nothing
        Dim Shape As New ShapeData(PE1.IsClosedPath)
        With Shape
            .PathNodes = PE1.Points
        End With
        Dim Geometry As Geometry = ShapeManager.GetGeometry(Shape)
        ' Maps the drawn path from renderer coordinates into the back layer's space before the
        ' neighbour search.
        Geometry.Transform = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
        Me.lastfriend = Editor.Editor.GetAvailableFriendAt(Geometry, True)
        RaiseEvent OnAddItem(Me, Nothing)
    End Sub
    Private Sub PE1_OnCompleteEditing(sender As Object, e As EventArgs) Handles PE1.OnCompleteEditing
        Me.Complete()
    End Sub

    Private Sub PE1_OnSkipEditing(sender As Object, e As EventArgs) Handles PE1.OnSkipEditing
        RaiseEvent OnAbort(Me, Nothing)
    End Sub

    Private Sub PE1_OnStartEditing(sender As Object, e As EventArgs) Handles PE1.OnStartEditing
        ' Each new drawing starts with no remembered neighbour from the previous one.
        lastfriend = Nothing
    End Sub
End Class
