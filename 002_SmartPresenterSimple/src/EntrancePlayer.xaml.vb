''' <summary>
''' Interaction logic for EntrancePlayer.xaml
''' </summary>
Public Class EntrancePlayer
    Inherits RunEffectPlayer

    ''' <summary>
    ''' A Nothing background, set after InitializeComponent, makes both panels see-through and skips
    ''' hit tests.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ApplicationCanvas.Background = Nothing
        ImagePanelGrid.Background = Nothing
    End Sub

#Region "Player commands"


#End Region
End Class
