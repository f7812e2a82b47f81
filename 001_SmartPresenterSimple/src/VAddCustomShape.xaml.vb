''' <summary>
''' Lets the user draw a custom path in the PE1 path editor and reports the result through the IAdd
''' events. PE1's events drive the flow. Starting an edit clears lastfriend. Skipping raises
''' OnAbort. Completing runs Complete, which finds the item the finished path falls on, stores it in
''' lastfriend and raises OnAddItem. GetData turns PE1's current points into new custom ShapeData.
''' </summary>
Public Class VAddCustomShape : Implements IAdd

    Friend WithEvents _Editor As Editor

    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value
            ' PE1 is given the inner Editor so the path editor and this control work on the same
            ' one; clearing this property clears PE1's as well.
            If _Editor IsNot Nothing Then
                PE1.Editor = _Editor.Editor
            Else
                PE1.Editor = Nothing
            End If
        End Set
    End Property

    Public Event OnAbort As EventHandler Implements IAdd.OnAbort
    Public Event OnAddItem As System.EventHandler Implements IAdd.OnAddItem
    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform

    Friend lastfriend As EditItem

    Friend LockContainer As Boolean

    Sub New()

        InitializeComponent()

    End Sub

    Sub New(ByVal ownerEditor As Editor)
        Me.New()

        Me.Editor = ownerEditor

    End Sub

    Public Function GetData() As Object Implements IAdd.GetData

        Dim ShapeData As ShapeData = ShapeManager.NewCustom

        ShapeData.IsClosed = PE1.IsClosedPath

        ' A separate list receives PE1's points, so adding or removing points in PE1's list
        ' afterwards does not change the node list of the returned ShapeData.
        Dim lstNodes As New List(Of PathNode) From {}

        lstNodes.AddRange(PE1.Points)

        ShapeData.PathNodes = lstNodes

        Return ShapeData

    End Function

    Public Sub Complete()
        If Me.Editor.Editor.VFrame.Child Is Me Then
            Me.Editor.Editor.VFrame.Child = Nothing 'close before transform

        End If

        Dim gm As System.Windows.Media.Geometry

        Dim shape As ShapeData = New ShapeData(PE1.IsClosedPath)
        shape.PathNodes = PE1.Points

        gm = ShapeManager.GetGeometry(shape)

        ' The path geometry starts out in the Renderer's coordinates; this transform maps it into
        ' Back's space before the friend lookup.
        gm.Transform = Me.Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)


        ' The result stays in lastfriend until PE1 starts a new edit.
        Me.lastfriend = Editor.Editor.GetAvailableFriendAt(gm, True)

        RaiseEvent OnAddItem(Me, Nothing)
    End Sub

    Private Sub PE1_OnCompleteEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE1.OnCompleteEditing
        Complete()
    End Sub

    Private Sub PE1_OnSkipEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE1.OnSkipEditing

        RaiseEvent OnAbort(Me, Nothing)
    End Sub

    Private Sub PE1_OnStartEditing(ByVal sender As Object, ByVal e As System.EventArgs) Handles PE1.OnStartEditing

        lastfriend = Nothing
    End Sub
End Class
