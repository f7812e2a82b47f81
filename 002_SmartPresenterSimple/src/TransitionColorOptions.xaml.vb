' Lets the user view and change the "Color" value shared by a group of animation effect data
' items, showing it through CS and Br. SetSettings must run first, because Update and SetColor
' both return early while no settings are held. Update reads the items from the settings' change
' listener and shows their common color. When CS raises ColorChanged, SetColor writes the new
' color into every item and reports the old and new values as a single change.
Imports System.Windows
Imports System.Windows.Media

Public Class TransitionColorOptions
    Implements IAnimationEffectEditor

    Public Event Changed As EventHandler Implements IAnimationEffectEditor.Changed

    Private Sub UserControl1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Friend _Settings As AnimationSettings
    Public Sub SetSettings(value As AnimationSettings) Implements IAnimationEffectEditor.SetSettings
        _Settings = value
    End Sub

    Public ReadOnly Property Settings As AnimationSettings Implements IAnimationEffectEditor.Settings
        Get
            Return _Settings
        End Get
    End Property

    Public Sub Update() Implements IAnimationEffectEditor.Update
        If _Settings Is Nothing Then Return
        Dim data = Settings.ChangeListener.Data
        Dim value = Colors.Black
        ' GetColor leaves value as Colors.Black when the list is empty, and as the first item's
        ' color when the items disagree.
        If GetColor(data, value) Then
            CS.SetColor(value)
            ' The alpha channel is forced to 255, so Br always shows an opaque color even if the
            ' stored color is translucent.
            Br.Color = Color.FromArgb(255, value.R, value.G, value.B)
        Else
            CS.SetColor(Colors.Black)
            Br.Color = Color.FromArgb(255, value.R, value.G, value.B)
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when every item has the same "Color". For example, [Red, Red, Blue] sets
    ''' value to Red and returns False at index 2. Each item's "Color" must cast to Color, or CType
    ''' throws.
    ''' </summary>
    Public Function GetColor(data() As AnimationEffectData, ByRef value As Color) As Boolean
        If data Is Nothing OrElse data.Length = 0 Then Return False
        value = CType(data(0)("Color"), Color)
        For n = 1 To data.Count - 1
            If value <> CType(data(n)("Color"), Color) Then Return False
        Next
        Return True
    End Function
    Public Sub SetColor(value As System.Windows.Media.Color)
        If _Settings Is Nothing Then Return
        Br.Color = Color.FromArgb(255, value.R, value.G, value.B)
        Dim change = New ChangeCollection
        Dim data = _Settings.ChangeListener.Data
        Dim carriers = _Settings.ChangeListener.Carriers
        ' datao and datan are parallel to data: entry n holds item n's color before and after the
        ' write.
        Dim datao As New List(Of Object), datan As New List(Of Object)
        For n = 0 To data.Count - 1
            datao.Add(data(n)("Color"))
            data(n)("Color") = value
            datan.Add(data(n)("Color"))
        Next
        change.Add(New EditorChange(_Settings.Editor, "Action", "TimingSttingsChange", "prop", "Color", "Data", data, "Carriers", carriers, "OldValues", datao, "NewValues", datan))
        _Settings.ChangeListener.EditFeedBack(change)
        ' EditFeedBack may remove entries, so the change is passed to AddDone only if something is
        ' left.
        If change.Count > 0 Then Settings.Editor.ChangeManager.AddDone(change)
    End Sub

    Private Sub CS_ColorChanged(sender As Object, e As EventArgs) Handles CS.ColorChanged
        SetColor(CS.Color)
    End Sub
End Class
