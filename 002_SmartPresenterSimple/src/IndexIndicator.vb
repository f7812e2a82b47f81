' Displays a round 22-pixel numbered button for a transition, and builds a matching "+" button
' (Adder) that shares the same scale and rotation transforms. Rotating the disc turns each label
' the opposite way, so the text stays level. A click selects and shows the linked Transition in
' its editor pane. Dragging either button off itself while the transition editor is in the frame
' hands off to StartChange or StartInsert. Transition must be assigned before any click or mouse
' move, because every handler dereferences it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class IndexIndicator
    Inherits WPFControls.Controls.Button

    Public WithEvents Adder As New WPFControls.Controls.Button

    Public Transition As VTransitionEffect

    ''' <summary>
    ''' Applied to both buttons, pivoting at their top-left corners; _RotationInner is applied to
    ''' both labels.
    ''' </summary>
    Public _RotationOuter As New Media.RotateTransform(0)
    Public _RotationInner As New Media.RotateTransform(0)
    ''' <summary>
    ''' A single instance is placed in both buttons' transform groups, so setting Scale resizes the
    ''' indicator and the adder together.
    ''' </summary>
    Friend _Scale As New ScaleTransform

    Friend _Number As Integer

    Public Property Rotation As Double
        Get
            Return _RotationOuter.Angle
        End Get
        Set(ByVal value As Double)
            ' Setting 30 gives the disc 30 and its label -30 about the label's center, which
            ' cancels out and keeps the digits upright.
            Me._RotationOuter.Angle = value
            Me._RotationInner.Angle = -value

        End Set
    End Property
    ''' <summary>
    ''' Scales both axes by the same factor; the getter reads only ScaleX.
    ''' </summary>
    Public Property Scale As Double
        Get
            Return _Scale.ScaleX
        End Get
        Set(ByVal value As Double)
            Me._Scale.ScaleX = value
            Me._Scale.ScaleY = value
        End Set
    End Property

    Public Property Number As Integer
        Get
            Return _Number
        End Get
        Set(ByVal value As Integer)
            _Number = value
            ' -1 shows "-" instead of a number.
            If _Number = -1 Then
                Me.Text = "-"
            Else
                ' The integer is converted implicitly to its decimal text.
                Me.Text = _Number

            End If
            ' Shrinks the font as digits grow: "7" uses 14, "42" uses 12 and "125" uses 10; four
            ' or more characters keep the previous size.
            If Me.Text.Length = 1 Then
                Me.FontSize = 14
            ElseIf Me.Text.Length = 2 Then
                Me.FontSize = 12
            ElseIf Me.Text.Length = 3 Then
                Me.FontSize = 10
            End If
            ' Higher numbers draw above lower ones; -1 sinks below siblings with the default
            ' z-index of 0.
            Panel.SetZIndex(Me, _Number)
        End Set
    End Property

    Public Sub New()

        ' Lets code that receives the adder reach back to its indicator.
        Adder.Tag = Me
        Me.Width = 22
        Me.Height = 22
        ' Initial font sizing from the starting text; setting Number resizes it again.
        If Not Me.Text Is Nothing Then
            If Me.Text.Length = 0 Then
                Me.FontSize = 10
            ElseIf Me.Text.Length = 1 Then
                Me.FontSize = 14
            ElseIf Me.Text.Length = 2 Then
                Me.FontSize = 12
            ElseIf Me.Text.Length = 3 Then
                Me.FontSize = 10
            End If
        End If
        Me.Focusable = False
        Me.IsTabStop = False
        Me.VerticalAlignment = Windows.VerticalAlignment.Top
        Me.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ' A radius of half the 22-pixel size makes the button a circle.
        Me.CornerRadius = New CornerRadius(11)
        Me.Foreground = Media.Brushes.White
        Me.RenderTransformOrigin = New Point(0, 0)
        ' Scale is added before rotation, so the disc is scaled first and then turned about its
        ' top-left corner.
        Dim n As New TransformGroup
        n.Children.Add(_Scale)
        n.Children.Add(_RotationOuter)
        Me.RenderTransform = n
        Me.Location = New Point(0, 0)
        Lab.RenderTransform = _RotationInner
        Lab.RenderTransformOrigin = New Point(0.5, 0.5)

        '----------
        Adder.Width = 22
        Adder.Height = 22
        Adder.Text = "+"
        Adder.Focusable = False
        Adder.IsTabStop = False
        Adder.VerticalAlignment = Windows.VerticalAlignment.Top
        Adder.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Adder.CornerRadius = New CornerRadius(11)
        Adder.Foreground = Media.Brushes.White
        Adder.RenderTransformOrigin = New Point(0, 0)
        ' A separate group is needed for Adder, but it holds the same transform instances, so the
        ' two buttons move as one.
        Dim n2 As New TransformGroup
        n2.Children.Add(_Scale)
        n2.Children.Add(_RotationOuter)
        Adder.RenderTransform = n2
        Adder.Location = New Point(0, 0)
        Adder.Lab.RenderTransform = _RotationInner
        Adder.Lab.RenderTransformOrigin = New Point(0.5, 0.5)

    End Sub


    ' EVENTZ
    Private Sub IndexIndicator_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

        Transition.Editor.APane.SetSelection(Transition)
        Transition.Editor.APane.ShowItem(Transition)
    End Sub

    Private Sub IndexIndicator_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' Dragging is only allowed while the frame is showing the transition editor.
        If Object.ReferenceEquals(Transition.Editor.Editor.VFrame.Child, Transition.Editor.TransitionEditor) Then
            If Me.IsMouseCaptured AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
                ' A null hit test means the pointer has left the button while it holds capture
                ' with the left button down; this is when the drag hands off.
                If VisualTreeHelper.HitTest(Me, e.GetPosition(Me)) Is Nothing Then
                    Me.ReleaseMouseCapture()

                    Transition.Editor.TransitionEditor.StartChange(Me)
                End If
            End If
        End If
    End Sub

    Private Sub AdderIndicator_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Adder.MouseMove
        If Object.ReferenceEquals(Transition.Editor.Editor.VFrame.Child, Transition.Editor.TransitionEditor) Then
            If Me.Adder.IsMouseCaptured AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
                If VisualTreeHelper.HitTest(Me.Adder, e.GetPosition(Me.Adder)) Is Nothing Then
                    Me.Adder.ReleaseMouseCapture()

                    ' Unlike the indicator itself, the adder starts an insert rather than a
                    ' change.
                    Transition.Editor.TransitionEditor.StartInsert(Me)
                End If
            End If
        End If
    End Sub

End Class
