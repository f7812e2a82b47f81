''' <summary>
''' Interaction logic for EmphasisEffectPlayer.xaml
''' </summary>
Partial Public Class EmphasisEffectPlayer
    Inherits RunEffectPlayer

    ''' <summary>
    ''' Runs after InitializeComponent; Nothing backgrounds leave both panels see-through and not
    ''' hit-testable where empty.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ApplicationCanvas.Background = Nothing
        ImagePanelGrid.Background = Nothing

    End Sub

#Region "Properties"


#End Region

#Region "Commands"


#End Region
End Class
