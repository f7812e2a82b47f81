' Holds the default fill, stroke, stroke thickness and line-cap settings for one Editor, each
' exposed through a Set/Get pair. Fill and stroke are stored as untyped objects. Their getters
' check the stored runtime type, return gradient data as newly built instances, and fall back to
' an opaque color when nothing usable is stored. The remaining values are plain fields with
' initial defaults that pass straight through their accessors.
Imports Parse
Imports PowerPointBase.MyParser
Imports System.Windows.Media
Public Class Defaults

    Public ReadOnly Editor As Editor
    Friend Fill As Object 'This will be Color, LinearBrushData, RadialBrushData or ImageBrushData
    Friend Stroke As Object 'This will be Color, LinearBrushData, RadialBrushData or ImageBrushData
    ''' <summary>
    ''' Initial values are thickness 10, no cap at either end and cap sizes 0, and they apply until
    ''' the matching setter is called.
    ''' </summary>
    Friend StrokeThickness As Double = 10
    Friend StartCap As CapType = CapType.None
    Friend StartCapSize As Double = 0
    Friend EndCap As CapType = CapType.None
    Friend EndCapSize As Double = 0

    Friend Sub New(ByVal editor As Editor)
        Me.Editor = editor
    End Sub

    Public Sub SetFill(ByVal value As Object)
        Me.Fill = value
    End Sub

    Public Function GetFill() As Object
        ' When nothing is stored, because SetFill was never called or was given Nothing, the
        ' opaque fallback ARGB 255,0,122,204 is returned instead of Nothing, so callers always get
        ' a value they can use.
        If Me.Fill Is Nothing Then
            Return Color.FromArgb(255, 0, 122, 204)
        End If
        If TypeOf (Me.Fill) Is Color Then
            Return Fill
        ElseIf TypeOf (Me.Fill) Is LinearBrushData Then
            ' A linear gradient comes back as a new LinearBrushData built from Stops.Clone and the
            ' stored Angle rather than as the stored instance. A radial gradient is rebuilt the
            ' same way with its Center.
            Dim brush As LinearBrushData = CType(Me.Fill, LinearBrushData)
            Return New LinearBrushData(brush.Stops.Clone, brush.Angle)
        ElseIf TypeOf (Me.Fill) Is RadialBrushData Then
            Dim brush As RadialBrushData = CType(Me.Fill, RadialBrushData)
            Return New RadialBrushData(brush.Stops.Clone, brush.Center)
        ElseIf TypeOf (Me.Fill) Is ImageBrushData Then
            Return Fill
        Else
            ' Any other stored type, such as a WPF Brush passed to SetFill, is ignored and the
            ' fallback color is returned.
            Return Color.FromArgb(255, 0, 122, 204)
        End If
    End Function
    Public Sub SetStroke(ByVal value As Object)
        Me.Stroke = CType(value, Object)
    End Sub

    ''' <summary>
    ''' Applies the same rules as GetFill, including the fallback color and the rebuilt gradients,
    ''' to the Stroke field.
    ''' </summary>
    Public Function GetStroke() As Object
        If Me.Stroke Is Nothing Then
            Return Color.FromArgb(255, 0, 122, 204)
        End If
        If TypeOf (Me.Stroke) Is Color Then
            Return Stroke
        ElseIf TypeOf (Me.Stroke) Is LinearBrushData Then
            Dim brush As LinearBrushData = CType(Me.Stroke, LinearBrushData)
            Return New LinearBrushData(brush.Stops.Clone, brush.Angle)
        ElseIf TypeOf (Me.Stroke) Is RadialBrushData Then
            Dim brush As RadialBrushData = CType(Me.Stroke, RadialBrushData)
            Return New RadialBrushData(brush.Stops.Clone, brush.Center)
        ElseIf TypeOf (Me.Stroke) Is ImageBrushData Then
            Return (Stroke)
        Else
            Return Color.FromArgb(255, 0, 122, 204)
        End If
    End Function

    Public Sub SetStrokeThickness(ByVal value As Double)
        Me.StrokeThickness = value
    End Sub

    Public Function GetStrokeThickness() As Double
        Return Me.StrokeThickness
    End Function

    Public Sub SetStartCap(ByVal value As CapType)
        Me.StartCap = value
    End Sub

    Public Function GetStartCap() As CapType
        Return Me.StartCap
    End Function

    Public Sub SetStartCapSize(ByVal value As Double)
        Me.StartCapSize = value
    End Sub

    Public Function GetStartCapSize() As Double
        Return Me.StartCapSize
    End Function

    Public Sub SetEndCap(ByVal value As CapType)
        Me.EndCap = value
    End Sub

    Public Function GetEndCap() As CapType
        Return Me.EndCap
    End Function

    Public Sub SetEndCapSize(ByVal value As Double)
        Me.EndCapSize = value
    End Sub

    Public Function GetEndCapSize() As Double
        Return Me.EndCapSize
    End Function
End Class
