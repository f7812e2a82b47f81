' Presents a 16 by 4 grid of colored rectangles as a color picker. The constructor collects the
' designer-declared cells into RectMatrix and hooks their MouseEnter. Hovering a cell moves a
' selection frame over it, and releasing the mouse on that frame copies the cell's color into
' Brush and closes the editor's drop-down. Selection is held as a first index in _SelectionX and a
' second index in _SelectionY, and RefreshSelection must run after either changes so the frame
' follows. Setting SelectionX or SelectionY raises SelectionColorChanged, while hovering updates
' the fields silently.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class FontColorEditor
    Inherits UserControl
    Friend WithEvents Editor As Editor
    ''' <summary>
    ''' Upper bounds 15 and 3 give 16 by 4 cells; the first index is the X selection and the second
    ''' the Y selection, and LoadRectMatrix fills every slot.
    ''' </summary>
    Friend RectMatrix(15, 3) As Rectangle

    Public Sub New()
        MyBase.New()

        ' Cette s‚quence d'appels est requise pour le concepteur.
        InitializeComponent()
        ' LoadRectMatrix must run before AttachEvents, because AttachEvents dereferences every
        ' slot and would fail on an empty one.
        LoadRectMatrix()
        AttachEvents()
    End Sub

    Public Sub LoadRectMatrix()
        RectMatrix(0, 0) = A0 : RectMatrix(0, 1) = A1 : RectMatrix(0, 2) = A2 : RectMatrix(0, 3) = A3
        RectMatrix(1, 0) = B0 : RectMatrix(1, 1) = B1 : RectMatrix(1, 2) = B2 : RectMatrix(1, 3) = B3
        RectMatrix(2, 0) = C0 : RectMatrix(2, 1) = C1 : RectMatrix(2, 2) = C2 : RectMatrix(2, 3) = C3
        RectMatrix(3, 0) = D0 : RectMatrix(3, 1) = D1 : RectMatrix(3, 2) = D2 : RectMatrix(3, 3) = D3
        RectMatrix(4, 0) = E0 : RectMatrix(4, 1) = E1 : RectMatrix(4, 2) = E2 : RectMatrix(4, 3) = E3
        RectMatrix(5, 0) = F0 : RectMatrix(5, 1) = F1 : RectMatrix(5, 2) = F2 : RectMatrix(5, 3) = F3
        RectMatrix(6, 0) = G0 : RectMatrix(6, 1) = G1 : RectMatrix(6, 2) = G2 : RectMatrix(6, 3) = G3
        RectMatrix(7, 0) = H0 : RectMatrix(7, 1) = H1 : RectMatrix(7, 2) = H2 : RectMatrix(7, 3) = H3
        RectMatrix(8, 0) = I0 : RectMatrix(8, 1) = I1 : RectMatrix(8, 2) = I2 : RectMatrix(8, 3) = I3
        RectMatrix(9, 0) = J0 : RectMatrix(9, 1) = J1 : RectMatrix(9, 2) = J2 : RectMatrix(9, 3) = J3
        RectMatrix(10, 0) = K0 : RectMatrix(10, 1) = K1 : RectMatrix(10, 2) = K2 : RectMatrix(10, 3) = K3
        RectMatrix(11, 0) = L0 : RectMatrix(11, 1) = L1 : RectMatrix(11, 2) = L2 : RectMatrix(11, 3) = L3
        RectMatrix(12, 0) = M0 : RectMatrix(12, 1) = M1 : RectMatrix(12, 2) = M2 : RectMatrix(12, 3) = M3
        RectMatrix(13, 0) = N0 : RectMatrix(13, 1) = N1 : RectMatrix(13, 2) = N2 : RectMatrix(13, 3) = N3
        RectMatrix(14, 0) = O0 : RectMatrix(14, 1) = O1 : RectMatrix(14, 2) = O2 : RectMatrix(14, 3) = O3
        RectMatrix(15, 0) = P0 : RectMatrix(15, 1) = P1 : RectMatrix(15, 2) = P2 : RectMatrix(15, 3) = P3

    End Sub

    Public Sub AttachEvents()

        For I As Integer = 0 To 15
            For J As Integer = 0 To 3
                AddHandler RectMatrix(I, J).MouseEnter, AddressOf Item_MouseEnter
            Next
        Next

    End Sub

    Public Event SelectionColorChanged As EventHandler

#Region "SelectionX"
    Friend _SelectionX As Integer

    Public Property SelectionX As Integer
        Set(value As Integer)
            ' The event is raised only when SetSelectionX reports a real change, so assigning the
            ' current value raises nothing.
            If SetSelectionX(value) Then
                RaiseEvent SelectionColorChanged(Me, Nothing)
            Else
                Exit Property
            End If
        End Set
        Get
            Return _SelectionX
        End Get
    End Property

    ''' <summary>
    ''' Returns True and repositions the frame only when value differs from the stored index; the
    ''' stored index is then replaced by value exactly as given.
    ''' </summary>
    Public Function SetSelectionX(value As Integer) As Boolean

        If _SelectionX < 0 Then
            _SelectionX = 0
        End If

        If _SelectionX > 15 Then
            _SelectionX = 15
        End If

        If _SelectionX = value Then
            Return False
        Else
            _SelectionX = value
            RefreshSelection()
            Return True
        End If

    End Function
#End Region

#Region "SelectionY"
    Friend _SelectionY As Integer

    Public Property SelectionY As Integer
        Set(value As Integer)
            If _SelectionY < 0 Then
                _SelectionY = 0
            End If

            If _SelectionY > 3 Then
                _SelectionY = 3
            End If

            ' As with SelectionX, SelectionColorChanged fires only when the stored index actually
            ' changes.
            If SetSelectionY(value) Then
                RaiseEvent SelectionColorChanged(Me, Nothing)
            Else
                Exit Property
            End If
        End Set
        Get
            Return _SelectionY
        End Get
    End Property

    Public Function SetSelectionY(value As Integer) As Boolean

        If _SelectionY = value Then
            Return False
        Else
            _SelectionY = value
            RefreshSelection()
            Return True
        End If

    End Function

#End Region

    Public Sub RefreshSelection()

        Dim NextP0 As Point

        ' A negative index on either axis means no selection and hides the frame.
        If (_SelectionX > -1 AndAlso _SelectionY > -1) Then

            Dim TR As Transform = RectMatrix(_SelectionX, _SelectionY).TransformToVisual(Me)
            ' Maps the point two units above and to the left of the cell's origin into this
            ' control's coordinates; a cell whose top-left lies at (40, 20) gives a frame margin
            ' of (38, 18).
            NextP0 = TR.Transform(New Point(-2, -2))

            SelectionRect.Visibility = Visibility.Visible
            SelectionRect.Margin = New Thickness(NextP0.X, NextP0.Y, 0, 0)
        Else
            SelectionRect.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Linear search over all 64 slots, comparing by reference; a rectangle that is not in the
    ''' matrix falls through and returns the default Point (0, 0).
    ''' </summary>
    Public Function GetIndexFromItem(item As Rectangle) As Point

        For I As Integer = 0 To 15
            For J As Integer = 0 To 3
                If ReferenceEquals(RectMatrix(I, J), item) Then
                    Return New Point(I, J)
                End If
            Next
        Next

    End Function


#Region "Brush"
    Public Event BrushChanged As EventHandler

    Public Property Brush As Brush
        Get
            Return _Brush
        End Get

        Set(value As Brush)

            ' Compared by reference, so a different brush of the same color still counts as a
            ' change and raises BrushChanged.
            If ReferenceEquals(_Brush, value) Then
                Exit Property
            Else
                _Brush = value
                RaiseEvent BrushChanged(Me, Nothing)
            End If

        End Set
    End Property
    Friend _Brush As Brush

    Friend Sub Item_MouseEnter(sender As Object, e As EventArgs)

        Dim NextIndex As Point = GetIndexFromItem(sender)
        ' Writes the fields directly rather than through SelectionX and SelectionY, so hovering
        ' moves the frame without raising SelectionColorChanged.
        _SelectionX = NextIndex.X
        _SelectionY = NextIndex.Y
        RefreshSelection()

    End Sub

    Private Sub StandardColorsStack_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles StandardColorsStack.MouseEnter

    End Sub

    Private Sub StandardColorsStack_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles StandardColorsStack.MouseLeave

    End Sub

    Private Sub StandardColorsStack_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles StandardColorsStack.MouseMove

    End Sub

    Private Sub SelectionRect_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles SelectionRect.MouseUp

        If (_SelectionX > -1 AndAlso _SelectionY > -1) Then
            ' A new SolidColorBrush is built from the cell's color, so its reference always
            ' differs from the current Brush and BrushChanged fires even when the same color is
            ' picked again; the cell's Fill must be a SolidColorBrush for the cast.
            Brush = New SolidColorBrush(CType(RectMatrix(_SelectionX, _SelectionY).Fill, SolidColorBrush).Color)
            ' Editor must have been assigned before the first click, since it is dereferenced here
            ' to close its drop-down.
            Editor.DropDown.IsOpen = False
        End If
    End Sub

#End Region


End Class
