' A user control that holds two presentation settings, an aspect choice (0, 1 or 2) and a start
' frame, and shows them through three toggle buttons and two labels. Click and mouse-up handlers
' each build a fresh ChangeCollection and call SetAspect or SetStartFrame. Those setters store the
' value, record an EditorChange with the old and new values, and redraw the display. The handler
' then hands the collection to the editor's change manager, but only when something changed.
' Editor must be assigned before any handler runs, since the handlers use it without a null check.
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Drawing
Imports Pen = System.Windows.Media.Pen
Imports System.Windows
Imports System.Windows.Forms
Imports Path = System.IO.Path
Imports File = System.IO.File
Imports WPFControls.Controls
Imports System.Windows.Media

Partial Public Class Quicks
#Region "PROPERTIES"
    'les properties de cette user control 
    Friend _Editor As Editor
    ''' <summary>
    ''' Holds 0, 1 or 2: Bun shows 0, B43 shows 1 and B169 shows 2.
    ''' </summary>
    Friend _Aspect As Byte
    ''' <summary>
    ''' Holds Nothing, the string "Overview", a CustomTransitionFrame or an EditItem; the display
    ''' and the frame conversion both branch on its runtime type.
    ''' </summary>
    Friend _StartFrame As Object 'Balise de start 

#Region "INIT"
    'the constructor 
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Runs before any Editor is assigned, so a new control shows "Frame : Not set".
        RefreshStartFrame()
    End Sub
#End Region

    Public Property Editor() As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value
            ' Refresh returns at once when Editor is Nothing and does nothing further otherwise.
            Refresh()

        End Set
    End Property

    Public Sub Refresh()
        If Editor Is Nothing Then Exit Sub

    End Sub

#Region "CLicK HANDLERS"
    'Hook pour le a propos
    Private Sub BAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BAbout.Click
        ' Closes the editor's dropdown before the about view is shown.
        Editor.DropDown.Hide()
        MainWindowManager.Current.ShowAbout()
    End Sub

#End Region

#End Region

    Private Sub Quicks_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Only becoming visible triggers a refresh; hiding does not.
        If e.NewValue = True Then
            Refresh()
        End If
    End Sub

#Region "ASPECT CHANGE GESTION"

    Public ReadOnly Property Aspect() As Byte
        Get
            Return _Aspect
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing for changes applies the value without recording it. Out-of-range values
    ''' wrap: 5 becomes 0, and if the aspect is already 0 nothing is recorded or redrawn.
    ''' </summary>
    Public Sub SetAspect(ByVal value As Byte, ByVal changes As ChangeCollection)

        'Gestion des bornes
        If value > 2 Then value = 0

        ' This early exit leaves the caller's collection empty on a repeated click, so no change
        ' reaches the change manager.
        If _Aspect = value Then Exit Sub

        Dim Oldval As Byte = _Aspect
        _Aspect = value

        'ecriture du tout
        If changes IsNot Nothing Then _
        changes.Add(New EditorChange(Editor, "Action", "ChangeAspect", "OldValue", Oldval, "NewValue", value))

        RefreshAspect()
    End Sub
    ''' <summary>
    ''' Exactly one of the three buttons ends up checked, and any value other than 1 or 2 checks
    ''' Bun.
    ''' </summary>
    Sub RefreshAspect()
        'Le 1:1 est le value 0
        If _Aspect = 1 Then
            B43.SetChecked(True)
            B169.SetChecked(False)
            Bun.SetChecked(False)
        ElseIf _Aspect = 2 Then
            B43.SetChecked(False)
            B169.SetChecked(True)
            Bun.SetChecked(False)
        Else
            B43.SetChecked(False)
            B169.SetChecked(False)
            Bun.SetChecked(True)
        End If
    End Sub

    Private Sub BAspect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Bun.Click, B169.Click, B43.Click

        'La changeCollection 
        Dim changes As New ChangeCollection

        'l'event du click 
        If sender Is B169 Then
            SetAspect(2, changes)
        ElseIf sender Is B43 Then
            SetAspect(1, changes)
        ElseIf sender Is Bun Then
            SetAspect(0, changes)
        End If

        'l'ajout a la changeCollection

        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)

    End Sub

#End Region

#Region "Start FRAME GESTION"

    Public ReadOnly Property StartFrame() As Object
        Get
            Return _StartFrame
        End Get
    End Property
    ''' <summary>
    ''' The start frame as a frame; no start frame and "Overview" show every item.
    ''' </summary>
    Public Function GetStartFrameAsCustom() As CustomTransitionFrame
        ' A custom frame is returned as is, and an EditItem is converted through the inner editor.
        If TypeOf StartFrame Is CustomTransitionFrame Then Return StartFrame
        If TypeOf StartFrame Is EditItem Then Return Editor.Editor.GetCustomFrameFromItem(StartFrame)
        ' Nothing, "Overview" and any other value all fall through to the overview frame.
        Return Editor.Editor.GetOverViewFrame
    End Function


    Public Sub SetStartFrame(ByVal value As Object, ByVal changes As ChangeCollection)

        ' Is compares references, so setting the same object again records nothing.
        If StartFrame Is value Then Exit Sub

        Dim Oldval As Object = _StartFrame
        _StartFrame = value

        'ecriture du tout
        If changes IsNot Nothing Then _
        changes.Add(New EditorChange(Editor, "Action", "ChangeStartFrame", "OldValue", Oldval, "NewValue", value))

        RefreshStartFrame()

    End Sub

    ''' <summary>
    ''' A value of any other type leaves both labels unchanged.
    ''' </summary>
    Sub RefreshStartFrame()
        If StartFrame Is Nothing Then
            L1.Content = "Frame :"
            L2.Content = "Not set"
        ElseIf TypeOf StartFrame Is String AndAlso DirectCast(StartFrame, String) = "Overview" Then
            L1.Content = "Frame :"
            L2.Content = "Overview"
        ElseIf TypeOf StartFrame Is CustomTransitionFrame Then
            L1.Content = "Frame :"
            L2.Content = "Custom"
        ElseIf TypeOf StartFrame Is EditItem Then
            L1.Content = "Element :"
            L2.Content = DirectCast(StartFrame, EditItem).Name
        End If
    End Sub


#End Region

#Region "START FRAME DRAG AND DROP SURCHARGE"
    'Pour eviter de perdre le tracking
    Private Sub LCFrame_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LCFrame.MouseDown, LOFrame.MouseDown, Lclr.MouseDown
        ' Capturing the mouse keeps the matching MouseUp on this label even if the pointer leaves
        ' it.
        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True
            DirectCast(sender, FrameworkElement).CaptureMouse()
        End If
    End Sub


    Private Sub LOFrame_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LCFrame.MouseUp, LOFrame.MouseUp, Lclr.MouseUp
        ' Stays empty unless a left release over a label changes the start frame.
        Dim changes As New ChangeCollection


        If e.ChangedButton = MouseButton.Left Then
            e.Handled = True

            Dim ele As FrameworkElement = DirectCast(sender, FrameworkElement)
            ele.ReleaseMouseCapture()

            ' Releasing outside the label cancels the action after capture is released.
            If ele.IsMouseOver Then

                If sender Is LOFrame Then
                    SetStartFrame("Overview", changes)

                ElseIf sender Is LCFrame Then

                    ' Captures the current view as a custom frame using inverse scale and negated
                    ' rotation, so a view scale of 2 stores 0.5.
                    Dim center As Windows.Point
                    Dim frame As CustomTransitionFrame
                    ' Reads scale, rotation, size and current frame from whichever view is active.
                    If Editor.IsPreviewRendererActive Then
                        center = Editor.PRenderer.getFrameCenter(Editor.PRenderer.GetCurrentFrame)
                        frame = New CustomTransitionFrame(1 / Editor.PRenderer.Scale, -Editor.PRenderer.Roation, center, New Windows.Size(Editor.PRenderer.ActualWidth, Editor.PRenderer.ActualHeight))
                    Else
                        ' The center still comes from PRenderer.getFrameCenter, applied to the
                        ' inner editor's current frame.
                        center = Editor.PRenderer.getFrameCenter(Editor.Editor.GetcurrentFrame)
                        frame = New CustomTransitionFrame(1 / Editor.Editor.Scale, -Editor.Editor.Rotate, center, New Windows.Size(Editor.Editor.ActualWidth, Editor.Editor.ActualHeight))
                    End If

                    SetStartFrame(frame, changes)

                ElseIf sender Is Lclr Then

                    SetStartFrame(Nothing, changes)
                End If
            End If

        End If
        'l'ajout a la changeCollection

        If changes.Count > 0 Then Editor.ChangeManager.AddDone(changes)


    End Sub

#End Region

    Private Sub BGTStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BGTStart.Click
        If Editor.IsPreviewRendererActive Then
            ' Converts the start frame with GetStartFrameAsCustom and moves the active view to it.
            Editor.PRenderer.GoToFrame(Editor.PRenderer.GetCustomFrame(GetStartFrameAsCustom), 7)
        Else
            Editor.Editor.GoToFrame(Editor.Editor.GetCustomFrame(GetStartFrameAsCustom), 7)
        End If
    End Sub
End Class
