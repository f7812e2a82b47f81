' Editor control for exit-effect settings that raises property-change notifications for binding.
' SetSettings stores the value in Data, calls Update, then signals ExitCanAnimate so bindings to
' that name re-read it; because of this order, listeners already see the new Data. Settings
' returns whatever Data currently holds.
Imports System.ComponentModel

''' <summary>
''' Interaction logic for ExitEffectEditorControl.xaml
''' </summary>
Partial Public Class ExitEffectEditorControl
    Implements IAnimationEffectEditor, INotifyPropertyChanged

    Public Event Changed(sender As Object, e As System.EventArgs) Implements IAnimationEffectEditor.Changed

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "EFfect Interface"
    Public Property Data As AnimationSettings
    Public Sub Update() Implements IAnimationEffectEditor.Update

    End Sub

    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        Data = value
        Update()
        OnPropertyChanged("ExitCanAnimate")
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return Data
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this instance as sender and the given name passed through
    ''' unchanged.
    ''' </summary>
    Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


#End Region


End Class
