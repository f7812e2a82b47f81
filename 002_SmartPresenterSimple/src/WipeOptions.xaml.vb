''' <summary>
''' Options panel for choosing a direction with eight buttons, numbered BT 0, BTR 1, BR 2, BBR 3, BB
''' 4, BBL 5, BL 6, BTL 7. Update shows the Direction shared by every selected data item, or
''' unchecks all buttons when the items disagree. A click writes the new Direction into every
''' selected item and records the old and new values in an EditorChange. That change goes first to
''' the change listener and then to the editor's change manager. Nothing happens until SetSettings
''' has supplied settings.
''' </summary>
Public Class WipeOptions
    Implements IAnimationEffectEditor
    Event Changed As EventHandler Implements IAnimationEffectEditor.Changed

    Dim _Settings As AnimationSettings
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        _Settings = value
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return _Settings
        End Get
    End Property

    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing Then Return
        Dim val As Integer
        If GetDirectionFromSelection(Settings.ChangeListener.Data, val) Then
            UpdateDirectionVisuals(val)
        Else
            UpdateDirectionVisuals(-1)
        End If
    End Sub

    ''' <summary>
    ''' Returns False for null or empty input, or as soon as one item differs from the first. For
    ''' example, directions 2, 2 yield True with value 2, while 2, 5 yield False, although value is
    ''' still left at 2.
    ''' </summary>
    Function GetDirectionFromSelection(data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False
        value = data(0)("Direction")
        For i = 1 To data.Count - 1
            If value <> data(i)("Direction") Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' For 0 to 7 exactly one button is checked; -1 or any other value unchecks them all.
    ''' </summary>
    Friend Sub UpdateDirectionVisuals(direction As Integer)
        If direction = 0 Then
            BT.SetChecked(True)
        Else
            BT.SetChecked(False)
        End If
        If direction = 1 Then
            BTR.SetChecked(True)
        Else
            BTR.SetChecked(False)
        End If
        If direction = 2 Then
            BR.SetChecked(True)
        Else
            BR.SetChecked(False)
        End If
        If direction = 3 Then
            BBR.SetChecked(True)
        Else
            BBR.SetChecked(False)
        End If
        If direction = 4 Then
            BB.SetChecked(True)
        Else
            BB.SetChecked(False)
        End If
        If direction = 5 Then
            BBL.SetChecked(True)
        Else
            BBL.SetChecked(False)
        End If
        If direction = 6 Then
            BL.SetChecked(True)
        Else
            BL.SetChecked(False)
        End If
        If direction = 7 Then
            BTL.SetChecked(True)
        Else
            BTL.SetChecked(False)
        End If
    End Sub

    Friend Sub SetDirection(direction As Integer)
        If _Settings Is Nothing Then Return
        UpdateDirectionVisuals(direction)
        Dim Changes As New ChangeCollection

        Dim Data = Settings.ChangeListener.Data
        Dim Carriers = Settings.ChangeListener.Carriers

        Dim oldDirection As New List(Of Object)
        Dim newDirection As New List(Of Object)

        ' Old values are captured before overwriting and new ones are read back from the data, so
        ' both lists line up index by index with Data.
        For i = 0 To Data.Count - 1
            oldDirection.Add(Data(i)("Direction"))
            Data(i)("Direction") = direction
            newDirection.Add(Data(i)("Direction"))
        Next
        Changes.Add(New EditorChange(Settings.Editor,
                                     "Action", "TimingSttingsChange", "prop", "Direction", "Data", Data, "Carriers", Carriers, "OldValues", oldDirection, "NewValues", newDirection))

        Settings.ChangeListener.EditFeedBack(Changes)
        ' Only non-empty change sets are recorded with the change manager.
        If Changes.Count > 0 Then _Settings.Editor.ChangeManager.AddDone(Changes)
    End Sub

    ''' <summary>
    ''' These click handlers must use the same numbers as UpdateDirectionVisuals.
    ''' </summary>
    Private Sub BB_Click(sender As System.Object, e As System.EventArgs) Handles BB.Click
        SetDirection(4)
    End Sub

    Private Sub BBL_Click(sender As System.Object, e As System.EventArgs) Handles BBL.Click
        SetDirection(5)
    End Sub

    Private Sub BBR_Click(sender As System.Object, e As System.EventArgs) Handles BBR.Click
        SetDirection(3)
    End Sub

    Private Sub BL_Click(sender As System.Object, e As System.EventArgs) Handles BL.Click
        SetDirection(6)
    End Sub

    Private Sub BR_Click(sender As System.Object, e As System.EventArgs) Handles BR.Click
        SetDirection(2)
    End Sub

    Private Sub BT_Click(sender As System.Object, e As System.EventArgs) Handles BT.Click
        SetDirection(0)
    End Sub

    Private Sub BTL_Click(sender As System.Object, e As System.EventArgs) Handles BTL.Click
        SetDirection(7)
    End Sub

    Private Sub BTR_Click(sender As System.Object, e As System.EventArgs) Handles BTR.Click
        SetDirection(1)
    End Sub
End Class
