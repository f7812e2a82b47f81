' Builds a motion effect that moves an item along a Bezier path. MotionPathEffect stores a
' ShapeData under the key ShapeData and creates a MotionPathAnimation from it. ApplyEffect
' registers the animation's first value with the item's translation property. On each start the
' animation flattens the path into a CachedShapeData polyline with cumulative ratios. ChangeValues
' then samples that polyline and turns the point into an offset relative to the item's centre,
' rotation and scaled size.
Imports WPFControls
Imports System.Windows

Public Class MotionPathEffect
    Inherits AnimationEffectGetter


    Public Sub New()
        MyBase.New("Motion Path", EffectType.Motion, False, Nothing,
                   New AnimationSettingsPermissions(True, True, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    ''' <summary>
    ''' Only this one-argument overload builds an animation.
    ''' </summary>
    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim res As New MotionPathAnimation
        res.SetData(data)
        Return res
    End Function
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim dt As New AnimationEffectData(Me)
        ' A new effect starts from a fresh ShapeData built with False.
        dt.Add("ShapeData", New ShapeData(False))
        Return dt
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    ''' <summary>
    ''' The read order matches SaveData: the base data first, then the shape data.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim dt As AnimationEffectData = GetNewData()
        dt.LoadData(s)
        dt("ShapeData") = FileIO.ReadShapeData(s)
        Return dt
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteShapeData(s, data("ShapeData"))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
    End Function


    ''' <summary>
    ''' Removing before adding keeps the animation's value setter registered only once, even when
    ''' the effect is applied again.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            .Transform.TranslationProp.ValueSetters.Remove(eff.Values(0))
            .Transform.TranslationProp.ValueSetters.Add(eff.Values(0))
        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
    End Sub

    ''' <summary>
    ''' Leaves the item fully opaque with zero translation offset.
    ''' </summary>
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.TranslationProp.SetValue(New System.Windows.Point(0, 0))
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
    End Sub

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
    End Function
End Class

Partial Public Class MotionPathAnimation
    Inherits AnimationEffect

    ''' <summary>
    ''' Rebuilt on every start from _ShapeData. ChangeValues reads it, so it must not run before
    ''' OnStart has fired.
    ''' </summary>
    Friend _CachedData As CachedShapeData
    Friend _ShapeData As ShapeData
    Private s As New SpeedCalculator

    Public Sub New()
        MyBase.New(1)
        AddHandler OnStart, AddressOf MotionPathAnimation_OnStart
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
        ' Keeps the ShapeData reference itself, so edits made to that object before the next start
        ' are included when the path is flattened again.
        _ShapeData = data("ShapeData")

    End Sub
    ''' <summary>
    ''' The path is flattened when the play starts, before the first ChangeValues.
    ''' </summary>
    Private Sub MotionPathAnimation_OnStart(sender As Object, e As EventArgs)
        ' Runs on every start, so the cached polyline always reflects the current path nodes.
        _CachedData = New CachedShapeData(_ShapeData)
    End Sub

    Public Overrides Sub ChangeValues()
        ' GET POINT AT CURRENT RATIO
        Dim curRatio As Double = s.GetRatioAt(Me.CurrentRatio)
        Dim curPoint As Point = _CachedData.GetPointAt(curRatio)
        Dim ritm As RunItem = DirectCast(Target, RunItem)
        'adjust relative to item center
        Dim Center As Point = ritm.ECenter
        ' Makes the point relative to the item's centre before rotation and sizing are applied.
        curPoint -= Center
        'adjust according to rotation
        curPoint = Math2D.GetPointAt(New System.Windows.Point(0, 0), curPoint, -ritm.ERotation, 1)
        'adjust relative to item size
        curPoint.X = curPoint.X / (ritm.ESize.Width * ritm.EScale)
        ' Divides by the scaled size so the offset is in item-size units. For example, with centre
        ' (100,100), point (150,100), no rotation, width 50 and scale 2, X becomes 50 / 100 = 0.5.
        curPoint.Y = curPoint.Y / (ritm.ESize.Height * ritm.EScale)
        'Set point
        Values(0).SetValue(curPoint)
    End Sub

End Class

Public Structure CachedShapeData

    ''' <summary>
    ''' Points and Ratios are parallel in use: GetPointAt treats a ratio index as a position between
    ''' Points(i) and Points(i+1).
    ''' </summary>
    Public ReadOnly Points() As System.Windows.Point
    Public ReadOnly Ratios() As Double

    ''' <summary>
    ''' Needs at least two path nodes, because node 1 is read without a check. Each segment is
    ''' flattened with 25 as the point count, and only the first segment passes True. With two nodes
    ''' the loop does not run. A closed path adds a segment from the last node back to the first.
    ''' </summary>
    Public Sub New(data As ShapeData)
        Dim tlist As New List(Of System.Windows.Point)
        Dim i As Integer = 0
        tlist.AddRange(Math2D.GetBezierPoints4(data.PathNodes(i).Point, data.PathNodes(i).PostPoint,
                                            data.PathNodes(i + 1).PrePoint, data.PathNodes(i + 1).Point, 25, True))
        For i = 1 To data.PathNodes.Count - 2
            tlist.AddRange(Math2D.GetBezierPoints4(data.PathNodes(i).Point, data.PathNodes(i).PostPoint,
                                                data.PathNodes(i + 1).PrePoint, data.PathNodes(i + 1).Point, 25, False))
        Next
        If data.IsClosed Then
            tlist.AddRange(Math2D.GetBezierPoints4(data.PathNodes(data.PathNodes.Count - 1).Point, data.PathNodes(data.PathNodes.Count - 1).PostPoint,
                                                data.PathNodes(0).PrePoint, data.PathNodes(0).Point, 25, False))

        End If
        Points = tlist.ToArray
        ' The upper bound is Count-2, so there is one distance per neighbouring pair. For example,
        ' 3 points give 2 distances.
        Dim DistancesArr(tlist.Count - 2) As Double
        For i = 0 To tlist.Count - 2
            DistancesArr(i) = Math2D.GetDistance(tlist(i), tlist(i + 1))
        Next
        Ratios = Math2D.GetRatiosFromLengths(DistancesArr)
    End Sub

    Public Sub New(ByVal points() As System.Windows.Point, ByVal ratios() As Double)
        Me.Ratios = ratios
        Me.Points = points
    End Sub

    Public Function GetPointAt(ratio As Double) As System.Windows.Point
        ' X of the result is used as a segment index and Y as the blend factor between that point
        ' and the next one.
        Dim rr As Point = Math2D.GetRatioFromRatios(Ratios, ratio)
        Return Math2D.GetPointAt(Points(CInt(rr.X)), Points(CInt(rr.X + 1)), rr.Y)
    End Function
End Structure
