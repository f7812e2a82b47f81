' A WPF font picker that fills the LFonts panel with the system font families, adding one button
' per timer tick and drawing each label in its own font, and keeps recently chosen fonts at the
' top. LoadFonts runs the first time the control becomes visible, builds the sorted Fonts array
' and starts the timer. Each tick calls LoadNextFont, which advances _Index until the array is
' used up, and then the timer stops. Clicking a button sets FontName, which stores the name, adds
' or moves it in the recent list and raises FontNameChanged, and then FontSelected is raised.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports WPFControls.Controls
Imports System.Windows.Threading
Partial Public Class FontSelector
    ''' <summary>
    ''' Once Recent holds more buttons than this, the earliest one added is removed from both Recent
    ''' and the panel.
    ''' </summary>
    Friend maxRecent As Integer = 5
    Friend Recent As New List(Of WPFControls.Controls.Button)
    ''' <summary>
    ''' The 30 ms interval spreads the creation of many font buttons over time, so the UI keeps
    ''' responding while the list fills.
    ''' </summary>
    Friend WithEvents TimFontloader As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(30)}
    ''' <summary>
    ''' Position in Fonts of the next font to add. It only ever increases.
    ''' </summary>
    Friend _Index As Integer = 0
    ''' <summary>
    ''' Stays Nothing until LoadFonts first runs, so it also marks whether loading has started.
    ''' </summary>
    Friend Fonts() As KeyValuePair(Of String, FontFamily)
    Public Event FontSelected As EventHandler
    Public Event FontNameChanged As EventHandler
    Friend _FontName As String = "Arial"

    Public Sub New()
        InitializeComponent()
        LFonts.SB.StyleIndex = 1
        LFonts.SB.SmallChange = 30
    End Sub
   
    Friend Sub AddRecent(ByVal value As String)

        'Check for existing item
        Dim Cur As WPFControls.Controls.Button
        For n = 0 To Recent.Count - 1
            ' Recent buttons store the plain name string in Label.Tag, while list items store the
            ' whole key-value pair.
            If CType(Recent.Item(n).Children.Item(0), Label).Tag = value Then
                Cur = CType(Recent.Item(n), WPFControls.Controls.Button)
                LFonts.Children.Remove(Cur)
                ' An existing recent item is moved to the top instead of being added again. The
                ' order of Recent itself is not changed.
                LFonts.Children.Insert(0, Cur)
                Exit Sub
            End If
        Next
        'Add new

        'Create new item
        Dim t As New WPFControls.Controls.Button With {.Margin = New Thickness(0, 0, 0, 1), .Focusable = True, .IsTabStop = False, .StyleIndex = 1}
        Cur = CType(t, WPFControls.Controls.Button)
        ' Inserting at index 0 keeps recent fonts above the full list, which LoadNextFont appends
        ' at the end.
        LFonts.Children.Insert(0, Cur)
        Cur.Children.Clear()
        Cur.Children.Add(New Label() With {.Tag = value, .Content = value, .HorizontalContentAlignment = Windows.HorizontalAlignment.Left, .HorizontalAlignment = Windows.HorizontalAlignment.Left, .FontFamily = New FontFamily(value), .FontSize = 16, .IsHitTestVisible = False})
        AddHandler Cur.Click, AddressOf RecentItem_Click
        Recent.Add(Cur)
        ' For example, with maxRecent 5, a sixth distinct name removes the button that was added
        ' first.
        If Recent.Count > maxRecent Then
            LFonts.Children.Remove(Recent.Item(0))
            Recent.RemoveAt(0)
        End If
    End Sub

    Private Sub TimFontloader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimFontloader.Tick
        ' False means _Index has passed the last font.
        If Not LoadNextFont() Then
            TimFontloader.Stop()
        End If
    End Sub

    Function compkvp(v1 As KeyValuePair(Of String, FontFamily), v2 As KeyValuePair(Of String, FontFamily)) As Integer
        ' Sorts by family name with the culture-sensitive String.Compare.
        Return String.Compare(v1.Key, v2.Key)
    End Function

    Function LoadNextFont() As Boolean
        If _Index > Fonts.Count - 1 Then
            Return False
        Else

            'Add New
            LFonts.Children.Add(New Rectangle With {.Height = 1, .Fill = Brushes.LightGray})
            ' A one-pixel light gray rectangle is added before each button as a separator.
            Dim t As New WPFControls.Controls.Button With {.Margin = New Thickness(0, 0, 0, 1), .Focusable = True, .IsTabStop = False, .StyleIndex = 1}
            Dim Cur As WPFControls.Controls.Button = t
            LFonts.Children.Add(Cur)
            Cur.Children.Clear()
            ' Tag holds the whole pair so that Item_Click can read the name back through Key.
            Cur.Children.Add(New Label() With {.Tag = Fonts(_Index), .Content = Fonts(_Index).Key, .HorizontalContentAlignment = Windows.HorizontalAlignment.Left, .HorizontalAlignment = Windows.HorizontalAlignment.Left, .FontFamily = Fonts(_Index).Value, .FontSize = 16, .IsHitTestVisible = False})
            AddHandler Cur.Click, AddressOf Item_Click
            _Index += 1
            Return True
        End If
    End Function
    Sub RecentItem_Click(sender As Object, e As EventArgs)
        FontName = CStr((CType(CType(sender, WPFControls.Controls.Button).Children.Item(0), Label).Tag))
        RaiseEvent FontSelected(Me, Nothing)
    End Sub
    Sub Item_Click(sender As Object, e As EventArgs)
        FontName = CType(CType(CType(sender, WPFControls.Controls.Button).Children(0), Label).Tag, KeyValuePair(Of String, FontFamily)).Key
        RaiseEvent FontSelected(Me, Nothing)
    End Sub
    Sub Item_KeyDown(sender As Object, e As Input.KeyEventArgs)
    End Sub
    Function MoveFocusUp(cIndex As Integer)
    End Function
    Function MoveFocusDown(cIndex As Integer)
    End Function
    Public Property FontName() As String
        Get
            Return _FontName
        End Get
        Set(value As String)
            ' SetSelectedFont always returns True here, so the recent list update and the event
            ' always follow.
            If Not SetSelectedFont(value) Then Exit Property
            AddRecent(value)
            RaiseEvent FontNameChanged(Me, Nothing)
        End Set
    End Property
    Friend Function SetSelectedFont(ByVal value As String) As Boolean
        _FontName = value
        Return True
    End Function

    Sub ListSelectFont(value As String)
        ' Only Nothing or an empty value has an effect, unchecking every CheckButton in the panel.
        ' Any other value leaves the panel unchanged.
        If value = Nothing Or value = "" Then
            For n = 0 To LFonts.Children.Count - 1
                Dim cb As CheckButton = TryCast(LFonts.Children(n), CheckButton)
                If cb IsNot Nothing Then cb.SetChecked(False)
            Next
        End If
    End Sub
    Private Sub FontSelector_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' This runs on every showing, but LoadFonts returns at once after the first.
        If e.NewValue = True Then LoadFonts()
    End Sub
    ''' <summary>
    ''' The first showing lists the system fonts by name, one more on each timer tick.
    ''' </summary>
    Sub LoadFonts()
        If Fonts IsNot Nothing Then Exit Sub
        ' The family Source serves as both the sort key and the displayed text.
        Fonts = (From f In System.Windows.Media.Fonts.SystemFontFamilies Select New KeyValuePair(Of String, FontFamily)(f.Source, f)).ToArray
        Array.Sort(Fonts, AddressOf compkvp)
        TimFontloader.Start()
    End Sub
End Class
