Imports System.Windows.Markup

' XAML {Utility:Language Key}: returns the UI text for Key. Placeholder: no string table exists,
' so only the one key used (TextDonate, windonate.xaml) has a text; other keys return the key.
<MarkupExtensionReturnType(GetType(String))>
Public Class LanguageExtension
    Inherits MarkupExtension

    Private Shared ReadOnly Texts As New Dictionary(Of String, String) From {{"TextDonate", "Donate"}}

    Public Property Key As String

    Public Sub New()
    End Sub

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Dim s As String = Nothing
        If Key IsNot Nothing AndAlso Texts.TryGetValue(Key, s) Then Return s
        Return Key
    End Function
End Class
