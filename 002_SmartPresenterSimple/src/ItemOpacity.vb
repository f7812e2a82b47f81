' Derives an item's effective opacity and visibility from its own animatable values and from
' values handed down by a parent, then hands its results down to each entry of Item.Friends.
' Opacity multiplies: a parent opacity of 0.5 times an own opacity of 0.8 gives 0.4, which is
' written to Item.Opacity and passed on as each friend's parent opacity. The item is visible only
' when parent visibility, its own visible flag and the opacity-brush flag are all true. Change
' handlers wired in the constructor start each recalculation, and the early returns in the
' SetParent and SetOpacityBrush methods stop a cascade wherever a value did not change.
Imports System.Windows

Public Class ItemOpacity

    Public Sub New(ByVal item As RunItem)
        MyBase.New()
        Me.Item = item
        ' Starts fully opaque and visible, matching the defaults of the cached fields below.
        OpacityProp._Value = 1
        VisibleProp._Value = True
        AddHandler OpacityProp.ValueChanged, AddressOf OpacityProp_ValueChanged
        AddHandler OpacityBrushStageProp.ValueChanged, AddressOf OpacityBrushStageProp_ValueChanged
        AddHandler VisibleProp.ValueChanged, AddressOf VisibleProp_ValueChanged
    End Sub
    Public ReadOnly Item As RunItem
    Friend _ParentOpacity As Double = 1
    ReadOnly Property ParentOpacity As Double
        Get
            Return _ParentOpacity
        End Get
    End Property
    Sub SetParentOpacity(ByVal value As Double)
        If _ParentOpacity = value Then Return
        _ParentOpacity = value
        CalcOpactiy()
    End Sub
    Public ReadOnly OpacityProp As New AnimatableProperty
    Friend Sub OpacityProp_ValueChanged(sender As Object, e As System.EventArgs)
        CalcOpactiy()
    End Sub
    Friend _TotalOpactiy As Double = 1
    Friend Sub CalcOpactiy()
        ' Recomputed from both factors on every call, so the result is the same whether the parent
        ' value or the own value changed.
        _TotalOpactiy = _ParentOpacity * OpacityProp._Value
        Item.Opacity = _TotalOpactiy
        If Item.Friends Is Nothing Then Exit Sub
        For i As Integer = 0 To Item.Friends.Count - 1
            Item.Friends(i).ItemOpacity.SetParentOpacity(_TotalOpactiy)
        Next
    End Sub

    Public _OpacityBrushVisibility As Boolean = True
    Sub SetOpacityBrushVisibility(ByVal value As Boolean)
        If _OpacityBrushVisibility = value Then Return
        _OpacityBrushVisibility = value
        RefreshVisibility()
    End Sub
    Public ReadOnly OpacityBrushStageProp As New AnimatableProperty
    Friend Sub OpacityBrushStageProp_ValueChanged(sender As Object, e As System.EventArgs)
        Dim b As OpacityBrushValue = CType(OpacityBrushStageProp.Value, OpacityBrushValue)
        ' A stage at or below 0 hides the item, and a stage at or above 1 shows it without a mask.
        ' Anything in between, such as 0.5, shows it with the stage's brush as opacity mask.
        If b.Value <= 0 Then
            SetOpacityBrushVisibility(False)
            Item.OpacityMask = Nothing
        ElseIf CType(OpacityBrushStageProp.Value, OpacityBrushValue).Value >= 1 Then
            Item.OpacityMask = Nothing
            SetOpacityBrushVisibility(True)
        Else
            Item.OpacityMask = CType(OpacityBrushStageProp.Value, OpacityBrushValue).OpacityBrush.Brush
            SetOpacityBrushVisibility(True)
        End If
    End Sub
    Friend _ParentVisibility As Boolean = True
    ReadOnly Property ParentVisibility As Boolean
        Get
            Return _ParentVisibility
        End Get
    End Property
    Sub SetParentVisibility(ByVal value As Boolean)
        If _ParentVisibility = value Then Return
        _ParentVisibility = value
        RefreshVisibility()
    End Sub

    Friend _Visible As Boolean = True
    Public ReadOnly VisibleProp As New AnimatableProperty
    Friend Sub VisibleProp_ValueChanged(sender As Object, e As System.EventArgs)
        If _Visible = VisibleProp.Value Then Exit Sub
        _Visible = VisibleProp._Value
        RefreshVisibility()

    End Sub

    Friend _TotalVisiblilty As Boolean = True
    Friend Sub RefreshVisibility()
        ' Any false flag collapses the item, and the collapsed state then reaches every friend as
        ' its parent visibility.
        _TotalVisiblilty = _ParentVisibility AndAlso _Visible AndAlso _OpacityBrushVisibility
        Item.Visibility = If(_TotalVisiblilty, Visibility.Visible, Windows.Visibility.Collapsed)
        If Item.Friends Is Nothing Then Exit Sub
        For i As Integer = 0 To Item.Friends.Count - 1
            Item.Friends(i).ItemOpacity.SetParentVisibility(_TotalVisiblilty)
        Next

    End Sub
End Class
