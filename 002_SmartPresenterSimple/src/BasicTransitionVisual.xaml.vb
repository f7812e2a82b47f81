' Draws a two-image slide transition. Img1 holds the old picture and Img2 the new one, and each
' sits in the same Grid with a scale-then-translate transform. Setting Progress, Type or
' Direction, calling SetData, or resizing the control all call Refresh. Refresh eases the progress
' and picks one of eight direction handlers, and the handler sets both translations from
' ActualWidth and ActualHeight. Type 1 pushes the old image out as the new one enters; any other
' type leaves the old image still while the new one slides over it. SetImgs and then Reset should
' run before progress is driven.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class BasicTransitionVisual
    Inherits UserControl
    ''' <summary>
    ''' Img2 is added after Img1, so it draws on top; this is what lets the new image cover the old
    ''' one when Type is not 1.
    ''' </summary>
    Friend Grid As New Grid
    Friend Img1 As New Border()
    Friend Img2 As New Border()
    ''' <summary>
    ''' The scale transforms are reset to 1 in every handler, so only the translations ever move the
    ''' images.
    ''' </summary>
    Dim sc1 As New ScaleTransform
    Dim sc2 As New ScaleTransform
    Dim Trans1 As New TranslateTransform
    Dim Trans2 As New TranslateTransform
    Sub New()
        Img1.HorizontalAlignment = HorizontalAlignment.Left
        Img1.VerticalAlignment = VerticalAlignment.Top
        ' Zero size keeps both images invisible until Reset or a handler gives them the control's
        ' actual size.
        Img1.Width = 0
        Img1.Height = 0
        Img1.RenderTransform = New TransformGroup
        DirectCast(Img1.RenderTransform, TransformGroup).Children.Add(sc1)
        DirectCast(Img1.RenderTransform, TransformGroup).Children.Add(Trans1)

        Img2.HorizontalAlignment = HorizontalAlignment.Left
        Img2.VerticalAlignment = VerticalAlignment.Top
        Img2.Width = 0
        Img2.Height = 0
        Img2.RenderTransform = New TransformGroup
        DirectCast(Img2.RenderTransform, TransformGroup).Children.Add(sc2)
        DirectCast(Img2.RenderTransform, TransformGroup).Children.Add(Trans2)

        ' Caching hints with invalidation thresholds of 0.33 and 3, so cached content is only
        ' rebuilt when the scale leaves the range of one third to three times.
        RenderOptions.SetCacheInvalidationThresholdMaximum(Img1, 3)
        RenderOptions.SetCacheInvalidationThresholdMinimum(Img1, 0.33)
        RenderOptions.SetCachingHint(Img1, CachingHint.Cache)

        RenderOptions.SetCacheInvalidationThresholdMaximum(Img2, 3)
        RenderOptions.SetCacheInvalidationThresholdMinimum(Img2, 0.33)
        RenderOptions.SetCachingHint(Img2, CachingHint.Cache)

        Grid.Children.Add(Img1)
        Grid.Children.Add(Img2)
        Content = Grid
    End Sub
    ''' <summary>
    ''' Each image becomes an ImageBrush background, so the Border's size decides how large the
    ''' picture is drawn.
    ''' </summary>
    Public Sub SetImgs(ByVal b1 As ImageSource, ByVal b2 As ImageSource)
        Img1.Background = New ImageBrush(b1)
        Img2.Background = New ImageBrush(b2)
    End Sub
    ''' <summary>
    ''' Shows only the old image: Img1 fills the control with no margin and Img2 collapses to zero
    ''' size. It uses ActualWidth and ActualHeight, so it needs a control that has been laid out;
    ''' the next Refresh sizes Img2 again.
    ''' </summary>
    Public Sub Reset()
        Img1.Margin = New Thickness(0, 0, 0, 0)
        Img1.Width = ActualWidth
        Img1.Height = ActualHeight

        Img2.Width = 0
        Img2.Height = 0
    End Sub
    ''' <summary>
    ''' The raw progress goes through WPFControls.Math2D.BezierInterPolate4 with control values 0,
    ''' 0, 1, 1 before use. Direction codes: 1 top, 2 right, 3 bottom, 4 top-left, 5 top-right, 6
    ''' bottom-left, 7 bottom-right, and any other value, including the default 0, means left.
    ''' </summary>
    Public Sub Refresh()
        Dim cr As Double = Progress
        cr = WPFControls.Math2D.BezierInterPolate4(0, 0, 1, 1, cr)
        Select Case _Direction
            Case 1
                handleTop(cr)
            Case 2
                handleRight(cr)
            Case 3
                handleBottom(cr)
            Case 4
                handleTopLeft(cr)
            Case 5
                handleTopRight(cr)
            Case 6
                handleBottomLeft(cr)
            Case 7
                handleBottomRight(cr)
            Case Else
                handleLeft(cr)
        End Select
    End Sub
    ''' <summary>
    ''' The new image enters from the left edge. Example with width 800 and eased progress 0.25
    ''' under Type 1: Trans1.X = 800 × 0.25 = 200, so the old image has moved right by a quarter,
    ''' and Trans2.X = −800 + 200 = −600. At 1, Trans1.X = 800 puts the old image fully off to the
    ''' right and Trans2.X = 0 puts the new image exactly in place.
    ''' </summary>
    Friend Sub handleLeft(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = 0
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            ' Cover variant: the old image stays at zero offset, and the new image, which is drawn
            ' above it, slides over it with the same offsets as the push case.
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = 0
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Same scheme on the vertical axis: the new image starts one height above (Trans2.Y = −height)
    ''' and ends at 0, while under Type 1 the old image moves down by height × progress.
    ''' </summary>
    Friend Sub handleTop(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = ActualHeight * cr
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = 0
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = 0
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Mirror of handleLeft: the new image starts one width to the right (Trans2.X = width) and
    ''' moves to 0, and under Type 1 the old image moves left to −width.
    ''' </summary>
    Friend Sub handleRight(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = -ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = 0
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = 0
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' The new image rises from one height below (Trans2.Y = height down to 0); under Type 1 the
    ''' old image leaves upward to −height.
    ''' </summary>
    Friend Sub handleBottom(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = -ActualHeight * cr
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = 0
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = 0
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Combines the left and top offsets, so the new image comes diagonally from above-left; with
    ''' an 800×600 control at progress 0.5, Trans2 = (−400, −300).
    ''' </summary>
    Friend Sub handleTopLeft(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = ActualHeight * cr
                Trans1.X = ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Combines left on X with bottom on Y: the new image comes from below-left.
    ''' </summary>
    Friend Sub handleBottomLeft(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = -ActualHeight * cr
                Trans1.X = ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = -ActualWidth + ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Combines right on X with top on Y: the new image comes from above-right.
    ''' </summary>
    Friend Sub handleTopRight(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = ActualHeight * cr
                Trans1.X = -ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = -ActualHeight + ActualHeight * cr
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub
    ''' <summary>
    ''' Combines right on X with bottom on Y: the new image comes from below-right, and under Type 1
    ''' the old image leaves toward the top-left corner.
    ''' </summary>
    Friend Sub handleBottomRight(ByVal cr As Double)
        Select Case Type
            Case 1
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = -ActualHeight * cr
                Trans1.X = -ActualWidth * cr
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
            Case Else
                sc1.ScaleX = 1
                sc1.ScaleY = 1
                Trans1.Y = 0
                Trans1.X = 0
                Img1.Width = ActualWidth
                Img1.Height = ActualHeight
                Img1.RenderTransformOrigin = New Point(0, 0)

                sc2.ScaleX = 1
                sc2.ScaleY = 1
                Trans2.Y = ActualHeight - ActualHeight * cr
                Trans2.X = ActualWidth - ActualWidth * cr
                Img2.Width = ActualWidth
                Img2.Height = ActualHeight
                Img2.RenderTransformOrigin = New Point(0, 0)
        End Select
    End Sub

    ''' <summary>
    ''' The Friend backing fields can be written without triggering Refresh; only the property
    ''' setters and SetData redraw.
    ''' </summary>
    Friend _Progress As Double
    ''' <summary>
    ''' Progress is expected to run from 0 (old image only) to 1 (new image fully in place), because
    ''' the handlers scale width and height by it directly.
    ''' </summary>
    Public Property Progress() As Double
        Get
            Return _Progress
        End Get
        Set(ByVal value As Double)
            _Progress = value
            Refresh()
        End Set
    End Property
    Friend _Type As Integer
    ''' <summary>
    ''' Type 1 selects push; any other value selects the cover variant.
    ''' </summary>
    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
            Refresh()
        End Set
    End Property
    Friend _Direction As Integer
    Public Property Direction() As Integer
        Get
            Return _Direction
        End Get
        Set(ByVal value As Integer)
            _Direction = value
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Sets both fields before a single Refresh, so no frame is drawn with the new direction and
    ''' the old type.
    ''' </summary>
    Friend Sub SetData(ByVal direction As Integer, ByVal type As Integer)
        _Direction = direction
        _Type = type
        Refresh()
    End Sub
    ''' <summary>
    ''' Offsets depend on ActualWidth and ActualHeight, so they are recomputed whenever the control
    ''' is resized.
    ''' </summary>
    Private Sub BasicTransitionVisual_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Refresh()
    End Sub
End Class
