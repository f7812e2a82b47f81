' Contract for an item shown in the animation panel: it carries effect data and a target,
' optionally paired with an Editor, and tracks selection. SetSelected takes a flag that controls
' whether SelectedChanged is raised. AsFW and PanelType let the panel host the item and tell its
' kind.
Imports System.Windows
Imports System.Windows.Controls

Public Interface IAnimationPanelItem

    ReadOnly Property Editor() As Editor
    ReadOnly Property Data() As AnimationEffectData
    ReadOnly Property Target() As Object
    Sub SetTarget(ByVal target As Object)
    Sub SetTarget(ByVal target As Object, ByVal editor As Editor)

    Sub SetData(ByVal data As AnimationEffectData)

    Event SelectedChanged As EventHandler
    Property Selected() As Boolean
    Function SetSelected(ByVal value As Boolean, ByVal eventRaise As Boolean) As Boolean

    'Must Be Set To Work
    Sub Refresh()


    Function AsFW() As FrameworkElement
    ReadOnly Property PanelType() As AnimationPanelItemType

End Interface
