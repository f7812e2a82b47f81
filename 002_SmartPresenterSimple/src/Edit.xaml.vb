'Interaction logic for Edit.xaml
Public Partial Class Edit

    ''' <summary>
    ''' Backing field for Editor; the handlers below read it both directly and through the property,
    ''' so the two always refer to the same object.
    ''' </summary>
    Friend _Editor As Editor

    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
        End Set
    End Property

    Private Sub BUndo_Click(sender As Object, e As EventArgs) Handles BUndo.Click
        ' Every handler returns without doing anything while no Editor has been assigned, and
        ' otherwise hides the editor's dropdown first.
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        ' When nothing can be undone the button only beeps. After a successful undo, the selection
        ' is cleared in both Selection and APane.
        If Not _Editor.ChangeManager.CanUndo Then
            Beep()
            Return
        End If
        _Editor.ChangeManager.UnDo()
        Me.Editor.Selection.ClearSelection()
        Editor.APane.ClearSelection()
    End Sub

    Private Sub BRedo_Click(sender As Object, e As EventArgs) Handles BRedo.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        ' Redo follows the same pattern as undo: it beeps when redo is unavailable, and otherwise
        ' clears both selections afterwards.
        If Not _Editor.ChangeManager.CanRedo Then
            Beep()
            Return
        End If
        _Editor.ChangeManager.ReDo()
        Me.Editor.Selection.ClearSelection()
        Editor.APane.ClearSelection()
    End Sub

    Private Sub BCut_Click(sender As Object, e As EventArgs) Handles BCut.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        ' Cut records its edits into a fresh ChangeCollection. Only a non-empty list is passed to
        ' AddDone, so a cut that changed nothing adds no undo step.
        Dim List As New ChangeCollection
        _Editor.EditClipboard.Cut(List)
        If List.Count > 0 Then Editor.ChangeManager.AddDone(List)
    End Sub

    Private Sub BCopy_Click(sender As Object, e As EventArgs) Handles BCopy.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        _Editor.EditClipboard.Copy()
    End Sub

    Private Sub BPaste_Click(sender As Object, e As EventArgs) Handles BPaste.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        ' Paste follows the same pattern as cut: an empty change list is not recorded in the undo
        ' history.
        Dim List As New ChangeCollection
        _Editor.EditClipboard.Paste(List)
        If List.Count > 0 Then Editor.ChangeManager.AddDone(List)
    End Sub

    Private Sub BDeselect_Click(sender As Object, e As EventArgs) Handles BDeselect.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        Me.Editor.Selection.ClearSelection()
        Editor.APane.ClearSelection()
    End Sub

    Private Sub BSelect_Click(sender As Object, e As EventArgs) Handles BSelect.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        ' Each selection command is applied to both Selection and APane, so the two stay in step.
        Me.Editor.Selection.SelectAll()
        Editor.APane.SelectAll()
    End Sub

    Private Sub BInvertSelect_Click(sender As Object, e As EventArgs) Handles BInvertSelect.Click
        If Editor Is Nothing Then Return
        Editor.DropDown.Hide()
        Me.Editor.Selection.InvertSelection()
        Editor.APane.InvertSelection()
    End Sub
End Class
