' Provides the shared base for items placed in the editor: a WPF control that carries its own
' scale and rotation, selection state, lock chain and editing hooks. Scale and rotation live in a
' transform group built in the constructor, and changes to them or to the size raise Transformed
' so listeners can follow the item. An item only reacts to selection once SetEditorParent has
' attached it, since that stores the editor's Selection and hooks its SelectionChanged event for
' opacity updates. Friends link items into chains through ParentFriend; the lock queries walk
' those chains upward, while GetRequiringFriends walks them downward. Derived classes supply mouse
' handling, key/value access and data serialization.
Imports System.Windows
Imports System.Windows.Media

Public MustInherit Class EditItem
    Inherits WPFControls.Controls.MetroUI
    Implements IChild
    Public TagValue As Object

    Friend _IndicatorsList As New List(Of IndexIndicator)

    ''' <summary>
    ''' Returns the live list, so callers that change it change the item's own indicators.
    ''' </summary>
    Public ReadOnly Property IndicatorsList As List(Of IndexIndicator)
        Get
            Return _IndicatorsList
        End Get
    End Property

    ''' <summary>
    ''' Builds text with a fixed en-us culture and left-to-right flow, so the result does not depend
    ''' on the machine's culture; font is used as a typeface family name and size as the em size.
    ''' </summary>
    Function text(value As String, font As String, size As Double, brush As System.Windows.Media.Brush) As System.Windows.Media.FormattedText

        Dim text1 As New System.Windows.Media.FormattedText(value, New System.Globalization.CultureInfo("en-us"), System.Windows.FlowDirection.LeftToRight,
                           New System.Windows.Media.Typeface(font), size, brush)

        Return text1
    End Function

    Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)

    End Sub

    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Only mouse-over changes are handled here; they refresh opacity so that hovering is taken
        ' into account by RefreshOpacity.
        If e.Property.Equals(IsMouseOverProperty) Then
            RefreshOpacity()
        End If
    End Sub

    Sub New()
        MyBase.New()
        Me.HorizontalAlignment = Windows.HorizontalAlignment.Left

        Me.VerticalAlignment = Windows.VerticalAlignment.Top
        ' Centering the render origin makes scale and rotation pivot on the item's middle, so the
        ' point GetCenter reports stays put when either changes.
        RenderTransformOrigin = New Windows.Point(0.5, 0.5)
        ' Scale is added before rotation, so the item is scaled and then rotated; both transforms
        ' are kept in fields and changed in place by SetScale and SetRotation.
        Dim tg As New TransformGroup
        RenderTransform = tg
        tg.Children.Add(sc)
        tg.Children.Add(Ro)
        Me.MinWidth = 0.0001
        Me.MinHeight = 0.0001
    End Sub

    Public MustOverride Sub DisableMouse() Implements IVisual.DisableMouse
    Public MustOverride Sub EnableMouse() Implements IVisual.EnableMouse
    Public MustOverride Sub ParentTransformed() Implements IChild.ParentTransformed

#Region "Transform Stuff"


    'when an item is transformed
    Event Transformed As EventHandler Implements IVisual.Transformed

    'when item's name changed
    Event NameChanged(sender As Object, oldName As String)
    Friend _Name As String
    ''' <summary>
    ''' get/set item's name
    ''' </summary>
    Public Property Name As String Implements IVisual.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            ' Assigning the same name does nothing, so NameChanged fires only on a real change and
            ' carries the previous name.
            If _Name = value Then Exit Property
            Dim old = _Name
            _Name = value
            RaiseEvent NameChanged(Me, old)
        End Set
    End Property
    ''' <summary>
    ''' The item's name as the animation pane shows it for an effect's target.
    ''' </summary>
    Public ReadOnly Property EditorName As String
        Get
            Return Name
        End Get
    End Property

    'size
    Public Sub SetSize(value As System.Windows.Size)
        ' Sets the requested size only; Transformed follows once layout raises SizeChanged.
        Width = value.Width
        Height = value.Height

    End Sub

    Dim sc As New ScaleTransform
    ''' <summary>
    ''' get/set item's scale
    ''' </summary>
    Public Property Scale As Double
        Get
            Return sc.ScaleX
        End Get
        Set(value As Double)
            ' Transformed is raised only when SetScale reports a change; calling SetScale directly
            ' changes the scale without the event.
            If SetScale(value) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property

    Public Function SetScale(value As Double) As Boolean
        ' Both axes are kept equal, so the getter reads ScaleX alone; setting 1.5 twice returns
        ' False the second time and raises nothing.
        If sc.ScaleX = value AndAlso sc.ScaleY = value Then Return False
        sc.ScaleX = value
        sc.ScaleY = value
        Return True
    End Function
    Dim Ro As New RotateTransform

    ''' <summary>
    ''' Get/set rotation in degrees
    ''' </summary>
    Public Property Rotation As Double
        Get
            Return Ro.Angle
        End Get
        Set(value As Double)
            ' As with Scale, the event follows only a real change, and SetRotation alone changes
            ' the angle silently.
            If SetRotation(value) Then RaiseEvent Transformed(Me, Nothing)
        End Set
    End Property

    Public Function SetRotation(value As Double) As Boolean
        If Ro.Angle = value Then Return False
        Ro.Angle = value
        Return True
    End Function

    Public Function AsFWElement() As FrameworkElement Implements IVisual.AsFWElement
        Return Me
    End Function
    Public Function AsVisual() As Visual Implements IVisual.AsVisual
        Return Me
    End Function

    Public Function GetCenter() As System.Windows.Point Implements IVisual.GetCenter
        ' Location is the top-left margin and the center adds half the laid-out size: margin (100,
        ' 50) and size 40 x 20 give (120, 60).
        Return New System.Windows.Point(Margin.Left + ActualWidth / 2, Margin.Top + ActualHeight / 2)
    End Function

    Public Function GetRotation() As Double Implements IVisual.GetRotation
        Return Rotation
    End Function

    Public Function GetScale() As Double Implements IVisual.GetScale
        Return Scale
    End Function

    Public Function GetSize() As System.Windows.Size Implements IVisual.GetSize
        Return New System.Windows.Size(ActualWidth, ActualHeight)
    End Function

    Public Function GetLocation() As System.Windows.Point Implements IVisual.GetLocation
        Return New System.Windows.Point(Margin.Left, Margin.Top)
    End Function

    Public Function GetRelativeCenter() As System.Windows.Point Implements IVisual.GetRelativeCenter
        Return New System.Windows.Point(ActualWidth / 2, ActualHeight / 2)
    End Function
    Public Overridable Function CanChangeHeight() As Boolean Implements IChild.CanChangeHeight
        Return True
    End Function
    Public Overridable Function CanChangeWidth() As Boolean Implements IChild.CanChangeWidth
        Return True
    End Function
#End Region
    Public Overridable Function CanEdit() As Boolean Implements IChild.CanEdit
        Return False
    End Function

    Public Overridable Function IsEditing() As Boolean Implements IChild.IsEditing
        Return False
    End Function
    ''' <summary>
    ''' Returns Nothing before an editor parent is set; otherwise the item's own-size rectangle is
    ''' mapped into the parent's coordinates through TransformToVisual.
    ''' </summary>
    Public Overridable Function GetContainerGeometry(small As Boolean) As Geometry Implements IChild.GetContainerGeometry
        Dim iv As IVisual = GetEditorParent()
        If iv Is Nothing Then Return Nothing
        Dim tg As New TransformGroup
        If small Then

            ' The small variant first shrinks the rectangle to 90% about its middle: a 200 x 100
            ' item becomes 180 x 90, inset 10 on each side horizontally and 5 vertically, before
            ' mapping.
            tg.Children.Add(New ScaleTransform(0.9, 0.9, ActualWidth / 2, ActualHeight / 2))
            tg.Children.Add(TransformToVisual(iv))
            Dim r1 = New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
            Dim rg = New RectangleGeometry(r1)
            rg.Transform = tg

            Return rg
        Else
            tg.Children.Add(TransformToVisual(iv))
            Dim r1 = New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
            Dim rg = New RectangleGeometry(r1)
            rg.Transform = tg

            Return rg
        End If
    End Function
    Public Event SelectionStateChanged As EventHandler

    Friend _Selectionstate As SelectionState
    Public Sub setSelectionState(value As SelectionState) Implements IChild.setSelectionState
        ' Only a real change raises SelectionStateChanged.
        If _Selectionstate = value Then Exit Sub
        _Selectionstate = value
        RaiseEvent SelectionStateChanged(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Despite its name, this returns the selection state value rather than a Boolean.
    ''' </summary>
    Public ReadOnly Property IsSelected As SelectionState Implements IChild.IsSelected
        Get
            Return _Selectionstate
        End Get
    End Property
    Function IsOnlySelected() As Boolean Implements IChild.IsOnlySelected
        ' Needs an editor parent, since the Editor access on Nothing throws; True only when the
        ' selection holds exactly this instance and nothing else.
        Dim cl = GetEditorParent.Editor.Selection.SelectedItems
        Return cl.Count = 1 AndAlso ReferenceEquals(cl(0), Me)
    End Function

    Public ReadOnly Property NotSelected As Boolean
        Get
            Return _NotSelected
        End Get
    End Property
    Friend _NotSelected As Boolean
    ''' <summary>
    ''' Stores the flag without raising any event, unlike setSelectionState.
    ''' </summary>
    Friend Sub SetNotSelected(value As Boolean)
        If _NotSelected = value Then Exit Sub
        _NotSelected = value
    End Sub

    ''' <summary>
    ''' Base storage for the fill, stroke and stroke style shown in the editor; derived items may
    ''' override the properties to apply them.
    ''' </summary>
    Friend _EditorFill, _EditorStroke As Object
    Friend _EditorStrokeStyle As StrokeStyleData
    Public Overridable Property EditorFill As Object
        Get
            Return _EditorFill
        End Get
        Set(value As Object)
            _EditorFill = value
        End Set
    End Property

    Public Overridable Property EditorStroke As Object
        Get
            Return _EditorStroke
        End Get
        Set(value As Object)
            _EditorStroke = value
        End Set
    End Property

    Public Overridable Property EditorStrokeStyle As StrokeStyleData
        Get
            Return _EditorStrokeStyle
        End Get
        Set(value As StrokeStyleData)
            _EditorStrokeStyle = value
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets _Selection_SelectionChanged follow whichever selection is assigned;
    ''' replacing or clearing the field moves or removes the handler.
    ''' </summary>
    Friend WithEvents _Selection As Selection

    Friend _EditorParent As RR
    ''' <summary>
    ''' gets editor parent
    ''' </summary>
    Public Function GetEditorParent() As RR Implements IChild.GetEditorParent
        Return _EditorParent
    End Function

    ''' <summary>
    ''' Attaching takes the parent editor's selection so that opacity follows selection changes;
    ''' passing Nothing detaches. The return value is always Nothing.
    ''' </summary>
    Public Function SetEditorParent(parent As RR) As Object Implements IChild.SetEditorParent
        _EditorParent = parent
        If _EditorParent IsNot Nothing Then
            _Selection = _EditorParent.Editor.Selection
        Else
            _Selection = Nothing
        End If
        Return Nothing
    End Function
#Region "Lockig related stuff"
    Friend _ParentFriend As IChild
    ''' <summary>
    ''' get/set focusParent (when item is moved moves its friends like shadow with its parent)
    ''' </summary>
    Public Property ParentFriend As IChild Implements IChild.ParentFriend
        Get
            Return _ParentFriend
        End Get
        Set(value As IChild)
            _ParentFriend = value
        End Set
    End Property

    ''' <summary>
    ''' gets whether any parent is locked or not
    ''' </summary>
    Public Function IsAnyParentLocked() As Boolean Implements IChild.IsAnyParentLocked
        ' Walks upward through ParentFriend, and each parent must be an EditItem or the cast
        ' throws; with no ParentFriend the function falls through and returns False.
        If ParentFriend IsNot Nothing Then
            Return CType(ParentFriend, EditItem).InternalIsAnyParentLocked()
        Else

        End If
    End Function

    Friend Function InternalIsAnyParentLocked() As Boolean
        ' Checks this item's own lock first and then continues from its parent, so the recursion
        ' stops at the first locked item or at the top of the chain.
        If Locked Then Return True
        Return IsAnyParentLocked()
    End Function
    ''' <summary>
    ''' Whether a single selection of this item shows the rectangle frame.
    ''' </summary>
    Protected Friend MustOverride Function CanShowOnlySelectionRect() As Boolean Implements IChild.CanShowOnlySelectionRect
    Public Function IsFinallyLocked() As Boolean
        ' Counts the item's own lock as well as any ancestor's.
        Return Locked OrElse IsAnyParentLocked()
    End Function
    ''' <summary>
    ''' gets locked parent (null when no parent)
    ''' </summary>
    Public Function GetLockedParent() As IChild
        ' Starts at the item itself and keeps the last locked item it meets, so the highest locked
        ' item wins: if this item and its grandparent are locked, the grandparent is returned. The
        ' result is Nothing when none is locked.
        Dim final As IChild = Nothing
        Dim p As IChild = Me
        While p IsNot Nothing
            If p.Locked Then final = p
            p = p.ParentFriend
        End While
        Return final
    End Function
    ''' <summary>
    ''' returns whether any parent is locked or not
    ''' </summary>
    Public Function HasLockedParent() As Boolean Implements IChild.HasLockedParent
        ' Same walk as GetLockedParent but starting at the parent, so the item's own lock is
        ' ignored.
        Dim final As IChild = Nothing
        Dim p = ParentFriend
        While p IsNot Nothing
            If p.Locked Then final = p
            p = p.ParentFriend
        End While
        Return final IsNot Nothing
    End Function

    Friend _Friends As New List(Of IChild)
    ''' <summary>
    ''' friends list (acts like shadow of parent)
    ''' </summary>
    Public ReadOnly Property Friends As List(Of IChild) Implements IChild.Friends
        Get
            Return _Friends
        End Get
    End Property

    Friend _Locked As Boolean
    ''' <summary>
    ''' get/set whether item is locked or not
    ''' </summary>
    Public Property Locked As Boolean Implements IChild.Locked
        Get
            Return _Locked
        End Get
        Set(value As Boolean)
            If _Locked = value Then Exit Property
            _Locked = value
        End Set
    End Property

    ''' <summary>
    ''' gets locked parent if not locked itself
    ''' </summary>
    Public Function GetSelectableFriendOrItem() As IChild
        ' A request for this item yields the highest locked item in its chain instead; an unlocked
        ' chain returns the item itself.
        Dim lp = GetLockedParent()

        If lp IsNot Nothing Then
            Return lp
        End If
        Return Me
    End Function

    ''' <summary>
    ''' gets items that cannot live without this item
    ''' </summary>
    Public Function GetRequiringFriends() As List(Of IChild)
        ' Direct friends come first, then each friend's own results in order: friends [A, B],
        ' where A has friend C, give [A, B, C]. Every friend must be an EditItem for the cast.
        Dim rf = New List(Of IChild)
        rf.AddRange(Me.Friends.ToArray)
        For x = 0 To Me.Friends.Count - 1
            rf.AddRange(CType(Me.Friends(x), EditItem).GetRequiringFriends())

        Next
        Return rf
    End Function

#End Region

    Friend _AniamtionVisuals As New WPFControls.Collection(Of PathEditor)

    Public ReadOnly Property AnimationVisuals As WPFControls.Collection(Of PathEditor) Implements IVisual.AnimationVisuals
        Get
            Return _AniamtionVisuals
        End Get
    End Property

    ''' <summary>
    ''' Base versions return Nothing, and ReadEditData and SetEditData do nothing; derived items
    ''' override the ones they support.
    ''' </summary>
    Public Overridable Function GetRuntimeByteData() As Byte() Implements IVisual.GetRuntimeByteData
        Return Nothing
    End Function


    ''' <summary>
    ''' get data to be runned in player
    ''' </summary>
    Public Overridable Function GetRuntimeData() As EditToRunData Implements IVisual.GetRuntimeData
        Return Nothing
    End Function
    ''' <summary>
    ''' write data for paste,duplicate,save options
    ''' </summary>
    ''' <param name="s">stream to write in</param>
    Public Overridable Function WriteEditData(s As IO.Stream) As Object Implements IVisual.WriteEditData
        Return Nothing
    End Function
    ''' <summary>
    ''' get data object array to transfer to gui
    ''' </summary>
    Public Overridable Function GetEditData() As Object() Implements IVisual.GetEditData
        ' An empty array rather than Nothing, so callers can iterate without a null check.
        Return New Object() {}
    End Function

    ''' <summary>
    ''' gets data to send to gui..returns single object
    ''' </summary>
    Public Overridable Function GetEditDataItem(type As String) As Object Implements IVisual.GetEditDataItem
        Return Nothing
    End Function

    ''' <summary>
    ''' needed to read keys of item
    ''' </summary>
    Public Overridable Function ReadEditData(s As IO.Stream) Implements IVisual.ReadEditData

    End Function

    ''' <summary>
    ''' set data from data object array that came from gui
    ''' </summary>
    Public Overridable Function SetEditData(data As Object()) Implements IVisual.SetEditData

    End Function

    Public MustOverride Function Supports(value As Object) As Boolean Implements IVisual.Supports

    Public MustOverride Function vGet(key As Object) As Object Implements IVisual.vGet

    Public MustOverride Function vSet(key As Object, value As Object, Optional changes As ChangeCollection = Nothing) As Object Implements IVisual.vSet

    Private Sub EditItem_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Any size change, whether from SetSize or from layout, is reported as Transformed.
        RaiseEvent Transformed(Me, Nothing)
    End Sub

    Public Sub RefreshOpacity()
        ' Items that ignore hit testing are dimmed to 0.3 whatever the selection.
        If IsHitTestVisible = False Then
            Opacity = 0.3
            Return
        End If
        ' Before an editor parent is attached there is no selection to compare, so opacity stays
        ' as it is.
        If _Selection Is Nothing Then Exit Sub
        ' An unselected item is faded to 0.6 while other items are selected and the mouse is not
        ' over it; every other case restores full opacity.
        If IsSelected = SelectionState.NotSelected AndAlso
            _Selection.SelectedItems.Count > 0 AndAlso IsMouseOver = False Then

            If IsMouseOver Then
                Opacity = 0.8
            Else
                Opacity = 0.6
            End If
        Else
            Opacity = 1
        End If
    End Sub

    Private Sub _Selection_SelectionChanged(sender As Object, e As EventArgs) Handles _Selection.SelectionChanged
        ' Selection changes anywhere in the editor re-evaluate opacity, since fading depends on
        ' whether other items are selected.
        RefreshOpacity()
    End Sub
End Class
