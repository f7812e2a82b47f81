''' <summary>
''' Interaction logic for ExitEffectPLayer.xaml
''' </summary>
Public Class ExitEffectPLayer
    Inherits RunEffectPlayer

    ''' <summary>
    ''' Background clears must follow InitializeComponent; a Nothing background leaves both panels
    ''' see-through and not hit-testable where empty.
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

#Region "Player Commands"


#End Region



End Class
