Imports System.Windows.Media.Effects
Imports System.Windows


''' <summary>
''' Zoom blur whose centre is sent to register c1. It defaults to the middle, (0.5, 0.5).
''' </summary>
Public Class ZoomBlurEffect
    Inherits TransitionShaderEffect

    Public Shared ReadOnly CenterProperty As DependencyProperty = _
DependencyProperty.Register("center", GetType(Point), GetType(ZoomBlurEffect), _
New UIPropertyMetadata(New Point(0.5, 0.5), PixelShaderConstantCallback(1)))

    Friend Shared ps As PixelShader = New PixelShader()

    Public Sub New()
        ' Each instance loads its own PixelShader from the pack URI, so the .ps file must be
        ' compiled into the application as a resource.
        MyBase.New(New PixelShader() With {.UriSource = New Uri("pack://application:,,,/AnimationEffects/Transitions/ShaderEffects/ps/zoomblur.ps")})

        'NOTE 1 : this "UpdateShaderValue" call is optional, and can be used
        '  when the effect has a dependency property with a mutable type
        '  (such as Point, Rect, Size, and all modifiable classes).
        '
        '  This is necessary because if the object is modified, WPF cannot
        '  automatically detect the change for you. Again, NOTE that this step
        '  is optional because the WPF image cache is based on the effect's
        '  properties values as a whole, which are immutable. However, since the
        '  number of such UpdateShaderValue calls are typically very small, we
        '  strongly recommend that you DO include them for safety, in case you
        '  later modify the effect in a way that the cache can no longer detect
        '  a change in the object, which can throw off the effect.
        UpdateShaderValue(CenterProperty)

    End Sub

    Public Property Center() As Point
        Get
            Return CType(GetValue(CenterProperty), Point)
        End Get
        Set(ByVal value As Point)
            SetValue(CenterProperty, value)
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Zoom Blur"
        End Get
    End Property

End Class
