' Draws a filled, stroked rectangle as an editor item and handles its selection, dragging, saving
' and property access. Refresh rebuilds a cached DrawingGroup whenever the fill, stroke, size or
' visibility changes, and OnRender replays it. MouseDown captures the mouse. The first real
' movement hands the drag to the editor selection's BeginMove. When capture ends without a move,
' the click is resolved into a selection change. State goes out and back in through two matching
' pairs: an object array (GetEditData/SetEditData) and a stream (WriteEditData/ReadEditData).
' Supports, vGet and vSet read dotted "Property..." keys by prefix.
Imports SmartPresenterSimple.Action
Imports SmartPresenterSimple.DataItem
Imports WPFControls
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input

Public Class EditRect
    Inherits EditItem

    ''' <summary>
    ''' Brush derived from EditorFill; Refresh draws with it and GetRuntimeData passes it on.
    ''' </summary>
    Friend FillBrush As Brush
    ''' <summary>
    ''' Stroke pen whose brush comes from EditorStroke; its Thickness sets how far Refresh insets
    ''' the rectangle and is changed through vSet.
    ''' </summary>
    Friend _Pen As New Pen

    ''' <summary>
    ''' Retained drawing: Refresh replaces its content and OnRender draws it by reference, so later
    ''' Refresh calls change what is shown.
    ''' </summary>
    Dim DG As New DrawingGroup

    Public Overrides Property EditorFill() As Object
        Get
            Return _EditorFill
        End Get
        Set(ByVal value As Object)
            _EditorFill = value
            ' The raw value is kept for saving, while a Brush is derived for drawing, and the
            ' rectangle is redrawn at once.
            FillBrush = BrushDataHelper.GetBrush(value)
            Refresh()
        End Set
    End Property

    Public Overrides Property EditorStroke() As Object
        Get
            Return _EditorStroke
        End Get
        Set(ByVal value As Object)
            _EditorStroke = value
            _Pen.Brush = BrushDataHelper.GetBrush(value)
            Refresh()
        End Set
    End Property
    Private Sub EditRect_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub
    Private Sub EditRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub
    Friend Sub Refresh()
        Dim g As DrawingContext = DG.Open
        Dim Offset As Double = _Pen.Thickness
        ' Insets by half the pen thickness so the centered stroke stays inside the element; width
        ' 100 with thickness 4 gives x=2, width 96, so the stroke spans 0 to 100. Math.Max keeps
        ' the size at zero when the element is thinner than the pen.
        g.DrawRectangle(FillBrush, _Pen, New Rect(Offset / 2, Offset / 2, Math.Max(0, Me.ActualWidth - Offset), Math.Max(0, Me.ActualHeight - Offset)))
        g.Close()
    End Sub
    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        drawingContext.DrawDrawing(DG)
    End Sub

    ''' <summary>
    ''' Moved chooses between the drag branch in MouseMove and the click-selection branch when
    ''' capture ends.
    ''' </summary>
    Friend PressLocation As Point
    Friend Moved As Boolean = False

    Private Sub EditRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            ' Press point in local coordinates; it detects movement and is the origin for drag
            ' deltas.
            p = e.GetPosition(Me)
            e.Handled = True
            PressLocation = Me.Location
            Moved = False
            ' Capture keeps move and up events coming after the pointer leaves the rectangle.
            Me.CaptureMouse()
        End If
    End Sub

    Private p As Point
    Private Sub EditRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If Not Moved AndAlso e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            ' Any change of position starts a drag; there is no distance threshold.
            If e.GetPosition(Me) <> p Then
                If Me.IsSelected <> SelectionState.NotSelected Then
                    'more times
                    Dim r As RR = GetEditorParent()
                    ' DisableCapture makes IsMouseCapturedChanged return early, so releasing
                    ' capture here is not treated as a click that reselects.
                    DisableCapture = True
                    Me.ReleaseMouseCapture()
                    r.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                Else
                    'first time
                    Dim r As RR = GetEditorParent()
                    DisableCapture = True
                    Me.ReleaseMouseCapture()
                    ' An unselected item is selected first, and layout is updated on it and the
                    ' selection visual so BeginMove works from current sizes.
                    r.Editor.Selection.SetSelection(Me)
                    Me.UpdateLayout()
                    r.Editor.Selection.VOnlySelect.UpdateLayout()
                    r.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                End If
            End If
        End If

        If Moved AndAlso e.LeftButton = MouseButtonState.Pressed AndAlso Me.IsMouseCaptured Then
            'movement
            Dim cp As Point = e.GetPosition(Me)
            Dim center As New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)
            ' The local delta goes through Math2D.GetPointAt with Rotation and is then multiplied
            ' by Scale; with Scale 2, a value of 10 after the rotation step moves Location by 20.
            Dim l As Point = cp - p
            l = Math2D.GetPointAt(New Point(0, 0), l, Me.Rotation, 1)
            l.X = l.X * Scale
            l.Y = l.Y * Scale
            Location = Location + CType(l, Vector)

            ' Both branches show a path from BeginInsert.GetVPath in r.VFrame, with the editor
            ' parent's bound geometry as its data.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim r As RR = GetEditorParent()
                Dim b As Shapes.Path = r.Editor.BeginInsert.GetVPath()
                r.VFrame.Child = b
                b.Data = r.GetBoundGeometry(GetEditorParent())
            Else
                'Create
                Dim r As RR = GetEditorParent()
                Dim cp2 As Point = Mouse.GetPosition(r.Back)
                r.VFrame.Child = r.Editor.BeginInsert.GetVPath()
                Dim pa As Shapes.Path = r.VFrame.Child
                pa.Data = r.GetBoundGeometry(GetEditorParent())
            End If


            e.Handled = True
        End If
    End Sub
    Private Sub EditRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = Windows.Input.MouseButton.Left AndAlso Me.IsMouseCaptured Then
            ' Releasing capture fires IsMouseCapturedChanged, which decides what the click did.
            Me.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub
    Friend DisableCapture As Boolean
    Private Sub EditRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If DisableCapture Then Exit Sub
        Dim r As RR = GetEditorParent()

        ' Only a loss of capture while visible is handled; gaining capture is ignored.
        If CType(e.NewValue, Boolean) = False AndAlso Me.IsVisible Then
            If Moved Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    'create
                Else

                    Dim cp2 As Point = Mouse.GetPosition(r.Back)

                    'edit
                End If
                ' Clears the drag preview path so it does not stay on screen after the drag.
                r.VFrame.Child = Nothing
                Moved = False
            Else
                'just select ifNo
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    ' Ctrl-click toggles this item in the selection; a plain click replaces the
                    ' selection with GetSelectableFriendOrItem.
                    GetEditorParent.Editor.Selection.ReverseItemSelection(Me)
                Else
                    GetEditorParent.Editor.Selection.SetSelection(GetSelectableFriendOrItem)
                End If
            End If
            r.Editor.Selection.RefreshSelection()
        End If
    End Sub

    ''' <summary>
    ''' Turns off hit testing so the rectangle ignores the mouse, then updates opacity through
    ''' RefreshOpacity.
    ''' </summary>
    Public Overrides Sub DisableMouse()
        Me.IsHitTestVisible = False
        RefreshOpacity()
    End Sub

    Public Overrides Sub EnableMouse()
        Me.IsHitTestVisible = True
        RefreshOpacity()
    End Sub
    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return True
    End Function
    Public Overrides Sub ParentTransformed()
    End Sub

    ''' <summary>
    ''' Expects a dictionary with a "Size" entry; only width and height are applied, and a missing
    ''' key throws.
    ''' </summary>
    Function SetData(ByVal data As Object) As Boolean
        Dim d As Dictionary(Of String, Object) = data
        Dim si As Size = d("Size")
        Me.Width = si.Width
        Me.Height = si.Height
        Return True
    End Function
    Public Overrides Function GetRuntimeData() As EditToRunData
        Dim loc As Point = GetCenter()
        Dim size As Size = GetSize()
        Dim sc As Double = GetScale()
        Dim ro As Double = GetRotation()
        ' The extra array holds the resolved fill brush and then the pen brush, not the raw editor
        ' values.
        Dim x As New EditToRunData(loc, size, sc, ro, Nothing, Nothing, New Object() {FillBrush, _Pen.Brush})
        x.EditFriends = Friends
        x.EditParentFriend = ParentFriend
        Return x
    End Function

    ''' <summary>
    ''' Array order is tag, name, scale, rotation, location, size, fill, stroke; SetEditData reads
    ''' the same indices.
    ''' </summary>
    Public Overrides Function GetEditData() As Object()
        Dim k As New List(Of Object)
        k.Add("OBJ_EditRect")
        k.Add(Me.Name)
        k.Add(Me.Scale)
        k.Add(Me.Rotation)
        k.Add(Me.GetLocation)
        k.Add(Me.GetSize)

        k.Add(Me.EditorFill)
        k.Add(Me.EditorStroke)
        Return k.ToArray
    End Function

    Public Overrides Function SetEditData(ByVal data() As Object) As Object
        ' Rejects arrays whose first element is not this type's tag.
        If (Not data(0) = "OBJ_EditRect") Then Throw New Exception("An error found!!")
        _Name = data(1)
        Me.SetScale(data(2))
        Me.SetRotation(data(3))
        Me.Location = data(4)
        Dim s As Size = data(5)
        Me.Width = s.Width
        Me.Height = s.Height
        ' Going through the properties rebuilds the brushes and redraws.
        Me.EditorFill = data(6)
        Me.EditorStroke = data(7)
    End Function

    ''' <summary>
    ''' Stream order is tag, name, scale, rotation, size, location, locked byte, fill, stroke;
    ''' ReadEditData must read in the same order.
    ''' </summary>
    Public Overrides Function WriteEditData(ByVal s As IO.Stream) As Object
        WriteString(s, "OBJ_EditRect")
        WriteString(s, Me.Name)

        WriteDouble(s, Me.Scale)
        WriteDouble(s, Me.Rotation)
        WriteSize(s, GetSize)
        WritePoint(s, GetLocation)
        WriteByte(s, Locked)
        WriteEditBrushData(s, Me.EditorFill)
        WriteEditBrushData(s, Me.EditorStroke)

    End Function
    Public Overrides Function ReadEditData(ByVal s As IO.Stream) As Object

        If Not ReadString(s) = "OBJ_EditRect" Then Throw New Exception("Error")
        Me.Name = ReadString(s)
        Me.Scale = ReadDouble(s)
        Me.Rotation = ReadDouble(s)
        Me.SetSize(ReadSize(s))
        Me.Location = ReadPoint(s)
        Me.Locked = ReadByte(s)
        Me.EditorFill = ReadEditBrushData(s)
        Me.EditorStroke = ReadEditBrushData(s)

    End Function


    ''' <summary>
    ''' Keys are prefix-matched after removing "Property" and dots. "Property.StrokeStyle.Thickness"
    ''' gives True, "Property.StrokeStyle.Dash" gives False, "Property.Stroke.Image" gives False,
    ''' and any unlisted property throws. StrokeStyle is tested before Stroke because "StrokeStyle"
    ''' also starts with "Stroke". A non-string key returns False.
    ''' </summary>
    Public Overrides Function Supports(ByVal key As Object) As Boolean
        If TypeOf key Is String Then
            Dim k As String = key

            'property
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart("."c)
                If k.Length = 0 Then Return True
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart("."c)
                    If k.Length = 0 Then Return True
                    If k.StartsWith("Thickness") Then Return True
                    Return False
                End If
                If k.StartsWith("Stroke") Then
                    k = k.Remove(0, "Stroke".Length)
                    k = k.TrimStart("."c)
                    If k.StartsWith("Image") Then Return False
                    Return True
                End If
                If k.StartsWith("Fill") Then
                    k = k.Remove(0, "Fill".Length)
                    Return True
                End If

                If k.StartsWith("Chart") Then Return False
                If k.StartsWith("Data") Then Return False
                Throw New Exception

            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart("."c)
                Return False
            Else
                Throw New Exception
            End If

        End If
    End Function

    ''' <summary>
    ''' Thickness returns the pen thickness, and the cap and path options return False. An unmatched
    ''' StrokeStyle subkey or a non-string key returns Nothing.
    ''' </summary>
    Public Overrides Function vGet(ByVal key As Object) As Object
        If TypeOf key Is String Then
            Dim k As String = key
            'property
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart("."c)

                If k.Length = 0 Then Throw New Exception

                'StrokeStyle
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart("."c)
                    If k.StartsWith("Thickness") Then
                        Return _Pen.Thickness

                    ElseIf k.StartsWith("StartCap-Size") Then

                        Return False

                    ElseIf k.StartsWith("EndCap-Size") Then
                        Return False
                    ElseIf k.StartsWith("ReversePath") Then
                        Return False
                    ElseIf k.StartsWith("IsClosePath") Then
                        Return False
                    End If

                ElseIf k.StartsWith("Stroke") Then
                    Return Me.EditorStroke
                ElseIf k.StartsWith("Fill") Then
                    Return Me.EditorFill

                ElseIf k.StartsWith("Chart") Then
                    Return False
                ElseIf k.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If

            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart("."c)
                Return False
            Else
                Throw New Exception
            End If

        End If
    End Function

    Public Overrides Function vSet(ByVal key As Object, ByVal value As Object, Optional ByVal changes As ChangeCollection = Nothing) As Object
        If TypeOf key Is String Then
            Dim k As String = key
            'property
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart("."c)

                If k.Length = 0 Then Throw New Exception

                'StrokeStyle
                If k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart("."c)
                    ' Keeps the center fixed and grows the size by the change in thickness, so the
                    ' inner area stays the same: 100x60 at thickness 2 set to 6 becomes 104x64,
                    ' and the inset rectangle stays 98x58.
                    If k.StartsWith("Thickness") Then
                        Dim cp As Point = GetCenter()
                        Dim z As Size = GetSize()
                        Dim ot As Double = _Pen.Thickness
                        Dim nt As Double = value
                        Dim s As New Size(z.Width - ot + nt, z.Height - ot + nt)
                        Me.SetSize(s)
                        Me.Location = New Point(cp.X - s.Width / 2, cp.Y - s.Height / 2)
                        _Pen.Thickness = value
                        Refresh()
                    ElseIf k.StartsWith("StartCap-Size") Then

                    ElseIf k.StartsWith("EndCap-Size") Then

                    Else
                        ' Any other StrokeStyle subkey throws; the cap-size keys are accepted but
                        ' do nothing.
                        Throw New Exception
                    End If

                ElseIf k.StartsWith("Stroke") Then
                    Me.EditorStroke = value

                ElseIf k.StartsWith("Fill") Then
                    Me.EditorFill = value

                ElseIf k.StartsWith("Chart") Then
                    Throw New Exception
                ElseIf k.StartsWith("Data") Then
                    Throw New Exception
                Else
                    Throw New Exception
                End If

            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart("."c)
                ' Action keys are accepted and ignored.
                Return False
            Else
                Throw New Exception
            End If
        Else
            ' Non-string keys throw here, unlike Supports, which returns False for them.
            Throw New Exception
        End If
    End Function

End Class
