' Lets the user drag out a new line over the editor, previewing it with the current pen and caps
' while outlining any existing item the line touches. A left press captures the mouse and sets
' both points, mouse moves stretch the second point, and losing capture decides between aborting
' and adding. Each point change runs SetPoints, which redraws the preview drawing and rebuilds
' lastGeometry, then GetFriend, which looks up the item under that geometry and shows its bounds
' through Path. Point1 and Point2 stay in Renderer coordinates and are mapped to Back coordinates
' only when drawing, so an editor transform can redraw them from the stored values.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects


Public Class VAddLine
    Implements IAdd
#Region "New, fields, startup"
    Friend WithEvents Editor As Editor
    ''' <summary>
    ''' Holds the preview that OnRender draws; SetPoints replaces its contents on each call, and a
    ''' left release clears it.
    ''' </summary>
    Private Dg As New DrawingGroup
    Public _Pen As New Pen(Brushes.Red, 10)
    ''' <summary>
    ''' HalfCircle and Triangle are drawn with the pen's own line caps, None leaves a flat end, and
    ''' any other value is drawn as a separate shape sized by the matching cap size field.
    ''' </summary>
    Public _StartCap As CapType
    Public _EndCap As CapType
    Public _StartCapSize As Double
    Public _EndCapSize As Double
    ''' <summary>
    ''' Endpoints in Renderer coordinates, as returned by GetPosition; GetData returns them
    ''' unmapped.
    ''' </summary>
    Public Point1 As Point
    Public Point2 As Point


    Sub New(ByVal parentEditor As Editor)
        Me.Editor = parentEditor
        ' This call is required by the designer.
        InitializeComponent()
        ' Alpha 200 of 255 gives a dark, mostly opaque highlight behind the white outline.
        Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
        ' Add any initialization after the InitializeComponent() call.
        Path.Stroke = New SolidColorBrush(Colors.White)
        Path.StrokeThickness = 1
    End Sub
    Private Sub VAddLine_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Each time the tool is shown, the pen brush is reloaded from the editor's default stroke,
        ' so changed defaults apply to the next line.
        If e.NewValue = True Then
            _Pen.Brush = BrushDataHelper.GetBrush(Editor.Defaults.Stroke)
        End If
    End Sub

    Private Sub UserControl1_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Editor IsNot Nothing Then
            ' The handler is attached only while loaded and removed again on Unloaded, so a
            ' detached tool stops reacting to editor transforms.
            AddHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    Private Sub UserControl1_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If Editor IsNot Nothing Then
            RemoveHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    ''' <summary>
    ''' After a view change the stored Renderer points are mapped to Back again and the friend
    ''' lookup is repeated; it is skipped while hidden or before any point exists, because GetFriend
    ''' needs lastGeometry.
    ''' </summary>
    Public Sub ME_EditorTransformed(sender As Object, e As EventArgs)
        If Not Me.IsVisible Then
            Exit Sub
        End If
        If lastGeometry Is Nothing Then
            Exit Sub
        End If
        Editor.Editor.CacheGeometries(Nothing)

        SetPoints(Point1, Point2)
        GetFriend()

    End Sub

    ''' <summary>
    ''' Resets for a new line: points become (0,0), the preview and geometry are dropped, and the
    ''' outline is refreshed with no friend.
    ''' </summary>
    Public Sub PrepareToNewAdd()
        lastfriend = Nothing
        Point1 = Nothing
        Point2 = Nothing
        Path.Data = Nothing
        lastfriend = Nothing
        lastGeometry = Nothing
        ResetGeometry()
        Dg.Children.Clear()
        Editor.Editor.CacheGeometries(Nothing)
    End Sub
#End Region

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(Dg)
    End Sub


    Private Sub VAddLine_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        ' A click without a drag leaves both points equal, e.g. a press and release at (40,40),
        ' and is treated as an abort rather than a zero-length line.
        If e.NewValue = False Then
            If Point1 = Point2 Then
                'abort
                RaiseEvent OnAbort(Me, Nothing)
            Else
                RaiseEvent OnAddItem(Me, Nothing)
            End If
        End If
    End Sub

    Private Sub VAddLine_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            ' Taken relative to the Renderer rather than this control, so SetPoints can map it to
            ' Back again after an editor transform.
            Dim P As Point = e.GetPosition(Editor.Editor.Renderer)
            CaptureMouse()
            SetPoints(P, P)
            GetFriend()
        End If
        ' Every button press is marked handled so it does not bubble further; only the left button
        ' starts a line.
        e.Handled = True
    End Sub

    Private Sub VAddLine_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' Only moves during this control's own capture extend the line; Point1 remains the press
        ' point.
        If e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            Dim P As Point = e.GetPosition(Editor.Editor.Renderer)
            e.Handled = True
            SetPoints(Point1, P)
            GetFriend()
        End If
    End Sub

    Private Sub VAddLine_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True
            ' The preview is cleared before capture is released, because releasing capture raises
            ' IsMouseCapturedChanged, which fires the add or abort event.
            Dg.Children.Clear()
            ReleaseMouseCapture()
        Else 'abort
            ' Releasing any other button cancels the add.
            RaiseEvent OnAbort(Me, Nothing)
            e.Handled = True
        End If


    End Sub

    Public Sub SetPoints(ByVal newPoint1 As Point, ByVal newPoint2 As Point)
        Me.Point1 = newPoint1
        Me.Point2 = newPoint2
        Dim MyGeometry As New GeometryGroup
        Dim t As Transform
        ' Input points are in Renderer coordinates while the preview and lastGeometry use Back
        ' coordinates, so both points are mapped once here.
        t = Editor.Editor.Renderer.TransformToVisual(Editor.Editor.Back)
        Dim p1 As Point = t.Transform(newPoint1)
        Dim p2 As Point = t.Transform(newPoint2)
        Dim Dc As DrawingContext = Dg.Open
        ' A gradient brush is stretched over the whole control by absolute mapping plus a scale by
        ' the actual size, so on an 800 by 600 control a gradient point at (1,1) lands at
        ' (800,600); the pen's brush object is changed in place.
        If TypeOf _Pen.Brush Is GradientBrush Then
            Dim s As New ScaleTransform(Math.Max(0, Me.ActualWidth), Math.Max(0, Me.ActualHeight))
            Dim t2 As New TransformGroup
            t2.Children.Add(s)
            Dim gbr As GradientBrush = _Pen.Brush
            gbr.MappingMode = BrushMappingMode.Absolute
            Dim prev As TransformGroup = TryCast(gbr.Transform, TransformGroup)
            gbr.Transform = t2.Clone()
            ' A radial brush's RelativeTransform is moved to the front of the new group and then
            ' cleared; on later calls it is taken back as the first child of the previous group
            ' when that group has more than one child.
            If TypeOf gbr Is RadialGradientBrush Then
                Dim rt As Transform = gbr.RelativeTransform
                If rt Is Nothing AndAlso prev IsNot Nothing AndAlso prev.Children.Count > 1 Then rt = prev.Children(0)
                If rt IsNot Nothing Then CType(gbr.Transform, TransformGroup).Children.Insert(0, rt)
                gbr.RelativeTransform = Nothing
            End If
        End If
        If _StartCap = CapType.HalfCircle OrElse _StartCap = CapType.Triangle Then
            _Pen.StartLineCap = If(_StartCap = CapType.HalfCircle, PenLineCap.Round, PenLineCap.Triangle)
        Else
            _Pen.StartLineCap = PenLineCap.Flat
        End If
        If _EndCap = CapType.HalfCircle OrElse _EndCap = CapType.Triangle Then
            _Pen.EndLineCap = If(_EndCap = CapType.HalfCircle, PenLineCap.Round, PenLineCap.Triangle)
        Else
            _Pen.EndLineCap = PenLineCap.Flat
        End If
        Dc.DrawLine(_Pen, p1, p2)
        ' lastGeometry holds the widened outline of the stroke, not its centre line, so the friend
        ' lookup covers the line's full thickness plus any custom caps.
        MyGeometry.Children.Add(New LineGeometry(p1, p2).GetWidenedPathGeometry(_Pen))
        Dim angle As Double = 0
        Dim LastCap As StreamGeometry = Nothing
        If _StartCap <> CapType.HalfCircle AndAlso _StartCap <> CapType.Triangle AndAlso _StartCap <> CapType.None Then
            ' The start cap angle runs from p2 toward p1, the reverse of the end cap's, so each
            ' cap is oriented along the line as it reaches its own endpoint.
            angle = WPFControls.Math2D.GetAngle(p2, p1)
            ' Custom caps are filled with the pen brush and have no outline.
            LastCap = CapsManager.GetCap(_StartCap, p1, angle, _Pen.Thickness, _StartCapSize)
            Dc.DrawGeometry(_Pen.Brush, Nothing, LastCap)
            MyGeometry.Children.Add(LastCap)
        End If
        Dim LastCap2 As StreamGeometry = Nothing
        If _EndCap <> CapType.HalfCircle AndAlso _EndCap <> CapType.Triangle AndAlso _EndCap <> CapType.None Then
            angle = WPFControls.Math2D.GetAngle(p1, p2)
            LastCap2 = CapsManager.GetCap(_EndCap, p2, angle, _Pen.Thickness, _EndCapSize)
            Dc.DrawGeometry(_Pen.Brush, Nothing, LastCap2)
            MyGeometry.Children.Add(LastCap2)
        End If
        Dc.Close()
        lastGeometry = MyGeometry
    End Sub

#Region "Data and transform"

    ''' <summary>
    ''' Thickness is included but the pen brush is not.
    ''' </summary>
    Public Function GetData() As Object Implements IAdd.GetData
        Dim Data As New Dictionary(Of String, Object)
        Data.Add("Point1", Point1)
        Data.Add("Point2", Point2)
        Data.Add("StartCap", _StartCap)
        Data.Add("EndCap", _EndCap)
        Data.Add("StartCapSize", _StartCapSize)
        Data.Add("EndCapSize", _EndCapSize)
        Data.Add("Thickness", _Pen.Thickness)
        Return Data
    End Function

    Public Event OnAbort(sender As Object, e As EventArgs) Implements IAdd.OnAbort

    Public Event OnAddItem(sender As Object, e As EventArgs) Implements IAdd.OnAddItem

    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform

    Friend lastGeometry As Geometry
    Friend lastfriend As IVisual
    ''' <summary>
    ''' The empty TransformGroup is the identity, so the clone keeps its own transform; only the
    ''' clone goes to the lookup, and lastGeometry must already be set by SetPoints.
    ''' </summary>
    Public Sub GetFriend()
        Dim t As New TransformGroup
        Dim g As Geometry = lastGeometry.Clone
        g.Transform = New MatrixTransform(g.Transform.Value * t.Value)
        lastfriend = Editor.Editor.GetAvailableFriendAt(g, False)
        ResetGeometry()
    End Sub

    ''' <summary>
    ''' Path shows the bounds of the found friend using the outline and fill set in the constructor;
    ''' a resize refreshes it as well.
    ''' </summary>
    Public Sub ResetGeometry()
        Dim G As Geometry = Editor.Editor.GetBoundGeometry(lastfriend)
        Path.Data = G
    End Sub

#End Region

    Private Sub VAddRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ResetGeometry()
    End Sub

End Class
