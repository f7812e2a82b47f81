' A WPF panel that shows the stroke-style settings of the editor's current selection and reports
' user edits through the single UpdateValue event. RefreshData reads combined values from every
' selected item with the GetEditor_ scans, then pushes them into the controls through the
' Set*Value methods with raiseChanged False, so a refresh does not come back as an edit. Control
' handlers raise UpdateValue with a property name and a value; thickness requests are two-element
' arrays of a number and True. Editor must be set before RefreshData or any scan, because they all
' read Editor.Selection.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports WPFControls.Controls
Imports WPFControls
Imports System.Windows.Media

Partial Public Class StrokeStyleSelector
    Friend WithEvents _Editor As Editor
    Friend _LastChange As String
    Friend _Lastata As StrokeStyleData

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DirectCast(BUD.P1.Brush, SolidColorBrush).Color = Colors.White
        ' Both halves of the up/down control get a white brush, and only their outer corners are
        ' rounded, so the pair reads as one rounded shape.
        DirectCast(BUD.P2.Brush, SolidColorBrush).Color = Colors.White
        BUD.B1.CornerRadius = New CornerRadius(3, 0, 0, 3)
        BUD.B2.CornerRadius = New CornerRadius(0, 3, 3, 0)

        ' The first repeat tick waits 500 and later ticks 200, in whatever unit BUD uses for its
        ' intervals.
        BUD.InitialInterval = 500
        BUD.Interval = 200

    End Sub
    Public Property Editor As Editor
        Get
            Return Me._Editor
        End Get
        Set(ByVal value As Editor)
            ' Assigning the same instance again does nothing.
            If Object.ReferenceEquals(Me._Editor, value) Then Exit Property
            Me._Editor = value
        End Set
    End Property

    ''' <summary>
    ''' Each getter throws a plain Exception when its control shows a mixed value, so callers must
    ''' not call it while MultiValue is set.
    ''' </summary>
    Public Function GetStartCap() As CapType
        If BSCap.MultiValue Then Throw New Exception
        Return BSCap.Cap
    End Function
    Public Function GetStartCapSize() As Double
        If BSCapSize.MultiValue Then Throw New Exception
        ' Sizes are held in tenths by the control: a control value of 25 returns 2.5.
        Return BSCapSize.Value / 10
    End Function
    Public Function GetEndCap() As CapType
        If BECap.MultiValue Then Throw New Exception
        Return BECap.Cap
    End Function
    Public Function GetEndCapSize() As Double
        If BECapSize.MultiValue Then Throw New Exception
        Return BECapSize.Value / 10
    End Function
    Public Function GetIsClosedPath() As Boolean
        If IsClosedPath.MultiValue Then Throw New Exception
        ' An unsupported value returns False without reading Value.
        If IsClosedPath.Supported = False Then Return False
        Return CBool(IsClosedPath.Value)
    End Function

    Public Sub RefreshData()
        ' Runs close path, then start cap, then end cap, then reverse path; every setter is called
        ' with raiseChanged False.
        Me.SetIsClosedPathValue(Me.GetEditor_IsClosedPath, False)

        Dim s = Me.GetEditor_StartCap
        Me.SetStartCapValue(s(0), False)
        ' Triangle, HalfCircle and None only disable the size box; its old number stays shown
        ' because the selection's size is not copied in.
        If (Me.BSCap.Cap = CapType.Triangle) OrElse (Me.BSCap.Cap = CapType.HalfCircle) OrElse (Me.BSCap.Cap = CapType.None) Then
            Me.BSCapSize.IsEnabled = False
        Else : Me.SetStartCapSizeValue(s(1), False)
        End If


        Dim e = Me.GetEditor_EndCap
        Me.SetEndCapValue(e(0), False)
        If (Me.BECap.Cap = CapType.Triangle) OrElse (Me.BECap.Cap = CapType.HalfCircle) OrElse (Me.BECap.Cap = CapType.None) Then
            Me.BECapSize.IsEnabled = False
        Else : Me.SetEndCapSizeValue(e(1), False)
        End If

        Me.RefreshReversePath()
    End Sub

    Public Event UpdateValue(ByVal sender As Object, ByVal prop As String, ByVal value As Object)

    Public Property IsClosedPath As EditPropertyValue
        Get
            Return Me._IsClosedPath
        End Get
        Set(ByVal value As EditPropertyValue)
            Me.SetIsClosedPathValue(value, True)
        End Set
    End Property
    Friend _IsClosedPath As EditPropertyValue
    Friend Function SetIsClosedPathValue(value As EditPropertyValue, raiseChanged As Boolean) As Boolean
        ' Returns early only when BoolEql reports the stored and new values equal and the new one
        ' is mixed or unsupported; an equal definite value still refreshes the button and may
        ' raise UpdateValue.
        If EditPropertyValue.BoolEql(Me._IsClosedPath, value) AndAlso (value.MultiValue OrElse value.Supported = False) Then Return False
        Me._IsClosedPath = value

        If value.Supported = False Then
            Me.BClosePath.SetChecked(False)
            Me.BClosePath.IsEnabled = False
            Me.BClosePath.Text = "Close Path"
        ElseIf value.MultiValue = True Then
            Me.BClosePath.SetChecked(False)
            Me.BClosePath.IsEnabled = True
            Me.BClosePath.Text = "Close Path"
        ElseIf CBool(value.Value) = False Then
            Me.BClosePath.SetChecked(False)
            Me.BClosePath.IsEnabled = True
            Me.BClosePath.Text = "Path is Open"
        Else
            Me.BClosePath.SetChecked(True)
            Me.BClosePath.IsEnabled = True
            Me.BClosePath.Text = "Path is Closed"
        End If
        ' Raised with value.Value, which for a mixed value from GetEditor_IsClosedPath is False.
        If raiseChanged Then RaiseEvent UpdateValue(Me, "IsClosedPath", value.Value)
        Return True
    End Function
    ''' <summary>
    ''' Works like GetEditor_Value but compares as Boolean and forces Value to False once mixed:
    ''' items True, False give MultiValue True and Value False. With no supporting item the new,
    ''' unsupported value comes back as it was created.
    ''' </summary>
    Function GetEditor_IsClosedPath() As EditPropertyValue
        Dim p = "Property.StrokeStyle.IsClosedPath"
        Dim v As New EditPropertyValue
        For i = 0 To Me.Editor.Selection.SelectedItems.Count - 1
            If Me.Editor.Selection.SelectedItems(i).Supports(p) Then
                If v.Supported = False Then : v = New EditPropertyValue(True, False, Me.Editor.Selection.SelectedItems(i).vGet(p))
                ElseIf (CBool(v.Value) <> Me.Editor.Selection.SelectedItems(i).vGet(p)) Then
                    v.Value = False
                    v.MultiValue = True
                End If
            End If
        Next
        Return v
    End Function
    ''' <summary>
    ''' The start cap and its size over the selection, each combined like GetEditor_Value.
    ''' </summary>
    Function GetEditor_StartCap() As EditPropertyValue()
        Return {GetEditor_Value("Property.StrokeStyle.StartCap"), GetEditor_Value("Property.StrokeStyle.StartCapSize")}
    End Function
    Function GetEditor_EndCap() As EditPropertyValue()
        Return {GetEditor_Value("Property.StrokeStyle.EndCap"), GetEditor_Value("Property.StrokeStyle.EndCapSize")}
    End Function
    ''' <summary>
    ''' The first supporting item sets the value; any later item that differs makes it mixed.
    ''' </summary>
    Function GetEditor_Value(p As String) As EditPropertyValue
        Dim v As New EditPropertyValue
        For Each item In Me.Editor.Selection.SelectedItems
            If item.Supports(p) Then
                If v.Supported = False Then
                    v = New EditPropertyValue(True, False, item.vGet(p))
                ElseIf Not Equals(v.Value, item.vGet(p)) Then
                    v.MultiValue = True
                End If
            End If
        Next
        Return v
    End Function

    ''' <summary>
    ''' raiseChanged is not used here. Only a definite value is written, scaled to tenths and
    ''' rounded by CInt to the nearest even number: 1.25 becomes 12.5 and then 12.
    ''' </summary>
    Friend Function SetStartCapSizeValue(value As EditPropertyValue, raiseChanged As Boolean) As Boolean
        Me.BSCapSize.MultiValue = value.MultiValue
        If value.Supported = False Then
            Me.BSCapSize.IsEnabled = False
        ElseIf value.MultiValue Then
            Me.BSCapSize.IsEnabled = True
        Else
            Me.BSCapSize.IsEnabled = True
            ' MultiValue is already copied above, so a mixed or unsupported value leaves the
            ' previous number in the box.
            Me.BSCapSize.Set__Value(CInt(value.Value * 10))
        End If
        Return True
    End Function
    Friend Function SetStartCapValue(value As EditPropertyValue, raiseChanged As Boolean) As Boolean
        Me.BSCap.MultiValue = value.MultiValue
        ' The cap is copied even when the value is mixed or unsupported, and only the enabled
        ' state differs by case. It is set through the selector, which raises no CapChanged.
        If Me.BSCap.Selector.SetCap(CInt(value.Value)) Then Me.BSCap.RefImage()
        If value.Supported = False Then
            Me.BSCap.IsEnabled = False
        ElseIf value.MultiValue Then
            Me.BSCap.IsEnabled = True
        Else
            Me.BSCap.IsEnabled = True
        End If
        Return True
    End Function
    ''' <summary>
    ''' Mirrors SetStartCapSizeValue for the end cap's size box.
    ''' </summary>
    Friend Function SetEndCapSizeValue(value As EditPropertyValue, raiseChanged As Boolean) As Boolean
        Me.BECapSize.MultiValue = value.MultiValue
        If value.Supported = False Then
            Me.BECapSize.IsEnabled = False
        ElseIf value.MultiValue Then
            Me.BECapSize.IsEnabled = True
        Else
            Me.BECapSize.IsEnabled = True
            Me.BECapSize.Set__Value(CInt(value.Value * 10))
        End If
        Return True
    End Function
    Friend Function SetEndCapValue(value As EditPropertyValue, raiseChanged As Boolean) As Boolean
        Me.BECap.MultiValue = value.MultiValue
        ' Mirrors SetStartCapValue: the cap is copied whatever the case, and only the enabled
        ' state differs.
        If Me.BECap.Selector.SetCap(CInt(value.Value)) Then Me.BECap.RefImage()
        If value.Supported = False Then
            Me.BECap.IsEnabled = False
        ElseIf value.MultiValue Then
            Me.BECap.IsEnabled = True
        Else
            Me.BECap.IsEnabled = True
        End If
        Return True
    End Function

    Friend Sub RefreshReversePath()
        Me.BReversePath.IsEnabled = Me.CheckEditor_SupportReversePath()
    End Sub
    ''' <summary>
    ''' True as soon as any selected item supports Action.ReversePath; an empty selection gives
    ''' False.
    ''' </summary>
    Public Function CheckEditor_SupportReversePath() As Boolean
        Dim p = "Action.ReversePath"
        Dim v As New EditPropertyValue
        For i = 0 To Me.Editor.Selection.SelectedItems.Count - 1
            If Me.Editor.Selection.SelectedItems(i).Supports(p) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub BClosePath_CheckedChanged(sender As Object, e As System.EventArgs) Handles BClosePath.CheckedChanged
        ' Goes through the property setter, so the button text is refreshed and UpdateValue
        ' "IsClosedPath" is raised; Supported is kept and MultiValue is cleared.
        Me.IsClosedPath = New EditPropertyValue(Me.IsClosedPath.Supported, False, Me.BClosePath.Checked)
    End Sub
    ''' <summary>
    ''' Choosing a cap that takes a size clears the size box's mixed flag before enabling it.
    ''' StartCap is raised for every cap.
    ''' </summary>
    Private Sub BSCap_Changed(sender As Object, e As System.EventArgs) Handles BSCap.CapChanged
        If (Me.BSCap.Cap = CapType.Triangle) OrElse (Me.BSCap.Cap = CapType.HalfCircle) OrElse (Me.BSCap.Cap = CapType.None) Then
            Me.BSCapSize.IsEnabled = False
        Else
            Me.BSCapSize.MultiValue = False
            Me.BSCapSize.IsEnabled = True
        End If
        RaiseEvent UpdateValue(Me, "StartCap", Me.BSCap.Cap)
    End Sub
    ''' <summary>
    ''' Same rules as BSCap_Changed, applied to the end cap and EndCap.
    ''' </summary>
    Private Sub BECap_Changed(sender As Object, e As System.EventArgs) Handles BECap.CapChanged
        If (Me.BECap.Cap = CapType.Triangle) OrElse (Me.BECap.Cap = CapType.HalfCircle) OrElse (Me.BECap.Cap = CapType.None) Then
            Me.BECapSize.IsEnabled = False
        Else
            Me.BECapSize.MultiValue = False
            Me.BECapSize.IsEnabled = True
        End If
        RaiseEvent UpdateValue(Me, "EndCap", Me.BECap.Cap)
    End Sub
    Private Sub BSCapSize_Changed(sender As Object, e As System.EventArgs) Handles BSCapSize.ValueChanged
        ' Converts the control's tenths back to a size: 30 is sent as 3.
        RaiseEvent UpdateValue(Me, "StartCapSize", Me.BSCapSize.Value / 10)
    End Sub
    Private Sub BECapSize_Changed(sender As Object, e As System.EventArgs) Handles BECapSize.ValueChanged
        RaiseEvent UpdateValue(Me, "EndCapSize", Me.BECapSize.Value / 10)
    End Sub
    ''' <summary>
    ''' Sends positive infinity with True, the same two-element shape the preset buttons send;
    ''' TickPrevious below sends negative infinity.
    ''' </summary>
    Private Sub BUD_TickNext(sender As Object, e As System.EventArgs) Handles BUD.TickNext
        RaiseEvent UpdateValue(Me, "Thickness", {Double.PositiveInfinity, True})
    End Sub
    Private Sub BUD_TickPrevious(sender As Object, e As System.EventArgs) Handles BUD.TickPrevious
        RaiseEvent UpdateValue(Me, "Thickness", {Double.NegativeInfinity, True})
    End Sub

    ''' <summary>
    ''' Matches the sender by reference to seven presets, BL1 to BL7, sending 0.5, 1, 3, 5, 10, 25
    ''' or 50; any other sender raises nothing.
    ''' </summary>
    Private Sub BL_Click(sender As Object, e As System.EventArgs) Handles BL3.Click, BL7.Click, BL6.Click, BL5.Click, BL4.Click, BL2.Click, BL1.Click
        If Object.ReferenceEquals(sender, Me.BL1) Then
            RaiseEvent UpdateValue(Me, "Thickness", {0.5, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL2) Then
            RaiseEvent UpdateValue(Me, "Thickness", {1, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL3) Then
            RaiseEvent UpdateValue(Me, "Thickness", {3, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL4) Then
            RaiseEvent UpdateValue(Me, "Thickness", {5, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL5) Then
            RaiseEvent UpdateValue(Me, "Thickness", {10, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL6) Then
            RaiseEvent UpdateValue(Me, "Thickness", {25, True})
        ElseIf Object.ReferenceEquals(sender, Me.BL7) Then
            RaiseEvent UpdateValue(Me, "Thickness", {50, True})
        End If
    End Sub

    Private Sub BClosePath_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BClosePath.Click
        ' Sends the button's Checked state as it stands when the click is handled.
        RaiseEvent UpdateValue(Me, "IsClosedPath", Me.BClosePath.Checked)
    End Sub
    Private Sub BReversePath_Click(sender As Object, e As System.EventArgs) Handles BReversePath.Click
        ' ReversePath is an action, so its payload is Nothing.
        RaiseEvent UpdateValue(Me, "ReversePath", Nothing)
    End Sub
End Class
