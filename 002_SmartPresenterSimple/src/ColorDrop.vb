' A drop-down colour button whose face shows the current colour twice: as an opaque swatch on the
' left, and to its right with its own alpha over a tiled image, next to a small down-pointing
' triangle. A click opens a popup holding a Color_Select. Picks made in the selector come back
' through Selector_ColorChanged into Color, which raises ColorChanged. SetColor is where both
' brushes are updated and the value is pushed into the selector, and the selector's own equality
' check stops that echo from firing again. RefScale rescales the tiled image brush whenever the
' size changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports WPFControls
Imports WPFControls.Controls
Imports WPFControls.Primitives
Public Class ColorDrop
    Inherits WPFControls.Controls.Button

    Private ImgScale As New ScaleTransform
    Private ImgB As New ImageBrush
    ''' <summary>
    ''' CBrush paints the left swatch with alpha forced to 255, while TBrush keeps the colour's own
    ''' alpha.
    ''' </summary>
    Private CBrush As New SolidColorBrush
    Private TBrush As New SolidColorBrush
    Private RShadow As New RectShadow
    Public TriPath As New System.Windows.Shapes.Path

    Public WithEvents DropDown As New PopUp
    Public WithEvents Selector As New Color_Select

    Public Sub New()
        CornerRadius = New CornerRadius(3)
        
        'Panel

        Dim tran As New Border
        ' tran2 sits inside tran, so TBrush is drawn over the tiled image, and any alpha below 255
        ' lets the image show through.
        Dim tran2 As New Border
        ' back only draws a thin black frame over the swatch and overlay area, and it is added
        ' after them so it is drawn on top.
        Dim back As New Border

        With tran
            .Margin = New Thickness(25, 5, 15, 5)
            .Background = ImgB
            .CornerRadius = New CornerRadius(0, 2.5, 2.5, 0)
            .Child = tran2
        End With

        With tran2
            .Background = TBrush
            .CornerRadius = New CornerRadius(0, 2.5, 2.5, 0)
        End With

        With back
            .CornerRadius = New CornerRadius(2)
            .BorderThickness = New Thickness(1, 1, 1, 1)
            .BorderBrush = Brushes.Black
            .Margin = New Thickness(5, 5, 15, 5)
        End With

        'COntrol
        Me.Children.Add(New Border With {.Margin = New Thickness(5, 5, 0, 5), .Width = 21, .HorizontalAlignment = Windows.HorizontalAlignment.Left, .Background = CBrush, .CornerRadius = New CornerRadius(2, 0, 0, 2)})
        Me.Children.Add(tran)
        Me.Children.Add(back)

        'Img
        ImgB.RelativeTransform = ImgScale
        Try
            ImgB.ImageSource = New BitmapImage(New Uri("pack://application:,,,/images\editoricons\graywhite.png"))
        Catch ex As Exception
        End Try
        ImgB.TileMode = System.Windows.Media.TileMode.Tile
        ' At this point ActualWidth and ActualHeight are still 0, so both scales come out as 0
        ' until SizeChanged recalculates them.
        RefScale()

        'Tri Path
        Me.Children.Add(TriPath)

        'Dropdown
        Me.DropDown.Child = RShadow
        Me.RShadow.Children.Add(Me.Selector)

        'Tri Path
        Me.TriPath.Data = GetTriG()
        Me.TriPath.Stretch = Stretch.Fill
        Me.TriPath.Fill = Brushes.Black
        Me.TriPath.VerticalAlignment = Windows.VerticalAlignment.Center
        Me.TriPath.HorizontalAlignment = Windows.HorizontalAlignment.Right
        Me.TriPath.Margin = New Thickness(0, 0, 3, 0)
        Me.TriPath.Width = 8
        Me.TriPath.Height = 8


        ' The default _Color is all zero, so black differs from it and this runs SetColor, filling
        ' both brushes and the selector and raising ColorChanged.
        Color = Colors.Black
    End Sub

    Friend Function GetTriG() As System.Windows.Media.Geometry
        Dim Geo As New StreamGeometry
        With Geo.Open
            ' A filled, closed triangle in a unit square with its point down; Stretch.Fill scales
            ' it to TriPath's 8 by 8.
            .BeginFigure(New Windows.Point(0, 0), True, True)
            .LineTo(New Windows.Point(0.5, 1), True, True)
            .LineTo(New Windows.Point(1, 0), True, True)
            .Close()
        End With
        Return Geo
    End Function


#Region "Color Changed Evt"
    Public Event ColorChanged As EventHandler

    ''' <summary>
    ''' Nothing is done to the Colors value. Copy of the givven value is returned
    ''' </summary>
    Friend _Color As Color
    Public Property Color() As Color
        Get
            Return _Color
        End Get
        Set(ByVal value As Color)
            If Not SetColor(value) Then Exit Property

            RaiseEvent ColorChanged(Me, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Sets the setter, without an Event becing raised, the getter should always return the same value until this function is called again!
    ''' Colors are automaticly treated as Read only. But objects, may somehow be changed outside of this function (It is not a good idea though)
    ''' </summary>
    Public Function SetColor(ByVal value As Color) As Boolean
        If _Color = value Then Return False
        _Color = value
        TBrush.Color = value
        CBrush.Color = Color.FromArgb(255, value.R, value.G, value.B)
        ' When the value came from the selector, the selector already holds it, so its SetColor
        ' returns without raising another event.
        Selector.SetColor(value)
        Return True
    End Function
#End Region

    Private Sub ColorDrop_Click(sender As Object, e As System.EventArgs) Handles Me.Click
        DropDown.Show(RShadow, Me, Windows.Controls.Primitives.PlacementMode.Bottom, Windows.Controls.Primitives.PopupAnimation.Fade)
    End Sub

    Private Sub Selector_ColorChanged(sender As Object, e As System.EventArgs) Handles Selector.ColorChanged
        ' LastChanger tells which part of the selector made the change: the palette (0) and the
        ' recent list (2) close the popup, while the custom chooser (1) leaves it open.
        Select Case Selector.LastChanger
            Case 0
                DropDown.Hide()
            Case 1
            Case 2
                DropDown.Hide()
        End Select
        Me.Color = Selector.Color
    End Sub

    Public Property UseAlpha() As Boolean
        Get
            Return Selector.UseAlpha
        End Get
        Set(ByVal value As Boolean)
            Selector.UseAlpha = value
        End Set
    End Property

    Public Property Manager() As RecentColorsManager
        Get
            Return Selector.Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            Selector.Manager = value
        End Set
    End Property
    Public Sub RefScale()
        ' Example: with ActualWidth 100 and ActualHeight 30, ScaleX is 60/100 = 0.6 and ScaleY is
        ' 16/30 ≈ 0.53; Max(1, …) avoids dividing by zero before layout.
        ImgScale.ScaleX = Math.Max(0, ActualWidth - 40) / Math.Max(1, ActualWidth)
        ImgScale.ScaleY = Math.Max(0, ActualHeight - 14) / Math.Max(1, ActualHeight)
    End Sub

    Private Sub ColorDrop_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        RefScale()
    End Sub
End Class
