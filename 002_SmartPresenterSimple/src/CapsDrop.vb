' A dropdown button for picking a line cap: it shows a preview image of the current cap with a
' small triangle marker, and clicking it opens a popup holding a CapSelector inside a RectShadow.
' The cap value lives only in the embedded selector, and Cap forwards to it. When the selector's
' cap changes, the image is refreshed and CapChanged is re-raised. Any selector button click hides
' the popup. SetCap updates silently and clears MultiValue, while MultiValue blanks the preview.
Imports WPFControls.Primitives
Imports WPFControls.Controls
Imports WPFControls

Public Class CapsDrop
    Inherits Button
    Private CapImg As New Image
    Public TriPath As New Windows.Shapes.Path


    Public WithEvents DropDown As New PopUp
    Private RShadow As New RectShadow
    Public WithEvents Selector As New CapSelector

    Sub New()

        Me.CornerRadius = New Windows.CornerRadius(3)

        CapImg.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        CapImg.VerticalAlignment = Windows.VerticalAlignment.Stretch
        ' The right margin of 15 keeps the image clear of the 8-wide triangle and its 3-unit right
        ' margin.
        CapImg.Margin = New Windows.Thickness(5, 5, 15, 5)
        CapImg.FillMode = FillMode.Zoom
        Me.Children.Add(CapImg)
        Me.Children.Add(TriPath)

        DropDown.Child = RShadow
        RShadow.Children.Add(Selector)

        TriPath.Data = GetTriG()
        TriPath.Stretch = Windows.Media.Stretch.Fill
        TriPath.Fill = Windows.Media.Brushes.Black
        TriPath.VerticalAlignment = Windows.VerticalAlignment.Center
        TriPath.HorizontalAlignment = Windows.HorizontalAlignment.Right
        TriPath.Margin = New Windows.Thickness(0, 0, 3, 0)
        TriPath.Width = 8
        TriPath.Height = 8

        RefImage()
    End Sub
    ''' <summary>
    ''' Builds a downward-pointing triangle in the unit square through (0,0), (0.5,1) and (1,0).
    ''' Because the figure is closed and filled, it is stretched to fill the 8×8 marker.
    ''' </summary>
    Friend Function GetTriG() As Windows.Media.Geometry
        Dim Geom As New Windows.Media.StreamGeometry
        Dim mC = Geom.Open

        mC.BeginFigure(New Windows.Point(0, 0), True, True)
        mC.LineTo(New Windows.Point(0.5, 1), True, True)
        mC.LineTo(New Windows.Point(1, 0), True, True)

        ' Closing the context commits the figure into the StreamGeometry before it is returned.
        mC.Close()
        Return Geom
    End Function

    Public Event CapChanged As EventHandler

    Public Property Cap As CapType
        Get
            Return Selector.Cap
        End Get
        Set(ByVal value As CapType)
            ' Assigning through the selector's property raises its CapChanged when the value
            ' differs, which reaches Selector_CapChanged, so the image refresh and this control's
            ' event follow.
            Selector.Cap = value
        End Set
    End Property
    ''' <summary>
    ''' MultiValue is cleared through the field, skipping the property's refresh. RefImage runs only
    ''' when the selector reports a change, and then the function returns True. Otherwise it falls
    ''' through with the default False. No event is raised either way.
    ''' </summary>
    Public Function SetCap(value As CapType) As Boolean
        _MultiValue = False
        If Selector.SetCap(value) Then
            RefImage()
            Return True
        End If
    End Function
    Friend _MultiValue As Boolean
    Public Property MultiValue As Boolean
        Get
            Return _MultiValue
        End Get
        Set(ByVal value As Boolean)
            ' Returning early avoids a redundant image refresh when the flag is unchanged.
            If _MultiValue = value Then Exit Property
            _MultiValue = value
            RefImage()
        End Set
    End Property
    ''' <summary>
    ''' Blanks the preview while MultiValue is set. Otherwise it reuses the image of the selector
    ''' button matching the current cap, so the preview matches the popup's icons.
    ''' </summary>
    Sub RefImage()
        If MultiValue Then
            CapImg.Image = Nothing
            Exit Sub
        End If

        Select Case Cap
            Case CapType.None
                CapImg.Image = Selector.BNone.Image
            Case CapType.Arrow
                CapImg.Image = Selector.BArrow.Image
            Case CapType.StealthArrow
                CapImg.Image = Selector.BStealthArrow.Image
            Case CapType.OpenArrow
                CapImg.Image = Selector.BOpenArrow.Image
            Case CapType.Round
                CapImg.Image = Selector.BRound.Image
            Case CapType.Rect
                CapImg.Image = Selector.BRect.Image
            Case CapType.Diamond
                CapImg.Image = Selector.BDiamond.Image
            Case CapType.HalfCircle
                CapImg.Image = Selector.BHalfCircle.Image
            Case CapType.Triangle
                CapImg.Image = Selector.BTriangle.Image
        End Select

    End Sub
    Private Sub ColorDrop_Click(sender As Object, e As EventArgs) Handles Me.Click
        ' Opens the popup directly below this button with a fade animation.
        DropDown.Show(RShadow, Me, Windows.Controls.Primitives.PlacementMode.Bottom, Windows.Controls.Primitives.PopupAnimation.Fade)
    End Sub
    Private Sub Selector_CapChanged(sender As Object, e As EventArgs) Handles Selector.CapChanged
        RefImage()
        RaiseEvent CapChanged(Me, Nothing)
    End Sub
    Private Sub Selector_Click(sender As Object, e As EventArgs) Handles Selector.Click
        ' The selector raises Click before assigning its cap, so the popup closes on every button
        ' press, including reselection.
        DropDown.Hide()
    End Sub
End Class
