Imports System.Windows.Media, System.Globalization, System.IO, System.ComponentModel, System.Windows, System.Windows.Documents
Imports System.Xml, System.Windows.Shapes, WPFControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports sp.SmartSerialization

''' <summary>
''' This interface provides the ability to get drawing commands for the visual.
''' This permits using the visual in many situations with out the overhead of the WPF Visual Tree.
''' </summary>
''' <remarks></remarks>
Public Interface IVisual


    ''' <summary>
    ''' Gets or sets the name for the visual. This can be used by the automation manager to access the visual
    ''' or by any other code.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Name() As String
    ''' <summary>
    ''' gets the visuals scale. This is useful for automations, and inherts from its parent...so this must be procted from an ungrounded loop
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetScale() As Double
    ''' <summary>
    ''' Gets the visuals center. This is useful for automation managment and inheerts from its parent
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetCenter() As Point
    ''' <summary>
    ''' Gets the visuals rotation. Usefull for automation managment, and inherits from its parent
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetRotation() As Double
    ''' <summary>
    ''' Gets the visuals size.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetSize() As Size
    Function GetRelativeCenter() As Point
    Function GetLocation() As Point


    ''' <summary>
    ''' Runtime state comes in two forms: a typed object and raw bytes.
    ''' </summary>
    Function GetRuntimeData() As EditToRunData
    Function GetRuntimeByteData() As Byte()


#Region "Friend Data"
#End Region

#Region "Data Options"
    ''' <summary>
    ''' Edit data travels either through a stream (Write and Read) or as an object array (Get and
    ''' Set).
    ''' </summary>
    Function WriteEditData(stream As Stream) As Object

    Function GetEditData() As Object()
    ''' <summary>
    ''' Looks up one edit data entry by a string type key.
    ''' </summary>
    Function GetEditDataItem(type As String) As Object
    Function ReadEditData(stream As Stream) As Object

    Function SetEditData(data As Object()) As Object
#End Region

    ''' <summary>
    ''' Keys are untyped Objects, so Supports is how a caller learns whether a key applies before
    ''' vSet or vGet.
    ''' </summary>
    Function Supports(key As Object) As Boolean

    ''' <summary>
    ''' changes defaults to Nothing, so implementers must accept a call without a change collection.
    ''' </summary>
    Function vSet(key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object
    Function vGet(key As Object) As Object

    Sub EnableMouse()
    Sub DisableMouse()

    ''' <summary>
    ''' Plain EventHandler signature, so the event carries no transform details.
    ''' </summary>
    Event Transformed As EventHandler


#Region "PInvoke"
    ''' <summary>
    ''' As ui element should always be supported
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AsVisual() As Visual
    ''' <summary>
    ''' As a frameworkElement should always be supported these are backing objects.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AsFWElement() As FrameworkElement
    ''' <summary>
    ''' Read-only: callers get the collection of path editors but cannot replace it.
    ''' </summary>
    ReadOnly Property AnimationVisuals As WPFControls.Collection(Of PathEditor)

#End Region
End Interface
