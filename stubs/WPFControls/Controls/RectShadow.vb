' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Media.Effects

Namespace Controls

    ' A Grid whose children cast a soft drop shadow; the margin leaves room for it.
    Public Class RectShadow
        Inherits Grid

        Public Sub New()
            Margin = New Thickness(2, 2, 8, 8)
            Effect = New DropShadowEffect With {.BlurRadius = 8, .ShadowDepth = 3, .Opacity = 0.4}
        End Sub
    End Class

End Namespace
