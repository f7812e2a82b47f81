' Runs a transition that divides progress into SplitCount equal segments and tilts a face through
' 90 degrees within each segment. ChangeValues finds the current segment and its local progress
' from CurrentRatio. It then rotates the corners of a unit square about the x axis, projects them
' with a simple depth scaling, and passes the points, a Black value and the split state to the
' visual. The split count is reset to 2 on every start, and the visual's images are released when
' the animation ends.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class SplitTiltTransitionAnimation : Inherits TransitionAnimation

    Public Sub New(getter As AnimationEffectGetter, adjustForVideo As Boolean)
        MyBase.New(0, getter)
        PostVisual = Visual
        If adjustForVideo Then Visual.AdjustForVideo()
    End Sub

    Public Visual As New SplitTiltTransitionEffectVisual
    Friend _SplitCount As Integer = 3
    Public Property SplitCount As Integer
        Get
            Return _SplitCount
        End Get
        Set(value As Integer)
            _SplitCount = value
        End Set
    End Property

    Private r3 As New RotateTransform3D(New Media3D.AxisAngleRotation3D(New Media3D.Vector3D(0, 1, 0), 0), 0, 0, 0)

    Public Overrides Sub ChangeValues()
        Dim center As New Point(0.5, 0)
        Dim tiltr As Double

        Dim val As Double = Ease.ElasticEase(CurrentRatio, 0.3)
        Dim ratio As Double
        Dim blurDistb As Double = 0.2
        ' Clamping to 0.9999 keeps the index below SplitCount at ratio 1. With SplitCount 2 and
        ' CurrentRatio 0.7, ci is 1, ratiom is 0.5 and ratios is 0.4.
        Dim ci As Integer = Fix(Math.Min(CurrentRatio, 0.9999) * SplitCount)
        Dim ratiom As Double = ci / SplitCount
        Dim ratios As Double = (CurrentRatio - ratiom) * SplitCount
        ratio = Ease.ElasticEase(ratios, 0.3)
        tiltr = 90 * ratio
        CType(r3.Rotation, Media3D.AxisAngleRotation3D).Angle = tiltr
        CType(r3.Rotation, Media3D.AxisAngleRotation3D).Axis = New Media3D.Vector3D(-1, 0, 0)
        ' Corners of a unit square in the y = 0 plane; rotating 90 degrees about the x axis swings
        ' the z = 1 edge down to y = 1.
        Dim p01 As New Media3D.Point3D(0, 0, 0)
        Dim p11 As New Media3D.Point3D(1, 0, 0)
        Dim p02 As New Media3D.Point3D(0, 0, 1)
        Dim p12 As New Media3D.Point3D(1, 0, 1)
        p01 = r3.Transform(p01)
        p11 = r3.Transform(p11)
        p02 = r3.Transform(p02)
        p12 = r3.Transform(p12)
        Dim p1 As Point = Get2Dfrom3DPoint(p01, center, blurDistb)
        Dim p2 As Point = Get2Dfrom3DPoint(p11, center, blurDistb)
        Dim p3 As Point = Get2Dfrom3DPoint(p02, center, blurDistb)
        Dim p4 As Point = Get2Dfrom3DPoint(p12, center, blurDistb)
        ' When the projected far edge lies above the hinge edge, the face is passed as Nothing.
        If p3.Y < p1.Y Then
            Visual.SetPoints(Nothing, Nothing, Nothing, Nothing)
        Else
            Visual.SetPoints(p1, p2, p3, p4)
        End If
        ' Black rises from 0.5 to 1 as the eased local progress goes from 0 to 1.
        Visual.PSEffect.Black = 0.5 + 0.5 * ratio
        Visual.SetSplit(_SplitCount, Math.Min(CurrentRatio, 0.9999))
    End Sub


    ''' <summary>
    ''' Scales the offset from center by depth: z &gt; 0 multiplies it by 1 + z·focus and z &lt; 0
    ''' divides it by 1 − z·focus. With focus 0.2, z = 1 gives ×1.2 and z = −1 gives ÷1.2.
    ''' </summary>
    Function Get2Dfrom3DPoint(ByVal point As Media.Media3D.Point3D, ByVal center As Point, ByVal focus As Double) As Point
        Dim p As New Point(point.X, point.Y)
        If point.Z < 0 Then
            p.X = (point.X - center.X) / (1 - point.Z * focus) + center.X
            p.Y = (point.Y - center.Y) / (1 - point.Z * focus) + center.Y
        End If
        If point.Z > 0 Then
            p.X = (point.X - center.X) * (1 + point.Z * focus) + center.X
            p.Y = (point.Y - center.Y) * (1 + point.Z * focus) + center.Y

        End If
        Return p
    End Function

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    Private Sub TransitionAnimation_OnStart(sender As Object, e As System.EventArgs) Handles Me.OnStart
        ' Overrides the field default of 3 every time the animation starts.
        SplitCount = 2
    End Sub

    Private Sub Me_OnEnded(sender As Object, e As EventArgs) Handles Me.OnEnded
        Visual.DisposeImages()
    End Sub
End Class
