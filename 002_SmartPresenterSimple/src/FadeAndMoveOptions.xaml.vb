' Edits, builds, saves and plays a fade-and-move entrance effect whose only editable setting is
' the "Point" offset. The options control shows the offset as a distance and an angle. When either
' control changes, it writes the new offset into every selected effect's data and records one
' undoable change. The getter class creates the editor, default data and animation objects, and
' keeps the stream layout for saving. The animation moves the item from that offset back to the
' origin while its opacity follows the same eased ratio.
Imports System.Windows
Imports System.Windows.Controls
Imports WPFControls.Math2D
Imports WPFControls.Controls

Partial Public Class FadeAndMoveOptions
    Inherits UserControl
    Implements IAnimationEffectEditor

#Region "SETTINGS"
    Public Event Changed As EventHandler Implements IAnimationEffectEditor.Changed
    Friend _Settings As AnimationSettings
    ''' <summary>
    ''' Update, SetPoint and the control handlers all read the selection through
    ''' _Settings.ChangeListener, so they do nothing until this is called.
    ''' </summary>
    Public Sub SetSettings(ByVal value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        _Settings = value
    End Sub
    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return _Settings
        End Get
    End Property
    ''' <summary>
    ''' The controls show the shared offset of the selection. If the selection is empty or the items
    ''' hold different points, they fall back to the origin.
    ''' </summary>
    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing Then Return
        Dim Data = _Settings.ChangeListener.Data
        Dim Point As New Point(0, 0)
        If GetPointFromSelection(Data, Point) Then
            UpdateVisuals(Point)
        Else
            UpdateVisuals(New Point(0, 0))
        End If
    End Sub
#End Region

#Region "POINT"
    ''' <summary>
    ''' Returns False for null or empty input, or as soon as any item's point differs from the
    ''' first. Value may already hold the first item's point when False is returned, which is why
    ''' Update ignores it in that case.
    ''' </summary>
    Public Function GetPointFromSelection(ByVal data() As AnimationEffectData, ByRef value As Point) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False
        value = CType(data(0)("Point"), Point)
        For I = 1 To data.Count - 1
            If value <> CType(data(I)("Point"), Point) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' The distance control holds ten times the geometric distance, and GetPoint divides by the
    ''' same factor. For example, the default offset (0, -1) has distance 1, so DDistance shows 10.
    ''' </summary>
    Public Sub UpdateVisuals(ByVal point As Point)
        Dim D As Double = GetDistance(New Point(0, 0), point)
        Dim A As Double = Math2D.GetAngle(New Point(0, 0), point)
        DDistance.Set__Value(D * 10)
        DAngle.SetAngle(A)
    End Sub
    ''' <summary>
    ''' Every selected item gets the same point. The old and new values are kept in item order, so
    ''' the recorded change can restore each item individually.
    ''' </summary>
    Public Sub SetPoint(ByVal point As Point)
        If _Settings Is Nothing Then Return
        UpdateVisuals(point)

        Dim C As New ChangeCollection
        Dim Data = _Settings.ChangeListener.Data
        Dim Carriers = _Settings.ChangeListener.Carriers

        Dim OldValues As New List(Of Object)
        Dim NewValues As New List(Of Object)

        For I As Integer = 0 To Data.Count - 1
            OldValues.Add(Data(I)("Point"))
            Data(I)("Point") = point
            NewValues.Add(Data(I)("Point"))
        Next
        C.Add(New EditorChange(_Settings.Editor, "Action", "TimingSttingsChange", "prop", "Point", "Data", Data, "Carriers", Carriers, "OldValues", OldValues, "NewValues", NewValues))
        ' The listener sees the change first. The change is only added to the undo history if the
        ' collection still holds entries afterwards.
        _Settings.ChangeListener.EditFeedBack(C)
        If C.Count > 0 Then _Settings.Editor.ChangeManager.AddDone(C)
    End Sub
    Public Function GetPoint() As Point
        Return GetPointAt(New Point(0, 0), DDistance.Value / 10, DAngle.Angle)
    End Function
    Private Sub DAngle_AngleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DAngle.AngleChanged
        SetPoint(GetPoint)
    End Sub

    Private Sub DDistance_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDistance.ValueChanged
        SetPoint(GetPoint)
    End Sub

#End Region

End Class
Public Class FadeAndMoveEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        ' The last argument passes a permissions object with its fourth flag turned off.
        MyBase.New("Fade And Move", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New FadeAndMoveOptions
    End Function
    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim App As New FadeAndMoveEnteranceAnimation
        App.SetData(data)
        Return App
    End Function
    ''' <summary>
    ''' Default data lasts one second and starts one unit up, at (0, -1). Its Smoothness of 0 is
    ''' raised to 0.1 when the animation runs.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim Data As New AnimationEffectData(Me)
        Data.Duration = TimeSpan.FromMilliseconds(1000)
        Data.GoReturnRatio = 0.5
        Data.Add("Point", New Point(0, -1))
        Data.Add("Smoothness", 0)
        Return Data
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function
    ''' <summary>
    ''' Reads the base data, then the Point, then the Smoothness. This order must match SaveData
    ''' exactly, or the stream is misread.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim Data = GetNewData
        Data.LoadData(s)
        Data("Point") = FileIO.ReadPoint(s)
        Data("Smoothness") = FileIO.ReadDouble(s)
        Return Data
    End Function
    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData) As Object
        data.SaveData(s)
        FileIO.WritePoint(s, CType(data("Point"), Point))
        FileIO.WriteDouble(s, CDbl(data("Smoothness")))
        Return Nothing
    End Function
    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
        Return Nothing
    End Function
    ''' <summary>
    ''' Each setter is removed before it is added, so an effect applied again is not registered
    ''' twice and ends up last in the list. Values(1) drives opacity and Values(0) drives
    ''' translation, matching the slots written by ChangeValues.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(1))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(1))
            .Transform.TranslationProp.ValueSetters.Remove(eff.Values(0))
            .Transform.TranslationProp.ValueSetters.Add(eff.Values(0))
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim Item As RunItem = CType(obj, RunItem)
        RemoveEffect(Item, eff)
        Item.ItemOpacity.VisibleProp.SetValue(True)
    End Sub
    ''' <summary>
    ''' Restores the item's plain state, then puts it at the starting offset. The effect must be a
    ''' FadeAndMoveEnteranceAnimation for the cast to succeed.
    ''' </summary>
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim Item As RunItem = CType(obj, RunItem)
        RemoveEffect(Item, eff)
        Item.ItemOpacity.OpacityProp.SetValue(1)
        Item.Transform.ScaleProp.SetValue(New Point(1, 1))
        Item.Transform.RotationProp.SetValue(0)
        Item.Transform.TranslationProp.SetValue(CType(eff, FadeAndMoveEnteranceAnimation).TranslationPoint)
    End Sub

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Return Nothing
    End Function
End Class
Public Class FadeAndMoveEnteranceAnimation
    Inherits AnimationEffect

    Public TranslationPoint As Point
    Public Smoothness As Double
    Private ss As New SpeedCalculator

    Public Sub New()
        MyBase.New(2)
    End Sub
    ''' <summary>
    ''' Copies the two settings out of the data so they are not looked up on every frame.
    ''' </summary>
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
        TranslationPoint = CType(data("Point"), Point)
        Smoothness = CDbl(data("Smoothness"))
    End Sub
    ''' <summary>
    ''' Moves the position from TranslationPoint to the origin as R goes from 0 to 1, and uses R as
    ''' the opacity. For example, with Point (0, -1) and R = 0.5, the position is (0, -0.5) and the
    ''' opacity is 0.5.
    ''' </summary>
    Public Overrides Sub ChangeValues()
        Dim R As Double
        Dim Item As RunItem = CType(Target, RunItem)
        Item.ItemOpacity.VisibleProp.SetValue(True)
        ' Smoothness is clamped to the range 0.1 to 1, which changes the stored field itself.
        If Smoothness < 0.1 Then Smoothness = 0.1
        If Smoothness > 1 Then Smoothness = 1
        ss.Acceleration = 0
        ss.Deceleration = Smoothness
        R = Ease.ElasticEase(CurrentRatio, 0.1)
        Values(0).SetValue(New Point(TranslationPoint.X + (0 - TranslationPoint.X) * R, TranslationPoint.Y + (0 - TranslationPoint.Y) * R))
        Values(1).SetValue(R)
    End Sub
    ''' <summary>
    ''' Resets opacity, scale and rotation before computing the first frame, so earlier transforms
    ''' do not carry into the effect.
    ''' </summary>
    Private Sub AppearEnteranceAnimation_OnStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.OnStart
        Dim Item As RunItem = CType(Target, RunItem)
        Item.ItemOpacity.VisibleProp.SetValue(True)
        Item.ItemOpacity.OpacityProp.SetValue(1)
        Item.Transform.ScaleProp.SetValue(New Point(1, 1))
        Item.Transform.RotationProp.SetValue(0)
        ChangeValues()
    End Sub
End Class
