' Acts as a context popup for an animation-panel item. Show records the item, sets the start-mode
' check marks from the pane's whole selection, and opens the popup near the mouse. Each button
' handler hides the popup first and then acts on either the single current item or the pane's
' selection; most handlers bail out through CheckVars when the editor or item is missing. Changes
' from removal and start-mode edits are gathered into a ChangeCollection and passed to the
' editor's ChangeManager only when the collection is not empty.
Imports System.Windows
Imports WPFControls

Public Class APaneRC
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
#Region "Poup"
    ''' <summary>
    ''' One popup instance is created per pane and reused by every Show and Hide.
    ''' </summary>
    Friend ReadOnly _DropDown As New WPFControls.Primitives.PopUp
    Public ReadOnly Property DropDown As WPFControls.Primitives.PopUp
        Get
            Return _DropDown
        End Get
    End Property
    ''' <summary>
    ''' Refresh reads Editor.APane without a null check, so Editor must be assigned before Show. The
    ''' offset places the popup 20 units above the mouse point.
    ''' </summary>
    Public Shadows Sub Show(item As IAnimationPanelItem)
        _CurrentItem = item
        Refresh()
        DropDown.Show(Me, Nothing, System.Windows.Controls.Primitives.PlacementMode.Mouse, New Point(0, -20))
    End Sub
    Public Shadows Sub Hide()
        DropDown.Hide()
    End Sub
#End Region
    Friend WithEvents _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
        End Set
    End Property
    Friend WithEvents _CurrentItem As IAnimationPanelItem
    Public Property CurrentItem As IAnimationPanelItem
        Get
            Return _CurrentItem
        End Get
        Set(value As IAnimationPanelItem)
            _CurrentItem = value
        End Set
    End Property

    ''' <summary>
    ''' Besides returning False when the editor or current item is missing, this also hides the
    ''' popup.
    ''' </summary>
    Friend Function CheckVars() As Boolean
        If _Editor Is Nothing OrElse _CurrentItem Is Nothing Then
            _DropDown.Hide()
            Return False
        End If
        Return True
    End Function

    Private Sub BPlay_Click(sender As Object, e As EventArgs) Handles BPlay.Click
        Hide()
        If Not CheckVars() Then Return
        ' The one-element data and target lists are parallel: index i of one belongs to index i of
        ' the other.
        Editor.PRenderer.StartCustomSequence(New List(Of AnimationEffectData)({_CurrentItem.Data}), _
                                             New List(Of Object)({_CurrentItem.Target}), Editor.GetEditorState, False)

    End Sub
    Private Sub BPlaySelected_Click(sender As Object, e As EventArgs) Handles BPlaySelected.Click
        Hide()
        If Not CheckVars() Then Return
        Dim data As New List(Of AnimationEffectData)
        Dim selection As List(Of IAnimationPanelItem)
        Dim targets As New List(Of Object)

        ' Only the pane's selection is played, whether or not it contains the item the popup was
        ' opened on.
        selection = Editor.APane.GetAllSelection
        For i = 0 To selection.Count - 1
            data.Add(selection(i).Data)
            targets.Add(selection(i).Target)
        Next

        Editor.PRenderer.StartCustomSequence(data, targets, Editor.GetEditorState, False)
    End Sub

    Private Sub BSelect_Click(sender As Object, e As EventArgs) Handles BSelect.Click
        Hide()
        If Not CheckVars() Then Return
        ' Only EditItem targets can be put into the editor selection; any other target just beeps.
        If TypeOf CurrentItem.Target Is EditItem Then
            Editor.Selection.SetSelection(CurrentItem.Target)
        Else
            Beep()
        End If
    End Sub

    Private Sub BRemove_Click(sender As Object, e As EventArgs) Handles BRemove.Click
        Hide()
        If Not CheckVars() Then Return

        Dim c As New ChangeCollection
        ' This removes the pane's selected items rather than only the current item. The current
        ' item is cleared afterwards because it may be among those removed.
        Editor.APane.RemoveSelectedItems(c)
        _CurrentItem = Nothing
        If c.Count > 0 Then Editor.ChangeManager.AddDone(c)
    End Sub

    Private Sub BSettings_Click(sender As Object, e As EventArgs) Handles BSettings.Click
        Hide()
        If Not CheckVars() Then Return

        If Not _CurrentItem Is Nothing Then
            ' The clicked item is selected first, so the settings window opened below works on it.
            If Not _CurrentItem.Selected Then Editor.APane.SetSelection(_CurrentItem)
        End If

        If Editor.AnimationSettings.IsVisible Then
            Editor.AnimationSettings.Activate()
        Else
            Editor.AnimationSettings.Show()
        End If
    End Sub

    ''' <summary>
    ''' The check marks are ORed across the selection. For example, one OnClick item plus one
    ''' AfterPrevious item checks both BClick and BAfter and leaves BWidth unchecked.
    ''' </summary>
    Friend Sub Refresh()
        Dim selection = Editor.APane.GetAllSelection

        BWidth.SetChecked(False)
        BClick.SetChecked(False)
        BAfter.SetChecked(False)
        For i = 0 To selection.Count - 1
            If selection(i).Data.StartMode = AnimationStartMode.OnClick Then
                BClick.SetChecked(True)
            ElseIf selection(i).Data.StartMode = AnimationStartMode.WithPrevious Then
                BWidth.SetChecked(True)
            ElseIf selection(i).Data.StartMode = AnimationStartMode.AfterPrevious Then
                BAfter.SetChecked(True)
            End If
        Next
    End Sub

    Private Sub BAfter_Click(sender As Object, e As EventArgs) Handles BAfter.Click
        SetStartMode(AnimationStartMode.AfterPrevious)
    End Sub

    Private Sub BClick_Click(sender As Object, e As EventArgs) Handles BClick.Click
        SetStartMode(AnimationStartMode.OnClick)
    End Sub

    Private Sub BWidth_Click(sender As Object, e As EventArgs) Handles BWidth.Click
        SetStartMode(AnimationStartMode.WithPrevious)
    End Sub
    Public Sub SetStartMode(value As AnimationStartMode)
        Dim c As New ChangeCollection
        Hide()

        ' Data and Carriers are parallel: dataList(i) is the effect data of carriers(i). Each pass
        ' records the old and new StartMode at the same index.
        Dim dataList() = Editor.APane.ChangeListner.Data
        Dim carriers = Editor.APane.ChangeListner.Carriers
        Dim tempOldValues As New List(Of Object)
        Dim tempNewValues As New List(Of Object)
        ' Transitions cannot start WithPrevious. Carriers [effect, transition] therefore get
        ' [WithPrevious, AfterPrevious], with a single beep after the loop.
        If value = AnimationStartMode.WithPrevious Then
            Dim cancel As Boolean
            For i = 0 To carriers.Count - 1 'FIRST STEP IS DONE BY THE PANE HANDLER
                tempOldValues.Add((dataList(i).StartMode))

                If CType(carriers(i), IAnimationPanelItem).PanelType = AnimationPanelItemType.Transition Then
                    cancel = True
                    dataList(i).StartMode = AnimationStartMode.AfterPrevious
                Else
                    dataList(i).StartMode = value
                End If
                tempNewValues.Add((dataList(i).StartMode))
            Next
            If cancel Then Beep()
        Else

            For i = 0 To carriers.Count - 1 'FIRST STEP IS DONE BY THE PANE HANDLER
                tempOldValues.Add((dataList(i).StartMode))
                dataList(i).StartMode = value
                tempNewValues.Add((dataList(i).StartMode))
            Next
        End If

        ' The change record pairs the property name with the carriers and their per-index old and
        ' new values.
        c.Add(New EditorChange(Editor, _
                               "Action", "TimingSttingsChange", _
                               "prop", "StartMode",
                               "Data", dataList, _
                               "Carriers", carriers, _
                               "OldValues", tempOldValues,
                               "NewValues", tempNewValues))

        ' The change listener gets the collection before it is committed to the ChangeManager
        ' below.
        Editor.APane.ChangeListner.EditFeedBack(c)

        If Editor.AnimationSettings.IsVisible Then Editor.AnimationSettings.Refresh()
        If c.Count > 0 Then Editor.ChangeManager.AddDone(c)

    End Sub

    Private Sub BRun_Click(sender As Object, e As EventArgs) Handles BRun.Click
        Hide()
        ' This handler has no CheckVars guard. IndexOf returns -1 when the current item is not a
        ' child of the panel.
        Dim index = Editor.APane.Panel.Children.IndexOf(_CurrentItem)
        Editor.Manager.Present(Nothing, index)
    End Sub
End Class
