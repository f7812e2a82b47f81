Imports System.Windows
Imports System.Windows.Media

Namespace SPTBox
Partial Public Class RenderTextLine
    Inherits Controls.Grid

#Region "Constructors"

    Public Sub New()
        Me.New(SmartPresenterSimple.SPTBox.TextFormatting.GetDefaultFormatting())
    End Sub
    ''' <summary>
    ''' An empty line whose text starts in the given format; the bullet area and the text overlap
    ''' in the grid and are placed by their margins.
    ''' </summary>
    Public Sub New(ByVal formatting As CharFormat)
        PtRenderer = New RenderObject With {.HorizontalAlignment = HorizontalAlignment.Left}
        TextRenderer = New Controls.TextBlock With {.HorizontalAlignment = HorizontalAlignment.Left}
        _Text = ""
        TextFormatting = New TextFormatting(formatting, 0)
        Children.Add(PtRenderer)
        Children.Add(TextRenderer)
    End Sub

#End Region

#Region "Elements"

    Friend _Document As RenderDocument
    Public ReadOnly Property Document() As RenderDocument
        Get
            Return _Document
        End Get
    End Property

    ' This must be visible if you wish to add or remove events from
    ' TextRenderer, for instance during a LayoutUpdated event.
    Friend WithEvents TextRenderer As Controls.TextBlock

    ' Draw point for indentation, listitem, etc.
    Friend C_PtRendererWidth As Double
    ' The PtRenderer is used to draw the point and other line starters.
    Private PtRenderer As RenderObject
    ' Draw text of line
    Friend C_TextRenderWidth As Double

    ' Contains the layout information
    Friend _Properties As LineProperties
    Public ReadOnly Property Properties() As LineProperties
        Get
            Return _Properties
        End Get
    End Property

    Friend WithEvents TextFormatting As TextFormatting
    Public ReadOnly Property Formatting() As TextFormatting
        Get
            Return TextFormatting
        End Get
    End Property

    Friend _Text As String
    Public Function GetText() As String
        Return _Text
    End Function

#End Region

#Region "Renderer properties"

    ' Sets the textrenderer's formatting to the formatting of the first character,
    ' and sets the margin to the length of the indentiation and whether a listitem
    ' is a numbered list or a bulleted list
    Public Sub ResetFt()
        ' Get line start.
        Dim charatpos0 As CharFormat = TextFormatting.GetLineStartFormat()

        ' Set the PtRenderer properties
        ' Calculate pointwidth based on indentation
        C_PtRendererWidth = _Properties.Indent * 40
        ' Add pointwidth based on size of bullet or number or letter
        If Properties.IsListItem Then C_PtRendererWidth += charatpos0.Size
        PtRenderer.Width = C_PtRendererWidth

        ' Set the TextRenderer properties
        ' Calculate total indent based on indentation
        ' Calculate the width of text
        ' If indentation increases the width of the lint to an invalid value we set it to 0
        C_TextRenderWidth = Math.Max(0, _LineWidth - C_PtRendererWidth)
        TextRenderer.Width = C_TextRenderWidth

        ' Set margins depending on whether the text is right to left or not
        If _Properties.IsRightToLeft Then
            ' For right-to-left text the bullet area is pushed to the right edge, and the text
            ' starts at the left.
            PtRenderer.Margin = New Thickness(LineWidth - C_PtRendererWidth, 0, 0, 0)
            TextRenderer.Margin = New Thickness(0)
        Else
            PtRenderer.Margin = New Thickness(0, 0, 0, 0)
            TextRenderer.Margin = New Thickness(C_PtRendererWidth, 0, 0, 0)
        End If
        ' Draw pt
        If _Properties.IsListItem Then
            ' Draw ListPoint
            PtRenderer.Height = charatpos0.Size
            Dim c As DrawingContext = PtRenderer.DG.Open
            If _Properties.IsRightToLeft Then
                ' The dot radius is half of size/2.05. For size 12, r is about 5.85 and the radius
                ' about 2.93. The dot is drawn on the side of the bullet area next to the text.
                Dim r As Double = charatpos0.Size / 2.05R
                c.DrawEllipse(charatpos0.Foreground, Nothing, New Point(r, r), r / 2, r / 2)
            Else
                Dim r As Double = charatpos0.Size / 2.05R
                c.DrawEllipse(charatpos0.Foreground, Nothing, New Point(C_PtRendererWidth - r, r), r / 2, r / 2)
            End If
            ' The drawn dot only becomes the renderer's content once the context is closed.
            c.Close()
        Else
            PtRenderer.DG.Children.Clear()
        End If

        ' Set colors and other shiz
        If _Text Is Nothing OrElse _Text.Length = 0 Then
            TextRenderer.Inlines.Clear()
            ' Set same formatting for the whole line.
            TextRenderer.FontFamily = New FontFamily(charatpos0.Family)
            TextRenderer.FontSize = charatpos0.Size
            TextRenderer.FontWeight = If(charatpos0.Bold, FontWeights.Bold, FontWeights.Normal)
            TextRenderer.FontStyle = If(charatpos0.Italic, FontStyles.Italic, FontStyles.Normal)
            TextRenderer.Foreground = charatpos0.Foreground
        Else
            ' Apply formatting on a per charrange base
            TextRenderer.TextAlignment = Properties.Alignment
            ' Wrapping lets long text grow the line downward. TextRenderer_SizeChanged then copies
            ' that height to the line.
            TextRenderer.TextWrapping = TextWrapping.Wrap
            TextRenderer.TextTrimming = TextTrimming.None
            Applyformatting()
        End If
        TextRenderer.UpdateLayout()
    End Sub

    Friend Sub Applyformatting()
        Dim verytmpint As Integer = Environment.TickCount

        Dim myft As TextFormatting = TextFormatting
        Dim charatpos0 As CharFormat = TextFormatting.GetLineStartFormat()
        TextRenderer.FontFamily = New FontFamily(charatpos0.Family)
        TextRenderer.FontSize = charatpos0.Size
        TextRenderer.FontWeight = If(charatpos0.Bold, FontWeights.Bold, FontWeights.Normal)
        TextRenderer.FontStyle = If(charatpos0.Italic, FontStyles.Italic, FontStyles.Normal)
        TextRenderer.Foreground = charatpos0.Foreground

        With Properties
            Dim tmpint, i, itmp2, itmp3, i4, i5, i6 As Integer
            FrameworkElement.SetFlowDirection(TextRenderer, If(.IsRightToLeft, FlowDirection.RightToLeft, FlowDirection.LeftToRight))

            ' Collects the start offset of every range of every attribute. Contains keeps offsets
            ' shared by several attributes from producing empty runs. For example, Family lengths
            ' 5, 3 give 0, 5 and Bold lengths 2, 6 give 0, 2.
            Dim argl As New List(Of Integer)
            tmpint = 0
            'for fonts
            For i = 0 To TextFormatting.Family.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.Family.Ranges(i).Length)
            Next
            tmpint = 0
            'foreground colours
            For itmp2 = 0 To TextFormatting.Foreground.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.Foreground.Ranges(itmp2).Length)
            Next
            tmpint = 0
            'bold
            For itmp3 = 0 To TextFormatting.Bold.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.Bold.Ranges(itmp3).Length)
            Next
            tmpint = 0
            'italics
            For i4 = 0 To TextFormatting.Italic.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.Italic.Ranges(i4).Length)
            Next

            tmpint = 0
            'underline
            For i5 = 0 To TextFormatting.UnderLine.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.UnderLine.Ranges(i5).Length)
            Next

            tmpint = 0
            'size
            For i6 = 0 To TextFormatting.Size.Ranges.Count - 1
                If Not argl.Contains(tmpint) Then argl.Add(CInt(tmpint))
                tmpint += CInt(TextFormatting.Size.Ranges(i6).Length)
            Next

            ' Only range starts are collected above, so the text length closes the last run.
            ' ResetFt calls this only when _Text is non-empty.
            argl.Add(_Text.Length)
            TextRenderer.Inlines.Clear()
            ' The attributes add their offsets one after another, so the list must be sorted
            ' before consecutive entries can be paired.
            argl.Sort()

            For k As Integer = 0 To argl.Count - 2
                tmpint = argl(k)
                ' Each adjacent pair of boundaries becomes one Run, styled by looking up every
                ' attribute at the run's start offset. This is correct because no attribute
                ' changes inside a run. For boundaries 0, 2, 5, 8 the runs are [0,2), [2,5) and
                ' [5,8).
                TextRenderer.Inlines.Add(New Documents.Run(_Text.Substring(tmpint, argl(k + 1) - tmpint)) With {.FontSize = TextFormatting.Size(CUInt(tmpint)), .FontFamily = New FontFamily(TextFormatting.Family(CUInt(tmpint))), .TextDecorations = If(TextFormatting.UnderLine(CUInt(tmpint)), TextDecorations.Underline, Nothing), .FontStyle = If(TextFormatting.Italic(CUInt(tmpint)), FontStyles.Italic, FontStyles.Normal), .Foreground = TextFormatting.Foreground(CUInt(tmpint)), .FontWeight = If(TextFormatting.Bold(CUInt(tmpint)), FontWeights.Bold, FontWeights.Normal)})
            Next
        End With
        UpdateLayout()
    End Sub
#End Region

#Region "Text methods"

    ' Resets the whole TextLine making it empty!
    Public Sub Reset()
        _Text = ""
        TextFormatting.Clear()
    End Sub

    ' Resets the whole line and fills text with text
    Public Sub Reset(ByVal text As String, ByVal raiseChanged As Boolean)
        _Text = text
        TextFormatting.Clear()
        ' Gives the new text one formatting range that spans its full length, so Applyformatting
        ' has ranges that cover the text. Passing Nothing as text throws here.
        TextFormatting.Insert(0, text.Length, raiseChanged)
    End Sub


#End Region

    Friend _LineWidth As Double
    Public Property LineWidth As Double
        Get
            Return _LineWidth
        End Get
        Set(value As Double)
            ' Returning early on an unchanged width avoids redrawing the bullet and rebuilding the
            ' runs.
            If _LineWidth = value Then Exit Property
            _LineWidth = value
            Width = value
            UpdateLayout()

            ' UPDATES LAYOUT!
            ResetFt()
        End Set
    End Property

    Friend _HideText As Boolean
    Public Property HideText As Boolean
        Get
            Return _HideText
        End Get
        Set(ByVal value As Boolean)
            If _HideText = value Then Exit Property
            _HideText = value
            If _HideText Then
                PtRenderer.Visibility = Visibility.Hidden
                TextRenderer.Visibility = Visibility.Hidden
            Else
                PtRenderer.Visibility = Visibility.Visible
                TextRenderer.Visibility = Visibility.Visible
            End If
        End Set
    End Property

#Region "GetData Methods"

    ''' <summary>
    '''  Returns the LineData associated with the line.
    '''  The returned linedata is a deep clone, so it's possible to use the data
    '''  in multithreaded enviroments. 
    ''' </summary>
    Public Function GetData() As LineData
        ' We clone the formatting and properties.
        ' It is important when dealing with asynchronous code.
        Return New LineData(_Text, TextFormatting.GetData, Properties.Clone())
    End Function

    ''' <summary>
    ''' Sets a new data to this line.
    ''' The term 'clone' implies that changing data will not effect the original soure of the data.
    ''' </summary>
    Public Sub SetData(ByVal data As LineData)
        _Text = data.Text
        _Properties = data.Properties
        TextFormatting.SetData(data.Format)
        ' Text, properties and formatting must all be in place first, because ResetFt reads each
        ' of them.
        ResetFt()
    End Sub

#End Region

    Private Sub TextLine_SizeChanged(sender As Object, e As SizeChangedEventArgs)
    End Sub

    Private Sub TextRenderer_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles TextRenderer.SizeChanged
        ' The grid takes the text's measured height, so wrapped text makes the whole line taller.
        Height = TextRenderer.ActualHeight
    End Sub
End Class
End Namespace
