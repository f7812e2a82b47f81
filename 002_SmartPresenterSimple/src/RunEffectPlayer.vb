''' <summary>
''' Base view of the entrance, exit and emphasis effect players.
''' </summary>
Public Class RunEffectPlayer
    Inherits UserControl
End Class
