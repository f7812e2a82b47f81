Partial Public Class AnimationPanel
End Class
