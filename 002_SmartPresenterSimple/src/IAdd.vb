' Contract for an add tool: it hands back its data and reports abort, transform and add-item
' events.
Imports System.Windows
Public Interface IAdd
    Function GetData() As Object
    Event OnAbort As EventHandler
    Event OnTransform(sender As Object, translation As Point, scale As Point, rotation As Double)
    Event OnAddItem As EventHandler
End Interface
