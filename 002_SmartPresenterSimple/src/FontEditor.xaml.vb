Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Declares the class with an empty body, so it adds no members, state or logic.
''' </summary>
Public Class FontEditor

End Class
