' Composes an item's render transform as one TransformGroup, Value, made of three layers applied
' in order: AnimationTransform, then EditorTransform, then ParentTransform. EditorTransform
' applies the animatable scale, skew, rotation and translation first, then the editor's scale,
' rotation and translation. Four AnimatableProperty change handlers copy property values into the
' animatable transforms. SetEditTransform fills the editor transforms, and SetParentTransform
' swaps the parent layer. Because the parent layer applies last, editor values are stored relative
' to it so that the combined result matches the absolute values requested.
Imports System.Windows

Public Class ItemTransform

#Region " Transform Layers Properties "
    Public ReadOnly Value As New Windows.Media.TransformGroup
    Public ReadOnly Item As RunItem
    Public ParentTransform As New Windows.Media.TransformGroup
    Public EditorTransform As New Windows.Media.TransformGroup
    Public AnimationTransform As New Windows.Media.TransformGroup

    Public EScale As New Windows.Media.ScaleTransform
    Public ERotation As New Windows.Media.RotateTransform
    Public ETranslate As New Windows.Media.TranslateTransform

    Public AScale As New Windows.Media.ScaleTransform
    Public ASkew As New Windows.Media.SkewTransform
    Public ARotation As New Windows.Media.RotateTransform
    Public ATranslate As New Windows.Media.TranslateTransform
    Public AMTranslate As New Windows.Media.TranslateTransform

#End Region
    Public Sub New(ByVal item As RunItem)
        Me.Item = item

        ' Order matters because a TransformGroup applies its children first to last. Changing this
        ' order changes where scaling and rotation pivot relative to the translations.
        EditorTransform.Children.Add(AScale)
        EditorTransform.Children.Add(ASkew)
        EditorTransform.Children.Add(ARotation)
        EditorTransform.Children.Add(ATranslate)
        EditorTransform.Children.Add(EScale)
        EditorTransform.Children.Add(ERotation)
        EditorTransform.Children.Add(ETranslate)

        Value.Children.Add(AnimationTransform)
        Value.Children.Add(EditorTransform)
        Value.Children.Add(ParentTransform)
        AddHandler ScaleProp.ValueChanged, AddressOf ScaleProp_ValueChanged
        AddHandler SkewProp.ValueChanged, AddressOf SkewProp_ValueChanged
        AddHandler RotationProp.ValueChanged, AddressOf RotationProp_ValueChanged
        AddHandler TranslationProp.ValueChanged, AddressOf TranslationProp_ValueChanged
        ' These defaults give an identity result: unit scale, no skew, no translation and zero
        ' rotation.
        ScaleProp._Value = New Point(1, 1)
        SkewProp._Value = New Point(0, 0)
        TranslationProp._Value = New Point(0, 0)
        RotationProp._Value = 0
    End Sub
    Public Sub SetParentTransform(ByVal t As Windows.Media.Transform)
        ' The layer holds at most one transform. Passing Nothing leaves it empty, which acts as
        ' identity and sends SetEditTransform down its direct branch.
        ParentTransform.Children.Clear()
        If t Is Nothing Then Exit Sub
        ParentTransform.Children.Add(t)
    End Sub
    Public Sub SetEditTransform(ByVal scale As Double, ByVal rotation As Double, ByVal translation As Point)
        If ParentTransform.Children.Count > 0 Then
            ' Undoes the parent layer so that the result after it equals the requested values.
            ' With a parent scale of 0.5 and a requested scale of 2, EScale becomes 4, and a
            ' requested angle of 30 under a parent angle of 10 becomes 20. The translation is
            ' mapped through the parent's inverse.
            Dim angle As Double = Extensions.GetAngle(ParentTransform)
            Dim sc As Double = Extensions.GetScale(ParentTransform)
            Dim tr As Point = ParentTransform.Inverse.Transform(translation)

            EScale.ScaleX = scale / sc
            EScale.ScaleY = scale / sc
            ERotation.Angle = rotation - angle
            ETranslate.X = tr.X
            ETranslate.Y = tr.Y
        Else
            EScale.ScaleX = scale
            EScale.ScaleY = scale
            ERotation.Angle = rotation
            ETranslate.X = translation.X
            ETranslate.Y = translation.Y
        End If
    End Sub

    Public Sub SetItemTransform(ByVal scale As Point, ByVal skew As Point, ByVal rotation As Double, ByVal translation As Point)
        ScaleProp.Value = scale
        SkewProp.Value = skew
        RotationProp.Value = rotation
        TranslationProp.Value = translation
    End Sub


#Region " Transform Animation Properties "
    Public ReadOnly ScaleProp As New AnimatableProperty
    Public ReadOnly SkewProp As New AnimatableProperty
    Public ReadOnly RotationProp As New AnimatableProperty
    Public ReadOnly TranslationProp As New AnimatableProperty
#End Region

    Friend Sub ScaleProp_ValueChanged(sender As Object, e As EventArgs)
        Dim s As Point = CType(ScaleProp.Value, Point)
        AScale.ScaleX = s.X
        AScale.ScaleY = s.Y
        If TypeOf (Item) Is RunText Then
            CType(Item, RunText).UpdateVerySmall()
        End If
    End Sub

    Friend Sub SkewProp_ValueChanged(sender As Object, e As EventArgs)
        Dim s As Point = CType(SkewProp.Value, Point)
        ASkew.AngleX = s.X
        ASkew.AngleY = s.Y
    End Sub

    Friend Sub RotationProp_ValueChanged(sender As Object, e As EventArgs)
        ARotation.Angle = CType(RotationProp.Value, Double)
    End Sub

    Friend Sub TranslationProp_ValueChanged(sender As Object, e As EventArgs)
        Dim t As Point = CType(TranslationProp.Value, Point)
        ' Translation is stored as a fraction of the item size: (0.5, 0) on an item 200 wide moves
        ' it 100 to the right.
        ATranslate.X = t.X * Item.ESize.Width
        ATranslate.Y = t.Y * Item.ESize.Height
    End Sub
End Class
