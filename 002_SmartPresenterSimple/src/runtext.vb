' Shows a rendered text document as a run item over a translucent background, and sizes itself to
' that document. SetData loads the document, its width and the background color from edit data.
' Size changes pass between the item and the document, so the item's height follows the document's
' measured height. When the item's transformed diagonal drops below 20 units, the text is
' collapsed.
Imports System.Windows
Imports System.Windows.Media
Imports WPFControls

Public Class RunText
    Inherits RunItem
    Public WithEvents RTB As New SPTbox.RenderDocument With {.MinWidth = 0.001, .MinHeight = 0.001}
    ''' <summary>
    ''' ARGB (50,0,0,0) is black at alpha 50 out of 255, so content behind the item shows through.
    ''' </summary>
    Friend _BackColor As Color = Color.FromArgb(50, 0, 0, 0)
    Dim verySmall As Boolean = False
    Dim DG As New DrawingGroup

    Public Sub New()

        ' The document takes no focus and no hit tests, so mouse input reaches the item itself.
        RTB.Focusable = False
        RTB.IsHitTestVisible = False
        Me.Content = RTB
        Me.Background = New SolidColorBrush(_BackColor)

    End Sub

    Private Sub EditRect_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

    End Sub

    Private Sub Edittext_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Layout runs before and after the width change, so GetHeight measures the text wrapped at
        ' the new width.
        RTB.UpdateLayout()
        RTB.Width = Me.ActualWidth
        RTB.UpdateLayout()
        Dim H = RTB.GetHeight

        Me.Height = H
        RTB.Height = H
    End Sub

    Property BackColor As Color
        Get
            Return _BackColor
        End Get
        Set(ByVal value As Color)
            If _BackColor = value Then Return
            _BackColor = value
            Me.Background = New SolidColorBrush(value)
        End Set
    End Property

    Sub UpdateVerySmall()
        If Runner Is Nothing Then Exit Sub
        Dim TV As Transform = Me.TransformToVisual(Runner.GetBack)
        ' This is the distance between the item's top-left and bottom-right corners in
        ' Runner.GetBack's coordinates. For example, a 10 by 10 item at scale 1 gives about 14.1,
        ' which is below 20, so the text collapses.
        Dim d As Double = Math2D.GetDistance(TV.Transform(New Point), TV.Transform(New Point(ActualWidth, ActualHeight)))
        If d < 20 Then
            verySmall = True
        Else
            verySmall = False
        End If
        If verySmall Then
            RTB.Visibility = Windows.Visibility.Collapsed
        Else
            RTB.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Overrides Sub ParentTransformed()
        UpdateVerySmall()
    End Sub

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)

        drawingContext.DrawDrawing(DG)
    End Sub

    Overrides Sub SetData(data As EditToRunData)
        SetEditData(data)
        ' Data(0) is the document content and Data(1) is the background color; the height comes
        ' from the loaded content at the stored width.
        RTB.SetData(data.Data(0))

        RTB.Width = data.Size.Width
        RTB.Height = RTB.GetHeight
        BackColor = data.Data(1)

        UpdateLayout()
    End Sub

    Private Sub RTB_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles RTB.SizeChanged
        Me.Width = RTB.ActualWidth
        Me.Height = RTB.GetHeight
    End Sub
End Class
