' A WPF picker that lets the user choose no brush, a solid color, a linear or radial gradient, or
' an image brush, showing one editor panel per kind and raising BrushChanged when the choice or
' its content changes. All selection changes go through SetSelectedBrush, which stores the kind
' and calls Refresh so that button styles and panel visibility match the stored state. Linear and
' radial share the single VGradient panel, so every read of gradient data first calls SetIsRadial
' to set that panel's mode. GetBrush and GetData read from whichever panel matches the current
' kind, and SetData loads a value into the matching panel and then selects its kind.
Imports System.Windows.Media
Imports System.Windows


Partial Public Class BrushSelector
    Public Event BrushChanged As EventHandler

    Public Sub New()
        InitializeComponent()
        EList.SB.StyleIndex = 1
        ' Applies the initial enable flags and selection to the buttons and panels before the
        ' control is shown.
        Refresh()
    End Sub


#Region "Enabling Disabling"
    Friend _SolidEnabled As Boolean = True
    Public Property SolidEnabled As Boolean
        Get
            Return _SolidEnabled
        End Get
        Set(value As Boolean)
            ' An unchanged value returns early, so nothing is refreshed. A change re-runs the
            ' current selection, which drops it to None if its kind is now disabled, but the
            ' setter ignores the result and raises no BrushChanged.
            If _SolidEnabled = value Then Return
            _SolidEnabled = value
            SetSelectedBrush(_SelectedBrush)


        End Set
    End Property

    Friend _LinearEnabled As Boolean = True
    Public Property LinearEnabled As Boolean
        Get
            Return _LinearEnabled
        End Get
        Set(value As Boolean)
            If _LinearEnabled = value Then Return
            _LinearEnabled = value
            SetSelectedBrush(_SelectedBrush)
        End Set
    End Property

    Friend _RadialEnabled As Boolean = True
    Public Property RadialEnabled As Boolean
        Get
            Return _RadialEnabled
        End Get
        Set(value As Boolean)
            If _RadialEnabled = value Then Return
            _RadialEnabled = value
            SetSelectedBrush(_SelectedBrush)
        End Set
    End Property

    Friend _ImageEnabled As Boolean = True
    Public Property ImageEnabled As Boolean
        Get
            Return _ImageEnabled
        End Get
        Set(value As Boolean)
            If _ImageEnabled = value Then Return
            _ImageEnabled = value
            SetSelectedBrush(_SelectedBrush)
        End Set
    End Property


#End Region


#Region "Select Brush"
    ''' <summary>
    ''' Writing this public field directly skips Refresh and BrushChanged; the SelectedBrush
    ''' property does both.
    ''' </summary>
    Public _SelectedBrush As SelectedBrushType

    Public Property SelectedBrush() As SelectedBrushType
        Get
            Return _SelectedBrush
        End Get
        Set(ByVal value As SelectedBrushType)


            ' Only a real change of kind raises the event, so selecting the kind that is already
            ' active stays silent.
            If Not SetSelectedBrush(value) Then Return
            RaiseEvent BrushChanged(Me, Nothing)
        End Set
    End Property


    ''' <summary>
    ''' Returns True only when the stored kind changed, and calls Refresh in both cases. The enable
    ''' checks test the kind already stored, not the incoming one: if that stored kind is disabled,
    ''' the request becomes None. For example, with Solid stored and SolidEnabled False, a call with
    ''' Solid turns into None, which differs from Solid, so the stored kind becomes None and the
    ''' call returns True.
    ''' </summary>
    Public Overloads Function SetSelectedBrush(value As SelectedBrushType) As Boolean

        If _SelectedBrush = SelectedBrushType.Image AndAlso Not _ImageEnabled Then value = SelectedBrushType.None
        If _SelectedBrush = SelectedBrushType.Radial AndAlso Not _RadialEnabled Then value = SelectedBrushType.None
        If _SelectedBrush = SelectedBrushType.Linear AndAlso Not _LinearEnabled Then value = SelectedBrushType.None
        If _SelectedBrush = SelectedBrushType.Solid AndAlso Not _SolidEnabled Then value = SelectedBrushType.None
        If _SelectedBrush = value Then
            Refresh()
            Return False
        Else
            _SelectedBrush = value
            Refresh()
            Return True
        End If


    End Function
#End Region


#Region "Refresh"
    Public Sub Refresh()
        ' Buttons for disabled kinds are collapsed. StyleIndex 0 marks the active button and 1 an
        ' inactive one, and this holds for every button below.
        If Not _SolidEnabled Then Bsolid.Visibility = Windows.Visibility.Collapsed Else Bsolid.Visibility = Windows.Visibility.Visible
        If Not _LinearEnabled Then BLinear.Visibility = Windows.Visibility.Collapsed Else BLinear.Visibility = Windows.Visibility.Visible
        If Not _RadialEnabled Then BRadial.Visibility = Windows.Visibility.Collapsed Else BRadial.Visibility = Windows.Visibility.Visible
        If Not _ImageEnabled Then BImage.Visibility = Windows.Visibility.Collapsed Else BImage.Visibility = Windows.Visibility.Visible

        If _SelectedBrush = SelectedBrushType.Solid Then
            VSolid.Visibility = Windows.Visibility.Visible
            Bsolid.StyleIndex = 0

        Else
            VSolid.Visibility = Windows.Visibility.Collapsed
            Bsolid.StyleIndex = 1
        End If

        ' Both gradient kinds show the same VGradient panel. Only its radial mode and which of the
        ' two buttons is highlighted differ.
        If _SelectedBrush = SelectedBrushType.Linear OrElse _SelectedBrush = SelectedBrushType.Radial Then
            VGradient.Visibility = Windows.Visibility.Visible
            If _SelectedBrush = SelectedBrushType.Linear Then
                VGradient.SetIsRadial(False)
                BLinear.StyleIndex = 0
                BRadial.StyleIndex = 1
            Else
                VGradient.SetIsRadial(True)
                BRadial.StyleIndex = 0
                BLinear.StyleIndex = 1
            End If

        Else
            VGradient.Visibility = Windows.Visibility.Collapsed
            BLinear.StyleIndex = 1
            BRadial.StyleIndex = 1
        End If

        If _SelectedBrush = SelectedBrushType.Image Then
            VImage.Visibility = Windows.Visibility.Visible
            BImage.StyleIndex = 0
        Else
            VImage.Visibility = Windows.Visibility.Collapsed
            BImage.StyleIndex = 1
        End If



        ' No panel is shown for None. Only the no-brush button is highlighted.
        If _SelectedBrush = SelectedBrushType.None Then BNoBrush.StyleIndex = 0 Else BNoBrush.StyleIndex = 1


    End Sub
#End Region

#Region "Managers"
    Public Property GradientsManager As RecentGradientsManager
        Get
            Return VGradient.GradientManager
        End Get
        Set(ByVal value As RecentGradientsManager)
            VGradient.GradientManager = value
        End Set
    End Property

    ''' <summary>
    ''' One colors manager is shared by the solid and gradient panels, while the getter reads it
    ''' back from the solid panel only.
    ''' </summary>
    Public Property ColorsManager As RecentColorsManager
        Get
            Return VSolid.Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            VSolid.Manager = value
            VGradient.Manager = value
        End Set
    End Property

#End Region

#Region "Get Brush"

    ''' <summary>
    ''' Returns Nothing when the kind is None. The gradient mode is forced before reading because
    ''' both gradient kinds share one panel.
    ''' </summary>
    Public Function GetBrush() As Media.Brush
        If _SelectedBrush = SelectedBrushType.Solid Then Return New SolidColorBrush(VSolid.Color)
        If _SelectedBrush = SelectedBrushType.Linear Then VGradient.SetIsRadial(False) : Return VGradient.GetBrush()
        If _SelectedBrush = SelectedBrushType.Radial Then VGradient.SetIsRadial(True) : Return VGradient.GetBrush()
        If _SelectedBrush = SelectedBrushType.Image Then
            Dim data = VImage.GetData
            Return data.GetBrush
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a Color for Solid, the panels' own data objects for the other kinds, and Nothing for
    ''' None, in the same shape SetData accepts.
    ''' </summary>
    Public Function GetData() As Object
        If _SelectedBrush = SelectedBrushType.Solid Then
            Return VSolid.Color
        ElseIf _SelectedBrush = SelectedBrushType.Linear Then
            VGradient.SetIsRadial(False)
            Return VGradient.GetData()
        ElseIf _SelectedBrush = SelectedBrushType.Radial Then
            VGradient.SetIsRadial(True)
            Return VGradient.GetData()
        ElseIf _SelectedBrush = SelectedBrushType.Image Then
            Return VImage.GetData()
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Dispatches on the runtime type of data. Any other type, including Nothing, changes neither
    ''' the panels nor the selection. BrushChanged is raised here only when the selected kind
    ''' differs from the current one.
    ''' </summary>
    Public Sub SetData(data As Object)


        If TypeOf data Is Color Then
            VSolid.SetColor(data)
            Me.SelectedBrush = SelectedBrushType.Solid
        ElseIf TypeOf data Is LinearBrushData Then
            VGradient.SetData(data, False)
            Me.SelectedBrush = SelectedBrushType.Linear
        ElseIf TypeOf data Is RadialBrushData Then
            VGradient.SetData(data, False)
            Me.SelectedBrush = SelectedBrushType.Radial
        ElseIf TypeOf data Is ImageBrushData Then
            VImage.SetData(data, False)
            Me.SelectedBrush = SelectedBrushType.Image

        End If

    End Sub
#End Region

#Region "events"
    Private Sub VGradient_Changed(sender As Object, e As EventArgs) Handles VGradient.Changed
        ' Gradient edits are forwarded only while a gradient kind is selected. Solid and image
        ' edits below are forwarded whatever kind is selected.
        If _SelectedBrush = SelectedBrushType.Linear OrElse _SelectedBrush = SelectedBrushType.Radial Then RaiseEvent BrushChanged(Me, Nothing)

    End Sub

    Private Sub VSolid_ColorChanged(sender As Object, e As EventArgs) Handles VSolid.ColorChanged
        RaiseEvent BrushChanged(Me, Nothing)

    End Sub


    Private Sub VImage_Changed(sender As Object, e As EventArgs) Handles VImage.Changed
        RaiseEvent BrushChanged(Me, Nothing)

    End Sub


#End Region

#Region "clicks"
    Private Sub BImage_Click(sender As Object, e As EventArgs) Handles BImage.Click
        Me.SelectedBrush = SelectedBrushType.Image
    End Sub

    Private Sub BLinear_Click(sender As Object, e As EventArgs) Handles BLinear.Click
        ' An empty gradient is seeded before selection: from the editor's default fill if that is
        ' linear data, otherwise with a single opaque black stop at offset 0.5.
        If VGradient.GetBrush.GradientStops.Count = 0 Then
            If TypeOf MainWindowManager.Current.Editor.Defaults.Fill Is LinearBrushData Then
                VGradient.SetData(MainWindowManager.Current.Editor.Defaults.Fill, False)
            Else
                VGradient.SetData(New LinearBrushData(New GradientStopCollection({New GradientStop(Color.FromArgb(255, 0, 0, 0), 0.5)}), 0), False)

            End If

        End If
        Me.SelectedBrush = SelectedBrushType.Linear
    End Sub

    Private Sub BNoBrush_Click(sender As Object, e As EventArgs) Handles BNoBrush.Click
        Me.SelectedBrush = SelectedBrushType.None
    End Sub

    Private Sub BRadial_Click(sender As Object, e As EventArgs) Handles BRadial.Click
        ' Same seeding as the linear button, but it takes the default fill only when that fill is
        ' radial data.
        If VGradient.GetBrush.GradientStops.Count = 0 Then
            If TypeOf MainWindowManager.Current.Editor.Defaults.Fill Is RadialBrushData Then
                VGradient.SetData(MainWindowManager.Current.Editor.Defaults.Fill, False)
            Else
                VGradient.SetData(New RadialBrushData(New GradientStopCollection({New GradientStop(Color.FromArgb(255, 0, 0, 0), 0.5)}), New Point(0.5, 0.5)), False)

            End If

        End If
        Me.SelectedBrush = SelectedBrushType.Radial
    End Sub

    Private Sub Bsolid_Click(sender As Object, e As EventArgs) Handles Bsolid.Click
        ' A fully transparent color (alpha 0) is replaced with an opaque one, so choosing Solid
        ' does not select an invisible fill.
        If VSolid.Color.A = 0 Then VSolid.SetColor(Color.FromArgb(255, 107, 173, 246))
        Me.SelectedBrush = SelectedBrushType.Solid
    End Sub

#End Region


End Class
