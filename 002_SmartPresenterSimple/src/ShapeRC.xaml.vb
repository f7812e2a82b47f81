''' <summary>
''' Interaktionslogik für ShapeRC.xaml
''' </summary>
Partial Public Class ShapeRC

End Class
