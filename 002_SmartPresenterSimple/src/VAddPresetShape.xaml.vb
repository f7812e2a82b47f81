' Lets the user drag out a rectangle that places a preset shape, previewing it with the editor's
' default fill and stroke while outlining an existing item under it. A left press captures the
' mouse and stores the anchor p, moves stretch r from p to the pointer, and each change runs
' SetRect, which rebuilds the preview and lastGeometry, then GetFriend. Losing capture always
' raises OnAddItem; a plain click first gets a default 100 by 100 shape. The shape comes either
' from a numeric special shape id or from ShapeData, depending on which PrepareToNewAdd overload
' was called last.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class VAddPresetShape
    Implements IAdd
#Region "New, fields, startup"
    Friend WithEvents Editor As Editor
    ''' <summary>
    ''' Set as a pair by SetStroke, SetFill and SetStrokeAndFill; SetRect still strokes an open
    ''' shape whatever their values.
    ''' </summary>
    Friend _IsStroke, _IsFill As Boolean
    Private Dg As New DrawingGroup
    ''' <summary>
    ''' p is the press anchor in this control's coordinates; r is the last rectangle passed to
    ''' SetRect and is what GetData reports.
    ''' </summary>
    Private p As Point, r As Rect
    ''' <summary>
    ''' Zero means no special shape, in which case SetRect uses _ShapeData.
    ''' </summary>
    Friend _SpecialShape As Integer
    Friend _ShapeData As ShapeData

    Public Function SetStroke()
        _IsStroke = True
        _IsFill = False
    End Function

    Public Function SetFill()
        _IsFill = True
        _IsStroke = False
    End Function

    Public Function SetStrokeAndFill()
        _IsFill = True
        _IsStroke = True
    End Function

    Sub New(ByVal parentEditor As Editor)
        ' This call is required by the designer.
        Me.Editor = parentEditor
        InitializeComponent()
        Path.Fill = New SolidColorBrush(Color.FromArgb(200, 0, 0, 0))
        ' Add any initialization after the InitializeComponent() call.
        Path.Stroke = New SolidColorBrush(Colors.White)
        Path.StrokeThickness = 1
    End Sub

    Private Sub UserControl1_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Editor IsNot Nothing Then
            AddHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    Private Sub UserControl1_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If Editor IsNot Nothing Then
            RemoveHandler Editor.Editor.Transformed, AddressOf ME_EditorTransformed
        End If
    End Sub

    ''' <summary>
    ''' Unlike the line tool, the preview is not redrawn here because r is kept in this control's
    ''' coordinates; only the friend lookup is repeated.
    ''' </summary>
    Public Sub ME_EditorTransformed(sender As Object, e As EventArgs)
        If Not Me.IsVisible Then
            Exit Sub
        End If
        If lastGeometry Is Nothing Then
            Exit Sub
        End If

        Editor.Editor.CacheGeometries(Nothing)
        GetFriend()
    End Sub

    ''' <summary>
    ''' Choosing ShapeData resets the special shape id to 0 so SetRect falls through to it; the
    ''' Integer overload does the reverse and clears ShapeData.
    ''' </summary>
    Public Sub PrepareToNewAdd(ByVal newShapeData As ShapeData)
        lastfriend = Nothing
        lastGeometry = Nothing
        p = Nothing
        Path.Data = Nothing
        lastfriend = Nothing
        _SpecialShape = Nothing
        _ShapeData = CType(newShapeData, ShapeData)
        ResetGeometry()
        Dg.Children.Clear()
        Editor.Editor.CacheGeometries(Nothing)
    End Sub

    Public Sub PrepareToNewAdd(ByVal newSpecialShape As Integer)
        lastfriend = Nothing
        lastGeometry = Nothing
        p = Nothing
        Path.Data = Nothing
        lastfriend = Nothing
        _SpecialShape = newSpecialShape
        _ShapeData = Nothing
        ResetGeometry()
        Dg.Children.Clear()
        Editor.Editor.CacheGeometries(Nothing)
    End Sub
#End Region

#Region "Mouse related"

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(Dg)
    End Sub

    Private Sub VAddRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If e.NewValue = False Then
            ' A pointer still at the anchor means a click; a click at (200,150) becomes the
            ' rectangle (150,100,100,100), centred on the click.
            If p = Input.Mouse.GetPosition(Me) Then
                SetRect(New Rect(p.X - 50, p.Y - 50, 100, 100))
                GetFriend()
                RaiseEvent OnAddItem(Me, Nothing)
            Else
                RaiseEvent OnAddItem(Me, Nothing)
            End If
        End If
    End Sub

    Private Sub VAddRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(Me)
            e.Handled = True
            CaptureMouse()
            ' The press starts with an empty rectangle at the anchor.
            SetRect(New Rect(p, p))
            GetFriend()
        Else
        End If
        e.Handled = True
    End Sub

    Private Sub VAddRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed And IsMouseCaptured Then
            Dim currentPoint As Point = e.GetPosition(Me)
            e.Handled = True
            ' Rect normalises its two corners, so dragging up or left still gives a positive size:
            ' p at (200,150) and the pointer at (120,90) give (120,90,80,60).
            SetRect(New Rect(Me.p, currentPoint))
            GetFriend()
        End If
    End Sub

    Private Sub VAddRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True
            ' The preview is cleared before capture is released, since the release raises the add
            ' event.
            Dg.Children.Clear()
            ReleaseMouseCapture()
        Else 'abort
            ' Releasing any other button cancels the add.
            RaiseEvent OnAbort(Me, Nothing)
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Set rect"

    Public ReadOnly Property SpecialShape As Integer
        Get
            Return _SpecialShape
        End Get
    End Property

    Public ReadOnly Property ShapeData As ShapeData
        Get
            Return _ShapeData
        End Get
    End Property

    Public Sub SetRect(ByVal rect As Rect)
        r = rect
        Dim Dc As DrawingContext = Dg.Open

        ' Guidelines at half-pixel offsets of the rectangle's edges snap the preview to device
        ' pixels for a crisp outline.
        Dc.PushGuidelineSet(New GuidelineSet(New Double() {r.X + 0.5, r.Right + 0.5}, New Double() {r.Y + 0.5, r.Bottom + 0.5}))
        Dim data As ShapeData
        If _SpecialShape <> Nothing Then
            ' The special shape gets the aspect ratio width over height, e.g. 2 for a 200 by 100
            ' rectangle; ShapeData is used as it is, and having neither throws.
            data = ShapeManager.GetSpecialShape(SpecialShape, r.Width / r.Height)
        ElseIf _ShapeData.PathNodes IsNot Nothing Then
            data = _ShapeData
        Else
            Throw New Exception
        End If

        Dim g As Geometry = ShapeManager.GetGeometry(data)

        ' Scale comes before translate: with r at (150,100,100,100), a geometry point at (1,1)
        ' becomes (100,100) and then (250,200).
        Dim t As New TransformGroup
        t.Children.Add(New ScaleTransform(r.Width, r.Height))
        t.Children.Add(New TranslateTransform(r.X, r.Y))
        g.Transform = t
        Me.lastGeometry = g
        ' Fill only closed shapes in fill mode; stroke whenever the shape is open or stroke mode
        ' is on, so an open path in fill-only mode is still stroked.
        If data.IsClosed AndAlso _IsFill Then
            Dc.DrawGeometry(BrushDataHelper.GetBrush(Editor.Defaults.GetFill), Nothing, g)
        End If
        If Not data.IsClosed OrElse _IsStroke Then
            Dc.DrawGeometry(Nothing, New Pen(BrushDataHelper.GetBrush(Editor.Defaults.GetStroke), Editor.Defaults.GetStrokeThickness), g)
        End If
        Dc.Close()

    End Sub

#End Region

#Region "Data and transform"

    ''' <summary>
    ''' For r at (150,100,100,100) CenterPoint is (200,150); both shape fields are returned, one of
    ''' them in its reset state.
    ''' </summary>
    Public Function GetData() As Object Implements IAdd.GetData
        Dim Data As New Dictionary(Of String, Object)
        Data.Add("CenterPoint", New Point(r.X + (r.Width / 2), r.Top + (r.Height / 2)))
        Data.Add("Size", r.Size)
        Data.Add("ShapeData", _ShapeData)
        Data.Add("SpecialShape", SpecialShape)
        Return Data
    End Function

    Public Event OnAbort(sender As Object, e As EventArgs) Implements IAdd.OnAbort

    Public Event OnAddItem(sender As Object, e As EventArgs) Implements IAdd.OnAddItem

    Public Event OnTransform As IAdd.OnTransformEventHandler Implements IAdd.OnTransform

    Friend lastGeometry As Geometry
    Friend lastfriend As IVisual
    ''' <summary>
    ''' The identity TransformGroup leaves the clone's transform unchanged; lastGeometry must
    ''' already be set by SetRect.
    ''' </summary>
    Public Sub GetFriend()
        Dim t As New TransformGroup
        Dim g As Geometry = lastGeometry.Clone
        g.Transform = New MatrixTransform(g.Transform.Value * t.Value)
        lastfriend = Editor.Editor.GetAvailableFriendAt(g, False)
        ResetGeometry()
    End Sub

    Public Sub ResetGeometry()
        Dim G As Geometry = Editor.Editor.GetBoundGeometry(lastfriend)
        Path.Data = G
    End Sub

#End Region

    ''' <summary>
    ''' A resize refreshes the friend outline.
    ''' </summary>
    Private Sub VAddRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ResetGeometry()
    End Sub

End Class
