' Keeps a cached copy of the AnimationPanel's current selection, as carriers and as their effect
' data, and marks the cache stale whenever the panel raises Changed. Readers of Carriers, Data and
' IsOnGetter go through UpdateData, which rebuilds both arrays only when stale. EditFeedBack
' writes data back to carriers by position, so it depends on the arrays from the last rebuild
' staying aligned.
Option Strict On
Option Explicit On
Imports System.Windows

Public Class AnimationDataChangeListener
    Sub New(animationPanel As AnimationPanel)
        Me.AnimationPanel = animationPanel
    End Sub
    
#Region "AnimationPanel"
    ''' <summary>
    ''' Declared WithEvents so AnimationPanel_Changed is attached to whatever panel is assigned
    ''' here, including the one set in the constructor.
    ''' </summary>
    Friend WithEvents AnimationPanel As AnimationPanel

    Public Event Changed As EventHandler
    Public Sub OnChanged()
        ' The flag is cleared before raising, so a handler that reads Data or Carriers gets a
        ' rebuilt selection and not the old one.
        _DataUpdated = False
        RaiseEvent Changed(Me, Nothing)
    End Sub
    Private Sub AnimationPanel_Changed(sender As Object, e As EventArgs) Handles AnimationPanel.Changed
        OnChanged()
    End Sub

    ''' <summary>
    ''' Starts True, so until the first Changed, UpdateData does nothing and both arrays stay
    ''' Nothing.
    ''' </summary>
    Friend _DataUpdated As Boolean = True

    Public ReadOnly Property DataUpdated As Boolean
        Get
            Return _DataUpdated
        End Get
    End Property

    Public Sub UpdateData()
        If _DataUpdated Then Exit Sub
        _Carriers = InternalGetCarriers()
        If _Carriers IsNot Nothing Then
            Dim result As New List(Of AnimationEffectData)
            ' Each _Data(i) is the Data of _Carriers(i); EditFeedBack relies on this position
            ' match.
            For i As Integer = 0 To _Carriers.Count - 1
                result.Add(_Carriers(i).Data)
            Next
            _Data = result.ToArray
        Else
            _Data = Nothing
        End If
        ' Set even when no carriers were found, so no rebuild is tried again until the next
        ' Changed.
        _DataUpdated = True
    End Sub

    Friend _Carriers() As IAnimationEffectDataCarrier
    Friend _Data() As AnimationEffectData

    Friend Function InternalGetCarriers() As IAnimationEffectDataCarrier()
        If AnimationPanel Is Nothing Then Return Nothing
        Return AnimationPanel.GetAllSelectionAsCarriers.ToArray
    End Function

    Public ReadOnly Property Carriers As IAnimationEffectDataCarrier()
        Get
            UpdateData()
            Return _Carriers
        End Get
    End Property

    Public ReadOnly Property Data As AnimationEffectData()
        Get
            UpdateData()
            Return _Data
        End Get
    End Property
#End Region

#Region "Feedback"
    Public Sub EditFeedBack(c As ChangeCollection)
        ' Does not call UpdateData, so it pairs carriers with whatever data the last rebuild
        ' produced.
        For i As Integer = 0 To _Carriers.Count - 1
            _Carriers(i).SetDataChanged(_Data(i), c)
        Next
    End Sub


#End Region

#Region "Selection Getters"
    ''' <summary>
    ''' Returns True and sets getter only when every non-trigger carrier shares one Getter instance.
    ''' With one trigger plus two effects whose getters are the same object, the result is True; if
    ''' they differ, the result is False and getter is Nothing.
    ''' </summary>
    Public Function IsOnGetter(ByRef getter As AnimationEffectGetter) As Boolean
        UpdateData()
        If _Carriers Is Nothing OrElse _Carriers.Count = 0 Then Return False
        Dim result As Boolean = True
        Dim first As AnimationEffectGetter = Nothing
        Dim hasFirst As Boolean = False
        For i As Integer = 0 To _Carriers.Count - 1
            ' Every carrier must also be an IAnimationPanelItem or this cast throws.
            If DirectCast(_Carriers(i), IAnimationPanelItem).PanelType <> AnimationPanelItemType.Trigger Then
                If result Then
                    If Not hasFirst Then
                        first = _Carriers(i).Data.Getter
                        hasFirst = True
                    Else
                        If Not ReferenceEquals(first, _Carriers(i).Data.Getter) Then
                            result = False
                            first = Nothing
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        ' Covers a selection made only of triggers, and a shared getter that is itself Nothing.
        If first Is Nothing Then result = False
        getter = first
        Return result
    End Function
#End Region

End Class
