' Holds a string-keyed dictionary of transition shader effects, created empty on construction.
Imports System.Collections.Generic


Public Class ShaderEffectManager
    Public Effects As Dictionary(Of String, TransitionShaderEffect)

    Public Sub New()
        Effects = New Dictionary(Of String, TransitionShaderEffect)
    End Sub

End Class
