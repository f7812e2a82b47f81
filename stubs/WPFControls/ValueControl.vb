' Stand-in for the WPFControls control library, written from the program's callers.
Namespace ValueControl

    ' A vertical stack of PageBoxes.
    Public Class PageGrid
        Inherits StackPanel
    End Class

    ' Its content under a bold Caption.
    Public Class PageBox
        Inherits HeaderedContentControl

        Private ReadOnly Head As New TextBlock With {.FontWeight = FontWeights.Bold, .Margin = New Thickness(2, 4, 2, 4)}

        Public Sub New()
            Header = Head
        End Sub

        Public Property Caption As String
            Get
                Return Head.Text
            End Get
            Set(value As String)
                Head.Text = value
            End Set
        End Property
    End Class

End Namespace
