' Provides an editor panel that shows and sets the Direction and Type of the currently selected
' animation effects. SetSettings must be called first; until then Update, SetDirection and
' SetBasicType return without doing anything. Update reads the selection from
' Settings.ChangeListener.Data and checks the button for a value only when every selected effect
' shares it. Each button click calls a setter with a fixed integer code. The setter rechecks the
' buttons, writes the code into every selected effect, and passes an EditorChange with the old and
' new values to the change listener and then the editor's change manager.
Imports WPFControls.Controls

Public Class BasicOptions
    Implements IAnimationEffectEditor

    Public Event Changed As EventHandler Implements IAnimationEffectEditor.Changed
    ''' <summary>
    ''' Stays Nothing until SetSettings is called, which is why each public entry point tests it
    ''' before use.
    ''' </summary>
    Friend _Settings As AnimationSettings
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        _Settings = value
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return _Settings
        End Get
    End Property

#Region "Direction"
    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing Then Exit Sub
        Dim data = Settings.ChangeListener.Data
        ' Assigning Nothing to an Integer gives 0; the same reset is done again before the type
        ' lookup so that value starts from 0.
        Dim d As Integer = Nothing
        ' Mixed values give -1, which unchecks every button; for example, Directions 2, 2, 5
        ' return False on the third item.
        If GetDirectionFromSelection(data, d) = True Then
            Me.UpdateDirectionVisuals(d)
        Else
            Me.UpdateDirectionVisuals(-1)
        End If

        d = Nothing
        If GetBasicTypeFromSelection(data, d) = True Then
            Me.UpdateBasicTypeVisuals(d)
        Else
            Me.UpdateBasicTypeVisuals(-1)
        End If
    End Sub
    ''' <summary>
    ''' Takes the first effect's Direction and returns True only if every other effect matches it; a
    ''' null or empty array returns False and leaves value unchanged.
    ''' </summary>
    Public Function GetDirectionFromSelection(data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        ' The ! operator passes "Direction" as a string key to the object's default indexed
        ' property.
        value = data(0)!Direction

        For i As Integer = 1 To data.Count - 1
            If value <> data(i)!Direction Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Checks the one button whose code equals direction and unchecks the rest, so -1 or any code
    ''' outside 0 to 7 clears them all.
    ''' </summary>
    Friend Sub UpdateDirectionVisuals(direction As Integer)
        If direction = 0 Then
            BL.SetChecked(True)
        Else
            BL.SetChecked(False)
        End If

        If direction = 1 Then
            BT.SetChecked(True)
        Else
            BT.SetChecked(False)
        End If

        If direction = 2 Then
            BR.SetChecked(True)
        Else
            BR.SetChecked(False)
        End If

        If direction = 3 Then
            BB.SetChecked(True)
        Else
            BB.SetChecked(False)
        End If

        If direction = 4 Then
            BTL.SetChecked(True)
        Else
            BTL.SetChecked(False)
        End If

        If direction = 5 Then
            BTR.SetChecked(True)
        Else
            BTR.SetChecked(False)
        End If

        If direction = 6 Then
            BBL.SetChecked(True)
        Else
            BBL.SetChecked(False)
        End If

        If direction = 7 Then
            BBR.SetChecked(True)
        Else
            BBR.SetChecked(False)
        End If
    End Sub

    Friend Sub SetDirection(direction As Integer)
        If _Settings Is Nothing Then Exit Sub

        ' The buttons are updated before the data, so the clicked button stays checked even if
        ' nothing is selected.
        UpdateDirectionVisuals(direction)

        Dim changes = New ChangeCollection
        Dim data = Settings.ChangeListener.Data
        Dim carriers = Settings.ChangeListener.Carriers


        Dim oldValues = New List(Of Object)
        Dim newValues = New List(Of Object)
        ' oldValues and newValues line up with data by index; the new value is read back after
        ' writing, so it holds whatever the effect actually stored.
        For i As Integer = 0 To data.Count - 1
            oldValues.Add(data(i)!Direction)
            data(i)!Direction = direction
            newValues.Add(data(i)!Direction)
        Next

        changes.Add(New EditorChange(Settings.Editor, "Action", "TimingSttingsChange", "prop", "Direction", "Data", data, "Carriers", carriers, "OldValues", oldValues, "NewValues", newValues))
        ' The listener receives the change first; the change manager records the collection only
        ' if it still holds entries afterwards.
        Settings.ChangeListener.EditFeedBack(changes)
        If changes.count > 0 Then Settings.Editor.ChangeManager.AddDone(changes)
    End Sub

#End Region
#Region "Basic Type"

    ''' <summary>
    ''' Same test as GetDirectionFromSelection, applied to the Type key.
    ''' </summary>
    Public Function GetBasicTypeFromSelection(data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        value = data(0)!Type

        For i As Integer = 1 To data.Count - 1
            If value <> data(i)!Type Then Return False
        Next

        Return True
    End Function


    ''' <summary>
    ''' Only codes 0 and 1 are shown; any other value, including -1, leaves both buttons unchecked.
    ''' </summary>
    Friend Sub UpdateBasicTypeVisuals(type As Integer)
        If type = 0 Then
            TF.SetChecked(True)
        Else
            TF.SetChecked(False)
        End If

        If type = 1 Then
            TP.SetChecked(True)
        Else
            TP.SetChecked(False)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as SetDirection, applied to the Type key, with its own old/new value lists.
    ''' </summary>
    Friend Sub SetBasicType(type As Integer)
        If _Settings Is Nothing Then Exit Sub

        UpdateBasicTypeVisuals(type)

        Dim changes = New ChangeCollection
        Dim data = Settings.ChangeListener.Data
        Dim carriers = Settings.ChangeListener.Carriers


        Dim oldValues = New List(Of Object)
        Dim newValues = New List(Of Object)
        For i As Integer = 0 To data.Count - 1
            oldValues.Add(data(i)!Type)
            data(i)!Type = type
            newValues.Add(data(i)!Type)
        Next

        changes.Add(New EditorChange(Settings.Editor, "Action", "TimingSttingsChange", "prop", "Type", "Data", data, "Carriers", carriers, "OldValues", oldValues, "NewValues", newValues))
        Settings.ChangeListener.EditFeedBack(changes)
        If changes.count > 0 Then Settings.Editor.ChangeManager.AddDone(changes)
    End Sub


#End Region

    ''' <summary>
    ''' Each handler's code must match the one UpdateDirectionVisuals checks for that button, or the
    ''' click would highlight a different button.
    ''' </summary>
    Private Sub BB_Click(sender As Object, e As EventArgs) Handles BB.Click
        SetDirection(3)
    End Sub

    Private Sub BBL_Click(sender As Object, e As EventArgs) Handles BBL.Click
        SetDirection(6)
    End Sub

    Private Sub BBR_Click(sender As Object, e As EventArgs) Handles BBR.Click
        SetDirection(7)
    End Sub

    Private Sub BL_Click(sender As Object, e As EventArgs) Handles BL.Click
        SetDirection(0)
    End Sub

    Private Sub BR_Click(sender As Object, e As EventArgs) Handles BR.Click
        SetDirection(2)
    End Sub

    Private Sub BT_Click(sender As Object, e As EventArgs) Handles BT.Click
        SetDirection(1)
    End Sub

    Private Sub BTL_Click(sender As Object, e As EventArgs) Handles BTL.Click
        SetDirection(4)
    End Sub

    Private Sub BTR_Click(sender As Object, e As EventArgs) Handles BTR.Click
        SetDirection(5)
    End Sub

   
    ''' <summary>
    ''' These codes match the two cases in UpdateBasicTypeVisuals.
    ''' </summary>
    Private Sub TF_Click(sender As Object, e As EventArgs) Handles TF.Click
        SetBasicType(0)
    End Sub

    Private Sub TP_Click(sender As Object, e As EventArgs) Handles TP.Click
        SetBasicType(1)
    End Sub

End Class
