''' <summary>
''' Interface that allows easy distribution of data by a 
''' data carrier that requires automatic refreshes
''' </summary>
''' <remarks></remarks>
Public Interface IAnimationEffectDataCarrier
    ''' <summary>
    ''' updates handler to how control that the data has changed and might need to be updates
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Sub SetDataChanged(data As AnimationEffectData, c As ChangeCollection)
    ''' <summary>
    ''' Called when the control is refresheds
    ''' </summary>
    ''' <remarks></remarks>
    Sub Refresh()
    ReadOnly Property Data() As AnimationEffectData
End Interface
