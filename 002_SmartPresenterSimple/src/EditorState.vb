''' <summary>
''' Snapshot of an editor's active render frame and whether its preview renderer is active.
''' GetCurrentState reads both from an Editor. The one-argument constructor leaves
''' PreviewRendererActive at its default of False.
''' </summary>
Public Structure EditorState
    Dim ActiveRenderFrame As SmartPresenterSimple.AnimationFrame
    Dim PreviewRendererActive As Boolean
    Public Sub New(ByVal activeRenderFrame As SmartPresenterSimple.AnimationFrame)
        Me.ActiveRenderFrame = activeRenderFrame
    End Sub

    Public Sub New(ByVal activeRenderFrame As SmartPresenterSimple.AnimationFrame, ByVal previewRendererActive As Boolean)
        Me.ActiveRenderFrame = activeRenderFrame
        Me.PreviewRendererActive = previewRendererActive
    End Sub

    Public Shared Function GetCurrentState(ByVal editor As SmartPresenterSimple.Editor) As SmartPresenterSimple.EditorState
        Dim tmp As New SmartPresenterSimple.EditorState(editor.GetActiveRenderFrame, editor.IsPreviewRendererActive)
        Return tmp
    End Function

End Structure
