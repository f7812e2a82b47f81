' Gives a ClickBorder a faint blue button look by setting a fill, outline and thickness for each
' state in the constructor. The disabled and normal states get transparent brushes and zero
' thickness, so the control shows only in the input and pressed states.
Imports System.Windows, System.Windows.Media

Public Class FaintBlueButton
    Inherits WPFControls.Controls.ClickBorder

    Public Sub New()

        Margin = New Thickness(0)
        HorizontalAlignment = Windows.HorizontalAlignment.Left
        VerticalAlignment = Windows.VerticalAlignment.Top

        ' Enregistrer un faux Brush qui a uniquement pour but d'être bindé pour avoir un inputbrush
        FillDisabled = Brushes.Transparent
        FillNormalNotChecked = Brushes.Transparent
        FillPressed = New SolidColorBrush(Color.FromArgb(255, 123, 156, 203))
        ' Two stops share offset 0.5, which makes a sharp break at mid-height between a lighter
        ' upper half and a darker lower half. The points (0,0) and (0,1) run the gradient from top
        ' to bottom.
        FillInputNotChecked = New LinearGradientBrush(New GradientStopCollection(
                                                          New List(Of GradientStop) From {
                                                              New GradientStop(Color.FromArgb(255, 209, 228, 251), 0.0R),
                                                              New GradientStop(Color.FromArgb(255, 182, 209, 241), 0.5R),
                                                              New GradientStop(Color.FromArgb(255, 164, 197, 237), 0.5R),
                                                              New GradientStop(Color.FromArgb(255, 175, 209, 246), 1.0R)}),
                                                      New Point(0, 0), New Point(0, 1))

        OutlineDisabled = Brushes.Transparent
        OutlineNormalNotChecked = Brushes.Transparent
        OutlineInputNotChecked = New SolidColorBrush(Color.FromArgb(255, 98, 134, 183)) ' blue clair
        OutlinePressed = New SolidColorBrush(Color.FromArgb(255, 87, 125, 177)) ' blue moyen

        ThicknessDisabled = New Thickness(0)
        ' Pressed uses a 2-pixel outline against 1 for input, so pressing thickens the border.
        ThicknessPressed = New Thickness(2)
        ThicknessInputNotChecked = New Thickness(1)
        ThicknessNormalNotChecked = New Thickness(0)

        CornerRadius = New CornerRadius(1)

    End Sub

End Class
