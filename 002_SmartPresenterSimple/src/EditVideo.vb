' An editor item that shows a video as a still preview image inside an outlined rectangle, and
' keeps the video's path alongside it. Refresh rebuilds a cached DrawingGroup whenever the size,
' visibility or stroke changes, and OnRender draws that group. The item's state travels along
' three routes: object arrays (GetEditData/SetEditData), a binary stream whose field order must
' match on both sides (GetEditByteData/ReadEditData), and an EditToRunData snapshot from
' GetRuntimeData. Mouse handlers turn a left press-and-drag into selecting and moving through the
' editor parent. Supports, vGet and vSet answer dotted string keys such as
' "Property.StrokeStyle.Thickness", and vSet can record undo data in a ChangeCollection.
Imports WPFControls.Math2D
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Public Class EditVideo
    Inherits EditItem

    ''' <summary>
    ''' The path of the video. It is only stored and serialized here; drawing uses _VideoImage.
    ''' Export mode may rewrite it as it is written out.
    ''' </summary>
    Friend _Uri As String
    ''' <summary>
    ''' Preview bitmap painted as the rectangle's fill. It may be Nothing, and the binary format
    ''' stores a presence flag before it.
    ''' </summary>
    Friend _VideoImage As BitmapSource
    ''' <summary>
    ''' Outline pen. Its brush follows EditorStroke, and its thickness is persisted and can be
    ''' changed through vSet.
    ''' </summary>
    Friend _Pen As New Pen

    ''' <summary>
    ''' Retained drawing that Refresh rewrites and OnRender draws. OnRender always draws this same
    ''' DrawingGroup object, so reopening it in Refresh changes what is shown.
    ''' </summary>
    Dim DG As New DrawingGroup
    Public Property Uri As String
        Get
            Return _Uri
        End Get
        Set(value As String)
            _Uri = value
        End Set
    End Property
    ''' <summary>
    ''' The setter does not call Refresh, so a new image appears only on the next size, visibility
    ''' or stroke change, or through SetData.
    ''' </summary>
    Public Property VideoImage As BitmapSource
        Get
            Return _VideoImage
        End Get
        Set(value As BitmapSource)
            _VideoImage = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the raw brush data and converts it into _Pen.Brush through BrushDataHelper, then
    ''' redraws. SetEditData and ReadEditData assign through this setter, which keeps the pen brush
    ''' in step with the stored data.
    ''' </summary>
    Public Overrides Property EditorStroke As Object
        Get
            Return _EditorStroke
        End Get
        Set(value As Object)
            _EditorStroke = value
            _Pen.Brush = BrushDataHelper.GetBrush(value)
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Turns _EditorStroke into a new Brush according to its runtime type. A Color becomes a
    ''' SolidColorBrush, and linear or radial data build their own brush. Image data becomes an
    ''' ImageBrush of the edited image, with Opacity scaled from 0–100 down to 0–1, so 40 gives 0.4.
    ''' Nothing or any other type gives Nothing.
    ''' </summary>
    Friend Function GetStrokeBrush() As Brush
        If _EditorStroke Is Nothing Then
            Return Nothing
        ElseIf TypeOf _EditorStroke Is Color Then
            Return New SolidColorBrush(_EditorStroke)
        ElseIf TypeOf _EditorStroke Is LinearBrushData Then
            Dim v As LinearBrushData
            v = _EditorStroke
            Return v.GetBrush()
        ElseIf TypeOf _EditorStroke Is RadialBrushData Then
            Dim v As RadialBrushData
            v = _EditorStroke
            Return v.GetBrush()
        ElseIf TypeOf _EditorStroke Is ImageBrushData Then
            Dim v As ImageBrushData
            v = _EditorStroke
            Dim r As New ImageBrush(v.GetEditedImage)

            Dim ibd As ImageBrushData
            ibd = _EditorStroke
            r.Opacity = ibd.Opacity / 100
            Return r
        Else
            Return Nothing
        End If
    End Function

    Public Sub New()

    End Sub

    Private Sub EditRect_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub

    ''' <summary>
    ''' The rectangle is sized from ActualWidth and ActualHeight, so it must be redrawn on every
    ''' size change.
    ''' </summary>
    Private Sub EditRect_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub
    ''' <summary>
    ''' Replaces DG's content with one rectangle filled by the video image and outlined by _Pen. The
    ''' rectangle is inset by half the pen thickness on every side, so the stroke, which is centred
    ''' on the edge, stays inside the element. For example, thickness 4 on a 100×60 element gives
    ''' Rect(2, 2, 96, 56). Math.Max keeps the size non-negative when the pen is thicker than the
    ''' element.
    ''' </summary>
    Friend Sub Refresh()
        With DG.Open

            ' Despite its name, this holds the full thickness; the halving happens in the Rect
            ' arguments.
            Dim HalfWidth As Double = _Pen.Thickness
            .DrawRectangle(New ImageBrush(_VideoImage), _Pen, New Rect(HalfWidth / 2, HalfWidth / 2, Math.Max(0, Me.ActualWidth - HalfWidth), Math.Max(0, Me.ActualHeight - HalfWidth)))

            ' Closing the context commits the new content into DG.
            .Close()
        End With
    End Sub
    ''' <summary>
    ''' The base content is drawn first, so the video rectangle lies on top of it.
    ''' </summary>
    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)

        drawingContext.DrawDrawing(DG)
    End Sub

    ''' <summary>
    ''' Expects a Dictionary with the keys "Image" (a BitmapSource), "Uri" (a String) and "Size" (a
    ''' Size). A missing key or a wrong type throws; otherwise the method returns True. Width and
    ''' Height are set explicitly from the given size.
    ''' </summary>
    Public Function SetData(data As Object) As Boolean
        With CType(data, Dictionary(Of String, Object))
            _VideoImage = .Item("Image")
            _Uri = .Item("Uri")
            With CType(.Item("Size"), Size)
                Me.Width = .Width
                Me.Height = .Height
            End With

            Refresh()
            Return True
        End With
    End Function
    ''' <summary>
    ''' Packs the geometry, the pen, the image and the Uri, plus the friend links, into the runtime
    ''' object.
    ''' </summary>
    Public Overrides Function GetRuntimeData() As EditToRunData
        Dim rd As New EditToRunData(GetCenter, GetSize, GetScale, GetRotation, Nothing, Nothing, _Pen, VideoImage, Uri)
        rd.EditFriends = Friends
        rd.EditParentFriend = ParentFriend
        Return rd
    End Function

#Region "Edit Write/Read"
    ''' <summary>
    ''' A flat array with the type tag at index 0. Its order must match the indices SetEditData
    ''' reads: name 1, scale 2, rotation 3, location 4, size 5, fill 6, stroke 7, thickness 8, uri
    ''' 9, image 10.
    ''' </summary>
    Public Overrides Function GetEditData() As Object()
        Dim L As New List(Of Object)
        L.Add("OBJ_EditVideo")
        L.Add(Name)
        L.Add(Scale)
        L.Add(Rotation)
        L.Add(GetLocation)
        L.Add(GetSize)
        L.Add(EditorFill)
        L.Add(EditorStroke)
        L.Add(_Pen.Thickness)
        L.Add(Uri)
        L.Add(VideoImage)

        Return L.ToArray
    End Function
    ''' <summary>
    ''' Reads the array by index, and throws if the tag differs. _Name, _Uri and _VideoImage are set
    ''' directly, while EditorStroke goes through its setter so the pen brush gets updated.
    ''' </summary>
    Public Overrides Function SetEditData(data() As Object) As Object
        If Not data(0) = "OBJ_EditVideo" Then Throw New Exception("An error found!!")
        _Name = data(1)
        SetScale(data(2))
        SetRotation(data(3))
        Me.Location = data(4)
        Me.Width = CType(data(5), Size).Width
        Me.Height = CType(data(5), Size).Height
        EditorFill = data(6)
        EditorStroke = data(7)
        _Pen.Thickness = data(8)
        _Uri = data(9)
        _VideoImage = data(10)
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes export False, so the Uri is written exactly as stored.
    ''' </summary>
    Public Overrides Function WriteEditData(s As System.IO.Stream) As Object
        Return GetEditByteData(s, False, 0)
    End Function
    ''' <summary>
    ''' Binary layout in order: tag, name, scale, rotation, size, location, locked byte, fill,
    ''' stroke, thickness, a bool flag, the bitmap only when the flag is True, and finally the Uri.
    ''' Here size comes before location, unlike in GetEditData. ReadEditData must read the same
    ''' sequence. No value is assigned to the result, so it returns Nothing.
    ''' </summary>
    Public Function GetEditByteData(s As System.IO.Stream, export As Boolean, mediaindex As Integer)
        WriteString(s, "OBJ_EditVideo")
        WriteString(s, Name)
        WriteDouble(s, Scale)
        WriteDouble(s, Rotation)
        WriteSize(s, GetSize)
        WritePoint(s, GetLocation)
        WriteByte(s, Locked)
        WriteEditBrushData(s, EditorFill)
        WriteEditBrushData(s, EditorStroke)
        WriteDouble(s, _Pen.Thickness)
        If VideoImage Is Nothing Then
            WriteBool(s, False)
        Else
            WriteBool(s, True)
            WriteBitmap(s, _VideoImage)
        End If

        ' In export mode, the path of an existing file is replaced by a relative name built from
        ' the media index and the original extension. For example, index 3 with "C:\v\clip.mp4"
        ' gives "media\3.mp4". Paths that are not existing files are kept as they are, and any
        ' exception from the check leaves the original Uri. This method writes only the name.
        Dim OutUri As String = Me.Uri
        If export Then
            Try
                If System.IO.File.Exists(Me.Uri) Then
                    OutUri = "media\" & mediaindex & System.IO.Path.GetExtension(Me.Uri)
                End If
            Catch ex As Exception

            End Try
        End If
        WriteString(s, OutUri)
    End Function

    ''' <summary>
    ''' Mirrors the field order of GetEditByteData and throws on a wrong tag. Name, Scale, Rotation,
    ''' Location, Locked and the brushes are assigned through their properties.
    ''' </summary>
    Public Overrides Function ReadEditData(s As System.IO.Stream) As Object
        If ReadString(s) <> "OBJ_EditVideo" Then Throw New Exception("Error")
        Name = ReadString(s)
        Scale = ReadDouble(s)
        Rotation = ReadDouble(s)
        SetSize(ReadSize(s))
        Location = ReadPoint(s)
        Locked = ReadByte(s)
        EditorFill = ReadEditBrushData(s)
        EditorStroke = ReadEditBrushData(s)
        _Pen.Thickness = ReadDouble(s)

        ' The flag says whether a bitmap block follows. When it is False, nothing is read and
        ' _VideoImage keeps its previous value.
        Dim b As Boolean = ReadBool(s)
        If b = False Then

        ElseIf b = True Then
            _VideoImage = ReadBitmap(s)

        End If

        _Uri = ReadString(s)

        Return Nothing
    End Function


#End Region
    ''' <summary>
    ''' Press point in element coordinates, used as the origin of drag deltas. PressLocation saves
    ''' Location at the press, and Moved marks that this press has become a drag of this item.
    ''' </summary>
    Dim p As Point
    Friend PressLocation As Point
    Friend Moved As Boolean = False
    ''' <summary>
    ''' On a left press, this records the press point, marks the event handled and captures the
    ''' mouse, so later move and up events reach this item even outside its bounds.
    ''' </summary>
    Private Sub EditRect_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown

        Dim ee As MouseButtonEventArgs = e
        If ee.ChangedButton = Input.MouseButton.Left Then

            p = ee.GetPosition(Me)
            ee.Handled = True
            PressLocation = Location
            Moved = False
            CaptureMouse()
        End If
    End Sub

    ''' <summary>
    ''' First phase, which runs once the pointer leaves the press point while the mouse is captured.
    ''' DisableCapture is raised around ReleaseMouseCapture, so the capture handler does not treat
    ''' the release as a click. An already selected item hands the drag to Selection.BeginMove. An
    ''' unselected item is selected first: Ctrl adds it to the selection, otherwise it replaces the
    ''' selection. Layouts are then updated so the selection visuals have current bounds before
    ''' BeginMove, and Moved becomes True.
    ''' </summary>
    Private Sub EditRect_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove

        Dim ee As MouseEventArgs = e
        If (Not Moved) AndAlso ee.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            If ee.GetPosition(Me) <> p Then
                If IsSelected <> SelectionState.NotSelected Then
                    Dim p As RR = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    p.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                Else
                    Dim p As RR = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    If Utility.IsCtrlPressed() Then
                        p.Editor.Selection.Add(Me)
                    Else
                        p.Editor.Selection.SetSelection(Me)
                    End If
                    UpdateLayout()
                    p.Editor.Selection.VOnlySelect.UpdateLayout()
                    p.Editor.Selection.BeginMove()
                    DisableCapture = False

                    Moved = True
                End If
            End If
        End If

        ' Second phase, which moves the item directly. The local mouse delta is passed through
        ' GetPointAt with the item's Rotation and then multiplied by Scale. At that last step, a
        ' delta of (5,-3) with Scale 2 becomes (10,-6), which is added to Location.
        If Moved AndAlso ee.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            Dim p1 As Point = ee.GetPosition(Me)
            Dim Center As New Point(ActualWidth / 2, ActualHeight / 2)
            Dim Diff As Point = p1 - p
            Dim P0 As New Point(0, 0)

            Diff = GetPointAt(P0, Diff, Rotation, 1)
            Diff.X *= Scale   'we are sure that scaling is same on Width and Height
            Diff.Y *= Scale

            Location += Diff
            ' Both branches put the path from BeginInsert.GetVPath into VFrame and give it
            ' GetBoundGeometry of the editor parent, as drag feedback.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim D As RR = GetEditorParent()
                Dim VP As Path = D.Editor.BeginInsert.GetVPath
                D.VFrame.Child = VP
                VP.Data = D.GetBoundGeometry(GetEditorParent)
            Else
                Dim D As RR = GetEditorParent()
                Dim MousePos As Point = Mouse.GetPosition(D.Back)
                D.VFrame.Child = D.Editor.BeginInsert.GetVPath
                CType(D.VFrame.Child, Path).Data = D.GetBoundGeometry(GetEditorParent)
            End If
            ee.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Releasing capture here fires IsMouseCapturedChanged, which finishes the click or the drag.
    ''' </summary>
    Private Sub EditRect_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp

        Dim ee As MouseButtonEventArgs = e
        If ee.ChangedButton = Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            ee.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Set around internal ReleaseMouseCapture calls so that the capture-change handler ignores
    ''' them.
    ''' </summary>
    Friend DisableCapture As Boolean
    ''' <summary>
    ''' Acts only when capture is lost. After a drag, it clears the VFrame feedback and resets
    ''' Moved. Without a drag, the press counts as a click: Ctrl toggles this item in the selection,
    ''' otherwise it becomes the only selection. In both cases the selection is refreshed
    ''' afterwards.
    ''' </summary>
    Private Sub EditRect_IsMouseCapturedChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        If DisableCapture Then Exit Sub
        Dim EP As RR = GetEditorParent()
        If Not CBool(e.NewValue) Then
            If Moved Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Else
                    Dim D As RR = GetEditorParent()
                    Dim MousePos As Point = Mouse.GetPosition(D.Back)
                End If
                EP.VFrame.Child = Nothing
                Moved = False
            Else
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    GetEditorParent().Editor.Selection.ReverseItemSelection(Me)
                Else
                    GetEditorParent().Editor.Selection.SetSelection(Me)
                End If
            End If
            EP.Editor.Selection.RefreshSelection()
        End If
    End Sub

    ''' <summary>
    ''' With hit testing off, clicks pass through the item; RefreshOpacity then updates how it
    ''' looks.
    ''' </summary>
    Public Overrides Sub DisableMouse()
        IsHitTestVisible = False
        RefreshOpacity()
    End Sub

    Public Overrides Sub EnableMouse()
        IsHitTestVisible = True
        RefreshOpacity()
    End Sub

    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return True
    End Function
    '------ Parent ---------
    Public Overrides Sub ParentTransformed()
    End Sub

    ''' <summary>
    ''' The rectangle has no caps, so only the pen thickness is passed on.
    ''' </summary>
    Friend Function CalculateStrokeOuts() As Double
        Return CalculateStrokeOuts(CapType.None, 0, CapType.None, 0, _Pen.Thickness)
    End Function
    ''' <summary>
    ''' Clamps both cap sizes to the range 0.5–1.5, doubles each cap extent and multiplies it by the
    ''' thickness. A zero result becomes 0.5. The largest of the two cap values and the thickness is
    ''' returned. If both extents are 0, thickness 4 gives 4 and thickness 0.2 gives 0.5.
    ''' </summary>
    Friend Shared Function CalculateStrokeOuts(sc As CapType, scs As Double, ec As CapType, ecs As Double, th As Double) As Double
        scs = Math.Min(Math.Max(0.5, scs), 1.5)
        ecs = Math.Min(Math.Max(0.5, ecs), 1.5)
        scs = GetCapExtent(sc, scs) * 2
        ecs = GetCapExtent(ec, ecs) * 2


        scs = scs * th
        ecs = ecs * th
        If scs = 0 Then scs = 0.5
        If ecs = 0 Then ecs = 0.5
        Return Math.Max(Math.Max(scs, ecs), th)
    End Function
    ''' <summary>
    ''' Returns the diagonal of the cap metrics: the hypotenuse of SideLength and the larger of
    ''' OutLength and InLength. For example, side 3, out 4 and in 2 give 5.
    ''' </summary>
    Friend Shared Function GetCapExtent(_cap As CapType, _size As Double) As Double
        Dim metrics As CapMetrics = CapsManager.GetCapMetrics(_cap, _size)
        Dim inOut As Double = Math.Max(metrics.OutLength, metrics.InLength)
        Return Math.Sqrt(metrics.SideLength * metrics.SideLength + inOut * inOut)
    End Function
#Region "vGet / vSet"
    ''' <summary>
    ''' Keys after "Property" or "Action" may or may not have a dot, because of TrimStart.
    ''' Stroke-style thickness and non-image stroke brushes are supported; caps, closed path, fill,
    ''' chart, data and ReversePath are not. "StrokeStyle" must be tested before "Stroke", since it
    ''' also starts with "Stroke". Unknown Property subkeys and unknown prefixes throw. Unmatched
    ''' sub-branches and non-string keys return the Boolean default, False.
    ''' </summary>
    Public Overrides Function Supports(key As Object) As Boolean
        If TypeOf key Is String Then
            Dim k As String = CStr(key)
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart(CChar("."))
                If k.Length = 0 Then
                    Return True 'Property
                ElseIf k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart(CChar("."))
                    If k.Length = 0 Then
                        Return True 'PropertySTroke
                    ElseIf k.StartsWith("Thickness") Then
                        Return True 'PropertyStroke.Thickness
                    ElseIf k.StartsWith("StartCap") Then
                        Return False 'PropertyStroke.Start
                    ElseIf k.StartsWith("EndCap") Then
                        Return False 'PropertySTroke.EndCap
                    ElseIf k.StartsWith("IsClosedPath") Then
                        Return False 'PropertyStroke.CLosedPath
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    k = k.Remove(0, "Stroke".Length)
                    k = k.TrimStart(CChar("."))
                    If k.StartsWith("Image") Then
                        Return False 'Property.Stroke.Image
                    Else
                        Return True  'Property.Stroke......
                    End If
                ElseIf k.StartsWith("Fill") Then
                    Return False 'Property.Fill
                ElseIf k.StartsWith("Chart") Then
                    Return False 'Property.Chart
                ElseIf k.StartsWith("Data") Then
                    Return False ' Property.Data
                Else
                    Throw New Exception()
                End If
            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart(CChar("."))
                If k.StartsWith("ReversePath") Then
                    Return False 'Action.ReversePath
                End If
            Else
                Throw New Exception()
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the pen thickness for StrokeStyle.Thickness, the raw EditorStroke for Stroke,
    ''' Nothing for Fill, and False for Chart, Data and any Action key. A bare "Property", the cap
    ''' keys and the closed-path key throw.
    ''' </summary>
    Public Overrides Function vGet(key As Object) As Object
        If TypeOf key Is String Then
            Dim k As String = CStr(key)
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart(CChar("."))
                If k.Length = 0 Then
                    Throw New Exception()
                ElseIf k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart(CChar("."))
                    If k.StartsWith("Thickness") Then
                        Return _Pen.Thickness
                    ElseIf k.StartsWith("StartCapSize") Then
                        Throw New Exception
                    ElseIf k.StartsWith("EndCapSize") Then
                        Throw New Exception
                    ElseIf k.StartsWith("StartCap") Then
                        Throw New Exception
                    ElseIf k.StartsWith("EndCap") Then
                        Throw New Exception
                    ElseIf k.StartsWith("IsClosePath") Then
                        Throw New Exception
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    Return EditorStroke
                ElseIf k.StartsWith("Fill") Then
                    Return Nothing
                ElseIf k.StartsWith("Chart") Then
                    Return False
                ElseIf k.StartsWith("Data") Then
                    Return False
                Else
                    Throw New Exception
                End If
            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart(CChar("."))
                Return False
            Else
                Throw New Exception()
            End If
        End If
    End Function
    ''' <summary>
    ''' When changes is given, the old size, location, thickness and stroke are captured, and the
    ''' new values start equal to them. Fields the key does not touch therefore record identical old
    ''' and new values in the single "ShapevSet" change.
    ''' </summary>
    Public Overrides Function vSet(key As Object, value As Object, Optional ByVal changes As ChangeCollection = Nothing) As Object
        Dim oSize, nSize, oLocation, nLocation, oPenThickness, nPenThickness, oStroke, nStroke
        If changes IsNot Nothing Then
            oSize = GetSize()
            oLocation = GetLocation()
            oPenThickness = _Pen.Thickness
            oStroke = EditorStroke

            nSize = oSize
            nLocation = oLocation
            nPenThickness = oPenThickness
            nStroke = oStroke
        End If
        If TypeOf key Is String Then
            Dim k As String = CStr(key)
            If k.StartsWith("Property") Then
                k = k.Remove(0, "Property".Length)
                k = k.TrimStart(CChar("."))
                If k.Length = 0 Then
                    Throw New Exception()
                ElseIf k.StartsWith("StrokeStyle") Then
                    k = k.Remove(0, "StrokeStyle".Length)
                    k = k.TrimStart(CChar("."))
                    ' Keeps the centre fixed and grows the outer size by the difference between
                    ' the new and old stroke outs. If CalculateStrokeOuts returns the thickness
                    ' itself, going from 2 to 6 turns 100×60 into 104×64 and moves Location by
                    ' (-2,-2).
                    If k.StartsWith("Thickness") Then
                        Dim c As Point = GetCenter()
                        Dim s As Size = GetSize()
                        Dim oos As Double = CalculateStrokeOuts()
                        Dim nos As Double = CalculateStrokeOuts(CapType.None, 0, CapType.None, 0, CDbl(value))
                        nSize = New Size(Math.Max(0, s.Width - oos + nos), Math.Max(0, s.Height - oos + nos))
                        nLocation = New Point(c.X - nSize.Width / 2, c.Y - nSize.Height / 2)
                        nPenThickness = value
                        SetSize(nSize)
                        Location = nLocation
                        _Pen.Thickness = CDbl(nPenThickness)
                        Refresh()
                    Else
                        Throw New Exception
                    End If
                ElseIf k.StartsWith("Stroke") Then
                    ' Goes through the EditorStroke setter, so the pen brush and the drawing are
                    ' updated too.
                    nStroke = value
                    EditorStroke = nStroke
                ElseIf k.StartsWith("Chart") Then
                    Throw New Exception()
                ElseIf k.StartsWith("Data") Then
                    Throw New Exception
                Else
                    Throw New Exception
                End If
            ElseIf k.StartsWith("Action") Then
                k = k.Remove(0, "Action".Length)
                k = k.TrimStart(CChar("."))
                If k.StartsWith("ReversePath") Then
                End If
            Else
                Throw New Exception()
            End If
        Else
            Throw New Exception()
        End If

        ' The change is recorded only after the key has been applied; a key that throws leaves
        ' changes untouched.
        If changes IsNot Nothing Then
            changes.Add(New EditorChange(GetEditorParent().Editor, _
                               "Action", "ShapevSet", _
                               "Item", Me, _
                               "oSize", oSize, _
                               "oLocation", oLocation, _
                               "oPenThickness", oPenThickness, _
                               "oStroke", oStroke, _
                               "nSize", nSize, _
                               "nLocation", nLocation, _
                               "nPenThickness", nPenThickness, _
                               "nStroke", nStroke))
        End If
        Return Nothing
    End Function
#End Region
End Class
