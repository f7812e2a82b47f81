Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation

''' <summary>
''' Base for transition shaders. Sampler s0 (Input) and constant c0 (Progress) are common to all of
''' them. Subclasses use registers from c1 upward and pass their shader to this constructor.
''' </summary>
Public MustInherit Class TransitionShaderEffect
    Inherits ShaderEffect

    Public Shared ReadOnly InputProperty As DependencyProperty = _
            RegisterPixelShaderSamplerProperty("input", GetType(TransitionShaderEffect), 0)


    ' third parameter in RegisterPixelShaderSamplerProperty is the register number
    ' Default is 0. This is the same as register s0 in shader source code.

    Public Shared ReadOnly ProgressProperty As DependencyProperty = _
         DependencyProperty.Register("progress", GetType(Double), GetType(TransitionShaderEffect), _
         New UIPropertyMetadata(0.0, PixelShaderConstantCallback(0)))

    Public MustOverride ReadOnly Property Name() As String

    Public Sub New(ByVal ps As PixelShader)

        PixelShader = ps

        ' Update each DependencyProperty that's registered with a shader register.  This
        ' is needed to ensure the shader gets sent the most up-to-date property values.
        UpdateShaderValue(InputProperty)
        ' Progress defaults to 0.
        UpdateShaderValue(ProgressProperty)

    End Sub

    Public Property Input() As Brush
        Get
            Return CType(GetValue(InputProperty), Brush)
        End Get
        Set(ByVal receivedInput As Brush)
            SetValue(InputProperty, receivedInput)
        End Set
    End Property
    Public Property Progress() As Double
        Get
            Return CType(GetValue(ProgressProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(ProgressProperty, value)
        End Set
    End Property

End Class
