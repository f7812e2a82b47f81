Imports System.Windows, System.Threading, System.IO, System.Net, System.Windows.Media.Imaging
Imports System.Windows.Media, System.Windows.Controls
Imports sp.SmartSerialization, sp.SmartSerialization.DataManagement

''' <summary>
''' This interface enforces the signature that must exist on all players, i.e theIRunRenderer
''' such that all controls can easily host any player type
''' </summary>
''' <remarks></remarks>
Public Interface IRunRenderer

    Property Scale() As Double

    ''' <summary>
    ''' Roation is spelled as declared; implementers must use the same name.
    ''' </summary>
    Property Roation() As Double

    Property Trans() As Point
    Property TransX() As Double
    Property TransY() As Double

    Event Transformed As EventHandler
    Property CurrentBackground() As RunBackground

    Sub StopCanvasAnimation()
    Sub SetCurrentFrame(frame As AnimationFrame)
    Function GetCurrentFrame() As AnimationFrame

    Sub GoToFrame(frame As AnimationFrame, animationMode As Integer)
    ''' <summary>
    ''' Overload that adds a speed; the other leaves speed to the implementer.
    ''' </summary>
    Sub GoToFrame(frame As AnimationFrame, animationMode As Integer, speed As Double)

    Sub FitItemToScreen(item As Object)


#Region "Helper Methods: Frame calculations"
    Function GetTranslationFromCenter(rendererPoint As Point, scale As Double, rotation As Double) As Point
    Function GetDirectTranslationPoint(absolutePoint As Point, rendererPoint As Point, scale As Double, rotation As Double) As Point
    Function GetAbsolutePointFromFrame(frame As AnimationFrame, rendererPoint As Point) As Point
    Function GetRelativePointToFrame(frame As AnimationFrame, absPoint As Point) As Point
    Function getFrameCenter(frame As AnimationFrame) As Point
    Function GetCustomFrame(frame As CustomTransitionFrame) As AnimationFrame
    Function GetItemFrame(item As RunItem) As AnimationFrame
    Function GetFrameAt(scale As Double, rotation As Double, rendererPoint As Point) As AnimationFrame
    ''' <summary>
    ''' Overload that also takes backPoint.
    ''' </summary>
    Function GetFrameAt(scale As Double, rotation As Double, rendererPoint As Point, backPoint As Point) As AnimationFrame

#End Region

    Sub BeginMouseDown(point As Point)

#Region "Canvas Management"
    ''' <summary>
    ''' Add and Remove take UIElements, matching the Children collection.
    ''' </summary>
    Sub Add(obj As UIElement)
    Sub Remove(element As UIElement)
    ReadOnly Property Children() As UIElementCollection
#End Region

    ''' <summary>
    ''' Callable from outside, separate from the Closed event.
    ''' </summary>
    Sub OnClosed()

    Event Closed As EventHandler

    ReadOnly Property CurrentAnimation() As TransitionAnimation

    ''' <summary>
    ''' CurrentAnimation is read-only, so changes go through this method.
    ''' </summary>
    Sub SetCurrentAnimation(anim As TransitionAnimation)

#Region "Animation and thUmbnail RULES"
    ''' <summary>
    ''' Gets the next image that will be rendered by the image canvas
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CaptureCurrentRender() As ImageSource
    ''' <summary>
    ''' Ensures that the image displayed is the one that will be displayed by the background canvas anims
    ''' </summary>
    ''' <remarks></remarks>
    Sub ResetAnimations()
    Sub StopAnyAnimation()
    Function GetBackAnim() As Border
    Function GetFrontAnim() As Border
    Function GetRenderer() As Grid
    Function GetBack() As Grid
    Function GetBackgroundDrawing() As DrawingGroup
#End Region

    Function GetMaxTrans() As Double
    Function GetWidth() As Double
    Function GetHeight() As Double

    ReadOnly Property LastStartFrame() As CustomTransitionFrame

End Interface
