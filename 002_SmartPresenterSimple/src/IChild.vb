Imports System.Windows, System.Windows.Media
''' <summary>
''' Explicit values 0 to 2; OnlySelected is distinct from Selected, so a check for Selected alone
''' misses it.
''' </summary>
Public Enum SelectionState
    NotSelected = 0
    Selected = 1
    OnlySelected = 2
End Enum

''' <summary>
''' The child interface is the interface common to all the events that can exist on the screen
''' i.e: RItemBase, RText, RImage
''' it sets the requirements for the types camera animators need.
''' </summary>
''' <remarks></remarks>
Public Interface IChild
    Inherits IVisual

    Function SetEditorParent(parent As RR) As Object
    Function GetEditorParent() As RR

    ''' <summary>
    ''' This sets the visuals that can be selected from editor 
    ''' </summary>
    ''' <param name="state"></param>
    ''' <remarks></remarks>
    Sub setSelectionState(ByVal state As SelectionState)
    ''' <summary>
    ''' Gives the current selection state of the visual
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property IsSelected() As SelectionState

    ''' <summary>
    ''' Tells whether or not the media is the only one selected
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function IsOnlySelected() As Boolean


    Function CanEdit() As Boolean
    Function IsEditing() As Boolean

    Function CanChangeWidth() As Boolean
    Function CanChangeHeight() As Boolean
    Function HasLockedParent() As Boolean
    Function CanShowOnlySelectionRect() As Boolean


#Region "Automation Rules"
    ''' <summary>
    ''' Gets or sets the friend that is required by the automation manager. This case each object can only have one friend
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ParentFriend() As IChild
#End Region


#Region "Animation Rules"
    ''' <summary>
    ''' Only the property is read-only; the returned list itself can still be changed.
    ''' </summary>
    ReadOnly Property Friends() As List(Of IChild)
    Property Locked() As Boolean
    ''' <summary>
    ''' A separate check from the settable Locked property.
    ''' </summary>
    Function IsAnyParentLocked() As Boolean
#End Region


#Region ""
    Sub ParentTransformed()
#End Region

#Region "Thumbnail Rules"
    ''' <summary>
    ''' small chooses between two container geometries for thumbnails.
    ''' </summary>
    Function GetContainerGeometry(small As Boolean) As Geometry
#End Region
End Interface
