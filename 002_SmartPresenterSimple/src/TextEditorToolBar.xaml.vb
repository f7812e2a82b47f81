' Applies formatting commands to the selection of an attached SPTBox.Document. Each button handler
' exits when no document is attached, otherwise sets or toggles a property of the selection and
' then returns focus to the document. The font size, text color and font family pickers open
' through the DropDown of the attached Editor, and their change events write the chosen value to
' the selection. Editor must be assigned before any picker button is clicked, because those
' handlers use Editor.DropDown without checking for Nothing.
Imports WPFControls

''' <summary>
''' Interaction logic for TextEditorToolBar.xaml
''' </summary>
Partial Public Class TextEditorToolBar

    Public WithEvents _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(value As Editor)
            ' Assigning the editor also connects the size picker to it and gives the color picker
            ' the editor's recent-colors list, so value must not be Nothing, since _RecentColors
            ' is read from it.
            _Editor = value
            FontSizeEditor.Editor = value
            FontColorEditor.Manager = _Editor._RecentColors
        End Set
    End Property
    Friend _Document As SPTBox.Document
    Public Property Document As SPTBox.Document
        Get
            Return _Document
        End Get
        Set(value As SPTBox.Document)
            _Document = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' The color picker is placed inside the RectShadow panel, and BFill_click shows that panel
        ' in the dropdown instead of showing the picker directly.
        RS.Children.Add(FontColorEditor)
    End Sub

#Region "Button clicks"

    Private Sub BBold_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BBold.click
        If _Document Is Nothing Then
            Exit Sub
        End If

        ' Toggle: if GetSelectionBold returns True the selection is made non-bold, otherwise it is
        ' made bold.
        _Document.SetSelectionBold(Not Document.GetSelectionBold)

        ' Returns keyboard focus to the document, which the toolbar button took when it was
        ' clicked.
        _Document.Focus()
    End Sub

    Private Sub BIIndent_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BIIndent.click
        If _Document Is Nothing Then
            Exit Sub
        End If
        _Document.IncreaseSelectionIndent()

        _Document.Focus()
    End Sub

    Private Sub BDIndent_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BDIndent.click
        If _Document Is Nothing Then
            Exit Sub
        End If
        _Document.DecreaseSelectionIndent()

        _Document.Focus()
    End Sub

    Private Sub BISize_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BISize.click
        If _Document Is Nothing Then Exit Sub

        ' The step of 2 is passed on every click, and BDSize_click passes the same step.
        _Document.IncreaseSelectionSize(2)

        _Document.Focus()
    End Sub

    Private Sub BDSize_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BDSize.click
        If _Document Is Nothing Then
            Exit Sub
        End If

        _Document.DecreaseSelectionSize(2)

        _Document.Focus()
    End Sub

    Private Sub BItalic_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BItalic.click
        If _Document Is Nothing Then Exit Sub

        ' Same read-then-invert toggle as bold, applied to italic.
        _Document.SetSelectionItalic(Not _Document.GetSelectionItalic)

        _Document.Focus()
    End Sub

    Private Sub BLeft_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BLeft.click
        If _Document Is Nothing Then Exit Sub
        _Document.SetSelectionAlignment(TextAlignment.Left)

        _Document.Focus()
    End Sub

    Private Sub BRight_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BRight.click
        If _Document Is Nothing Then Exit Sub

        _Document.SetSelectionAlignment(TextAlignment.Right)

        _Document.Focus()
    End Sub

    Private Sub BtoCenter_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtoCenter.click
        If _Document Is Nothing Then Exit Sub

        _Document.SetSelectionAlignment(TextAlignment.Center)

        _Document.Focus()
    End Sub

    Private Sub BUnderline_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUnderline.click
        If _Document Is Nothing Then Exit Sub

        _Document.SetSelectionUnderline(Not _Document.GetSelectionUnderLine)

        _Document.Focus()
    End Sub

    Private Sub BBullet_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BBullet.click
        If _Document Is Nothing Then Exit Sub

        ' Same toggle pattern, applied to the list-item state of the selection.
        _Document.SetSelectionListItem(Not _Document.GetSelectionListItem)

    End Sub

    Private Sub BNumber_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _Document Is Nothing Then
            Exit Sub
        End If
    End Sub

#End Region

#Region "Font size"

    Friend WithEvents FontSizeEditor As New FontSizeEditor
    Private Sub FontSizeEditor_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontSizeEditor.Changed
        If _Document Is Nothing Then Exit Sub
        ' Applies the picker's size to the selection, then shows it on LSize; with no document the
        ' early exit also leaves the label unchanged.
        _Document.SetSelectionSize(FontSizeEditor.CurrentSize)
        LSize.Content = FontSizeEditor.CurrentSize
    End Sub
    Private Sub BSize_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BSize.click
        Editor.DropDown.Show(FontSizeEditor, BSize)
    End Sub
#End Region

#Region "Font color"

    Private RS As New WPFControls.Controls.RectShadow

    Friend WithEvents FontColorEditor As New Color_Select
    Private Sub FontColorEditor_ColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontColorEditor.ColorChanged
        ' The popup is hidden before the document check, so choosing a color closes it even when
        ' no document is attached.
        Editor.DropDown.Hide()
        If _Document Is Nothing Then Exit Sub

        ' The same brush goes to the selection and to BSFill, so BCFill_click can later reapply
        ' this color with one click.
        Dim s As New System.Windows.Media.SolidColorBrush(FontColorEditor.Color)
        _Document.SetSelectionForeground(s)

        BSFill.Background = s

    End Sub
    Private Sub BCFill_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BCFill.click
        Editor.DropDown.Hide()

        ' Falls back to a black brush when BSFill has no background or a non-solid one, so this
        ' button only passes a SolidColorBrush as the foreground.
        If Not (BSFill.Background IsNot Nothing AndAlso TypeOf BSFill.Background Is System.Windows.Media.SolidColorBrush) Then
            BSFill.Background = New System.Windows.Media.SolidColorBrush(Windows.Media.Colors.Black)
        End If
        If _Document Is Nothing Then Exit Sub
        ' The brush is stored on BSFill before the document check, so the black fallback stays
        ' even when nothing is applied.
        _Document.SetSelectionForeground(BSFill.Background)
    End Sub
    Private Sub BFill_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BFill.click
        Editor.DropDown.Show(RS, BFill)
    End Sub
#End Region

#Region "Font type"

    Friend WithEvents FontSelector As New FontSelector

    Private Sub Bfont_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bfont.click
        Editor.DropDown.Show(FontSelector, Bfont)
    End Sub

    Private Sub FontSelector_FontNameChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontSelector.FontNameChanged
        ' Only closes the popup; the family is applied in FontSelector_FontSelected.
        Editor.DropDown.Hide()
    End Sub

    Private Sub FontSelector_FontSelected(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontSelector.FontSelected
        Editor.DropDown.Hide()
        If _Document Is Nothing Then Exit Sub
        ' Uses the family name currently held by the selector.
        _Document.SetSelectionFamily(FontSelector.FontName)
    End Sub

#End Region

End Class
