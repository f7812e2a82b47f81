''' <summary>
''' Edits a linear or radial gradient brush by combining a stop editor (VGrd), an angle control for
''' linear mode and a center control for radial mode, with the GrdL or GrdR panel shown for the
''' current mode. Edits in any of them are relayed as one Changed event. GetData and GetBrush read
''' the current state, while SetBrush and the SetData overloads load one in. Hiding the control
''' saves the gradient to GradientManager, and picking a gradient from RGV loads it back.
''' </summary>
Public Class Gradient_Brush

    Private Sub VColorDrop_ColorChanged(sender As Object, e As EventArgs) Handles VColorDrop.ColorChanged
        VGrd.SetSelectionColor(VColorDrop.Color, True)
    End Sub


    Private Sub VGrd_Changed(sender As Object, e As EventArgs) Handles VGrd.Changed
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Event Changed As EventHandler
    Friend _IsRadial As Boolean = False
    Public Property IsRadial As Boolean
        Get
            Return _IsRadial
        End Get
        Set(value As Boolean)
            ' SetIsRadial returns False when the mode already equals value, so assigning the same
            ' value raises no Changed.
            If Not SetIsRadial(value) Then Return
            RaiseEvent Changed(Me, Nothing)
        End Set
    End Property

    Public Function SetIsRadial(value As Boolean) As Boolean
        If _IsRadial = value Then Return False

        _IsRadial = value
        If value Then
            ' Radial mode hides the linear panel GrdL and shows GrdR; linear mode does the
            ' reverse.
            GrdL.Visibility = Windows.Visibility.Collapsed
            GrdR.Visibility = Windows.Visibility.Visible
        Else
            GrdL.Visibility = Windows.Visibility.Visible
            GrdR.Visibility = Windows.Visibility.Collapsed
        End If

        Return True
    End Function


    Private Sub VAng_AngleChanged(sender As Object, e As EventArgs) Handles VAng.AngleChanged
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub VCenter_PointChanged(sender As Object, e As EventArgs) Handles VCenter.PointChanged
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Function GetBrush() As GradientBrush
        If Not IsRadial Then
            ' GetData picks its data type from IsRadial, so each cast matches what it returns.
            Return CType(GetData(), LinearBrushData).GetBrush
        Else
            Return CType(GetData(), RadialBrushData).GetBrush
        End If
    End Function

    Public Function GetData() As Object
        If Not IsRadial Then
            ' The stops are cloned so the returned data does not share a collection with the stop
            ' editor.
            Return New LinearBrushData With {.Stops = VGrd.GetGradient.Clone,
                                              .Angle = VAng.Angle
                                            }
        Else
            Return New RadialBrushData With {.Center = VCenter.Point,
                                              .Stops = VGrd.GetGradient.Clone}
        End If
    End Function

    Public Sub SetBrush(brush As GradientBrush, raiseEvents As Boolean)
        ' The return value of SetIsRadial is ignored below, so a mode switch raises nothing by
        ' itself and at most one Changed is raised at the end. A brush of any other GradientBrush
        ' type still gets its stops loaded but keeps the current mode.
        VGrd.SetGradient(brush.GradientStops.Clone, raiseEvents)

        If TypeOf brush Is LinearGradientBrush Then
            Dim b As LinearGradientBrush = brush
            SetIsRadial(False)
            ' The angle is derived from the brush's start and end points.
            VAng.Angle = LinearBrushData.GetAngleFrombrush(b.StartPoint, b.EndPoint)
        ElseIf TypeOf brush Is RadialGradientBrush Then
            SetIsRadial(True)
            VCenter.SetPoint(CType(brush, RadialGradientBrush).GradientOrigin)
        End If

        If raiseEvents Then RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Sub SetData(data As RadialBrushData, raiseEvents As Boolean)

        VGrd.SetGradient(data.Stops.Clone(), raiseEvents)

        SetIsRadial(True)

        VCenter.SetPoint(data.Center)

        If raiseEvents Then RaiseEvent Changed(Me, Nothing)
    End Sub

    Public Sub SetData(data As LinearBrushData, raiseEvents As Boolean)

        VGrd.SetGradient(data.Stops.Clone(), raiseEvents)

        SetIsRadial(False)

        VAng.SetAngle(data.Angle)

        If raiseEvents Then RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub VGrd_SelectionChanged(sender As Object, e As EventArgs) Handles VGrd.SelectionChanged
        ' With no stop selected, the color picker keeps its last color.
        If VGrd.Selected IsNot Nothing Then VColorDrop.SetColor(VGrd.Selected.GStop.Color)
    End Sub

    Public Property Manager() As RecentColorsManager
        Get
            Return VColorDrop.Manager
        End Get
        Set(value As RecentColorsManager)
            VColorDrop.Manager = value
        End Set
    End Property

    Public Property GradientManager() As RecentGradientsManager
        Get
            Return RGV.Manager
        End Get
        Set(value As RecentGradientsManager)
            RGV.Manager = value
        End Set
    End Property

    Public Property GradientPenThickness As Double
        Get
            Return RGV.PenThickness
        End Get
        Set(value As Double)
            RGV.PenThickness = value
        End Set
    End Property

    Private Sub Gradient_Brush_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Each time the control becomes hidden, the current gradient is added to the recent list,
        ' if a manager is set.
        If e.NewValue = False Then

            If GradientManager IsNot Nothing Then

                Dim o = GetData()

                If TypeOf o Is RadialBrushData Then GradientManager.AddGradient(CType(o, RadialBrushData), True) _
                    Else GradientManager.AddGradient(CType(o, LinearBrushData), True)

            End If
        End If
    End Sub

    Private Sub RGV_GradientChanged(sender As Object, e As EventArgs) Handles RGV.GradientChanged
        SetData(RGV.Gradient, True)
    End Sub

End Class
