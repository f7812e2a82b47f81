' A WPF user control that edits the timing of one or more selected animation effects at once:
' start mode, repeat, duration, delay and an enable flag. Update reads the effect data from the
' settings' change listener and shows or hides each section according to permissions derived from
' that data. It fills each editor with the shared value, or with a multi-value state when the
' effects disagree. Editor events route into ChangeProperty, which writes the new value into every
' effect, records old and new values in an EditorChange, passes it to the change listener and then
' to the change manager. SetSettings must be called first, since Update and ChangeProperty do
' nothing without settings.
Imports WPFControls.Controls
Imports WPFControls

Public Class TimingSettings
    Inherits System.Windows.Controls.UserControl
    Implements IAnimationEffectEditor


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        CDelay.StartFromZero()

    End Sub

    Public Event Changed As EventHandler Implements IAnimationEffectEditor.Changed
    

    ''' <summary>
    ''' This is Nothing until SetSettings is called, and it is shared with Update and
    ''' ChangeProperty.
    ''' </summary>
    Friend _Settings As AnimationSettings
    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return Me._Settings
        End Get
    End Property

    ''' <summary>
    ''' This only stores the reference, so the caller must call Update afterwards to refresh the
    ''' controls.
    ''' </summary>
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        Me._Settings = value
    End Sub

    Public Sub Update() Implements IAnimationEffectEditor.Update
        If Me._Settings Is Nothing Then
            Exit Sub
        End If

        Dim List = Me.Settings.ChangeListener.Data
        ' Staggered delays are offered only when more than one effect is selected.
        If List.Count > 1 Then
            Me.BAddDelay.Visibility = Windows.Visibility.Visible
        Else
            Me.BAddDelay.Visibility = Windows.Visibility.Collapsed
        End If

        ' The permissions come from the whole selection, so one effect can hide a section for all
        ' of them.
        Dim Permission = AnimationSettingsPermissions.GetPermissionsFromData(List.ToList)
        Me.CStart.ShowWithPrevious = Permission.CanStartWithPrevious

        ' Value is an untyped holder reused for every getter, which converts it through the ByRef
        ' parameters.
        Dim Value = Nothing
        Dim Sucess As Boolean = Me.GetStartMode(List, Value)
        ' When the effects share the with-previous mode but the permissions forbid it,
        ' after-previous is shown instead.
        If Value = AnimationStartMode.WithPrevious Then
            If Permission.CanStartWithPrevious = False Then
                Value = AnimationStartMode.AfterPrevious
            End If
        End If
        ' A False result means the list is empty or the effects disagree, and either case is shown
        ' as multi-value.
        If Sucess Then
            Me.CStart.SetAnimationStartMode(CType(Value, AnimationStartMode))
        Else
            Me.CStart.MultiValue = True
        End If
       
        
        If Permission.CanRepeat Then
            Me.SRepeat.Visibility = Windows.Visibility.Visible
            ' Value is reset so that an empty list, where the getter returns early, leaves no
            ' value from the previous section.
            Value = Nothing
            Sucess = Me.GetRepeat(List, Value)
            If Sucess Then
                Me.CRepeat.SetRepeat(CType(Value, Double))
            Else
                Me.CRepeat.MultiValue = True
            End If
        Else
            Me.SRepeat.Visibility = Windows.Visibility.Collapsed
        End If

        If Permission.CanDuration Then
            Me.SDuration.Visibility = Windows.Visibility.Visible
            Value = Nothing
            Sucess = Me.GetDuration(List, Value)
            If Sucess Then
                Me.CDuration.SetDuration(CType(Value, TimeSpan))
            Else
                Me.CDuration.SetDurationMultiValue()
            End If
        Else
            Me.SDuration.Visibility = Windows.Visibility.Collapsed
        End If


        ' The delay section has no permission check and is always shown.
        Value = Nothing
        Sucess = Me.GetDelay(List, Value)
        If Sucess Then
            Me.CDelay.SetDuration(CType(Value, TimeSpan))
        Else
            Me.CDelay.SetDurationMultiValue()
        End If

        If Permission.CanEnableAnimation Then
            Me.GEnableAnimation.Visibility = Windows.Visibility.Visible
            Value = Nothing
            Sucess = Me.GetEnableAimation(List, Value)
            If Sucess Then
                ' True maps to Checked and False to None, and fixed mode is then disabled because
                ' the effects agree.
                Me.CEnableAnimation.SetChecked(If(CType(Value, Boolean), CheckValue.Checked, CheckValue.None))
                Me.CEnableAnimation.DisableFixedMode = True
            Else
                ' When the effects disagree, the CheckedFixed state is used to show a mixed value,
                ' so fixed mode must be allowed first.
                Me.CEnableAnimation.DisableFixedMode = False
                Me.CEnableAnimation.SetChecked(CheckValue.CheckedFixed)
            End If
        Else
            Me.GEnableAnimation.Visibility = Windows.Visibility.Collapsed
        End If
        
    End Sub

    ''' <summary>
    ''' This returns True with the common value when all effects agree. On the first mismatch it
    ''' returns False, with value still holding the first effect's mode; for example, modes A, A, B
    ''' give False with value A.
    ''' </summary>
    Function GetStartMode(data As AnimationEffectData(), ByRef value As AnimationStartMode) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False
        
        value = data(0).StartMode
        For I = 1 To data.Count - 1
            If value <> data(I).StartMode Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' This follows the same agreement check as GetStartMode, applied to the repeat mode.
    ''' </summary>
    Function GetRepeat(data As AnimationEffectData(), ByRef value As Double) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        value = data(0).RepeatMode
        For I = 1 To data.Count - 1
            If value <> data(I).RepeatMode Then
                Return False
            End If
        Next
        Return True
    End Function

    Function GetDuration(data As AnimationEffectData(), ByRef value As TimeSpan) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        ' Duration is cast to TimeSpan for the comparison, and the first effect's value is taken
        ' as the reference.
        value = data(0).Duration
        For I = 1 To data.Count - 1
            If value <> CType(data(I).Duration, TimeSpan) Then
                Return False
            End If
        Next
        Return True
    End Function

    Function GetDelay(data As AnimationEffectData(), ByRef value As TimeSpan) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        ' The delay is each effect's BeginTime, compared in the same way as the duration.
        value = data(0).BeginTime
        For I = 1 To data.Count - 1
            If value <> CType(data(I).BeginTime, TimeSpan) Then
                Return False
            End If
        Next
        Return True
    End Function

    Function GetEnableAimation(data As AnimationEffectData(), ByRef value As Boolean) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False

        ' The flag is read through the effect's string indexer and is not a typed property.
        value = data(0)("EnableAnimation")
        For I = 1 To data.Count - 1
            If value <> data(I)("EnableAnimation") Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Each handler passes ChangeProperty the name of the property its control edits.
    ''' </summary>
    Private Sub CDelay_Changed(sender As Object, e As EventArgs) Handles CDelay.Changed
        Me.ChangeProperty("BeginTime")
    End Sub

    Private Sub CDuration_Changed(sender As Object, e As EventArgs) Handles CDuration.Changed
        Me.ChangeProperty("Duration")
    End Sub
    
    Private Sub CStart_Changed(sender As Object, e As EventArgs) Handles CStart.Changed
        Me.ChangeProperty("StartMode")
    End Sub

    Private Sub CRepeat_RepeatChanged(sender As Object, e As EventArgs) Handles CRepeat.RepeatChanged
        Me.ChangeProperty("RepeatMode")
    End Sub

    Private Sub BAddDelay_CheckedChanged(sender As Object, e As EventArgs) Handles BAddDelay.CheckedChanged
        ' With a zero delay, staggered and equal delays are all zero, so toggling records no
        ' change.
        If Me.CDelay.GetDuration = New TimeSpan(0) Then
            Exit Sub
        End If
        Me.ChangeProperty("BeginTime")
    End Sub

    Private Sub CEnableAnimation_CheckedChanged(sender As Object, e As EventArgs) Handles CEnableAnimation.CheckedChanged
        ' Once the user sets a value, the control can no longer return to the mixed CheckedFixed
        ' state.
        Me.CEnableAnimation.DisableFixedMode = True
        Me.ChangeProperty("EnableAnimation")
    End Sub

    Private Sub CEnableAnimation_Click(sender As Object, e As EventArgs) Handles CEnableAnimation.Click
        Me.CEnableAnimation.DisableFixedMode = True
    End Sub

    ''' <summary>
    ''' This writes the value of one control into every selected effect and records the edit as an
    ''' undoable change. Old and new values are kept in the same order as Data.
    ''' </summary>
    Friend Sub ChangeProperty(ByVal prop As String)
        If Me._Settings Is Nothing Then
            Exit Sub
        End If

        Dim ChangeCollection As New ChangeCollection

        Dim Carriers = Me.Settings.ChangeListener.Carriers
        Dim Data = Me.Settings.ChangeListener.Data

        Dim OldValues As New List(Of Object)
        Dim NewValues As New List(Of Object)
        If prop = "BeginTime" Then
            Dim Value As Object = Me.CDelay.GetDuration()
            If Me.BAddDelay.Checked Then
                For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                    OldValues.Add(Data(I).BeginTime)
                    Data(I).BeginTime = TimeSpan.FromMilliseconds(CType(Value, TimeSpan).TotalMilliseconds * (I+1))
                    NewValues.Add(Data(I).BeginTime)
                Next
            Else
                For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                    OldValues.Add(Data(I).BeginTime)
                    Data(I).BeginTime = Value
                    NewValues.Add(Data(I).BeginTime)
                Next
            End If 
        Else If prop = "StartMode" Then
            Dim Value As Object = Me.CStart.AnimationStartMode
            For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                OldValues.Add(Data(I).StartMode)
                Data(I).StartMode = Value
                NewValues.Add(Data(I).StartMode)
            Next
        Else If prop = "Duration" Then
            Dim Value As Object = Me.CDuration.GetDuration()
            For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                OldValues.Add(Data(I).Duration)
                Data(I).Duration = Value

                NewValues.Add(Data(I).Duration)
            Next

        Else If prop = "RepeatMode" Then
            Dim Value As Object = Me.CRepeat.Repeat
            For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                OldValues.Add(Data(I).RepeatMode)
                Data(I).RepeatMode = Value
                NewValues.Add(Data(I).RepeatMode)

            Next
        Else If prop = "EnableAnimation" Then
            ' Any state other than None counts as enabled, including CheckedFixed.
            Dim Value As Object = Me.CEnableAnimation.Checked <> CheckValue.None
            For I As Integer = 0 To Me.Settings.ChangeListener.Data.Count - 1
                OldValues.Add(Data(I)("EnableAnimation"))
                Data(I)("EnableAnimation") = Value
                NewValues.Add(Data(I)("EnableAnimation"))
            Next
        End If
        ' The entry carries the property name, the data, the carriers and both value lists, so the
        ' edit can be replayed or reverted later.
        ChangeCollection.Add(New EditorChange(Me.Settings.Editor, "Action", "TimingSttingsChange", "prop", prop, "Data", Data, "Carriers", Carriers, "OldValues", OldValues, "NewValues", NewValues))
        Me.Settings.ChangeListener.EditFeedBack(ChangeCollection)
        ' The collection is checked after EditFeedBack has seen it, and only a non-empty
        ' collection is handed to the change manager.
        If ChangeCollection.Count > 0 Then
            Me.Settings.Editor.ChangeManager.AddDone(ChangeCollection)
        End If
    End Sub

End Class
