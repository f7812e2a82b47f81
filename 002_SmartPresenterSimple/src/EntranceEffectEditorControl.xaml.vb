' Editor control for entrance-effect settings that also raises property-change notifications for
' data binding. A caller hands it an AnimationSettings through SetSettings, which stores it in
' Data, calls Update and then announces a change named EntranceCanAnimate, so bindings to that
' name re-read it. Settings and Data expose the same stored value.
Imports System.ComponentModel

''' <summary>
''' Interaction logic for EntranceEffectEditorControl.xaml
''' </summary>
Partial Public Class EntranceEffectEditorControl
    Implements IAnimationEffectEditor,
    INotifyPropertyChanged

#Region "Events"
    Public Event Changed(sender As Object, e As System.EventArgs) Implements IAnimationEffectEditor.Changed
#End Region

#Region "Commands"
#End Region

    Public Property Data As AnimationSettings

    Public Sub Update() Implements IAnimationEffectEditor.Update

    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        Data = value
        Update()
        ' Raised only after Data is assigned and Update has run, so listeners that re-read see the
        ' new settings.
        OnPropertyChanged("EntranceCanAnimate")
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return Data
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged

    Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
