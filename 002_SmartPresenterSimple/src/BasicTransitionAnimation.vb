''' <summary>
''' Drives a BasicTransitionVisual, which also serves as the PostVisual, from the animation's
''' timeline. SetData passes the Direction entry and the constructor's type to the visual, and on
''' each tick ChangeValues copies CurrentRatio into the visual's Progress. On start it records the
''' target frame. On end it detaches the image sources from the ImageBrush backgrounds of Img1 and
''' Img2, skipping either one whose background is not an ImageBrush or has no source, then forces a
''' garbage collection. Direction reads and writes straight through to the visual.
''' </summary>
Public Class BasicTransitionAnimation
    Inherits TransitionAnimation

    Dim Type As Integer
    Public Sub New(ByVal getter As AnimationEffectGetter, ByVal type As Integer)
        MyBase.New(0, getter)
        Me.visual = New BasicTransitionVisual
        Me.PostVisual = visual
        Me.Type = type
    End Sub

    Public visual As BasicTransitionVisual
    Public Overrides Sub ChangeValues()
        Me.visual.Progress = CurrentRatio
    End Sub

    Public Property Direction() As Integer
        Get
            Return visual.Direction
        End Get
        Set(ByVal value As Integer)
            visual.Direction = value
        End Set
    End Property

    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
        Me.visual.SetData(data("Direction"), Me.Type)
    End Sub

    Private TF As AnimationFrame
    Private Sub BasicTransitionAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnEnded
        If TypeOf Me.visual.Img1.Background Is System.Windows.Media.ImageBrush Then
            If Not CType(Me.visual.Img1.Background, System.Windows.Media.ImageBrush).ImageSource Is Nothing Then
                Dim IMG = CType(Me.visual.Img1.Background, System.Windows.Media.ImageBrush).ImageSource
                CType(Me.visual.Img1.Background, System.Windows.Media.ImageBrush).ImageSource = Nothing
                GC.SuppressFinalize(IMG)
                IMG = Nothing
            End If
        End If

        If TypeOf Me.visual.Img2.Background Is System.Windows.Media.ImageBrush Then
            If Not CType(Me.visual.Img2.Background, System.Windows.Media.ImageBrush).ImageSource Is Nothing Then
                Dim Img = CType(Me.visual.Img2.Background, System.Windows.Media.ImageBrush).ImageSource
                CType(Me.visual.Img2.Background, System.Windows.Media.ImageBrush).ImageSource = Nothing
                GC.SuppressFinalize(Img)
                Img = Nothing
            End If
        End If
        GC.Collect()
    End Sub
    Private Sub CanvasZoomInTransitionAnimation_OnStart(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.OnStart
        TF = Me.GetTrargetFrame()
    End Sub
End Class
