''' <summary>
''' Holds an Editor reference, reachable through a public field and property.
''' </summary>
Public Class RCMenus

    Public _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            _Editor = value
        End Set
    End Property

End Class
