' Shows a floating tool window that edits the fill, the stroke brush or the stroke style of the
' items selected in an attached Editor. Setting the Editor property hooks the window to that
' editor's selection events, and those events feed Refresh. Refresh picks a selector panel from
' the current tab and gathers the value shared by the selection. Edits coming back from the brush
' selector or the stroke style selector are written to every supporting item. Each handler's
' changes are collected into one ChangeCollection and passed to the editor's change manager as a
' single entry.
Imports System.ComponentModel
Imports WPFControls.Controls
Imports System.Windows

Public Class PropEditor
    ''' <summary>
    ''' Set only by CloseWindow; while it is False the Closing handler turns a close request into a
    ''' hide.
    ''' </summary>
    Friend _Close As Boolean = False
    Public Sub New()
        InitializeComponent()
        ' _PropEditor already defaults to Fill, so SetPropEditor sees no change and returns
        ' without calling Refresh or raising PropEditorChanged.
        Me.PropEditor = PropEditors.Fill
    End Sub
    Sub CloseWindow()
        _Close = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' A user close is cancelled: the window is hidden and the main window is activated, so the
    ''' same instance can be shown again later.
    ''' </summary>
    Private Sub PropEditor_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If _Close = False Then
            e.Cancel = True
            MainWindowManager.Current.Window.Activate()
            Me.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Requires all of these: the window is visible, an editor is attached with no preview
    ''' rendering active, and at least one item is selected.
    ''' </summary>
    Function CanEnablePropEditor() As Boolean
        If Not Me.IsVisible Then Return False
        If Editor Is Nothing Then Return False
        If Editor.IsPreviewRendererActive Then Return False
        If Editor.Selection.SelectedItems.Count = 0 Then Return False
        ' The editor's frame must currently hold one of the three selection visuals; any other
        ' child in the frame disables the panels.
        If Not (Object.ReferenceEquals(Editor.Editor.VFrame.Child, Editor.Selection.VOnlySelect) _
        OrElse Object.ReferenceEquals(Editor.Editor.VFrame.Child, Editor.Selection.VSelect) _
        OrElse Object.ReferenceEquals(Editor.Editor.VFrame.Child, Editor.Selection.VLineSelection)) Then Return False
        Return True
    End Function
    Friend Sub RefreshTabs()
        If Me.PropEditor = PropEditors.Fill Then
            BFill.Checked = True
            BStroke.Checked = False
            BStrokeStyle.Checked = False
        ElseIf Me.PropEditor = PropEditors.Stroke Then
            BFill.Checked = False
            BStroke.Checked = True
            BStrokeStyle.Checked = False
        ElseIf Me.PropEditor = PropEditors.StrokeStyle Then
            BFill.Checked = False
            BStroke.Checked = False
            BStrokeStyle.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Syncs the tab buttons first, then shows at most one selector panel. It collapses both panels
    ''' when editing is not possible or when no selected item supports the tab's property.
    ''' </summary>
    Sub Refresh()

        RefreshTabs()

        If CanEnablePropEditor() = False Then
            CBrushSelector.Visibility = Windows.Visibility.Collapsed
            CStrokeStyleSelector.Visibility = Windows.Visibility.Collapsed
            Return
        End If

        If Me.PropEditor = PropEditors.Fill Then
            Dim i = GetEditor_Fill()
            If i.Supported Then
                CBrushSelector.Visibility = Windows.Visibility.Visible
                CBrushSelector.SetData(i.Value)
                CBrushSelector.Visibility = Windows.Visibility.Visible
                ' Image brushes are offered for fill only; the stroke branch turns them off.
                CBrushSelector.ImageEnabled = True
            Else
                CBrushSelector.Visibility = Windows.Visibility.Collapsed
            End If
            CStrokeStyleSelector.Visibility = Windows.Visibility.Collapsed

        ElseIf Me.PropEditor = PropEditors.Stroke Then
            Dim i = GetEditor_Stroke()
            If i.Supported Then
                CBrushSelector.SetData(i.Value)
                CBrushSelector.Visibility = Windows.Visibility.Visible
                CBrushSelector.ImageEnabled = False
            Else
                CBrushSelector.Visibility = Windows.Visibility.Collapsed
            End If
            CStrokeStyleSelector.Visibility = Windows.Visibility.Collapsed

        ElseIf Me.PropEditor = PropEditors.StrokeStyle Then
            Dim i = GetEditor_StrokeStyleSupported()
            If i Then
                CStrokeStyleSelector.Visibility = Windows.Visibility.Visible
                CStrokeStyleSelector.RefreshData()
            Else
                CStrokeStyleSelector.Visibility = Windows.Visibility.Collapsed
            End If
            CBrushSelector.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub
    Enum PropEditors
        Fill
        Stroke
        StrokeStyle
        Chart
        Data
    End Enum
    ''' <summary>
    ''' While the window is hidden, events are ignored; PropEditor_IsVisibleChanged refreshes once
    ''' the window is shown, so no change is lost.
    ''' </summary>
    Friend Sub Editor_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Me.IsVisible Then Exit Sub
        Refresh()
    End Sub
    Private Sub _Editor_IsPreviewRendererActiveChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Editor.IsPreviewRendererActiveChanged
        If Not Me.IsVisible Then Exit Sub
        Refresh()
    End Sub
    Private Sub PropEditor_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Not Me.IsVisible Then Exit Sub
        Refresh()
    End Sub
    ''' <summary>
    ''' Scans the selection for items that support the fill property. The first such item sets
    ''' Supported and Value. A later item whose brush differs per Utility.BrushEquals sets Value to
    ''' False and MultiValue to True. If no item supports fill, the default EditPropertyValue is
    ''' returned.
    ''' </summary>
    Function GetEditor_Fill() As EditPropertyValue
        If _Editor Is Nothing Then Return Nothing
        Dim prop = "Property.Fill"
        Dim ret As New EditPropertyValue
        For i = 0 To Editor.Selection.SelectedItems.Count - 1
            If Editor.Selection.SelectedItems(i).Supports(prop) Then
                If Not ret.Supported Then
                    ret = New EditPropertyValue(True, False, Editor.Selection.SelectedItems(i).vGet(prop))
                Else
                    If Not Utility.BrushEquals(ret.Value, Editor.Selection.SelectedItems(i).vGet(prop)) Then
                        ret.Value = False
                        ret.MultiValue = True
                    End If
                End If
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Same scan as GetEditor_Fill, but for the stroke brush.
    ''' </summary>
    Function GetEditor_Stroke() As EditPropertyValue
        If _Editor Is Nothing Then Return Nothing
        Dim prop = "Property.Stroke"
        Dim ret As New EditPropertyValue
        For i = 0 To Editor.Selection.SelectedItems.Count - 1
            If Editor.Selection.SelectedItems(i).Supports(prop) Then
                If Not ret.Supported Then
                    ret = New EditPropertyValue(True, False, Editor.Selection.SelectedItems(i).vGet(prop))
                Else
                    If Not Utility.BrushEquals(ret.Value, Editor.Selection.SelectedItems(i).vGet(prop)) Then
                        ret.Value = False
                        ret.MultiValue = True
                    End If
                End If
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' True as soon as any selected item supports a stroke style; no value is collected because the
    ''' stroke style selector reads its own data through its Editor.
    ''' </summary>
    Function GetEditor_StrokeStyleSupported() As Boolean
        If _Editor Is Nothing Then Return False
        Dim prop = "Property.StrokeStyle"
        For i = 0 To Editor.Selection.SelectedItems.Count - 1
            If Editor.Selection.SelectedItems(i).Supports(prop) Then
                Return True
            End If
        Next
        Return False
    End Function
    Friend WithEvents _Editor As Editor
    ''' <summary>
    ''' Setting the same instance does nothing. Otherwise the handler is removed from the old
    ''' selection before the swap, so the old editor stops triggering refreshes. Then the selectors
    ''' get the new editor's recent colours and gradients, and a refresh is forced.
    ''' </summary>
    Property Editor() As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            If Object.ReferenceEquals(_Editor, value) Then Exit Property
            If Not _Editor Is Nothing Then RemoveHandler _Editor.Selection.SelectionChanged, AddressOf Editor_SelectionChanged
            _Editor = value
            CStrokeStyleSelector.Editor = _Editor
            CBrushSelector.ColorsManager = _Editor._RecentColors
            CBrushSelector.GradientsManager = _Editor._RecentGradients
            If Not _Editor Is Nothing Then AddHandler _Editor.Selection.SelectionChanged, AddressOf Editor_SelectionChanged
            Editor_SelectionChanged(_Editor, Nothing)
        End Set
    End Property
    Event PropEditorChanged As EventHandler
    Property PropEditor() As PropEditors
        Get
            Return _PropEditor
        End Get
        Set(ByVal value As PropEditors)
            SetPropEditor(value, True)
        End Set
    End Property
    Friend _PropEditor As PropEditors
    ''' <summary>
    ''' Returns whether the tab actually changed. Passing raiseChanged False lets a caller switch
    ''' tabs without triggering PropEditorChanged listeners.
    ''' </summary>
    Function SetPropEditor(ByVal value As PropEditors, ByVal raiseChanged As Boolean) As Boolean
        If _PropEditor = value Then
            Return False
        Else
            _PropEditor = value
            Refresh()
            If raiseChanged Then
                RaiseEvent PropEditorChanged(Me, Nothing)
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' Writes the selector's brush to every selected item that supports the current tab's property.
    ''' Any tab other than Fill or Stroke throws. The selection is copied to an array first, and all
    ''' changes become one change manager entry.
    ''' </summary>
    Private Sub CBrushSelector_BrushChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBrushSelector.BrushChanged
        Dim changes As New ChangeCollection
        Dim value = CBrushSelector.GetData
        Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
        Dim prop As String = ""
        If PropEditor = PropEditors.Fill Then
            prop = "Property.Fill"
        ElseIf PropEditor = PropEditors.Stroke Then
            prop = "Property.Stroke"
        End If
        If prop = "" Then Throw New Exception
        For i = 0 To items.Count - 1
            If items(i).Supports(prop) Then
                CType(items(i), IVisual).vSet(prop, value, changes)
            End If
        Next
        If changes.Count > 0 Then
            Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
    ''' <summary>
    ''' Handles one stroke style field per call, named by prop. Each case applies the value to
    ''' supporting items and re-lays them out. Most cases also refresh the selection visuals.
    ''' Unknown names change nothing.
    ''' </summary>
    Private Sub CStrokeStyleSelector_UpdateValue(ByVal sender As Object, ByVal prop As String, ByVal value As Object) Handles CStrokeStyleSelector.UpdateValue
        If Me._Editor Is Nothing Then Exit Sub
        Dim changes As New ChangeCollection
        ' In every case, each item's changes go into the same collection, so one edit becomes one
        ' change manager entry.
        Select Case prop
            Case "ReversePath"
                Dim prop1 = "Action.ReversePath"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(prop1) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
            Case "IsClosedPath"
                Dim prop1 = "Property.StrokeStyle.IsClosedPath"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(prop1) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
            Case "Thickness"
                Dim prop1 = "Property.StrokeStyle.Thickness"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(prop1) Then
                        ' Thickness arrives as an object array holding a Double and a Boolean.
                        ' When the Boolean is False, nothing is written for that item.
                        Dim vs As Double = CType(value, Object())(0)
                        Dim b As Boolean = CType(value, Object())(1)
                        ' Infinity is used as a step command rather than a width. Positive
                        ' infinity adds two screen pixels converted to item units, and negative
                        ' infinity removes them. Example: with a view scale of 2 and an item scale
                        ' of 0.5, one pixel is 1/2/0.5 = 1 unit, so the thickness changes by 2.
                        If Double.IsInfinity(vs) Then
                            If b Then
                                If Double.IsPositiveInfinity(vs) Then
                                    Dim add = 1 / Editor.Editor.Scale
                                    add /= items(i).GetScale
                                    Dim _StrokeStyle As Double = items(i).vGet(prop1)
                                    _StrokeStyle += add * 2
                                    CType(items(i), IVisual).vSet(prop1, _StrokeStyle, changes)
                                Else
                                    Dim sub1 = 1 / Editor.Editor.Scale
                                    sub1 /= items(i).GetScale
                                    Dim _StrokeStyle As Double = items(i).vGet(prop1)
                                    _StrokeStyle -= sub1 * 2
                                    ' The decrement is clamped so the thickness never goes below
                                    ' zero.
                                    _StrokeStyle = Math.Max(0, _StrokeStyle)
                                    CType(items(i), IVisual).vSet(prop1, _StrokeStyle, changes)
                                End If
                            End If
                        Else
                            If b Then
                                ' A finite value is treated as a screen-space width and divided by
                                ' both scales. Example: 4 at a view scale of 2 and an item scale
                                ' of 1 stores 2.
                                Dim mul = 1 / Editor.Editor.Scale
                                mul /= items(i).GetScale
                                mul *= vs
                                CType(items(i), IVisual).vSet(prop1, mul, changes)
                            End If
                        End If
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
                Editor.Selection.RefreshSelection()
            Case "StartCap"
                Dim prop1 = "Property.StrokeStyle.StartCap"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(prop1) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
                Editor.Selection.RefreshSelection()
            ' Cap size is applied to every item that supports the StartCap property; support for
            ' the size property itself is not checked.
            Case "StartCapSize"
                Dim des = "Property.StrokeStyle.StartCap"
                Dim prop1 = "Property.StrokeStyle.StartCapSize"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(des) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
                Editor.Selection.RefreshSelection()
            Case "EndCap"
                Dim prop1 = "Property.StrokeStyle.EndCap"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(prop1) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
                Editor.Selection.RefreshSelection()
            ' As with StartCapSize, EndCapSize is written to items that support EndCap.
            Case "EndCapSize"
                Dim des = "Property.StrokeStyle.EndCap"
                Dim prop1 = "Property.StrokeStyle.EndCapSize"
                Dim items() As IChild = Editor.Selection.SelectedItems.ToArray()
                For i = 0 To items.Count - 1
                    If items(i).Supports(des) Then
                        CType(items(i), IVisual).vSet(prop1, value, changes)
                        CType(items(i), EditItem).UpdateLayout()
                    End If
                Next
                Editor.Selection.RefreshSelection()
        End Select
        If changes.Count > 0 Then
            Editor.ChangeManager.AddDone(changes)
        End If
    End Sub
    ''' <summary>
    ''' Each tab button goes through the PropEditor property, so a real change refreshes the panels
    ''' and raises PropEditorChanged.
    ''' </summary>
    Private Sub BFill_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BFill.Click
        Me.PropEditor = PropEditors.Fill
    End Sub
    Private Sub BStroke_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BStroke.Click
        Me.PropEditor = PropEditors.Stroke
    End Sub
    Private Sub BStrokeStyle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BStrokeStyle.Click
        Me.PropEditor = PropEditors.StrokeStyle
    End Sub
End Class
