' Keeps the factors of a ScaleTransform equal to RectSize divided by the control's actual size.
' Refresh recomputes them when RectSize changes, when visibility changes and when the size
' changes.
Imports System.Windows, System.Windows.Controls, System.Windows.Media, System.Windows.Shapes

Public Class GrayWhiteRects
    Inherits UserControl

    Dim Sc As ScaleTransform
    Public Property RectSize As Size
        Get
            Return _RectSize
        End Get
        Set(value As Size)

            If _RectSize = value Then Exit Property

            ' Enregistrer la valeur
            _RectSize = value

            Refresh()

        End Set
    End Property
    Friend _RectSize As Size

    Sub Refresh()
        ' For a RectSize of 20×10 on a 200×100 control, both factors become 0.1. A zero actual
        ' size gives infinity or NaN, since Double division does not throw.
        Sc.ScaleX = _RectSize.Width / ActualWidth
        Sc.ScaleY = _RectSize.Height / ActualHeight
    End Sub

    Private Sub GrayWhiteRects_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Refresh()
    End Sub

    Private Sub GrayWhiteRects_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Refresh()
    End Sub
End Class
