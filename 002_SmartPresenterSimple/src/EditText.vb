' A text item on the editor canvas that wraps a RenderDocument, with a gray placeholder shown over
' it when the document has no text. Its height follows the document: width changes are pushed into
' RTB and the height is read back through GetHeight, so only width can be resized. Mouse handlers
' select the item on click, start a move of the selection on drag, and start in-place editing
' through ItemsEditor.BeginEdit on double-click. The Editing property swaps the background and
' hides RTB text while editing. WriteEditData and ReadEditData must use the same field order.
Imports WPFControls.Math2D
Imports SmartPresenterSimple.SPTBox
Imports System.IO
Imports System.Windows.Threading

Public Class EditText
    Inherits EditItem

    ''' <summary>
    ''' RTB and EmptyText share the single cell of this grid, and EmptyText is drawn on top because
    ''' it is added second.
    ''' </summary>
    Private Cont As New Grid
    Public WithEvents RTB As RenderDocument
    Public EmptyText As TextBlock
    ''' <summary>
    ''' Its Visual is set to RTB in the constructor, so the brush paints the live document.
    ''' </summary>
    Public VBrush As New VisualBrush
    ''' <summary>
    ''' Drawn by OnRender on top of whatever the base class renders.
    ''' </summary>
    Private DG As New DrawingGroup
    ''' <summary>
    ''' Holds Location at the moment of a single left press.
    ''' </summary>
    Friend PressLocation As Point
    ''' <summary>
    ''' Chooses which branch runs in MouseMove and in IsMouseCapturedChanged.
    ''' </summary>
    Friend Moved As Boolean = False
    ''' <summary>
    ''' Press point in item coordinates; MouseMove compares against it to detect the start of a drag
    ''' and subtracts it to get the move offset.
    ''' </summary>
    Dim p As Point
    ''' <summary>
    ''' Set around the ReleaseMouseCapture calls in MouseMove so that IsMouseCapturedChanged returns
    ''' early instead of treating the release as a click.
    ''' </summary>
    Friend DisableCapture As Boolean

    ''' <summary>
    ''' True when the item's on-screen diagonal is under 20 units, which collapses RTB.
    ''' </summary>
    Private verySmall As Boolean = False

    Sub New()
        MyBase.New()

        RTB = New RenderDocument
        ' Small nonzero minimums keep the document measurable even when the item is sized down to
        ' almost nothing.
        RTB.MinWidth = 0.001
        RTB.MinHeight = 0.001

        EmptyText = New TextBlock
        EmptyText.VerticalAlignment = VerticalAlignment.Center
        EmptyText.HorizontalAlignment = HorizontalAlignment.Center
        EmptyText.Text = "Enter Text Here"
        EmptyText.Foreground = Brushes.Gray
        EmptyText.FontSize = 20

        RTB.Focusable = True
        ' RTB takes no hit tests, so clicks land on EditText and its own handlers drive selection
        ' and moves.
        RTB.IsHitTestVisible = False

        Content = Cont
        Cont.Children.Add(RTB)
        Cont.Children.Add(EmptyText)

        VBrush.Visual = RTB
        ' _BackColor starts with alpha 0, so the initial background is transparent but still gives
        ' the item a background brush.
        Background = New SolidColorBrush(_BackColor)
    End Sub

    Private Sub Edittext_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

    End Sub

    ''' <summary>
    ''' Layout runs before and after the width is set, so GetHeight reflects the reflowed text. The
    ''' selection is refreshed only for a sole, non-editing selection so that its frame follows the
    ''' new height.
    ''' </summary>
    Private Sub Edittext_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        RTB.UpdateLayout()
        RTB.Width = ActualWidth
        RTB.UpdateLayout()
        Dim Height As Double = RTB.GetHeight
        Me.Height = Height
        If IsSelected = SelectionState.OnlySelected AndAlso Not Editing Then
            GetEditorParent.Editor.Selection.RefreshSelection()
        End If
    End Sub

    Dim DV As New DrawingVisual

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub

    Function SetData(data As Object) As Boolean
        ' Expects a dictionary whose "Size" key holds a Size; a missing key or a value of another
        ' type throws.
        Dim d = DirectCast(data, Dictionary(Of String, Object))
        Dim s = DirectCast(d("Size"), Size)
        Width = s.Width
        Height = s.Height
        Return True
    End Function

    Function SetRTBData(data As DocumentData)
        RTB.SetData(data)
        RefreshEmptyTextVisiblity()
    End Function

    ''' <summary>
    ''' While editing the placeholder is always hidden; otherwise it shows only when the text is
    ''' Nothing or "", so even one space hides it.
    ''' </summary>
    Sub RefreshEmptyTextVisiblity()
        If Editing Then
            EmptyText.Visibility = Visibility.Collapsed
        Else
            Dim t = RTB.GetText
            If t Is Nothing Then t = ""
            If t.Length = 0 Then
                EmptyText.Visibility = Visibility.Visible
            Else
                EmptyText.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub Edittext_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' A double left click releases capture and clears the selection before editing begins. A
        ' single click captures the mouse so the move and release arrive here even outside the
        ' item's bounds.
        If e.ChangedButton = Input.MouseButton.Left Then
            If e.ClickCount = 2 Then
                ReleaseMouseCapture()
                GetEditorParent.Editor.Selection.ClearSelection()
                GetEditorParent.Editor.ItemsEditor.BeginEdit(Me)
            Else
                p = e.GetPosition(Me)
                e.Handled = True
                PressLocation = Location
                Moved = False
                CaptureMouse()
            End If
        End If
    End Sub

    Private Sub Edittext_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' Runs on the first move while captured. If the item is already selected the whole
        ' selection starts moving. Otherwise the item is selected first (added when Ctrl is held),
        ' and both layouts are updated so VOnlySelect is measured before BeginMove.
        If Not Moved AndAlso e.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            If e.GetPosition(Me) <> p Then
                If IsSelected <> SelectionState.NotSelected Then
                    Dim ee = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    ee.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                Else
                    Dim ee = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    If Utility.IsCtrlPressed Then
                        ee.Editor.Selection.Add(Me)
                    Else
                        ee.Editor.Selection.SetSelection(Me)
                    End If
                    Me.UpdateLayout()
                    ee.Editor.Selection.VOnlySelect.UpdateLayout()
                    ee.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                End If
            End If
        End If
        ' The offset from the press point is turned through Rotation with GetPointAt and
        ' multiplied by Scale, converting it from item coordinates into the parent's space before
        ' it is added to Location.
        If Moved AndAlso e.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            Dim c1 As Point = e.GetPosition(Me)
            Dim c As Point = New Point(ActualWidth / 2, ActualHeight / 2)
            Dim mv = c1 - p
            Dim pz = New Point(0, 0)
            mv = GetPointAt(pz, mv, Rotation, 1)
            mv.X = mv.X * Scale
            mv.Y = mv.Y * Scale
            Location += mv
            ' Both branches put the BeginInsert path into VFrame and fill it with the editor's
            ' bound geometry. The Ctrl branch reuses the same path object instead of casting
            ' VFrame.Child back.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim eee = GetEditorParent()
                Dim pp = eee.Editor.BeginInsert.GetVPath
                eee.VFrame.Child = pp
                pp.Data = eee.GetBoundGeometry(GetEditorParent)
            Else
                Dim ee = GetEditorParent()
                Dim c11 = Mouse.GetPosition(ee.Back)
                ee.VFrame.Child = ee.Editor.BeginInsert.GetVPath
                Dim pp = DirectCast(ee.VFrame.Child, System.Windows.Shapes.Path)
                pp.Data = ee.GetBoundGeometry(GetEditorParent)
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub Edittext_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' Only releases capture here; what the press meant is decided in IsMouseCapturedChanged
        ' when capture is lost.
        If e.ChangedButton = Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    Private Sub Edittext_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If DisableCapture Then Return

        Dim ee = GetEditorParent()
        ' Losing capture after a move clears VFrame. Without a move it counts as a click: Ctrl
        ' toggles this item in the selection, and a plain click makes it the only selected item.
        If Not CBool(e.NewValue) Then
            If Moved Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Else
                    Dim c11 = Mouse.GetPosition(GetEditorParent.Back)
                End If
                ee.VFrame.Child = Nothing
                Moved = False
            Else
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    GetEditorParent.Editor.Selection.ReverseItemSelection(Me)
                Else
                    GetEditorParent.Editor.Selection.SetSelection(Me)
                End If
            End If
            ee.Editor.Selection.RefreshSelection()
        End If
    End Sub

    Public Overrides Sub DisableMouse()
        IsHitTestVisible = False
        Opacity = 0.5
    End Sub

    Public Overrides Sub EnableMouse()
        IsHitTestVisible = True
        Opacity = 1
    End Sub

    ''' <summary>
    ''' Height is always taken from the document, so only width handles are offered.
    ''' </summary>
    Public Overrides Function CanChangeHeight() As Boolean
        Return False
    End Function

    Public Overrides Function CanChangeWidth() As Boolean
        Return True
    End Function

    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return True
    End Function

    Public Overrides Sub ParentTransformed()
        Dim t As Transform = TransformToVisual(GetEditorParent.Back)
        Dim d1 = t.Transform(New Point)

        ' The diagonal is measured between the transformed top-left and bottom-right corners. For
        ' example, a 10 by 10 item at unit scale gives about 14.1, which is under 20, so RTB is
        ' collapsed unless it is the only selected item.
        Dim d As Double = GetDistance(d1, t.Transform(New Point(ActualWidth, ActualHeight)))
        If d < 20 Then
            verySmall = True
        Else
            verySmall = False
        End If
        If IsSelected = SelectionState.OnlySelected Then verySmall = False
        RTB.Visibility = If(verySmall, Visibility.Collapsed, Windows.Visibility.Visible)
        UpdateRender()
    End Sub

    ''' <summary>
    ''' Forces the document visible and hides the placeholder for a capture.
    ''' ResetStateAfterImageCapture undoes this by recomputing both from the current state, so the
    ''' two are called as a pair.
    ''' </summary>
    Sub SetForImageCapture()
        EmptyText.Visibility = Visibility.Collapsed
        RTB.Visibility = Visibility.Visible
        UpdateLayout()
        RTB.UpdateLayout()
    End Sub

    Sub ResetStateAfterImageCapture()
        RefreshEmptyTextVisiblity()
        ParentTransformed()
    End Sub

    Sub UpdateRender()
        ' Returns early without an editor parent, while invisible, or at near-zero size, since
        ' TransformToVisual needs a connected visual and the bounds would be meaningless.
        If GetEditorParent() Is Nothing Then Return
        If Not IsVisible Then Return
        If ActualWidth <= 0.0001 OrElse ActualHeight <= 0.0001 Then Return
        Dim t As Transform = TransformToVisual(GetEditorParent.BackRenderer)
        Dim r As Rect = t.TransformBounds(New Rect(0, 0, ActualWidth, ActualHeight))
        ' Checks the item's bounds in BackRenderer coordinates against 96% of the renderer's size
        ' and against the renderer's visible rectangle.
        If r.Width < GetEditorParent.BackRenderer.ActualWidth * 0.96 AndAlso r.Height < GetEditorParent.BackRenderer.ActualHeight * 0.96 Then
            If r.IntersectsWith(New Rect(0, 0, GetEditorParent.BackRenderer.ActualWidth, GetEditorParent.BackRenderer.ActualHeight)) Then
            Else
            End If
        Else
        End If
    End Sub

    Friend _BackColor As Color = Color.FromArgb(0, 0, 0, 0)
    Public Property BackColor As Color
        Get
            Return _BackColor
        End Get
        Set(value As Color)
            ' Setting the same color does nothing, so no new brush is made.
            If _BackColor = value Then Return
            _BackColor = value
            Background = New SolidColorBrush(value)
        End Set
    End Property

    Friend _Editing As Boolean = False
    Public Property Editing As Boolean
        Get
            Return _Editing
        End Get
        Set(value As Boolean)
            If _Editing = value Then Return
            _Editing = value
            ' While editing the background is removed and RTB text is hidden. Leaving edit mode
            ' rebuilds the brush from _BackColor and shows the text again.
            If _Editing Then
                Background = Nothing
                RTB.SetHideText(True)
            Else
                Background = New SolidColorBrush(_BackColor)
                RTB.SetHideText(False)
            End If
            RefreshEmptyTextVisiblity()
            UpdateRender()
        End Set
    End Property

    Private Sub RTB_IsKeyboardFocusWithinChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles RTB.IsKeyboardFocusWithinChanged

    End Sub


    Private Sub EditText_SelectionStateChanged(sender As Object, e As System.EventArgs) Handles Me.SelectionStateChanged

    End Sub

    Private Sub RTB_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles RTB.IsVisibleChanged

    End Sub

    Private Sub EditText_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick

    End Sub

    Private Sub RTB_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles RTB.PreviewKeyDown

    End Sub

    Private Sub EditText_Transformed(sender As Object, e As System.EventArgs) Handles Me.Transformed
        UpdateRender()
    End Sub

    Public Overrides Function GetRuntimeData() As EditToRunData
        ' The custom data array holds the document data first and the back color second, and
        ' readers of EditToRunData rely on that order.
        Dim r As New EditToRunData(GetCenter(), GetSize(), GetScale(), GetRotation(), Nothing, Nothing, _
                                   New Object() {RTB.GetData, BackColor})
        r.EditFriends = Friends
        r.EditParentFriend = ParentFriend
        Return r
    End Function

    Public Overrides Function WriteEditData(s As Stream)
        ' The field order here (tag, name, scale, rotation, size, location, lock byte, back color,
        ' fill, stroke, document) must match ReadEditData exactly.
        FileIO.WriteString(s, "OBJ_EditText")
        FileIO.WriteString(s, Name)
        FileIO.WriteDouble(s, Scale)
        FileIO.WriteDouble(s, Rotation)
        FileIO.WriteSize(s, GetSize)
        FileIO.WritePoint(s, GetLocation)
        FileIO.WriteByte(s, Locked)
        FileIO.WriteColor(s, BackColor)
        FileIO.WriteEditBrushData(s, EditorFill)
        FileIO.WriteEditBrushData(s, EditorStroke)
        FileIO.WriteDocumentData(s, RTB.GetData)
    End Function

    Public Overrides Function ReadEditData(s As System.IO.Stream)
        ' A wrong leading tag throws before any field is changed; a stream that is cut off later
        ' leaves the item partly updated.
        If FileIO.ReadString(s) <> "OBJ_EditText" Then Throw New Exception("Error")

        Dim t As Integer = Environment.TickCount
        FileIO.ReadString(s) ' Name -- unused
        Scale = FileIO.ReadDouble(s)
        Rotation = FileIO.ReadDouble(s)
        SetSize(FileIO.ReadSize(s))
        Location = FileIO.ReadPoint(s)
        Locked = FileIO.ReadByte(s)
        BackColor = FileIO.ReadColor(s)
        EditorFill = FileIO.ReadEditBrushData(s)
        EditorStroke = FileIO.ReadEditBrushData(s)
        ' The document is loaded last and goes through SetRTBData, so the placeholder reflects the
        ' loaded text.
        SetRTBData(FileIO.ReadDocumentData(s))

        t = Environment.TickCount
        UpdateLayout()
        t = Environment.TickCount
    End Function

    Private Sub RTB_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles RTB.SizeChanged
        ' The item takes RTB's width and measured height, so the resulting SizeChanged pushes the
        ' same width back into RTB.
        Width = RTB.ActualWidth
        Height = RTB.GetHeight
        UpdateRender()
    End Sub

    Public Overrides Function Supports(value As Object) As Boolean

    End Function

    Public Overrides Function vGet(key As Object) As Object

    End Function

    Public Overrides Function vSet(key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object

    End Function
End Class
