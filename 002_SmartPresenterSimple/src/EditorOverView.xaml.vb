' Keeps a small live picture of the editor's active drawing surface and marks which part of it is
' currently in view. A VisualBrush mirrors either the preview renderer's or the editor's back
' renderer. Keyboard, mouse, transform and selection events from both renderers only restart a 200
' ms timer. When the timer ticks, UpdateOverview renders the background and the brush into a
' bitmap for VOverview and places VcurrentLayout over the viewport. Editor must be assigned first,
' since that is what connects the WithEvents fields whose handlers drive all of this.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public Class EditorOverView

    Public Event Click As EventHandler

    Sub New()
        InitializeComponent()
    End Sub

    Friend WithEvents _Selection As Selection
    Friend WithEvents _PRenderer As PreviewRenderer
    Friend WithEvents _DEditor As RR
    Friend WithEvents _Editor As Editor
    ''' <summary>
    ''' Taking the renderers and selection from the editor is what attaches their event handlers.
    ''' When value is Nothing, the other three fields keep their earlier values and no visual is
    ''' set.
    ''' </summary>
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value

            If _Editor IsNot Nothing Then

                _DEditor = _Editor.Editor
                _PRenderer = _Editor.PRenderer
                _Selection = Editor.Selection

            End If

            OverviewBrush.Stretch = Stretch.Uniform
            If _Editor IsNot Nothing Then SetVisual()
        End Set
    End Property
    ''' <summary>
    ''' Called when the editor is set and whenever the active renderer switches. Editor must not be
    ''' Nothing here.
    ''' </summary>
    Sub SetVisual()

        If Editor.IsPreviewRendererActive = True Then

            OverviewBrush.Visual = _PRenderer.BackRenderer

        Else

            OverviewBrush.Visual = _DEditor.BackRenderer

        End If

    End Sub
    ''' <summary>
    ''' Fits every item into the active view.
    ''' </summary>
    Sub GoToOverview()
        Editor.FitToScreen(Editor.Editor.GetOverViewFrame)
    End Sub

    Private Sub _Editor_IsPreviewRendererActiveChanged(sender As Object, e As EventArgs) Handles _Editor.IsPreviewRendererActiveChanged
        Call SetVisual()
    End Sub


    Friend WithEvents OverviewBrush As New VisualBrush
    ''' <summary>
    ''' Works as a debounce: BeginUpdate restarts it, so a burst of events leads to a single
    ''' refresh.
    ''' </summary>
    Friend WithEvents OverviewTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}

    Private Sub _PRenderer_IsMouseCaptureWithinChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles _PRenderer.IsMouseCaptureWithinChanged
        ' The refresh is scheduled when mouse capture is released, which is the end of a drag.
        ' Starting capture does nothing.
        If e.NewValue = False Then
            BeginUpdate()
        End If
    End Sub

    Private Sub _DEditor_IsMouseCaptureWithinChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles _DEditor.IsMouseCaptureWithinChanged
        If e.NewValue = False Then
            BeginUpdate()
        End If
    End Sub

    ''' <summary>
    ''' The key and mouse handlers below serve both renderers, and each one only restarts the
    ''' debounce.
    ''' </summary>
    Private Sub _DEditor_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles _PRenderer.PreviewKeyDown, _DEditor.PreviewKeyDown
        BeginUpdate()
    End Sub

    Private Sub _DEditor_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles _PRenderer.PreviewKeyUp, _DEditor.PreviewKeyUp
        BeginUpdate()
    End Sub

    Private Sub _DEditor_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles _PRenderer.PreviewMouseDown, _DEditor.PreviewMouseDown
        BeginUpdate()
    End Sub

    Private Sub _DEditor_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles _PRenderer.PreviewMouseUp, _DEditor.PreviewMouseUp
        BeginUpdate()
    End Sub


    Friend Sub RR_Transformed(ByVal sender As Object, ByVal e As EventArgs) Handles _DEditor.Transformed
        BeginUpdate()
    End Sub

    Friend Sub PR_Transformed(ByVal sender As Object, ByVal e As EventArgs) Handles _PRenderer.Transformed
        ' Transforms of the preview renderer trigger a refresh only while a path is being edited.
        If _PRenderer.IsEditingPath = True Then
            BeginUpdate()
        End If
    End Sub

    Private Sub _Selection_SelectionChanged(sender As Object, e As EventArgs) Handles _Selection.SelectionChanged
        BeginUpdate()
    End Sub

    Sub OverviewTimer_Tick(sender As Object, e As EventArgs) Handles OverviewTimer.Tick

        ' While either renderer holds mouse capture, the tick does nothing and the timer keeps
        ' running, so the update waits until capture ends. Both branches have the same effect.
        If _PRenderer IsNot Nothing AndAlso _PRenderer.IsMouseCaptureWithin = True Then

            'stay here until mouse up

        ElseIf _DEditor IsNot Nothing AndAlso _DEditor.IsMouseCaptureWithin = True Then

            Exit Sub

        Else

            OverviewTimer.Stop()
            UpdateOverview()

        End If

    End Sub

    ''' <summary>
    ''' Stopping before starting resets the countdown. For example, events at 0 ms and 150 ms
    ''' produce a single tick at about 350 ms.
    ''' </summary>
    Sub BeginUpdate()
        OverviewTimer.Stop()
        OverviewTimer.Start()
    End Sub


    ''' <summary>
    ''' Points the brush at the active renderer again. It then paints the current background: a
    ''' radial gradient or a solid fill from BackColor1, plus the background image filling the area.
    ''' The mirrored content is drawn on top, all into a 96-dpi Pbgra32 bitmap. The bitmap is frozen
    ''' before it is returned, and the size is rounded to whole pixels.
    ''' </summary>
    Public Function GetOverviewImage(ByVal size As Size) As BitmapSource

        Dim activeRenderer2 As FrameworkElement = If(Editor.IsPreviewRendererActive, Editor.PRenderer.BackRenderer, Editor.Editor.BackRenderer)
        OverviewBrush.Visual = activeRenderer2

        Dim bmp As New RenderTargetBitmap(CInt(size.Width), CInt(size.Height), 96.0, 96.0, PixelFormats.Pbgra32)
        Dim dv As New DrawingVisual()

        Dim dc As DrawingContext = dv.RenderOpen()

        If Editor.CurrentBackground IsNot Nothing Then

            If Editor.CurrentBackground.UseRadial Then

                r2.GradientStops(0).Color = Editor.CurrentBackground.BackColor1
                r2.GradientStops(1).Color = Editor.CurrentBackground.BackColor2
                dc.DrawRectangle(r2, Nothing, New Rect(0, 0, size.Width, size.Height))

            Else

                r1.Color = Editor.CurrentBackground.BackColor1
                dc.DrawRectangle(r1, Nothing, New Rect(0, 0, size.Width, size.Height)) ' fill

            End If

            If Editor.CurrentBackground.ImgDrawing.ImageSource IsNot Nothing Then

                Dim b = WPFControls.Math2D.GetUniformFillRect(New Rect(0, 0, size.Width, size.Height), New Size(Editor.CurrentBackground.ImgDrawing.ImageSource.Width, Editor.CurrentBackground.ImgDrawing.ImageSource.Height))
                dc.DrawImage(Editor.CurrentBackground.ImgDrawing.ImageSource, b)

            End If

        End If

        dc.DrawRectangle(OverviewBrush, Nothing, New Rect(0, 0, size.Width, size.Height))

        dc.Close()
        bmp.Render(dv)
        bmp.Freeze()
        Return bmp

    End Function
    ''' <summary>
    ''' These brushes are reused on every call, and their colors are overwritten each time. The
    ''' radial brush is built with two stops, so indices 0 and 1 exist.
    ''' </summary>
    Dim r1 As New SolidColorBrush(Colors.Transparent)
    Dim r2 As New RadialGradientBrush(Colors.Transparent, Colors.Transparent)

    ''' <summary>
    ''' Skips the work when VOverview is hidden or has no size, because a zero-size bitmap cannot be
    ''' rendered. The old ImageBrush is captured before it is replaced.
    ''' </summary>
    Sub UpdateOverview()

        If VOverview.IsVisible = False Then
            Exit Sub
        End If

        If VOverview.ActualWidth = 0 OrElse VOverview.ActualHeight = 0 Then
            Exit Sub
        End If


        Dim ibg = DirectCast(VOverview.Background, System.Windows.Media.ImageBrush)

        Dim ViewElement = If(Editor.IsPreviewRendererActive, Editor.PRenderer.BackRenderer, Editor.Editor.BackRenderer)

        Dim bitmapsource = GetOverviewImage(New Size(VOverview.ActualWidth, VOverview.ActualHeight))
        VOverview.Background = New System.Windows.Media.ImageBrush(bitmapsource)

        ' v1 is the bounds of all content under the renderer, and v2 is the renderer's own visible
        ' area. v is where that content fits uniformly inside the overview. v3 scales v2 by
        ' v.Width/v1.Width. For example, with content (0,0,1000,500), viewport 500x500 and v =
        ' (0,0,200,100), the indicator is 100x100 at the left. Math.Max keeps the divisors from
        ' being zero.
        Dim v1 = VisualTreeHelper.GetDescendantBounds(ViewElement)
        Dim v2 = New Rect(0, 0, ViewElement.ActualWidth, ViewElement.ActualHeight)

        ' With no content, the new background is already set but the viewport indicator keeps its
        ' last placement.
        If v1 = Rect.Empty Then
            Exit Sub
        End If

        Dim v = WPFControls.Math2D.GetUniformRect(New Rect(0, 0, VOverview.ActualWidth, VOverview.ActualHeight), v1.Size)

        Dim v3 = New Rect(v.X + v.Width * (v2.X - v1.X) / Math.Max(v1.Width, 0.001),
                             v.Y + v.Height * (v2.Y - v1.Y) / Math.Max(v1.Height, 0.001),
                             v.Width * v2.Width / Math.Max(v1.Width, 0.001),
                             v.Height * v2.Height / Math.Max(v1.Height, 0.001))
        VcurrentLayout.Margin = New Thickness(v3.X, v3.Y, 0, 0)
        VcurrentLayout.Width = Math.Max(0, v3.Width)
        VcurrentLayout.Height = Math.Max(0, v3.Height)


        ' The previous bitmap is released by clearing its source, and then a full collection is
        ' forced.
        If ibg IsNot Nothing AndAlso ibg.ImageSource IsNot Nothing Then

            Dim t = ibg.ImageSource
            ibg.ImageSource = Nothing
            GC.SuppressFinalize(t)
            t = Nothing
            GC.Collect()

        End If


    End Sub

#Region "Navigation"

    ''' <summary>
    ''' Capturing the mouse ensures the release is received even outside VOverview. On MouseUp, the
    ''' view fits to everything only if the pointer is still over it, so dragging off cancels.
    ''' </summary>
    Private Sub VOverview_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles VOverview.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            VOverview.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub VOverview_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles VOverview.MouseUp

        If e.ChangedButton = Input.MouseButton.Left AndAlso VOverview.IsMouseCaptured Then
            VOverview.ReleaseMouseCapture()

            If VOverview.IsMouseOver Then
                GoToOverview()
            End If

            e.Handled = True
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Becoming visible, either this control or VOverview, refreshes at once without waiting for
    ''' the timer.
    ''' </summary>
    Private Sub EditorOverView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged, VOverview.IsVisibleChanged
        If e.NewValue = True Then
            Call UpdateOverview()
        End If
    End Sub

    ''' <summary>
    ''' A resize re-renders the bitmap at the new pixel size.
    ''' </summary>
    Private Sub VOverview_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles VOverview.SizeChanged

        If VOverview.IsVisible Then
            UpdateOverview()
        End If

    End Sub

    Private Sub EditorOverView_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
    End Sub

    Private Sub EditorOverView_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp

    End Sub

    Private Sub EditorOverView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click

    End Sub
End Class
