''' <summary>
''' Interaktionslogik für MultiRC.xaml
''' </summary>
Partial Public Class MultiRC

End Class
