'Interaction logic for CustomStart.xaml
Public Partial Class CustomStart
End Class
