' Shows an overlay editor for a text item on a zoomable, rotatable canvas. StartEditing copies the
' item's content into its own document box, turns canvas input off and lines the box up with the
' item. EndEditing stores the result in Data, turns input back on and raises OnFinish. The G*
' transforms place the text box, and TransformBack copies them onto the ETransformed frame that
' holds the drag handles. TransPT is an extra offset in canvas units that both transform sets
' multiply by the canvas zoom. Drags on the side thumbs change the width, drags on the corners
' change the uniform GTScale, and SetToolBarPosition keeps the toolbar beside the box.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Public Partial Class TextEditor
    Inherits UserControl


    ''' <summary>
    ''' Declared WithEvents so MEditor_NotifyEditorInput can handle its NotifyEditorInput. Assign it
    ''' through the editor property so that the toolbar gets the same instance.
    ''' </summary>
    Public WithEvents _Editor As Editor
    Public Property editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value
            TlBar.Editor = _Editor
        End Set
    End Property


    ''' <summary>
    ''' InitializeComponent must run first because the editor setter uses TlBar. The nested
    ''' editor.Editor is not WithEvents, so its Transformed event is subscribed with AddHandler. The
    ''' layout pass after TxtBox is added gives it measured sizes.
    ''' </summary>
    Public Sub New(ByVal editor As Editor)
        InitializeComponent()

        Me.editor = editor

        AddHandler editor.Editor.Transformed, AddressOf Editor_Transformed

        Container.Children.Add(TxtBox)
        TxtBox.UpdateLayout()
    End Sub
    Friend WithEvents TxtBox As New SPTBox.Document

    ''' <summary>
    ''' Stays Nothing until the first StartEditing, and UpdatePosition does nothing until then.
    ''' </summary>
    Friend CurrentItem As EditText

    Friend _Editing As Boolean
    Public ReadOnly Property Editing As Boolean
        Get
            Return _Editing
        End Get
    End Property

    ''' <summary>
    ''' These record the rotation, scale and origin that UpdatePosition last computed.
    ''' </summary>
    Friend LastAngle, LastScale As Double
    Friend LastTrans As Point

    ''' <summary>
    ''' The order of steps matters here. GTScale is reset to 1 before the content is loaded so each
    ''' session starts unscaled. GTransformed is sized from the box before UpdatePosition, which
    ''' reads it through TransformBack.
    ''' </summary>
    Public Sub StartEditing(ByVal item As EditText)
        _Editing = True

        CurrentItem = item
        TxtBox.Background = CurrentItem.Background
        CurrentItem.Editing = True

        editor.DisableEditorInput(Nothing)
        GTScale.ScaleX = 1
        GTScale.ScaleY = 1
        TxtBox.SetData(item.RTB.GetData)
        ' Nothing for a Point structure is (0,0), so the offset dragged in an earlier session is
        ' cleared.
        Me.TransPT = Nothing
        GTransformed.Width = TxtBox.ActualWidth
        GTransformed.Height = TxtBox.ActualHeight
        TlBar.Document = TxtBox

        UpdatePosition()
        TxtBox.Focus()
    End Sub
    ''' <summary>
    ''' Data is captured before OnFinish is raised, so handlers of that event can read it.
    ''' </summary>
    Public Sub EndEditing()
        _Editing = False

        Data = GetData()
        editor.EnableEditorInput()

        RaiseEvent OnFinish(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Holds {width, height, centre Point in this control's coordinates, combined scale}, in that
    ''' order, as built by GetData.
    ''' </summary>
    Friend Data() As Object
    ''' <summary>
    ''' Any input the canvas reports closes an open session. The Editing check keeps OnFinish from
    ''' being raised twice.
    ''' </summary>
    Private Sub MEditor_NotifyEditorInput(sender As Object, e As EventArgs) Handles _Editor.NotifyEditorInput
        If Editing Then
            EndEditing()
        End If
    End Sub

    Public Sub Editor_Transformed(sender As Object, e As EventArgs)
        If IsVisible Then
            UpdatePosition()
        End If
    End Sub

    ''' <summary>
    ''' Maps the item's origin into editor.Editor.Back to get the translation, and takes the
    ''' rotation and scale from that same transform. The box then sits exactly over the item at the
    ''' current zoom and rotation.
    ''' </summary>
    Public Sub UpdatePosition()
        If CurrentItem Is Nothing Then
            Exit Sub
        End If


        Dim GT As Transform = CurrentItem.TransformToVisual(editor.Editor.Back)
        Dim ref As Point = GT.Transform(New Point(0, 0))

        Dim angle As Double = GT.GetAngle
        Dim scale As Double = GT.GetScale


        GRotate.Angle = angle
        GScale.ScaleX = scale
        GScale.ScaleY = scale
        GTrans.X = ref.X
        GTrans.Y = ref.Y
        LastTrans = ref
        LastAngle = angle
        LastScale = scale

        ' TransPT is kept in canvas units, so it is multiplied by the zoom. For example, TransPT.X
        ' = 10 at Scale 2 gives GTTrans.X = 20.
        GTTrans.X = TransPT.X * editor.Editor.Scale
        GTTrans.Y = TransPT.Y * editor.Editor.Scale

        TransformBack()
        SetToolBarPosition()
    End Sub

    ''' <summary>
    ''' Mirrors the text box placement onto the handle frame. The frame's size is multiplied by both
    ''' scales instead of the frame itself being scaled.
    ''' </summary>
    Friend Sub TransformBack()

        ' The +30 is padding around the text. For example, width 200, GScale 1.5 and GTScale 1
        ' give 200*1.5*1+30 = 330. The 0.004 floor keeps the size positive.
        ETransformed.Width = Math.Max(0.004, GTransformed.ActualWidth * GScale.ScaleX * GTScale.ScaleX + 30)
        ETransformed.Height = Math.Max(0.004, GTransformed.ActualHeight * GScale.ScaleY * GTScale.ScaleY + 30)
        ETrans.X = GTrans.X
        ETrans.Y = GTrans.Y
        ERotate.Angle = GRotate.Angle

        ETTrans.X = TransPT.X * editor.Editor.Scale
        ETTrans.Y = TransPT.Y * editor.Editor.Scale
    End Sub

    ''' <summary>
    ''' Needs CurrentItem to be set, so call it only after StartEditing. The centre point is mapped
    ''' through all of TxtBox's transforms into this control. The last entry multiplies the item's
    ''' scale by the corner-drag scale, so 2 * 1.5 gives 3.
    ''' </summary>
    Public Function GetData() As Object()
        Dim data As List(Of Object) = New List(Of Object)
        data.Add(TxtBox.ActualWidth)
        data.Add(TxtBox.ActualHeight)
        Dim TransToBack As GeneralTransform = TxtBox.TransformToVisual(Me)
        Dim transCP As New Point(TxtBox.ActualWidth / 2, TxtBox.ActualHeight / 2)
        Dim _Element As Point = TransToBack.Transform(transCP)
        data.Add(_Element)
        data.Add(CurrentItem.Scale * GTScale.ScaleX)
        Return data.ToArray
    End Function

    Public Event OnFinish As EventHandler

    ''' <summary>
    ''' Hiding or showing the control ends a running session.
    ''' </summary>
    Private Sub TextEditor_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If _Editing Then EndEditing()
    End Sub

    Private Sub TextEditor_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown

    End Sub

    Private Sub TextEditor_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp

    End Sub

    Private Sub currentRTB_LayoutUpdated(sender As Object, e As EventArgs) Handles TxtBox.LayoutUpdated

    End Sub

    ''' <summary>
    ''' Fires when currentRTB_SizeChanged resizes GTransformed, so the frame follows the text box.
    ''' </summary>
    Private Sub GTransformed_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles GTransformed.SizeChanged
        TransformBack()
    End Sub

    Private Sub GScale_Changed(sender As Object, e As EventArgs) Handles GScale.Changed

    End Sub

    ''' <summary>
    ''' The value is an on-screen width that includes GScale, so it is divided back out. For
    ''' example, 300 at GScale 1.5 gives a box width of 200. The floor matches the 0.004 used
    ''' elsewhere.
    ''' </summary>
    Friend Sub SetRTBWidth(ByVal value As Double)

        If TxtBox Is Nothing Then Exit Sub
        TxtBox.Width = Math.Max(0.004, value / GScale.ScaleX)
    End Sub

#Region "resizes"
#Region "Laterales"
    ''' <summary>
    ''' The press point goes into the shared field p. Each handle captures the mouse while it drags,
    ''' so only one gesture writes p at a time.
    ''' </summary>
    Private Sub TRight_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TRight.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(TRight)
            TRight.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    Private Sub TRight_MouseMove(sender As Object, e As MouseEventArgs) Handles TRight.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso TRight.IsMouseCaptured Then
            Dim rel As Point = e.GetPosition(TRight)

            ' The new on-screen width is the current one plus the drag distance, divided by the
            ' corner-drag scale.
            SetRTBWidth(TxtBox.Width * GScale.ScaleX + (rel.X - p.X) / GTScale.ScaleX)

            e.Handled = True
        End If
    End Sub

    Private Sub TRight_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles TRight.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso TRight.IsMouseCaptured Then
            TRight.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' p and moved are shared by all the drag handlers below.
    ''' </summary>
    Dim p As Point
    Dim moved As Boolean
    Private Sub Backgrid_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Backgrid.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(Backgrid)
            moved = False
            Backgrid.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Any movement hands the gesture to editor.Editor. Its capture is reset, its drag fields are
    ''' seeded with the press point, Anim is stopped and the canvas captures the mouse. Because
    ''' capture is exclusive, Backgrid loses it, so the later MouseUp fails its IsMouseCaptured
    ''' check.
    ''' </summary>
    Private Sub Backgrid_MouseMove(sender As Object, e As MouseEventArgs) Handles Backgrid.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso Backgrid.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(Backgrid)

            If p <> pa Then
                editor.Editor.ReleaseMouseCapture()
                editor.Editor.p = p
                editor.Editor.Lp = p
                editor.Editor.moved = False
                editor.Editor.IsLastRotate = False
                editor.Editor.Anim.Stop()
                editor.Editor.CaptureMouse()
                moved = True
            Else
                e.Handled = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Only a press and release without movement reaches here, and it closes the editor.
    ''' </summary>
    Private Sub Backgrid_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Backgrid.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso Backgrid.IsMouseCaptured Then
            If Not moved Then
                EndEditing()
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Releasing capture means the following MouseUp will not end editing.
    ''' </summary>
    Private Sub Backgrid_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Backgrid.MouseWheel
        If Backgrid.IsMouseCaptured Then
            Backgrid.ReleaseMouseCapture()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Realigns when the overlay itself is resized.
    ''' </summary>
    Private Sub TextEditor_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If IsVisible Then UpdatePosition()
    End Sub

    Friend _TransPT As Point
    ''' <summary>
    ''' The setter pushes the zoomed offset into both GTTrans and ETTrans. Assigning the current
    ''' value again returns early without writing either.
    ''' </summary>
    Public Property TransPT() As Point
        Get
            Return _TransPT
        End Get
        Set(ByVal value As Point)
            If _TransPT = value Then Exit Property
            _TransPT = value
            GTTrans.X = value.X * editor.Editor.Scale
            GTTrans.Y = value.Y * editor.Editor.Scale

            ETTrans.X = value.X * editor.Editor.Scale
            ETTrans.Y = value.Y * editor.Editor.Scale
        End Set
    End Property

    Private Sub TLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TLeft.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(TLeft)
            TLeft.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Dragging left makes pa.X smaller than p.X, which widens the box, and TransPT moves it left
    ''' by the same drag. For example, width 200 with both scales at 1 and a drag of -20 gives 220.
    ''' The change is applied only while the width stays above the 0.004 floor.
    ''' </summary>
    Private Sub TLeft_MouseMove(sender As Object, e As MouseEventArgs) Handles TLeft.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso TLeft.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(TLeft)
            Dim change As Double = TxtBox.Width * GScale.ScaleX + (p.X - pa.X) / GTScale.ScaleX
            If change > 4 / 1000 Then
                TransPT += New Point((pa.X - p.X) / editor.Editor.Scale, 0)
                SetRTBWidth(change)
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub TLeft_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles TLeft.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso TLeft.IsMouseCaptured Then
            TLeft.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Presses on VTopLeft and TBottom are also routed here. They are measured against TTop and
    ''' make TTop capture the mouse, so their drags reach TTop_MouseMove and move the box.
    ''' </summary>
    Private Sub TTop_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TTop.MouseDown, VTopLeft.MouseDown, TBottom.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(TTop)
            TTop.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    Private Sub TTop_MouseMove(sender As Object, e As MouseEventArgs) Handles TTop.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso TTop.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(TTop)

            ' The drag distance is divided by the zoom to keep TransPT in canvas units. Only the
            ' toolbar is repositioned, because the TransPT setter has already moved both transform
            ' sets.
            TransPT += New Point((pa.X - p.X) / editor.Editor.Scale, (pa.Y - p.Y) / editor.Editor.Scale)
            SetToolBarPosition()
            e.Handled = True
        End If
    End Sub

    Private Sub TTop_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles TTop.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso TTop.IsMouseCaptured Then
            TTop.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    Private Sub VBottomRight_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles VBottomRight.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(VBottomRight)
            VBottomRight.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' The frame's longer side, minus its 30 of padding, is the reference length. For example, a
    ''' frame width of 330 gives 300, a drag of +30 gives scale 0.1, and GTScale goes from 1 to 1.1.
    ''' Shrinking stops once the reference plus the drag falls below 10.
    ''' </summary>
    Private Sub VBottomRight_MouseMove(sender As Object, e As MouseEventArgs) Handles VBottomRight.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso VBottomRight.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(VBottomRight)
            pa = pa - p

            Dim scale, distantce As Double
            If ETransformed.ActualWidth > ETransformed.ActualHeight Then
                distantce = ETransformed.ActualWidth - 30
                scale = pa.X / distantce
                If pa.X < 0 AndAlso distantce + pa.X < 10 Then scale = 0
            Else
                distantce = ETransformed.ActualHeight - 30
                scale = pa.Y / distantce
                If pa.Y < 0 AndAlso distantce + pa.Y < 10 Then scale = 0
            End If


            ' A ratio below -1 would give a negative scale, so it is dropped instead.
            If scale < -1 Then scale = 0
            GTScale.ScaleX = Math.Max(0, GTScale.ScaleX + GTScale.ScaleX * scale)
            GTScale.ScaleY = GTScale.ScaleX

            TransformBack()
            e.Handled = True
        End If
    End Sub

    Private Sub VBottomRight_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles VBottomRight.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso VBottomRight.IsMouseCaptured Then
            VBottomRight.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Wheel events are swallowed while a corner is being dragged.
    ''' </summary>
    Private Sub VBottomRight_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles VBottomRight.MouseWheel
        If VBottomRight.IsMouseCaptured Then
            e.Handled = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' UpdateLayout makes the frame's transform current before its four corners are mapped into
    ''' this control.
    ''' </summary>
    Public Sub SetToolBarPosition()
        ETransformed.UpdateLayout()
        Dim toBack As GeneralTransform = ETransformed.TransformToVisual(Me)

        Dim refs(3) As Point
        refs(0) = toBack.Transform(New Point(0, 0))
        refs(1) = toBack.Transform(New Point(ETransformed.ActualWidth, 0))
        refs(2) = toBack.Transform(New Point(ETransformed.ActualWidth, ETransformed.ActualHeight))
        refs(3) = toBack.Transform(New Point(0, ETransformed.ActualHeight))


        ' Brings the angle into 0..360. For example, -30 Mod 360 = -30, plus 360 gives 330, and
        ' 330 Mod 360 = 330.
        Dim angle As Double = GRotate.Angle
        angle = angle Mod 360
        angle = angle + 360
        angle = angle Mod 360
        Dim margin As Double = 10

        ' Each 90-degree range picks a different corner of the frame. Within 10 degrees of that
        ' range's diagonal, for example 35 to 55, the anchor is not shifted. Below that band the
        ' anchor moves right by half the toolbar width, and above it moves left.
        Dim Ref As Point
        If angle < 90 Then
            Ref = refs(0)
            If angle < 45 - margin Then Ref.X += TlBar.ActualWidth / 2
            If angle > 45 + margin Then Ref.X -= TlBar.ActualWidth / 2
        ElseIf angle < 180 Then
            Ref = refs(3)
            If angle < 135 - margin Then Ref.X += TlBar.ActualWidth / 2
            If angle > 135 + margin Then Ref.X -= TlBar.ActualWidth / 2
        ElseIf angle < 270 Then
            Ref = refs(2)
            If angle < 225 - margin Then Ref.X += TlBar.ActualWidth / 2
            If angle > 225 + margin Then Ref.X -= TlBar.ActualWidth / 2
        Else
            Ref = refs(1)
            If angle < 315 - margin Then Ref.X += TlBar.ActualWidth / 2
            If angle > 315 + margin Then Ref.X -= TlBar.ActualWidth / 2
        End If

        ' Centres the toolbar on the anchor and places it 20 above. It is clamped horizontally to
        ' the control and kept at Y 0 or below. For example, at angle 20 the +w/2 and -w/2 cancel,
        ' so the toolbar's left edge lines up with the corner.
        Ref = New Point(Math.Min(Me.ActualWidth - TlBar.ActualWidth, Math.Max(0, Ref.X - TlBar.ActualWidth / 2)), Math.Max(0, Ref.Y - TlBar.ActualHeight - 20))
        ' The position is truncated toward zero and then offset by half a unit.
        TlBar.Margin = New Thickness(Fix(Ref.X) + 0.5, Fix(Ref.Y) + 0.5, 0, 0)
    End Sub

    ''' <summary>
    ''' Keeps GTransformed the same size as the text box. Its SizeChanged handler then refreshes the
    ''' frame.
    ''' </summary>
    Private Sub currentRTB_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles TxtBox.SizeChanged
        GTransformed.Width = TxtBox.ActualWidth
        GTransformed.Height = TxtBox.ActualHeight
    End Sub

    Private Sub currentRTB_TextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles TxtBox.TextInput

    End Sub

    ''' <summary>
    ''' Maps the caret's centre into Renderer coordinates and then into Back. If that point lies
    ''' outside the canvas area, it asks editor.Editor for a translation that involves the caret
    ''' point. It then applies that translation as the current frame, keeping the current scale and
    ''' rotation.
    ''' </summary>
    Private Sub currentRTB_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TxtBox.KeyDown
        Dim rect As Rect = TxtBox.caret.Position.Rect

        Dim index1 As Point = New Point(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)
        Dim transform As Transform = CType(TxtBox.caret.Line.TransformToVisual(editor.Editor.Renderer), Transform)
        index1 = transform.Transform(index1)

        Dim index2 As Point
        transform = CType(editor.Editor.Renderer.TransformToVisual(editor.Editor.Back), Transform)
        index2 = transform.Transform(index1)
        rect = New Rect(0, 0, editor.Editor.ActualWidth, editor.Editor.ActualHeight)
        If rect.Contains(index2) Then Exit Sub

        index1 = editor.Editor.GetDirectTranslationPoint(New Point(0, 0), index1, editor.Editor.Scale, editor.Editor.Rotate)

        editor.Editor.SetCurrentFrame(New AnimationFrame(editor.Editor.Scale, editor.Editor.Rotate, index1.X, index1.Y))
    End Sub

    ''' <summary>
    ''' Ctrl+Enter is marked handled so no line break is inserted. Layout runs before the item is
    ''' selected so the selection reflects the item's edited size.
    ''' </summary>
    Private Sub currentRTB_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles TxtBox.PreviewKeyDown
        If e.Key = Key.Return Then
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                e.Handled = True
                EndEditing()
                CurrentItem.UpdateLayout()
                editor.UpdateLayout()
                editor.Selection.SetSelection(CurrentItem)
                editor.Selection.RefreshSelection()
            End If
        End If
    End Sub

    Private Sub VTopRight_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles VTopRight.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(VTopRight)
            VTopRight.CaptureMouse()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same ratio rule as VBottomRight, but it always uses the frame width. A ratio of -1 or more
    ''' keeps the scale at zero or above without a Max.
    ''' </summary>
    Private Sub VTopRight_MouseMove(sender As Object, e As MouseEventArgs) Handles VTopRight.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso VTopRight.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(VTopRight)
            pa = pa - p
            Dim scale As Double
            Dim distantce As Double = ETransformed.ActualWidth - 30
            scale = pa.X / distantce
            If pa.X < 0 AndAlso distantce + pa.X < 10 Then scale = 0

            If scale < -1 Then scale = 0
            GTScale.ScaleX = GTScale.ScaleY + GTScale.ScaleY * scale
            GTScale.ScaleY = GTScale.ScaleX
            TransformBack()
            e.Handled = True
        End If
    End Sub

    Private Sub VTopRight_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles VTopRight.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso VTopRight.IsMouseCaptured Then
            VTopRight.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    Private Sub VBottomLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles VBottomLeft.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            p = e.GetPosition(VBottomLeft)
            VBottomLeft.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Uses the full frame height with a cutoff of 40. This matches the other corners' reference
    ''' length minus 30 with a cutoff of 10.
    ''' </summary>
    Private Sub VBottomLeft_MouseMove(sender As Object, e As MouseEventArgs) Handles VBottomLeft.MouseMove
        If e.LeftButton = MouseButtonState.Pressed AndAlso VBottomLeft.IsMouseCaptured Then
            Dim pa As Point = e.GetPosition(VBottomLeft)
            pa = pa - p
            Dim scale As Double
            Dim distantce As Double = ETransformed.ActualHeight
            scale = pa.Y / distantce
            If pa.Y < 0 AndAlso distantce + pa.Y < 40 Then scale = 0

            If scale < -1 Then scale = 0
            GTScale.ScaleX = GTScale.ScaleY + GTScale.ScaleY * scale
            GTScale.ScaleY = GTScale.ScaleX
            TransformBack()
            e.Handled = True
        End If
    End Sub

    Private Sub VBottomLeft_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles VBottomLeft.MouseUp
        If e.ChangedButton = MouseButton.Left AndAlso VBottomLeft.IsMouseCaptured Then
            VBottomLeft.ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    Private Sub VTopLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles VTopLeft.MouseDown

    End Sub

    Private Sub UserControl1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub TextEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown


    End Sub
End Class
