' Displays one start page entry as an image and text taken from a StartItemData, and makes the
' whole tile behave like a button. SetData, and the data's Changed event, both call Refresh to
' redraw the tile. A left mouse press or the Space key moves the tile into a pressed state.
' Releasing it raises Click, while RefreshVisual repaints the background from the pressed, hover
' and focus states. The separate options button raises OptionsButtonClicked.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class StartItem
    ''' <summary>
    ''' Because of WithEvents, assigning a new object moves the Changed handler from the old data to
    ''' the new one.
    ''' </summary>
    Friend WithEvents _data As StartItemData
    Public ReadOnly Property Data As StartItemData
        Get
            Return _data
        End Get
    End Property

    Public Sub New(data As StartItemData)
        ' Chaining to New() runs InitializeComponent first, so Image1 and TText exist when SetData
        ' calls Refresh.
        Me.New()
        SetData(data)
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' If the options icon cannot load, the error is swallowed and the button is left without
        ' an image.
        Try

            Bo.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/optionsblack.png"))
        Catch ex As Exception

        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Public Sub Refresh()
        ' Null data clears the image, text and tooltip instead of reading through a missing
        ' object.
        If _data Is Nothing Then
            Image1.Source = Nothing
            TText.Text = ""

            Me.ToolTip = Nothing
            Return
        End If

        Image1.Source = Data.Image
        TText.Text = Data.Text

        ' The tooltip shows the source path only when tooltips are enabled and the path is not
        ' empty.
        If _UseToolTip = True Then
            If _data.Source = "" Then
                Me.ToolTip = Nothing
            Else
                Me.ToolTip = _data.Source
            End If

        Else
            Me.ToolTip = Nothing
        End If


    End Sub

    Public Sub SetData(value As StartItemData)
        _data = value
        Refresh()
    End Sub

    Private Sub _data_Changed(sender As Object, e As EventArgs) Handles _data.Changed
        Refresh()
    End Sub

    Public Event Click As EventHandler
    ''' <summary>
    ''' New tiles count as files until Type is set.
    ''' </summary>
    Friend _Type As StartITemType = StartITemType.File

    Public Property Type As StartITemType
        Get
            Return _Type
        End Get
        Set(value As StartITemType)
            _Type = value
        End Set
    End Property
    Friend _UseToolTip As Boolean
    Public Property UseToolTip As Boolean
        Get
            Return _UseToolTip
        End Get
        Set(value As Boolean)
            ' An unchanged value skips the Refresh.
            If _UseToolTip = value Then
                Exit Property
            End If
            _UseToolTip = value
            Refresh()
        End Set
    End Property

    Public Sub RefreshVisual()
        ' Pressed takes priority, with a darker blue than hover or keyboard focus. Otherwise the
        ' background is transparent.
        If Me.IsMouseCaptured OrElse _IsSpacePressed Then
            Back.Background = New SolidColorBrush(Color.FromArgb(255, 79, 150, 221))
        Else
            If Me.IsKeyboardFocused OrElse Me.IsMouseOver Then
                Back.Background = New SolidColorBrush(Color.FromArgb(255, 99, 180, 251))
            Else
                Back.Background = Brushes.Transparent
            End If
        End If
    End Sub


    Friend _IsSpacePressed As Boolean
    Public ReadOnly Property IsSpacePressed As Boolean
        Get
            Return _IsSpacePressed
        End Get
    End Property
    Friend Sub SetIsSpacePressed(value As Boolean)
        If _IsSpacePressed = value Then
            Exit Sub
        End If
        _IsSpacePressed = value
        RefreshVisual()
    End Sub
    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Each of these four property changes can alter the highlight, so all of them trigger a
        ' repaint.
        If e.Property.Equals(IsMouseOverProperty) Then
            RefreshVisual()
        ElseIf e.Property.Equals(IsVisibleProperty) Then
            RefreshVisual()
        ElseIf e.Property.Equals(UIElement.IsMouseCapturedProperty) Then
            RefreshVisual()
        ElseIf e.Property.Equals(UIElement.IsKeyboardFocusedProperty) Then
            RefreshVisual()
        End If
    End Sub

    Private Sub StartItem_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Space Then
            SetIsSpacePressed(True)
        End If
    End Sub
    Private Sub StartItem_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.Space Then
            SetIsSpacePressed(False)
            ' The space state is cleared before Click is raised, so the tile shows its normal
            ' highlight again.
            RaiseEvent Click(Me, Nothing)
        End If
    End Sub

    Private Sub StartItem_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            ' Capturing the mouse makes MouseUp arrive here even if the pointer leaves. The
            ' IsMouseOver check then cancels the click when the button is released outside the
            ' tile.
            CaptureMouse()
            e.Handled = True

        End If
    End Sub
    Private Sub StartItem_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = MouseButton.Left Then
            ReleaseMouseCapture()
            If Me.IsMouseOver Then
                RaiseEvent Click(Me, Nothing)
            End If
            e.Handled = True
        End If
    End Sub

    Public Event OptionsButtonClicked As EventHandler
    Private Sub Bo_Click(sender As Object, e As EventArgs) Handles Bo.Click
        RaiseEvent OptionsButtonClicked(Me, Nothing)
    End Sub

End Class
