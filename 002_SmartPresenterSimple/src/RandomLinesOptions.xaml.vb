' Lets the user pick one of four line directions for the selected random-lines effects and stores
' the choice as an integer "Direction" in each effect's data. The codes are 0 vertical, 1
' horizontal, 2 OpliqueR and 3 OpliqueL. Update mirrors the selection's shared direction onto four
' buttons that behave as an exclusive group. Each button click checks itself, clears the others
' and writes its code to every selected item as one undoable change.
Imports System.Windows
Imports WPFControls

Partial Public Class RandomLinesOptions
    Inherits System.Windows.Controls.UserControl
    Implements IAnimationEffectEditor

#Region "SETTINGS"
    Public Event Changed As EventHandler Implements IAnimationEffectEditor.Changed
    Friend _Settings As AnimationSettings
    Public Sub SetSettings(ByVal value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        _Settings = value
    End Sub
    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return _Settings
        End Get
    End Property
    ''' <summary>
    ''' Exactly one button is checked only when all selected items share a direction. Code 0 and any
    ''' unknown code both show as vertical. A mixed selection leaves all four buttons unchecked.
    ''' </summary>
    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing Then Return
        Dim Data = _Settings.ChangeListener.Data
        Dim Direction As Integer = 0
        If GetDirection(Data, Direction) Then
            Select Case Direction
                Case 1 'Horizontal
                    BVertical.SetChecked(False)
                    BHorizontal.SetChecked(True)
                    BOpliqueR.SetChecked(False)
                    BOpliqueL.SetChecked(False)
                Case 2 'OpliqueR
                    BVertical.SetChecked(False)
                    BHorizontal.SetChecked(False)
                    BOpliqueR.SetChecked(True)
                    BOpliqueL.SetChecked(False)
                Case 3 'OpliqueL
                    BVertical.SetChecked(False)
                    BHorizontal.SetChecked(False)
                    BOpliqueR.SetChecked(False)
                    BOpliqueL.SetChecked(True)
                Case Else 'Vertical OR undefined
                    BVertical.SetChecked(True)
                    BHorizontal.SetChecked(False)
                    BOpliqueR.SetChecked(False)
                    BOpliqueL.SetChecked(False)
            End Select
        Else
            BVertical.SetChecked(False)
            BHorizontal.SetChecked(False)
            BOpliqueR.SetChecked(False)
            BOpliqueL.SetChecked(False)
        End If
    End Sub
#End Region

#Region "Vertical"
    ''' <summary>
    ''' Returns False for null or empty input, or when any item's direction differs from the first.
    ''' The comparison with each later item is made against the stored object without converting it
    ''' first.
    ''' </summary>
    Public Function GetDirection(ByVal data() As AnimationEffectData, ByRef value As Integer) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False
        value = CInt(data(0)("Direction"))
        For I = 1 To data.Count - 1
            If value <> data(I)("Direction") Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Old and new values are recorded per item, in order. The listener gets the change before it
    ''' goes to the undo history, and it is stored only if the collection is still non-empty.
    ''' </summary>
    Public Sub SetDirection(ByVal value As Integer)
        If _Settings Is Nothing Then Return
        Dim Data = _Settings.ChangeListener.Data
        Dim C As New ChangeCollection

        Dim Carriers = _Settings.ChangeListener.Carriers

        Dim OldValues As New List(Of Object)
        Dim NewValues As New List(Of Object)

        For I As Integer = 0 To Data.Count - 1
            OldValues.Add(Data(I)("Direction"))
            Data(I)("Direction") = value
            NewValues.Add(Data(I)("Direction"))
        Next
        C.Add(New EditorChange(_Settings.Editor, "Action", "TimingSttingsChange", "prop", "Direction", "Data", Data, "Carriers", Carriers, "OldValues", OldValues, "NewValues", NewValues))
        _Settings.ChangeListener.EditFeedBack(C)
        If C.Count > 0 Then _Settings.Editor.ChangeManager.AddDone(C)
    End Sub
    ''' <summary>
    ''' The button states are set here directly, because Update is not called after a click.
    ''' </summary>
    Private Sub BVertical_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BVertical.Click
        BVertical.SetChecked(True)
        BHorizontal.SetChecked(False)
        BOpliqueR.SetChecked(False)
        BOpliqueL.SetChecked(False)
        SetDirection(0)
    End Sub

    Private Sub BHorizontal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BHorizontal.Click
        BVertical.SetChecked(False)
        BHorizontal.SetChecked(True)
        BOpliqueR.SetChecked(False)
        BOpliqueL.SetChecked(False)
        SetDirection(1)
    End Sub

    Private Sub BOpliqueR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BOpliqueR.Click
        BVertical.SetChecked(False)
        BHorizontal.SetChecked(False)
        BOpliqueR.SetChecked(True)
        BOpliqueL.SetChecked(False)
        SetDirection(2)
    End Sub

    Private Sub BOpliqueL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BOpliqueL.Click
        BVertical.SetChecked(False)
        BHorizontal.SetChecked(False)
        BOpliqueR.SetChecked(False)
        BOpliqueL.SetChecked(True)
        SetDirection(3)
    End Sub

#End Region

End Class
