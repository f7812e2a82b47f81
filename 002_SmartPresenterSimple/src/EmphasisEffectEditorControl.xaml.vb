''' <summary>
''' Interaction logic for EmphasisEffectEditorControl.xaml
''' </summary>
Partial Public Class EmphasisEffectEditorControl
    Implements IAnimationEffectEditor

#Region "INTERFACE communication"
    Public Event Changed(sender As Object, e As System.EventArgs) Implements IAnimationEffectEditor.Changed
    ''' <summary>
    ''' Stores the given settings and then calls Update, so Settings returns this same value from
    ''' now on.
    ''' </summary>
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        data = value
        Update()
    End Sub

    Public ReadOnly Property Settings() As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return data
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Backing field for Settings; it stays Nothing until SetSettings is first called.
    ''' </summary>
    Private data As AnimationSettings
#End Region

#Region "Update method"
    Public Sub Update() Implements IAnimationEffectEditor.Update

    End Sub
#End Region
End Class
