' Two editor parts live here. ContainerFrame is a Grid that shows one child at a time: the others
' stay in the grid but are collapsed, and an EditAssociation child's Association element is shown
' or hidden with it in a second grid. EditInvesible is an editor item drawn as a thin dark-blue
' outline, with wider transparent strips along the same edges. Refresh rescales both sets so their
' thickness follows the item and editor scale but never exceeds the item's size. Its mouse
' handlers share the fields p, Moved and DisableCapture: MouseDown captures, the first MouseMove
' selects and hands off to the selection's move, and the loss of capture finishes a click or drag.
' Its state is saved and loaded either as an object array or as a stream, each tagged
' "OBJ_EditInv".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports WPFControls

''' <summary>
''' Single-visible-child host; the editor item's code uses a ContainerFrame as VFrame to show its
''' insert preview path.
''' </summary>
Public Class ContainerFrame
    Inherits Grid
    ''' <summary>
    ''' Backing field for Child; it may be Nothing, and then every child in the grid is collapsed.
    ''' </summary>
    Friend _Child As FrameworkElement
    ''' <summary>
    ''' Separate grid that receives each EditAssociation's Association element; when it is Nothing,
    ''' Associations are neither added nor shown or hidden.
    ''' </summary>
    Friend _AssociationGrid As Grid
    Public Property Child As FrameworkElement
        Get
            Return Me._Child
        End Get
        Set(value As FrameworkElement)
            _Child = value
            If _Child IsNot Nothing Then
                ' The Contains check adds each element only once, because WPF refuses to add an
                ' element that already has a parent. Later assignments of the same element only
                ' change its visibility.
                If Me.Children.Contains(_Child) = False Then
                    Me.Children.Add(_Child)
                    ' The Association is added only on the element's first assignment, so
                    ' AssociationGrid must be set before that. If it is not, the Association never
                    ' reaches that grid.
                    If TypeOf _Child Is EditAssociation AndAlso DirectCast(_Child, EditAssociation).Association IsNot Nothing AndAlso _AssociationGrid IsNot Nothing Then
                        _AssociationGrid.Children.Add(DirectCast(_Child, EditAssociation).Association)
                    End If
                End If
                _Child.Visibility = Windows.Visibility.Visible
                If TypeOf _Child Is EditAssociation AndAlso DirectCast(_Child, EditAssociation).Association IsNot Nothing AndAlso _AssociationGrid IsNot Nothing Then
                    DirectCast(_Child, EditAssociation).Association.Visibility = Windows.Visibility.Visible
                End If
            End If
            ' This runs even when value is Nothing. ReferenceEquals(Nothing, child) is false for
            ' every child, so assigning Nothing collapses everything.
            RemoveOthers(_Child)
        End Set
    End Property
    ''' <summary>
    ''' Despite the name, no element is removed: each child other than elem is only collapsed,
    ''' together with its Association when AssociationGrid is set.
    ''' </summary>
    Public Sub RemoveOthers(ByVal elem As FrameworkElement)
        For index = 0 To Me.Children.Count - 1
            If ReferenceEquals(elem, Me.Children(index)) Then

            Else
                Me.Children(index).Visibility = Windows.Visibility.Collapsed
                If TypeOf Me.Children(index) Is EditAssociation AndAlso DirectCast(Me.Children(index), EditAssociation).Association IsNot Nothing AndAlso _AssociationGrid IsNot Nothing Then
                    DirectCast(Me.Children(index), EditAssociation).Association.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        Next
    End Sub
    Public Property AssociationGrid As Grid
        Get
            Return Me._AssociationGrid
        End Get
        Set(value As Grid)
            Me._AssociationGrid = value
        End Set
    End Property
End Class

Public Class EditInvesible
    Inherits EditItem
    ''' <summary>
    ''' top, bottom, left and right form the 1-unit visible outline; the v-prefixed rectangles are 5
    ''' units wide along the same edges.
    ''' </summary>
    Private top As New Shapes.Rectangle
    Private bottom As New Shapes.Rectangle
    Private left As New Shapes.Rectangle
    Private right As New Shapes.Rectangle
    ''' <summary>
    ''' The v strips use a Transparent fill, which WPF still hit-tests, so they widen the area along
    ''' each edge that receives mouse events without drawing anything.
    ''' </summary>
    Private vtop As New Shapes.Rectangle
    Private vbottom As New Shapes.Rectangle
    Private vleft As New Shapes.Rectangle
    Private vright As New Shapes.Rectangle
    ''' <summary>
    ''' Location at the time of the last left press; MouseDown sets it.
    ''' </summary>
    Friend PressLocation As Point
    ''' <summary>
    ''' True once a drag of this item itself has started; cleared when capture is lost.
    ''' </summary>
    Friend Moved As Boolean = False
    ''' <summary>
    ''' Press point in this item's own coordinates; MouseMove measures each drag step from it.
    ''' </summary>
    Private p As Point
    ''' <summary>
    ''' Set while MouseMove releases capture itself, so IsMouseCapturedChanged skips its click and
    ''' drag handling for that release.
    ''' </summary>
    Friend DisableCapture As Boolean
    Public Sub New()
        Dim grid As New Grid
        Me.Content = grid
        grid.Children.Add(top)
        grid.Children.Add(bottom)
        grid.Children.Add(left)
        grid.Children.Add(right)
        grid.Children.Add(Me.vtop)
        grid.Children.Add(Me.vbottom)
        grid.Children.Add(Me.vleft)
        grid.Children.Add(Me.vright)

        top.Fill = Brushes.DarkBlue
        top.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        top.VerticalAlignment = Windows.VerticalAlignment.Top
        top.Height = 1
        ' The transform origin is the edge the line sits on: (0,0) for top and left, (0,1) for
        ' bottom, (1,0) for right. A ScaleY or ScaleX below 1 therefore thins the line toward the
        ' border instead of pulling it inward.
        top.RenderTransformOrigin = New Point(0, 0)
        top.RenderTransform = New ScaleTransform()


        vtop.Fill = Brushes.Transparent
        vtop.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        vtop.VerticalAlignment = Windows.VerticalAlignment.Top
        vtop.Height = 5
        vtop.RenderTransformOrigin = New Point(0, 0)
        vtop.RenderTransform = New ScaleTransform()

        bottom.Fill = Brushes.DarkBlue
        bottom.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        bottom.VerticalAlignment = Windows.VerticalAlignment.Bottom
        bottom.Height = 1
        bottom.RenderTransformOrigin = New Point(0, 1)
        bottom.RenderTransform = New ScaleTransform()

        vbottom.Fill = Brushes.Transparent
        vbottom.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        vbottom.VerticalAlignment = Windows.VerticalAlignment.Bottom
        vbottom.Height = 5
        vbottom.RenderTransformOrigin = New Point(0, 1)
        vbottom.RenderTransform = New ScaleTransform()

        left.Fill = Brushes.DarkBlue
        left.HorizontalAlignment = Windows.HorizontalAlignment.Left
        left.VerticalAlignment = Windows.VerticalAlignment.Stretch
        left.Width = 1
        left.RenderTransformOrigin = New Point(0, 0)
        left.RenderTransform = New ScaleTransform()

        vleft.Fill = Brushes.Transparent
        vleft.HorizontalAlignment = Windows.HorizontalAlignment.Left
        vleft.VerticalAlignment = Windows.VerticalAlignment.Stretch
        vleft.Width = 5
        vleft.RenderTransformOrigin = New Point(0, 0)
        vleft.RenderTransform = New ScaleTransform()

        right.Fill = Brushes.DarkBlue
        right.HorizontalAlignment = Windows.HorizontalAlignment.Right
        right.VerticalAlignment = Windows.VerticalAlignment.Stretch
        right.Width = 1
        right.RenderTransformOrigin = New Point(1, 0)
        right.RenderTransform = New ScaleTransform()

        vright.Fill = Brushes.Transparent
        vright.HorizontalAlignment = Windows.HorizontalAlignment.Right
        vright.VerticalAlignment = Windows.VerticalAlignment.Stretch
        vright.Width = 5
        vright.RenderTransformOrigin = New Point(1, 0)
        vright.RenderTransform = New ScaleTransform()
    End Sub
    Protected Friend Overrides Function CanShowOnlySelectionRect() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Mouse enable and disable only toggle hit testing; RefreshOpacity is then called for any
    ''' visual change that goes with it.
    ''' </summary>
    Public Overrides Sub DisableMouse()
        IsHitTestVisible = False
        RefreshOpacity()
    End Sub
    Public Overrides Sub EnableMouse()
        IsHitTestVisible = True
        RefreshOpacity()
    End Sub
    ''' <summary>
    ''' Expects a Dictionary(Of String, Object) whose "Size" entry holds a Size. Any other input
    ''' throws on the cast or the key lookup. Only Width and Height are applied, and the result is
    ''' always True.
    ''' </summary>
    Public Function SetData(ByVal data As Object) As Boolean
        Dim d As Dictionary(Of String, Object) = DirectCast(data, Dictionary(Of String, Object))
        Dim size As Size = DirectCast(d.Item("Size"), Size)
        Me.Width = size.Width
        Me.Height = size.Height
        Return True
    End Function
    Public Overrides Function GetRuntimeData() As EditToRunData
        Dim data As New EditToRunData(GetCenter, GetSize, GetScale, GetRotation, Nothing, Nothing, New Object() {})
        data.EditFriends = Friends
        data.EditParentFriend = ParentFriend
        Return data
    End Function
    ''' <summary>
    ''' Array layout: tag, name, scale, rotation, location, size. SetEditData reads the same
    ''' indices, so both must change together.
    ''' </summary>
    Public Overrides Function GetEditData() As Object()
        Dim r As New List(Of Object)
        r.Add("OBJ_EditInv")
        r.Add(Name)
        r.Add(Scale)
        r.Add(Rotation)
        r.Add(GetLocation)
        r.Add(GetSize)
        Return r.ToArray
    End Function
    Public Overrides Function SetEditData(ByVal data() As Object) As Object
        ' Rejects any array whose first entry is not the "OBJ_EditInv" tag before any field is
        ' applied.
        If Not data(0) = "OBJ_EditInv" Then Throw New Exception("An error found!!")
        _Name = data(1)
        SetScale(data(2))
        SetRotation(data(3))
        Me.Location = DirectCast(data(4), Point)
        Me.Width = DirectCast(data(5), Size).Width
        Me.Height = DirectCast(data(5), Size).Height
        Return Nothing
    End Function
    ''' <summary>
    ''' Stream layout: tag, name, scale, rotation, size, then location, then Locked as one byte.
    ''' Size comes before location here, unlike the array form, and ReadEditData must keep this
    ''' exact order.
    ''' </summary>
    Public Overrides Function WriteEditData(ByVal s As IO.Stream)
        FileIO.WriteString(s, "OBJ_EditInv")
        ' The item name, which ReadEditData reads back into Name.
        FileIO.WriteString(s, Name)
        FileIO.WriteDouble(s, Me.Scale)
        FileIO.WriteDouble(s, Me.Rotation)
        FileIO.WriteSize(s, GetSize)
        FileIO.WritePoint(s, GetLocation)
        FileIO.WriteByte(s, Locked)
        Dim dr
        Return dr
    End Function
    Public Overrides Function ReadEditData(ByVal s As IO.Stream)
        ' The tag is read and checked first, so a stream not positioned at this item's record
        ' throws before any property changes.
        If Not FileIO.ReadString(s) = "OBJ_EditInv" Then Throw New Exception("Error")
        Name = FileIO.ReadString(s)
        Scale = FileIO.ReadDouble(s)
        Rotation = FileIO.ReadDouble(s)
        SetSize(FileIO.ReadSize(s))
        Location = FileIO.ReadPoint(s)
        Locked = FileIO.ReadByte(s)
        Dim dr
        Return dr
    End Function
    ''' <summary>
    ''' Keeps the outline about one screen unit thick. The inverse of the combined item and editor
    ''' scale is computed, so at Scale 4 and editor scale 1 a 1-unit line is scaled by 0.25 and
    ''' after the item's 4x zoom shows as one unit. It does nothing until the item has an editor
    ''' parent.
    ''' </summary>
    Public Sub Refresh()
        If GetEditorParent() Is Nothing Then Exit Sub
        Dim _sx As Double = (1 / (Scale * GetEditorParent.Scale))
        Dim _sy As Double = _sx
        ' The clamps stop a line from growing thicker than the item. At Scale 0.5 the value is 2,
        ' but an item only 1.5 wide gets ScaleX 1.5 on its left and right lines. A zero
        ' ActualWidth, as before layout, gives scale 0 and hides the lines until SizeChanged calls
        ' Refresh again.
        _sx = Math.Min(ActualWidth, _sx)
        _sy = Math.Min(ActualHeight, _sy)

        ' Horizontal lines stretch across the full width, so only their thickness (ScaleY)
        ' changes; vertical lines change only ScaleX.
        DirectCast(top.RenderTransform, ScaleTransform).ScaleX = 1
        DirectCast(top.RenderTransform, ScaleTransform).ScaleY = _sy
        DirectCast(bottom.RenderTransform, ScaleTransform).ScaleX = 1
        DirectCast(bottom.RenderTransform, ScaleTransform).ScaleY = _sy
        DirectCast(left.RenderTransform, ScaleTransform).ScaleX = _sx
        DirectCast(left.RenderTransform, ScaleTransform).ScaleY = 1
        DirectCast(right.RenderTransform, ScaleTransform).ScaleX = _sx
        DirectCast(right.RenderTransform, ScaleTransform).ScaleY = 1

        ' The strips are 5 units wide, so the limit is a fifth of the item's size. On an item 10
        ' wide the strip scale is at most 2, and a strip can then cover at most the full width.
        _sx = Math.Min(ActualWidth / 5, _sx)
        _sy = Math.Min(ActualHeight / 5, _sy)
        DirectCast(vtop.RenderTransform, ScaleTransform).ScaleX = 1
        DirectCast(vtop.RenderTransform, ScaleTransform).ScaleY = _sy
        DirectCast(vbottom.RenderTransform, ScaleTransform).ScaleX = 1
        DirectCast(vbottom.RenderTransform, ScaleTransform).ScaleY = _sy
        DirectCast(vleft.RenderTransform, ScaleTransform).ScaleX = _sx
        DirectCast(vleft.RenderTransform, ScaleTransform).ScaleY = 1
        DirectCast(vright.RenderTransform, ScaleTransform).ScaleX = _sx
        DirectCast(vright.RenderTransform, ScaleTransform).ScaleY = 1
    End Sub
    ''' <summary>
    ''' Editor zoom and the item's own Transformed event both land here, since either changes the
    ''' scale Refresh depends on.
    ''' </summary>
    Public Overrides Sub ParentTransformed()
        Refresh()
    End Sub
    Private Sub EditRect_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub
    ''' <summary>
    ''' ActualWidth and ActualHeight feed the clamps in Refresh, so every size change recomputes
    ''' them.
    ''' </summary>
    Private Sub EditRect_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub
    ''' <summary>
    ''' A left press records the press point and location, clears Moved and captures the mouse so
    ''' later moves and the release reach this item. It is marked handled so the editor beneath does
    ''' not also react.
    ''' </summary>
    Private Sub EditRect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            p = e.GetPosition(Me)
            e.Handled = True
            PressLocation = Me.Location
            Moved = False
            CaptureMouse()
        ElseIf e.ChangedButton = Input.MouseButton.Right Then
            e.Handled = True
            ' A right press selects the item only if it is not already selected, leaving an
            ' existing multi-selection intact.
            If IsSelected = SelectionState.NotSelected Then
                GetEditorParent.Editor.Selection.SetSelection(Me)
            End If
            If IsSelected = SelectionState.OnlySelected Then

            End If
        End If
    End Sub
    Private Sub EditRect_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If Not Moved AndAlso e.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            ' Move events at the press point itself are ignored, so a plain click never starts a
            ' drag.
            If e.GetPosition(Me) <> p Then
                ' An item that is already selected releases capture quietly and lets
                ' Selection.BeginMove move the whole selection; Moved stays False, so its own drag
                ' code does not run.
                If Not IsSelected = SelectionState.NotSelected Then
                    Dim pr As RR = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    pr.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = False
                Else
                    Dim pr As RR = GetEditorParent()
                    DisableCapture = True
                    ReleaseMouseCapture()
                    ' An unselected item first becomes selected, added to the selection when Ctrl
                    ' is held. UpdateLayout runs on the item and VOnlySelect before BeginMove so
                    ' the selection visuals have current sizes.
                    If Utility.IsCtrlPressed Then
                        pr.Editor.Selection.Add(Me)
                    Else
                        pr.Editor.Selection.SetSelection(Me)
                    End If
                    UpdateLayout()
                    pr.Editor.Selection.VOnlySelect.UpdateLayout()
                    pr.Editor.Selection.BeginMove()
                    DisableCapture = False
                    Moved = True
                End If
            End If
        End If
        If Moved AndAlso e.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
            Dim inscenep As Point = e.GetPosition(Me)
            Dim cp As New Point(ActualWidth / 2, ActualHeight / 2)
            ' Because e.GetPosition(Me) is taken in the item's own frame, which moves with
            ' Location, the difference from p is only the step since the last move. After
            ' GetPointAt the step is multiplied by Scale, so at Scale 2 a step of (10, 0) adds
            ' (20, 0) to Location.
            Dim d As Point = inscenep - p
            Dim e1 As New Point(0, 0)
            d = Math2D.GetPointAt(e1, d, Rotation, 1)
            d.X *= Scale
            d.Y *= Scale
            Location += d
            ' In both branches the editor's insert preview path goes into VFrame, which collapses
            ' its other children, and is given the editor parent's bound geometry as its outline.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim pr As RR = GetEditorParent()
                Dim vp As Shapes.Path = pr.Editor.BeginInsert.GetVPath
                pr.VFrame.Child = vp
                vp.Data = pr.GetBoundGeometry(GetEditorParent())
            Else
                Dim pr As RR = GetEditorParent()
                Dim tp As Point = Input.Mouse.GetPosition(pr.Back)

                pr.VFrame.Child = pr.Editor.BeginInsert.GetVPath
                Dim vp As Shapes.Path = pr.VFrame.Child
                vp.Data = pr.GetBoundGeometry(GetEditorParent())
            End If
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Releasing capture here raises IsMouseCapturedChanged, where the press is finished as either
    ''' a click or a drag.
    ''' </summary>
    Private Sub EditRect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub
    Private Sub EditRect_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged
        ' Releases made by MouseMove under DisableCapture are skipped, and gaining capture is
        ' ignored; only a real loss of capture is handled.
        If DisableCapture Then

        Else
            Dim pr As RR = GetEditorParent()
            If Not e.NewValue Then
                ' After a drag, the preview is cleared by setting VFrame.Child to Nothing and
                ' Moved is reset. Without a drag, it was a click: Ctrl toggles this item's
                ' selection, otherwise it becomes the only selection. RefreshSelection runs in
                ' both cases.
                If Moved Then
                    If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then

                    Else
                        Dim tp As Point = Input.Mouse.GetPosition(GetEditorParent.Back)
                    End If
                    pr.VFrame.Child = Nothing
                    Moved = False
                Else
                    If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                        GetEditorParent.Editor.Selection.ReverseItemSelection(Me)
                    Else
                        GetEditorParent.Editor.Selection.SetSelection(Me)
                    End If
                End If
                pr.Editor.Selection.RefreshSelection()
            End If
        End If
    End Sub
    Public Overrides Function Supports(ByVal value As Object) As Boolean
    End Function
    Public Overrides Function vGet(ByVal key As Object)
    End Function
    Public Overrides Function vSet(ByVal key As Object, ByVal value As Object, Optional ByVal changes As ChangeCollection = Nothing)
    End Function
    ''' <summary>
    ''' The item's own transform changes take the same path as an editor zoom, so the outline
    ''' thickness is recomputed.
    ''' </summary>
    Private Sub EditInvesible_Transformed(sender As Object, e As EventArgs) Handles Me.Transformed
        ParentTransformed()
    End Sub
End Class
