' Shows the timing and effect-specific settings for the current animation selection in one
' reusable window. Setting Editor captures that editor's change listener. Refresh runs when the
' window becomes visible, or when the listener raises Changed while the window is visible. It
' reloads the listener's data, puts the effect's own editor into ItemSettings, and updates Ts.
' RefreshTabs then decides which panels and tab toggles are visible. Closing only hides the window
' unless CloseWindow was called, so the same instance can be shown again.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports WPFControls.Controls

Public Class AnimationSettings

    Public Sub New()

        MyBase.New()


        InitializeComponent()
        ShowInTaskbar = False
        List.SB.StyleIndex = 1
        Ts.SetSettings(Me)
    End Sub

    Private WithEvents _Editor As SmartPresenterSimple.Editor
    Public Property Editor As SmartPresenterSimple.Editor
        Get
            Return _Editor
        End Get
        Set(value As SmartPresenterSimple.Editor)
            _Editor = value
            If _Editor IsNot Nothing Then
                ' Only the listener is kept from the editor; setting Editor to Nothing leaves the
                ' previous listener in place.
                _ChangeListener = Editor.APane.ChangeListner
            End If
        End Set
    End Property
    Dim WithEvents _ChangeListener As AnimationDataChangeListener
    Public ReadOnly Property ChangeListener As AnimationDataChangeListener
        Get
            Return _ChangeListener
        End Get
    End Property
    ''' <summary>
    ''' Effect-specific editor from the last Refresh; Nothing when the selection has no getter,
    ''' which removes the Settings tab.
    ''' </summary>
    Friend _LastEditor As IAnimationEffectEditor
    Friend _SelectedTab As Integer = 0
    ''' <summary>
    ''' 0 shows the timing panel Ts, 1 shows the ItemSettings editor panel.
    ''' </summary>
    Public Property SelectedTab As Integer
        Get
            Return _SelectedTab
        End Get
        Set(value As Integer)
            ' The early return stops a loop, because RefreshTabs calls SetChecked, whose
            ' CheckedChanged handlers set this property again.
            If _SelectedTab = value Then Return
            _SelectedTab = value

            RefreshTabs()
        End Set
    End Property

    ''' <summary>
    ''' With no carriers every panel collapses; otherwise tab 1 is honoured only while an effect
    ''' editor exists.
    ''' </summary>
    Friend Sub RefreshTabs()
        If ChangeListener.Carriers.Count = 0 Then
            Ts.Visibility = Visibility.Collapsed
            ItemSettings.Visibility = Visibility.Collapsed
            TSettings.Visibility = Visibility.Collapsed
            TTiming.Visibility = Visibility.Collapsed
        Else
            Ts.Visibility = Visibility.Visible
            ItemSettings.Visibility = Visibility.Visible
            TTiming.Visibility = Visibility.Visible

            If _LastEditor Is Nothing Then
                ' Writes the field rather than the property, so the fallback to timing does not
                ' re-enter RefreshTabs.
                _SelectedTab = 0
                TSettings.Visibility = Visibility.Collapsed
            Else
                TSettings.Visibility = Visibility.Visible
            End If

            ' For example, with _SelectedTab = 1 and an editor present, Settings is checked,
            ' ItemSettings is shown and Ts is hidden.
            If _SelectedTab = 1 Then
                TTiming.SetChecked(False)
                TSettings.SetChecked(True)
                Ts.Visibility = Visibility.Collapsed
                ItemSettings.Visibility = Visibility.Visible
            Else

                TSettings.SetChecked(False)
                TTiming.SetChecked(True)
                ItemSettings.Visibility = Visibility.Collapsed
                Ts.Visibility = Visibility.Visible
            End If

        End If
    End Sub

    Public Sub Refresh()

        If ChangeListener Is Nothing Then Return

        ChangeListener.UpdateData()


        ' The multi-selection label appears for two or more carriers.
        If ChangeListener.Carriers.Count > 1 Then
            LMultiSelection.Visibility = Windows.Visibility.Visible
        Else

            LMultiSelection.Visibility = Windows.Visibility.Collapsed

        End If


        Dim g As AnimationEffectGetter = Nothing
        If _ChangeListener.IsOnGetter(g) Then
            _LastEditor = g.GetEditor
            ' Assigned even when Nothing, so a previous effect's editor is never left in the
            ' panel.
            ItemSettings.Child = _LastEditor
            If _LastEditor IsNot Nothing Then
                _LastEditor.SetSettings(Me)
                _LastEditor.Update()
            End If

        Else
            _LastEditor = Nothing
        End If
        Ts.Update()

        RefreshTabs()

    End Sub

    Private Sub TTiming_CheckedChanged(sender As Object, e As EventArgs) Handles TTiming.CheckedChanged
        If TTiming.Checked Then SelectedTab = 0
    End Sub

    Private Sub TSettings_CheckedChanged(sender As Object, e As EventArgs) Handles TSettings.CheckedChanged
        If TSettings.Checked Then SelectedTab = 1


    End Sub

    Private Sub BOK_Click(sender As Object, e As EventArgs) Handles BOK.Click

        Hide()
    End Sub

    ''' <summary>
    ''' When False, a close request is turned into Hide so the window survives for reuse.
    ''' </summary>
    Friend _Close As Boolean
    Public Sub CloseWindow()
        _Close = True
        Close()
    End Sub

    Private Sub PropEditor_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Not _Close Then
            e.Cancel = True
            Hide()
        End If
    End Sub

    Private Sub AnimationSettings_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The window is refreshed each time it is shown, because changes while hidden are ignored
        ' below.
        If e.NewValue = True Then Refresh()
    End Sub

    Private Sub _ChangeListner_Changed(sender As Object, e As EventArgs) Handles _ChangeListener.Changed
        ' Hidden windows skip the work and catch up through IsVisibleChanged when shown.
        If Visibility = Windows.Visibility.Visible Then Refresh()
    End Sub
End Class
