' Edits the Direction and Elastic values of all selected animation effects and keeps the toggle
' buttons in step with them. Update reads the effect data from the settings' change listener and
' shows a value only when every selected effect agrees on it. Button clicks go through
' SetDirection or SetElastic. These write the new value into each data entry and record the old
' and new values in one EditorChange. They pass it to the listener's EditFeedBack and then, if it
' still holds changes, to the editor's ChangeManager. SetSettings must be called first, because
' Update, SetDirection and SetElastic return at once while no settings are set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class CubeOptions : Implements IAnimationEffectEditor


    Public Event Changed(ByVal sender As Object, ByVal e As System.EventArgs) Implements IAnimationEffectEditor.Changed 'Indicates changes in the editor that need to be back transfered to the underlying animation effects.
    Friend _Settings As AnimationSettings 'The settings for the effect this editor may now edit.
    Public Sub SetSettings(ByVal value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings 'Sets the settings this editor now may edit.
        _Settings = value
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings 'Returns the settings this editor current edits. 
        Get
            Return _Settings
        End Get
    End Property

    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing = True Then Exit Sub
        Dim data = Settings.ChangeListener.Data
        Dim direction As Integer = 0
        If GetDirectionFromSelection(data, direction) = True Then
            UpdateDirectionVisuals(direction)
        Else
            ' -1 matches none of the indices 0 to 3, so all four direction buttons end up
            ' unchecked when the effects disagree or none are selected.
            UpdateDirectionVisuals(-1)
        End If


        Dim elastic As Boolean = False
        If GetElasticFromSelection(data, direction) = True Then UpdateElasticVisuals(direction) Else UpdateElasticVisuals(0)
    End Sub

    ''' <summary>
    ''' Takes the first entry's Direction and returns True only if every later entry matches it. For
    ''' example, directions 2, 2, 3 set value to 2 but return False at the third entry. Nothing or
    ''' an empty array returns False and leaves value as it was.
    ''' </summary>
    Public Function GetDirectionFromSelection(ByVal data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing = True OrElse data.Length = 0 Then Return False

        value = data(0)("Direction")
        For x As Integer = 1 To data.Count - 1
            If value <> data(x)("Direction") Then Return False
        Next
        Return True
    End Function


    ''' <summary>
    ''' Maps 0, 1, 2 and 3 to BL, BT, BR and BB. A value in that range checks exactly one button,
    ''' and any other value unchecks all four.
    ''' </summary>
    Friend Sub UpdateDirectionVisuals(ByVal direction As Integer)
        If direction = 0 Then BL.SetChecked(True) Else BL.SetChecked(False)
        If direction = 1 Then BT.SetChecked(True) Else BT.SetChecked(False)
        If direction = 2 Then BR.SetChecked(True) Else BR.SetChecked(False)
        If direction = 3 Then BB.SetChecked(True) Else BB.SetChecked(False)
    End Sub

    Friend Sub SetDirection(ByVal direction As Integer)
        If _Settings Is Nothing = True Then Exit Sub

        ' The buttons are set before the data is written, so the display shows the chosen
        ' direction before the change is recorded.
        UpdateDirectionVisuals(direction)

        Dim changes As New ChangeCollection
        Dim data = Settings.ChangeListener.Data
        Dim carriers = Settings.ChangeListener.Carriers

        Dim oldValues As New List(Of Object), newValues As New List(Of Object)

        ' Each old value is read before the overwrite and each new value is read back after it.
        ' This keeps both lists aligned index by index with data.
        For x As Integer = 0 To data.Count - 1
            oldValues.Add(data(x)("Direction"))
            data(x)("Direction") = direction
            newValues.Add(data(x)("Direction"))
        Next


        ' The whole selection is recorded as one change, with the data, the carriers and both
        ' value lists.
        changes.Add(New EditorChange(Settings.Editor, "Action", "TimingSttingsChange", "prop", "Direction", "Data", data, "Carriers", carriers, "OldValues", oldValues, "NewValues", newValues))

        Settings.ChangeListener.EditFeedBack(changes)
        ' Count is checked after EditFeedBack, so an empty collection is never passed to AddDone.
        If changes.Count > 0 Then Settings.Editor.ChangeManager.AddDone(changes)
    End Sub

    Private Sub BB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BB.Click
        ' These click numbers must stay the same as the mapping in UpdateDirectionVisuals, or a
        ' click would check a different button than the one pressed.
        SetDirection(3)
    End Sub

    Private Sub BL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BL.Click
        SetDirection(0)
    End Sub

    Private Sub BR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BR.Click
        SetDirection(2)
    End Sub

    Private Sub BT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT.Click
        SetDirection(1)
    End Sub

    ''' <summary>
    ''' Works like GetDirectionFromSelection, but compares the Elastic entry of each effect.
    ''' </summary>
    Public Function GetElasticFromSelection(ByVal data() As AnimationEffectData, ByRef value As Boolean) As Boolean
        If data Is Nothing = True OrElse data.Length = 0 Then Return False

        value = data(0)("Elastic")
        For x As Integer = 1 To data.Count - 1
            If value <> data(x)("Elastic") Then Return False
        Next
        Return True
    End Function


    Friend Sub UpdateElasticVisuals(ByVal elastic As Integer)
        ' Any non-zero value checks BElastic, and zero unchecks it.
        If elastic <> 0 Then BElastic.SetChecked(True) Else BElastic.SetChecked(False)
    End Sub

    Friend Sub SetElastic(ByVal Elastic As Boolean)
        If _Settings Is Nothing = True Then Exit Sub

        UpdateElasticVisuals(Elastic)

        Dim changes As New ChangeCollection
        Dim data = Settings.ChangeListener.Data
        Dim carriers = Settings.ChangeListener.Carriers

        Dim oldValues As New List(Of Object), newValues As New List(Of Object)

        For x As Integer = 0 To data.Count - 1
            oldValues.Add(data(x)("Elastic"))
            data(x)("Elastic") = Elastic
            newValues.Add(data(x)("Elastic"))
        Next


        changes.Add(New EditorChange(Settings.Editor, "Action", "TimingSttingsChange", "prop", "Elastic", "Data", data, "Carriers", carriers, "OldValues", oldValues, "NewValues", newValues))

        Settings.ChangeListener.EditFeedBack(changes)
        If changes.Count > 0 Then Settings.Editor.ChangeManager.AddDone(changes)
    End Sub


    Private Sub BElastic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BElastic.Click
        ' Passes BElastic's current Checked value, so the stored Elastic follows the button's
        ' state.
        SetElastic(BElastic.Checked)
    End Sub
End Class
