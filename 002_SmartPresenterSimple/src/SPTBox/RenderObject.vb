' A user control that draws its public DrawingGroup DG on every render, after the base rendering.
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace SPTBox
Public Class RenderObject
    Inherits UserControl

    Public DG As New DrawingGroup

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub
End Class
End Namespace
