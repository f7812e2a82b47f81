' Implements a "Tilt" pixel-shader transition that maps its input onto a quadrilateral given by
' four corner points in 0–1 texture space. Callers set the corners through Pt1 to Pt4, which by
' their defaults are top-left, top-right, bottom-left and bottom-right. Each change runs
' setProperties, which extends the quad's sides to the edges of the unit square and writes those
' crossings into P1 to P4, the values actually bound to shader registers 1 to 4. Color and Black
' feed registers 5 and 6, while input and progress come from the base class. All instances share
' one PixelShader created by the static constructor.
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class TiltEffect
    Inherits TransitionShaderEffect

    ''' <summary>
    ''' These shader-facing points are private and hold side-line crossings computed by
    ''' setProperties, not the corners themselves. Their defaults equal the Pt defaults, so a new
    ''' instance is consistent before any corner is set.
    ''' </summary>
    Shared ReadOnly P1Property As DependencyProperty = _
        DependencyProperty.Register("P1", GetType(Point), GetType(TiltEffect), _
        New UIPropertyMetadata(New Point(0.1, 0.1), PixelShaderConstantCallback(1)))

    Shared ReadOnly P2Property As DependencyProperty = _
        DependencyProperty.Register("P2", GetType(Point), GetType(TiltEffect), _
        New UIPropertyMetadata(New Point(0.9, 0.1), PixelShaderConstantCallback(2)))

    Shared ReadOnly P3Property As DependencyProperty = _
        DependencyProperty.Register("P3", GetType(Point), GetType(TiltEffect), _
        New UIPropertyMetadata(New Point(0.1, 0.9), PixelShaderConstantCallback(3)))

    Shared ReadOnly P4Property As DependencyProperty = _
        DependencyProperty.Register("P4", GetType(Point), GetType(TiltEffect), _
        New UIPropertyMetadata(New Point(0.9, 0.9), PixelShaderConstantCallback(4)))

    Shared ReadOnly ColorProperty As DependencyProperty = _
        DependencyProperty.Register("Color", GetType(Color), GetType(TiltEffect), _
        New UIPropertyMetadata(Colors.White, PixelShaderConstantCallback(5)))

    ''' <summary>
    ''' Unlike the P and Color keys, this one is Public, so outside code can reference it, for
    ''' example as an animation or binding target.
    ''' </summary>
    Public Shared ReadOnly BlackProperty As DependencyProperty = _
        DependencyProperty.Register("Black", GetType(Double), GetType(TiltEffect), _
        New UIPropertyMetadata(0.0, PixelShaderConstantCallback(6)))

    ''' <summary>
    ''' These are the corner points as callers set them. They have no shader callback and reach the
    ''' shader only through setProperties.
    ''' </summary>
    Public Shared ReadOnly Pt1Property As DependencyProperty = _
        DependencyProperty.Register("Pt1", _
            GetType(Point), GetType(TiltEffect), _
            New PropertyMetadata(New Point(0.1, 0.1), New PropertyChangedCallback(AddressOf Pt1PropertyChangedCallback)))

    Public Shared ReadOnly Pt2Property As DependencyProperty = _
        DependencyProperty.Register("Pt2", _
            GetType(Point), GetType(TiltEffect), _
            New PropertyMetadata(New Point(0.9, 0.1), New PropertyChangedCallback(AddressOf Pt2PropertyChangedCallback)))

    Public Shared ReadOnly Pt3Property As DependencyProperty = _
        DependencyProperty.Register("Pt3", _
            GetType(Point), GetType(TiltEffect), _
            New PropertyMetadata(New Point(0.1, 0.9), New PropertyChangedCallback(AddressOf Pt3PropertyChangedCallback)))

    Public Shared ReadOnly Pt4Property As DependencyProperty = _
        DependencyProperty.Register("Pt4", _
            GetType(Point), GetType(TiltEffect), _
            New PropertyMetadata(New Point(0.9, 0.9), New PropertyChangedCallback(AddressOf Pt4PropertyChangedCallback)))

    ''' <summary>
    ''' Runs when the value changes by any route, such as SetValue, a binding or an animation.
    ''' Assigning the CLR property then recomputes P1–P4. Its SetValue writes an equal value, which
    ''' WPF does not report as a change, so this does not recurse.
    ''' </summary>
    Private Shared Sub Pt1PropertyChangedCallback(ByVal obj As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        CType(obj, TiltEffect).Pt1 = e.NewValue
    End Sub
    Private Shared Sub Pt2PropertyChangedCallback(ByVal obj As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        CType(obj, TiltEffect).Pt2 = e.NewValue
    End Sub
    Private Shared Sub Pt3PropertyChangedCallback(ByVal obj As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        CType(obj, TiltEffect).Pt3 = e.NewValue
    End Sub
    Private Shared Sub Pt4PropertyChangedCallback(ByVal obj As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        CType(obj, TiltEffect).Pt4 = e.NewValue
    End Sub


    ''' <summary>
    ''' Shared by every instance and assigned once by the static constructor.
    ''' </summary>
    Shared ps As PixelShader

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Tilt"
        End Get
    End Property

    Shared Sub New()
        ps = New PixelShader()
        ps.UriSource = New Uri("pack://application:,,,/AnimationEffects/Transitions/ShaderEffects/ps/tilt.ps")
    End Sub


    ''' <summary>
    ''' The base constructor pushes input and progress. These calls push the remaining
    ''' register-bound defaults, so the shader starts with them.
    ''' </summary>
    Public Sub New()
        MyBase.New(ps)
        UpdateShaderValue(P1Property)
        UpdateShaderValue(P2Property)
        UpdateShaderValue(P3Property)
        UpdateShaderValue(P4Property)
        UpdateShaderValue(ColorProperty)
        UpdateShaderValue(BlackProperty)
    End Sub

    ''' <summary>
    ''' Setting one corner through this setter recomputes all four shader points. The getter relies
    ''' on implicit conversion from Object.
    ''' </summary>
    Public Property Pt1() As Point
        Get
            Return GetValue(Pt1Property)
        End Get
        Set(ByVal value As Point)
            SetValue(Pt1Property, value)
            Me.setProperties()
        End Set
    End Property

    Public Property Pt2() As Point
        Get
            Return CType(GetValue(Pt2Property), Point)
        End Get
        Set(ByVal value As Point)
            SetValue(Pt2Property, value)
            Me.setProperties()
        End Set
    End Property

    Public Property Pt3() As Point
        Get
            Return CType(GetValue(Pt3Property), Point)
        End Get
        Set(ByVal value As Point)
            SetValue(Pt3Property, value)
            Me.setProperties()
        End Set
    End Property

    Public Property Pt4() As Point
        Get
            Return CType(GetValue(Pt4Property), Point)
        End Get
        Set(ByVal value As Point)
            SetValue(Pt4Property, value)
            Me.setProperties()
        End Set
    End Property

    ''' <summary>
    ''' Color has no recompute step; its shader callback sends it to register 5 directly.
    ''' </summary>
    Public Property Color() As Color
        Get
            Return CType(GetValue(ColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The top side runs Pt1→Pt2, the bottom side Pt3→Pt4, the left side Pt1→Pt3 and the right side
    ''' Pt2→Pt4. Each P takes its Y from a top or bottom side at x=0 or x=1, and its X from a left
    ''' or right side at y=0 or y=1. With the defaults, the top side is flat (tan 0), so P1.Y = 0.1.
    ''' The left side is vertical, so P1.X = 0.1 - 0.1/tan(π/2) ≈ 0.1.
    ''' </summary>
    Private Sub setProperties()
        Dim tmp As Point = New Point
        Dim edge1p1 As Point = CType(GetValue(Pt1Property), Point)
        Dim edge1p2 As Point = CType(GetValue(Pt2Property), Point)
        Dim edge2p1 As Point = CType(GetValue(Pt3Property), Point)
        Dim edge2p2 As Point = CType(GetValue(Pt4Property), Point)

        tmp.Y = GetPt1Y(edge1p1, edge1p2)
        tmp.X = GetPt1X(edge1p1, edge2p1)
        SetValue(P1Property, tmp)

        tmp.Y = GetPt2Y(edge1p1, edge1p2)
        tmp.X = GetPt2X(edge1p2, edge2p2)
        SetValue(P2Property, tmp)

        tmp.Y = GetPt3Y(edge2p1, edge2p2)
        tmp.X = GetPt3X(edge1p1, edge2p1)
        SetValue(P3Property, tmp)

        tmp.Y = GetPt4Y(edge2p1, edge2p2)
        tmp.X = GetPt4X(edge1p2, edge2p2)
        SetValue(P4Property, tmp)
    End Sub

    ''' <summary>
    ''' Finds where the line through the two points crosses y=0 by stepping back P1.Y along the
    ''' slope. If both points share the same Y, tan is 0 and the result is infinite or NaN.
    ''' </summary>
    Private Function GetPt1X(ByVal P1 As Point, ByVal P2 As Point) As Double
        Dim angle As Double = GetAngle(P1, P2)
        Dim temp As Double = P1.Y

        temp = temp / Math.Tan(angle)

        Return P1.X - temp
    End Function

    ''' <summary>
    ''' Finds where the line crosses x=0. For example, P1=(0.2,0.1) and P2=(0.8,0.3) give slope 1/3,
    ''' so the result is 0.1 - 0.2/3 ≈ 0.033.
    ''' </summary>
    Private Function GetPt1Y(ByVal P1 As Point, ByVal P2 As Point) As Double
        Dim angle As Double = GetAngle(P1, P2)
        Dim temp As Double = P1.X
        temp = Math.Tan(angle) * temp

        Return P1.Y - temp
    End Function

    ''' <summary>
    ''' Finds where the right side crosses y=0, measured back from its upper point.
    ''' </summary>
    Private Function GetPt2X(ByVal P2 As Point, ByVal P4 As Point) As Double
        Dim angle As Double = GetAngle(P2, P4)
        Dim temp As Double = P2.Y

        temp = temp / Math.Tan(angle)

        Return P2.X - temp
    End Function

    ''' <summary>
    ''' Uses the same top line as GetPt1Y but evaluates it at x=1, stepping forward by 1 - P2.X.
    ''' With the example points above, the result is 0.3 + 0.2/3 ≈ 0.367.
    ''' </summary>
    Private Function GetPt2Y(ByVal P1 As Point, ByVal P2 As Point) As Double
        Dim angle As Double = GetAngle(P1, P2)
        Dim temp As Double = 1.0 - P2.X
        temp = Math.Tan(angle) * temp

        Return P2.Y + temp

    End Function

    ''' <summary>
    ''' Extends the left side forward to y=1, measured from its lower point P3.
    ''' </summary>
    Private Function GetPt3X(ByVal P1 As Point, ByVal P3 As Point) As Double
        Dim angle As Double = GetAngle(P1, P3)

        Dim temp As Double = 1.0 - P3.Y

        temp = temp / Math.Tan(angle)

        Return P3.X + temp
    End Function

    ''' <summary>
    ''' Finds where the bottom side crosses x=0.
    ''' </summary>
    Private Function GetPt3Y(ByVal P3 As Point, ByVal P4 As Point) As Double
        Dim angle As Double = GetAngle(P3, P4)
        Dim temp As Double = P3.X
        temp = Math.Tan(angle) * temp

        Return P3.Y - temp
    End Function

    ''' <summary>
    ''' Extends the right side forward to y=1, measured from its lower point P4.
    ''' </summary>
    Private Function GetPt4X(ByVal P2 As Point, ByVal P4 As Point) As Double
        Dim angle As Double = GetAngle(P2, P4)
        Dim temp As Double = 1.0 - P4.Y
        temp = temp / Math.Tan(angle)

        Return P4.X + temp
    End Function

    ''' <summary>
    ''' Finds where the bottom side crosses x=1.
    ''' </summary>
    Private Function GetPt4Y(ByVal P3 As Point, ByVal P4 As Point) As Double
        Dim angle As Double = GetAngle(P3, P4)
        Dim temp As Double = 1.0 - P4.X
        temp = Math.Tan(angle) * temp

        Return P4.Y + temp
    End Function


    ''' <summary>
    ''' Redeclares the base Input over the same sampler key and hides it from designer property
    ''' grids.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property Input() As Brush
        Get
            Return CType(GetValue(InputProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(InputProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns an angle in radians. Only its tangent is used, and tangent repeats every π, so
    ''' swapping the two points yields the same slope dy/dx.
    ''' </summary>
    Friend Shared Function GetAngle(ByVal p1 As Point, ByVal p2 As Point) As Double
        Return Math.Atan2(p2.Y - p1.Y, p2.X - p1.X)
    End Function


    Public Property Black() As Double
        Get
            Return GetValue(BlackProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BlackProperty, value)
        End Set
    End Property
End Class
