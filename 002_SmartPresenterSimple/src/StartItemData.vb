' Holds one item's text, source string and bitmap, plus a free Data slot, a load state, and a
' Changed event that is raised only through OnChanged.
Imports System.Windows.Media.Imaging

Public Class StartItemData
    Public Text As String
    Public Source As String
    Public Image As BitmapImage
    Public Data As Object
    Friend _LoadState As LoadState = LoadState.NotLoaded
    Public Event Changed As EventHandler
    Sub OnChanged()
        RaiseEvent Changed(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Data is left Nothing here, and the state starts at NotLoaded from the field initializer.
    ''' </summary>
    Sub New(ByVal text As String, ByVal source As String, ByVal image As BitmapImage)
        Me.Text = text
        Me.Source = source
        Me.Image = image
    End Sub
    Property LoadState As LoadState
        Get
            Return _LoadState
        End Get
        Set(ByVal value As LoadState)
            If _LoadState = value Then
            Else
                _LoadState = value
            End If
        End Set
    End Property
End Class
