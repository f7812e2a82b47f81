' Wraps a path editor (PE) for custom shapes. StartEditing loads an EditShape's nodes into PE
' after converting them into renderer coordinates. PE's completion event runs Complete, which
' removes this control from the frame if it is shown there, builds geometry from the edited points
' and stores GetAvailableFriendAt's result in lastfriend before raising OnComplete. GetData
' packages the edited points as new custom shape data.
Imports System.Windows
Imports System.Windows.Media

Public Class VEditCustomShape

    Friend WithEvents _Editor As Editor

    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            ' Keeps PE.Editor in step; null clears it.
            _Editor = value
            If Not _Editor Is Nothing Then
                PE.Editor = _Editor.Editor
            Else
                PE.Editor = Nothing
            End If
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal frameContainer As Editor)
        Me.New()
        Me.Editor = frameContainer
    End Sub

    Public Sub StartEditing(ByVal item As EditShape)
        PE.SetPoints(GetNodesFromItem(item))
        PE.IsClosedPath = item.ShapeData.IsClosed
        PE.StartEditing()
    End Sub

    Public Function GetNodesFromItem(ByVal item As EditShape) As List(Of PathNode)
        Dim Trans As New TransformGroup()
        Dim n = item.CalculateStrokeOuts
        ' Shrinks about the center to allow for the stroke: width 100 with n = 4 gives an X factor
        ' of 0.96. The small floor prevents division by zero for zero-size items.
        Dim smallest As New ScaleTransform(Math.Max(0.0000015, item.ActualWidth - n) / Math.Max(0.0000015, item.ActualWidth), Math.Max(0.0000015, item.ActualHeight - n) / Math.Max(0.0000015, item.ActualHeight), 0.5, 0.5)
        ' Turns node coordinates, treated as fractions of the item's size, into pixels.
        Dim invf = New ScaleTransform(item.ActualWidth, item.ActualHeight)
        ' Finally maps item pixels into the renderer's space; the group applies its children in
        ' this order.
        Dim invm As Transform = item.TransformToVisual(Me.Editor.Editor.Renderer)
        Trans.Children.Add(smallest)
        Trans.Children.Add(invf)
        Trans.Children.Add(invm)

        ' Now go...
        Dim Result As New List(Of PathNode)(item.ShapeData.PathNodes)

        For i = 0 To Result.Count - 1
            ' The point and both control points get the same transform, and the node type is kept.
            Result(i) = New PathNode(Trans.Transform(Result(i).Point), Trans.Transform(Result(i).PrePoint), Trans.Transform(Result(i).PostPoint), Result(i).NodeType)
        Next


        Return Result
    End Function

    Public Function GetData() As Object
        Dim Result = ShapeManager.NewCustom()
        With Result
            .IsClosed = PE.IsClosedPath

            ' Hands the shape a new list rather than PE's own collection.
            Dim ns As New List(Of PathNode)
            ns.AddRange(PE.Points)

            .PathNodes = ns
        End With

        Return Result
    End Function

    Public Event OnAbort(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnComplete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnTransform(ByVal sender As Object, ByVal translation As Point, ByVal scale As Point, ByVal rotation As Double)

    Public Sub Complete()
        ' Leaves the frame untouched if another control has replaced this one.
        If Me Is Editor.Editor.VFrame.Child Then
            Editor.Editor.VFrame.Child = Nothing
        End If

        Dim sd = New ShapeData(PE.IsClosedPath)
        With sd
            .PathNodes = PE.Points
        End With

        Dim g = ShapeManager.GetGeometry(sd)

        Me.lastfriend = Editor.Editor.GetAvailableFriendAt(g, True)

        RaiseEvent OnComplete(Me, Nothing)
    End Sub

    Private Sub PE_OnCompleteEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE.OnCompleteEditing
        Me.Complete()
    End Sub

    Private Sub PE_OnSkipEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE.OnSkipEditing
        RaiseEvent OnAbort(Me, Nothing)
    End Sub

    Private Sub PE_OnStartEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE.OnStartEditing
        ' Clears the result of any earlier Complete when a new edit begins.
        Me.lastfriend = Nothing
    End Sub


    Friend lastfriend As [EditItem]

    Friend LockContainer As Boolean

End Class
