' RenderDocument is a Grid that stacks RenderTextLine children vertically and keeps that stack in
' step with its Lines collection. Collection events do the wiring: an inserted line gets its
' back-reference, is added to Children at the same index and is hooked for size changes, and
' removal undoes each step. After each insert, removal or line resize, SortLines recomputes every
' line's top offset and the document height. GetData and SetData turn the lines into DocumentData
' and back, and a width change is passed on to every line.
Imports System.Windows
Imports System.Windows.Controls

Namespace SPTBox

    Public Class RenderDocument : Inherits Grid

        ''' <summary>
        ''' The tiny minimums keep MinWidth and MinHeight above zero, while any real size still sets
        ''' the layout.
        ''' </summary>
        Sub New()
            _Lines = New WPFControls.Collection(Of RenderTextLine)()
            MinWidth = 0.0001
            MinHeight = 0.0001

        End Sub

        ''' <summary>
        ''' Joins line texts with CRLF between lines, not after the last one; with no lines t is
        ''' never assigned and Nothing is returned.
        ''' </summary>
        Function GetText() As String
            Dim t As String
            For x = 0 To Lines.Count - 1
                t &= Lines(x).GetText
                If x < Lines.Count - 1 Then t &= vbCrLf
            Next
            Return t
        End Function

        Friend WithEvents _Lines As WPFControls.Collection(Of RenderTextLine)
        Public ReadOnly Property Lines As WPFControls.Collection(Of RenderTextLine)
            Get
                Return _Lines
            End Get
        End Property

        Private Sub _Lines_ItemInserted(sender As Object, index As Integer, item As SPTBox.RenderTextLine) Handles _Lines.ItemInserted

            item._Document = Me
            ' Inserting at the same index keeps Children in the same order as Lines, which lets
            ' ItemRemoved use RemoveAt with the collection index.
            Children.Insert(index, item)
            AddHandler item.TextFormatting.Changed, AddressOf Line_Changed
            AddHandler item.SizeChanged, AddressOf Line_SizeChanged
            SortLines()

        End Sub

        Private Sub _Lines_ItemRemoved(sender As Object, index As Integer, item As SPTBox.RenderTextLine) Handles _Lines.ItemRemoved

            item._Document = Nothing
            Children.RemoveAt(index)
            RemoveHandler item.TextFormatting.Changed, AddressOf Line_Changed
            RemoveHandler item.SizeChanged, AddressOf Line_SizeChanged
            SortLines()

        End Sub

        Private Sub _Lines_PreInsertItem(sender As Object, index As Integer, item As SPTBox.RenderTextLine, ByRef insert As Boolean) Handles _Lines.PreInsertItem
            ' A WPF element can have only one visual parent, so a line that already belongs
            ' somewhere is refused before it reaches Children.Insert.
            If item.Parent IsNot Nothing Then insert = False
        End Sub

        Sub Line_Changed(sender As Object, e As EventArgs)

        End Sub

        Sub Line_SizeChanged(sender As Object, e As EventArgs)
            SortLines()
        End Sub

        ''' <summary>
        ''' Stacks lines by top margin: with heights 20 and 30, the margins become 0 and 20 and the
        ''' document height becomes 50. UpdateLayout is called first so that ActualHeight is
        ''' current.
        ''' </summary>
        Friend Function SortLines() As Double
            Dim y As Double = 0.0
            For x = 0 To Lines.Count - 1
                Lines(x).Margin = New Thickness(0, y, 0, 0)
                Lines(x).UpdateLayout()
                y += Lines(x).ActualHeight
            Next
            SetHeight(y)
            Return y
        End Function

        Friend Sub SetHeight(h As Double)
            Height = h
        End Sub

        Public Function GetData() As DocumentData
            Dim Lines As New Generic.List(Of LineData)
            For x = 0 To Me.Lines.Count - 1
                Lines.Add(Me.Lines(x).GetData)
            Next
            Return New DocumentData(ActualWidth, Lines)
        End Function

        Public Sub SetData(data As DocumentData)
            ' Removes from the end so the remaining indexes stay valid; each removal fires
            ' ItemRemoved, which detaches that line.
            For x = Me.Lines.Count - 1 To 0 Step -1
                Me.Lines.RemoveAt(x)
            Next
            Width = data.Width
            For x = 0 To data.Lines.Count - 1
                Dim l As New RenderTextLine
                ' The line is added before SetData, so its document reference and size handler are
                ' already in place when its content is set.
                Lines.Add(l)
                l.SetData(data.Lines(x))
            Next
            ' A document always ends with at least one line, even when the data holds none.
            If Me.Lines.Count = 0 Then Lines.Add(New RenderTextLine)
            UpdateLayout()
        End Sub

        Public Function GetHeight() As Double
            Return SortLines()
        End Function

        ''' <summary>
        ''' Brings layout up to date and then gives every line the document's new ActualWidth.
        ''' </summary>
        Private Sub CLines_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
            If Lines.Count = 0 Then Exit Sub
            UpdateLayout()
            For x = 0 To Lines.Count - 1
                Lines(x).LineWidth = ActualWidth
            Next
        End Sub

        Sub SetHideText(ByVal value As Boolean)
            For x = 0 To Lines.Count - 1
                Lines(x).HideText = value
            Next
        End Sub
    End Class

End Namespace
