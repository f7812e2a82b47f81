' Defines pixel-shader transition effects that load compiled shaders from pack URIs in the
' application's resources. The static constructor of each class creates one PixelShader, which all
' instances of that class share through the base constructor. NoiseEffect adds a second texture
' input, a noise image on sampler register 1, and an Extent value on constant register 1 that
' defaults to 0.5.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects


Public Class GrayScaleEffect
    Inherits TransitionShaderEffect
    Friend Shared ps As PixelShader
    Shared Sub New()
        ps = New PixelShader()
        ps.UriSource = New Uri("pack://application:,,,/AnimationEffects/Transitions/ShaderEffects/ps/grayscale.ps")
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return "GrayScale"

        End Get
    End Property

    Sub New()
        MyBase.new(ps)
    End Sub

End Class
Public Class NoiseEffect
    Inherits TransitionShaderEffect
    Friend Shared ps As PixelShader
    Public Shared ReadOnly TexProperty As DependencyProperty = ShaderEffect.RegisterPixelShaderSamplerProperty("Tex", GetType(NoiseEffect), 1)
    ''' <summary>
    ''' PixelShaderConstantCallback(1) copies each change of Extent into shader constant register
    ''' c1.
    ''' </summary>
    Public Shared ReadOnly ExtentProperty As DependencyProperty = DependencyProperty.Register("Extent", GetType(Double), GetType(NoiseEffect), New UIPropertyMetadata(0.5, PixelShaderConstantCallback(1)))
    Shared Sub New()
        ps = New PixelShader()
        ps.UriSource = New Uri("pack://application:,,,/AnimationEffects/Transitions/ShaderEffects/ps/noise.ps")
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Noise"

        End Get
    End Property

    Sub New()
        MyBase.new(ps)
        Tex = New ImageBrush(New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/AnimationEffects/Transitions/ShaderEffects/input/noise.png")))
        ' UpdateShaderValue pushes the current values to the shader, so it starts with the noise
        ' texture and the default Extent of 0.5.
        UpdateShaderValue(TexProperty)
        UpdateShaderValue(ExtentProperty)
    End Sub
    Public Property Tex() As Brush

        Get
            Return CType(Me.GetValue(TexProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            Me.SetValue(TexProperty, value)
        End Set
    End Property
    Public Property Extent() As Double
        Get
            Return GetValue(ExtentProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ExtentProperty, value)
        End Set
    End Property

End Class
