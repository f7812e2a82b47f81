Imports System.ComponentModel
Imports System.Windows, System.Windows.Input, System.Windows.Media

''' <summary>
''' Interaction logic for AnimationCustomPathEditorControl.xaml
''' </summary>
Partial Public Class AnimationCustomPathEditorControl
    Implements IAnimationEffectEditor


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub


    ''' <summary>
    ''' Private, so settings change only through SetSettings.
    ''' </summary>
    Private data As AnimationSettings

    Public Event Changed(sender As Object, e As System.EventArgs) Implements IAnimationEffectEditor.Changed

#Region "Interface Communication"

    ''' <summary>
    ''' Stores the reference and runs Update; Settings then returns that same object, and Nothing is
    ''' kept as given.
    ''' </summary>
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        data = value
        Update()
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return data
        End Get
    End Property

    Public Sub Update() Implements IAnimationEffectEditor.Update

    End Sub
#End Region

End Class
