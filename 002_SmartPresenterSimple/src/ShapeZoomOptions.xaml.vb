' Edits the Shape value (0, 1 or 2) of all selected animation effects through three toggle
' buttons. Update checks the button that matches a Shape shared by every selected effect. It
' clears all three buttons when the effects disagree or none are selected. Each click handler
' checks its own button, clears the other two, and then calls SetShape. SetShape writes the value
' into each data entry and bundles the old and new values into one EditorChange. It hands that
' change to the listener's EditFeedBack and, if it is not empty, to the ChangeManager.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Shapes

Partial Public Class ShapeZoomOptions : Implements IAnimationEffectEditor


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
        Dim shape As Integer = 0
        If GetShape(data, shape) = True Then
            ' Shape 0, 1 and 2 map to BCircle, BDiamond and BRect. Any other shared value leaves
            ' all three unchecked.
            If shape = 0 Then BCircle.SetChecked(True) Else BCircle.SetChecked(False)
            If shape = 1 Then BDiamond.SetChecked(True) Else BDiamond.SetChecked(False)
            If shape = 2 Then BRect.SetChecked(True) Else BRect.SetChecked(False)
        Else
            BCircle.SetChecked(False)
            BDiamond.SetChecked(False)
            BRect.SetChecked(False)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only if every entry has the same Shape as the first. Shapes 1, 1 give value 1
    ''' and True, and 1, 2 give False. Nothing or an empty array returns False.
    ''' </summary>
    Public Function GetShape(ByVal data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing = True OrElse data.Length = 0 Then Return False

        value = data(0)("Shape")
        For x As Integer = 1 To data.Count - 1
            If value <> data(x)("Shape") Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Does not touch the buttons, so a caller must set them itself, as the click handlers do.
    ''' </summary>
    Public Sub SetShape(ByVal value As Integer)
        If _Settings Is Nothing = True Then Exit Sub

        Dim changes As New ChangeCollection
        Dim data = Settings.ChangeListener.Data
        Dim carriers = Settings.ChangeListener.Carriers

        Dim oldValues As New List(Of Object), newValues As New List(Of Object)

        ' Old values are read before the overwrite and new values after it, so both lists line up
        ' with data index by index.
        For x As Integer = 0 To data.Count - 1
            oldValues.Add(data(x)("Shape"))
            data(x)("Shape") = value
            newValues.Add(data(x)("Shape"))
        Next

        changes.Add(New EditorChange(Settings.Editor, "Action", "TimingSttingsChange", "prop", "Shape", "Data", data, "Carriers", carriers, "OldValues", oldValues, "NewValues", newValues))

        Settings.ChangeListener.EditFeedBack(changes)
        ' AddDone is skipped when EditFeedBack leaves the collection empty.
        If changes.Count > 0 Then Settings.Editor.ChangeManager.AddDone(changes)

    End Sub

    Private Sub BCircle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BCircle.Click
        ' The button is set before SetShape runs. It therefore stays checked even when no settings
        ' are set and SetShape returns without changing anything.
        BCircle.SetChecked(True)
        BDiamond.SetChecked(False)
        BRect.SetChecked(False)
        SetShape(0)
    End Sub

    Private Sub BDiamond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BDiamond.Click
        BCircle.SetChecked(False)
        BDiamond.SetChecked(True)
        BRect.SetChecked(False)
        SetShape(1)
    End Sub

    Private Sub BRect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BRect.Click
        BCircle.SetChecked(False)
        BDiamond.SetChecked(False)
        BRect.SetChecked(True)
        SetShape(2)
    End Sub

    Private Sub UserControl1_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded


    End Sub
End Class
