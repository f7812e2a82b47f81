' Edits a background made of an optional image brush, one color or a radial pair of colors, a
' full-transform flag and an image size ratio. GetData packs the child controls into a
' BackgroundData, and SetData loads one back into them. Every edit in a child control raises
' Changed so the owner can re-read GetData. The sound button opens a separate window tied to the
' shared editor field, which must be set first.
Imports System.ComponentModel
Imports System.Windows.Media.Effects
Imports WPFControls


Public Class BackgroundEditor
    Public Event Changed As EventHandler
    Public editor As Editor

    Public Sub New()
        InitializeComponent()
        List.SB.StyleIndex = 1
        BRadial.DisableFixedMode = True
        BFullT.DisableFixedMode = True
        ImgSelector.HideOpactiy = True
    End Sub

    Public Function GetData() As BackgroundData
        Dim imagebrushData As ImageBrushData = ImgSelector.GetData()
        ' CBool turns any nonzero CheckValue into True.
        Return New BackgroundData(imagebrushData, CBool(BRadial.Checked), BackColorSelector1.Color, BackColorSelector2.Color, CBool(BFullT.Checked), SImgSize.Value)
    End Function

    Public Sub SetData(ByVal data As BackgroundData)
        ImgSelector.SetData(data.ImageBrushData, False)
        BackColorSelector1.SetColor(data.BackColor1)
        BackColorSelector2.SetColor(data.BackColor2)
        ' True maps to CheckValue 1 and False to 0, the reverse of the CBool conversion in
        ' GetData.
        BFullT.SetChecked(CType(If(data.ApplyFullTransform, 1, 0), CheckValue))
        BRadial.SetChecked(CType(If(data.UseRadial, 1, 0), CheckValue))
        SImgSize.Set__Value(data.ImageSizeRatio)
        ' Brings the label and second color row in line with the loaded radial flag.
        RefreshRadial()
    End Sub

    Public Sub RefreshRadial()
        ' In radial mode the first color is the inner one and the second color row is shown;
        ' otherwise only one color applies.
        If BRadial.Checked <> CheckValue.None Then
            L1.Content = "Inner Color :"
            G2.Visibility = Windows.Visibility.Visible
        Else
            L1.Content = "Color : "
            G2.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' One handler serves the radial toggle and both color pickers, updating the layout before
    ''' notifying listeners.
    ''' </summary>
    Private Sub BackColorSelector_ColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles BRadial.CheckedChanged, BackColorSelector1.ColorChanged, BackColorSelector2.ColorChanged
        RefreshRadial()

        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub ImgSelector_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles ImgSelector.Changed
        If ImgSelector.VImage.Image IsNot Nothing Then
            ' An image with a size ratio of 0 gets 50 instead.
            If Me.SImgSize.Value = 0 Then Me.SImgSize.Set__Value(50)
        End If
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub SImgSize_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SImgSize.ValueChanged
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub BApply_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles BFullT.CheckedChanged
        RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' The getter reads only the first selector, while the setter shares one manager across all
    ''' three pickers.
    ''' </summary>
    Public Property ColorManager As RecentColorsManager
        Get
            Return Me.BackColorSelector1.Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            Me.BackColorSelector1.Manager = value
            Me.BackColorSelector2.Manager = value
            Me.ImgSelector.ColorManager = value
        End Set
    End Property


    Private Sub UserControl1_Loaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles UserControl1.Loaded

    End Sub

    Private Sub BSound_Click(sender As Object, e As EventArgs) Handles BSound.Click
        editor.DropDown.Hide()
        Dim B As New BackSoundWin(editor)
        ' The window only hides itself on OK, so close it once it is no longer visible. A window
        ' closed by the user has no source left and is not closed again.
        AddHandler B.IsVisibleChanged, Sub(s, a)
                                           If Not B.IsVisible Then B.Dispatcher.BeginInvoke(New Action(Sub() If Windows.PresentationSource.FromVisual(B) IsNot Nothing Then B.Close()))
                                       End Sub
        B.Show()

    End Sub

End Class
