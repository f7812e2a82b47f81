' Holds one editable paragraph of text as a horizontal panel with two drawing areas: a
' bullet/indent area and a text area. The text (never containing CR or LF) and its per-character
' run formatting are kept in step, and every change ends in ResetFt. ResetFt rebuilds a wrapped
' FormattedText, applies the formatting runs, draws it into FTdg and sizes the panel. The caret
' methods read the glyph runs back out of FTdg, treating each nested DrawingGroup as one wrapped
' subline, and map between character indexes, points and caret rectangles.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.TextFormatting

Namespace SPTBox
    Partial Public Class TextLine : Inherits StackPanel

        ''' <summary>
        ''' Set from outside this class; GetCaretFromCharIndex uses it as the target visual when it
        ''' places the caret of an empty line.
        ''' </summary>
        Friend _Document As Document
        Public ReadOnly Property Document() As Document
            Get
                Return _Document
            End Get
        End Property
#Region "Old Draw Vars"
        ''' <summary>
        ''' ResetFt overwrites this with Indent * 40, plus the start font size for list items,
        ''' before it is ever used for layout.
        ''' </summary>
        Friend C_PtRendererWidth As Double = 40
        Friend C_TextRenderWidth As Double
        ''' <summary>
        ''' Bullet area. It starts as the first child, which matches _LastRightToLeft starting
        ''' False.
        ''' </summary>
        Dim PtRenderer As RenderObject
        Friend TextRenderer As RenderObject
#End Region

        Public Sub New()
            Me.New(TextFormatting.GetDefaultFormatting())
        End Sub
        ''' <summary>
        ''' An empty line whose text starts in the given format, bullet area first.
        ''' </summary>
        Public Sub New(ByVal formatting As CharFormat)
            PtRenderer = New RenderObject
            TextRenderer = New RenderObject
            FTdg = New DrawingGroup
            _Text = ""
            ' The formatting starts with zero length because the new line has empty text.
            TextFormatting = New TextFormatting(formatting, 0)
            Orientation = Orientation.Horizontal
            Children.Add(PtRenderer)
            Children.Add(TextRenderer)
        End Sub

        Friend _Properties As LineProperties
        Public ReadOnly Property Properties() As LineProperties
            Get
                Return _Properties
            End Get
        End Property

        ''' <summary>
        ''' The redraw goes through TextFormatting.OnChanged rather than calling ResetFt directly.
        ''' </summary>
        Public Sub SetProperties(properties As LineProperties)
            _Properties = properties
            TextFormatting.OnChanged()
        End Sub
        ''' <summary>
        ''' LineProperties is replaced as a whole. Each of these setters copies the other three
        ''' values from the current properties and changes only one.
        ''' </summary>
        Public Sub SetIndent(value As Integer)
            SetProperties(New LineProperties(value, _Properties.IsListItem, _Properties.IsRightToLeft, _Properties.Alignment))
        End Sub
        Public Sub SetIsListItem(value As Boolean)
            SetProperties(New LineProperties(_Properties.Indent, value, _Properties.IsRightToLeft, _Properties.Alignment))
        End Sub
        Public Sub SetIsRightToLeft(value As Boolean)
            SetProperties(New LineProperties(_Properties.Indent, _Properties.IsListItem, value, _Properties.Alignment))
        End Sub
        Public Sub SetAlignment(value As TextAlignment)
            SetProperties(New LineProperties(_Properties.Indent, _Properties.IsListItem, _Properties.IsRightToLeft, value))
        End Sub
        ''' <summary>
        ''' WithEvents lets TextFormatting_Changed rebuild the drawing whenever the formatting
        ''' raises Changed.
        ''' </summary>
        Friend WithEvents TextFormatting As TextFormatting
        Public ReadOnly Property Formatting As TextFormatting
            Get
                Return TextFormatting
            End Get
        End Property

        Public Sub SetStartFormat(value As CharFormat)
            TextFormatting.SetStartFromat(value)
        End Sub
        Public Function GetStartFormat() As CharFormat
            Return TextFormatting.GetStartFormat()
        End Function

        ''' <summary>
        ''' Single-line text. InternalSetText and InternalInsertText reject any text containing CR
        ''' or LF, so a line break always means a separate TextLine.
        ''' </summary>
        Friend _Text As String 'Key Data
        Public Function GetText() As String
            Return _Text
        End Function
        ''' <summary>
        ''' Returns False without changing anything when the text holds a line break, so callers can
        ''' refuse before touching the formatting.
        ''' </summary>
        Friend Function InternalSetText(text As String)
            If text.Contains(vbCr) OrElse text.Contains(vbLf) Then
                Return False
            End If
            _Text = text 'key data
            Return True
        End Function
        ''' <summary>
        ''' Replaces the text and resets the formatting to the default format over the whole new
        ''' length. Text with a line break throws before anything changes.
        ''' </summary>
        Public Sub SetText(text As String, raiseChanged As Boolean)
            If InternalSetText(text) = False Then Throw New Exception()
            TextFormatting.Reset(TextFormatting.GetDefaultFormatting(), _Text.Length, raiseChanged)
        End Sub
        ''' <summary>
        ''' The formatting length must equal the text length. Both checks run before any mutation,
        ''' so a failing call leaves the line as it was.
        ''' </summary>
        Public Sub SetText(text As String, formatting As TextFormatting, raiseChanged As Boolean)
            If Not formatting.Count = text.Length Then Throw New Exception()
            If InternalSetText(text) = False Then Throw New Exception()
            TextFormatting.Clear()
            TextFormatting.Insert(formatting, 0, raiseChanged)
        End Sub
        Friend _LineWidth As Double
        ''' <summary>
        ''' Width available to the whole line, bullet area included. The text wrap width is derived
        ''' from it in ResetFt.
        ''' </summary>
        Public Property LineWidth As Double
            Get
                Return _LineWidth
            End Get
            Set(value As Double)
                ' Setting the same width again skips a full text rebuild.
                If _LineWidth = value Then Exit Property
                _LineWidth = value
                ResetFt()
            End Set
        End Property



        ''' <summary>
        ''' Child order of the panel last built. Comparing it with IsRightToLeft avoids clearing and
        ''' re-adding children on every rebuild.
        ''' </summary>
        Friend _LastRightToLeft As Boolean
        Friend Ft As FormattedText
        Friend FTdg As DrawingGroup
        ''' <summary>
        ''' Rebuilds the visuals from _Text, TextFormatting and _Properties. Other members that
        ''' change the text, properties, width or HideText end by calling this, directly or through
        ''' the Changed handler.
        ''' </summary>
        Public Sub ResetFt()
            ' In right-to-left lines the text area comes first, so the bullet area ends up at the
            ' right side of the horizontal panel.
            If _LastRightToLeft <> _Properties.IsRightToLeft Then
                Children.Clear()
                If _Properties.IsRightToLeft Then
                    Children.Add(TextRenderer)
                    Children.Add(PtRenderer)
                Else
                    Children.Add(PtRenderer)
                    Children.Add(TextRenderer)
                End If
                _LastRightToLeft = _Properties.IsRightToLeft
            End If

            Dim lineStartFormat As CharFormat = TextFormatting.GetLineStartFormat
            ' Worked example: Indent 2 in a list item whose start font size is 12 gives 80 + 12 =
            ' 92. With LineWidth 300 the text area gets 208, and Math.Max keeps it at 0 when the
            ' indent is wider than the line.
            C_PtRendererWidth = Me._Properties.Indent * 40
            If Me.Properties.IsListItem = True Then
                C_PtRendererWidth += lineStartFormat.Size
            End If
            PtRenderer.Width = C_PtRendererWidth

            C_TextRenderWidth = Math.Max(0, _LineWidth - C_PtRendererWidth)

            TextRenderer.Width = C_TextRenderWidth

            If _Properties.IsListItem Then
                PtRenderer.Height = lineStartFormat.Size
                Dim dc As DrawingContext = PtRenderer.DG.Open
                If _Properties.IsRightToLeft Then
                    ' With size 12, p is about 5.85, and the dot has radius p / 2, about 2.93. For
                    ' right-to-left lines it is centred near the left edge of the bullet area,
                    ' which then lies next to the text. For left-to-right lines it is centred p
                    ' before the right edge, e.g. x = 92 - 5.85.
                    Dim p As Double = lineStartFormat.Size / 2.05
                    If Not _HideText Then
                        dc.DrawEllipse(lineStartFormat.Foreground, Nothing, New Point(p, p), p / 2, p / 2)

                    End If
                Else
                    Dim p As Double = lineStartFormat.Size / 2.05
                    If Not _HideText Then
                        dc.DrawEllipse(lineStartFormat.Foreground, Nothing, New Point((C_PtRendererWidth) - p, p), p / 2, p / 2)
                    End If
                End If
                ' Closing the context is what replaces the bullet drawing group's content with the
                ' dot just drawn, or with nothing when HideText is set.
                dc.Close()

            Else
                ' Non-list lines keep their indent width but show no bullet.
                PtRenderer.DG.Children.Clear()
            End If


            ' An empty line still needs a height. A one-character placeholder in the start format
            ' gives it the height of that font, while FTdg is emptied so nothing is drawn.
            If _Text Is Nothing OrElse _Text.Length = 0 Then
                FTdg.Children.Clear()
                Ft = New FormattedText(ChrW(18), System.Globalization.CultureInfo.CurrentCulture, If(Properties.IsRightToLeft, FlowDirection.RightToLeft, FlowDirection.LeftToRight),
                new Typeface(lineStartFormat.Family), lineStartFormat.Size, lineStartFormat.Foreground)
                Me.Height = Ft.Height
                Exit Sub
            End If

            Ft = New FormattedText(_Text, System.Globalization.CultureInfo.CurrentCulture, If(Properties.IsRightToLeft, FlowDirection.RightToLeft, FlowDirection.LeftToRight),
                new Typeface(lineStartFormat.Family), lineStartFormat.Size, lineStartFormat.Foreground)
            Ft.TextAlignment = Properties.Alignment
            ' Wrapping at the text area width is what splits the text into the sublines that the
            ' caret methods later find as nested drawing groups.
            Ft.MaxTextWidth = C_TextRenderWidth
            Ft.Trimming = TextTrimming.None

            ' Runs after the whole text was given the start format, so each run here overrides it
            ' for its own character span.
            Applyformatting()

            ' Opening FTdg replaces its previous content with the new text drawing.
            Dim dg As DrawingContext = FTdg.Open
            dg.DrawText(Ft, New Point(0, 0))
            dg.Close()


            ' With HideText the text is still laid out and measured, so height and caret
            ' hit-testing keep working; it is just not added for display.
            TextRenderer.DG.Children.Clear()
            If Not _HideText Then
                TextRenderer.DG.Children.Add(FTdg)
            End If

            Me.Height = Ft.Height
            Me.UpdateLayout()

        End Sub

        ''' <summary>
        ''' Each formatting property is stored as consecutive ranges whose lengths add up across the
        ''' line. Worked example: Bold ranges (False, 3), (True, 4) set characters 0-2 to normal and
        ''' 3-6 to bold, with nextIndex moving 0 → 3 → 7. Each property walk restarts nextIndex at
        ''' 0.
        ''' </summary>
        Friend Sub Applyformatting()
            Dim tf As TextFormatting = TextFormatting
            Dim lineStartFormat As CharFormat = TextFormatting.GetLineStartFormat

            Dim nextIndex As Integer = 0

            Dim aList As List(Of Range(Of Boolean)) = TextFormatting.Bold.Ranges
            For c = 0 To aList.Count - 1
                Ft.SetFontWeight(If(aList(c).Value, FontWeights.Bold, FontWeights.Normal), nextIndex, aList(c).Length)
                nextIndex += aList(c).Length
            Next

            nextIndex = 0

            aList = TextFormatting.UnderLine.Ranges
            For c = 0 To aList.Count - 1
                Ft.SetTextDecorations(If(aList(c).Value, TextDecorations.Underline, Nothing), nextIndex, aList(c).Length)
                nextIndex += aList(c).Length
            Next

            nextIndex = 0

            aList = TextFormatting.Italic.Ranges
            For c = 0 To aList.Count - 1
                Ft.SetFontStyle(If(aList(c).Value, FontStyles.Italic, FontStyles.Normal), nextIndex, aList(c).Length)
                nextIndex += aList(c).Length
            Next


            nextIndex = 0

            ' Size ranges carry the font size itself. Family ranges carry a family name string
            ' that becomes a new FontFamily.
            Dim bList As List(Of Range(Of Double)) = TextFormatting.Size.Ranges
            For c = 0 To bList.Count - 1
                Ft.SetFontSize(bList(c).Value, nextIndex, bList(c).Length)
                nextIndex += bList(c).Length
            Next

            nextIndex = 0

            Dim cList As List(Of Range(Of String)) = TextFormatting.Family.Ranges
            For c = 0 To cList.Count - 1
                Ft.SetFontFamily(new FontFamily(cList(c).Value), nextIndex, cList(c).Length)
                nextIndex += cList(c).Length
            Next

            nextIndex = 0

            ' Foreground ranges pass their brush straight to the text, so a Nothing value would
            ' clear the brush for that span.
            Dim dList As List(Of Range(Of Brush)) = TextFormatting.Foreground.Ranges
            For c = 0 To dList.Count - 1
                Ft.SetForegroundBrush(dList(c).Value, nextIndex, dList(c).Length)
                nextIndex += dList(c).Length
            Next

        End Sub

        ''' <summary>
        ''' Clears text and formatting without rebuilding the drawing; a later ResetFt or formatting
        ''' change is needed to show it.
        ''' </summary>
        Public Sub Reset()
            _Text = ""
            TextFormatting.Clear()
        End Sub
        ''' <summary>
        ''' The text is taken as given, without the line-break check. TextFormatting.Insert(0,
        ''' length) then creates formatting covering the whole new text.
        ''' </summary>
        Public Sub Reset(text As String, raiseChanged As Boolean)
            _Text = text
            TextFormatting.Clear()
            TextFormatting.Insert(0, text.Length, raiseChanged)
        End Sub
        ''' <summary>
        ''' Inserts at index within the current text, so index must lie between 0 and the text
        ''' length, as String.Insert requires.
        ''' </summary>
        Friend Function InternalInsertText(ByVal text As String, ByVal reset As Boolean, ByVal index As Integer) As Boolean
            If text.Contains(vbCr) OrElse text.Contains(vbLf) Then Return False
            _Text = _Text.Insert(index, text)
            If reset Then ResetFt()
            Return True
        End Function
        Public Sub Insert(ByVal text As String, ByVal index As Integer)
            ' The rebuild is deferred (reset False) until the formatting has grown by the same
            ' length, so ResetFt sees text and formatting of matching size.
            If Not InternalInsertText(text, False, index) Then Throw New Exception()
            TextFormatting.Insert(index, text.Length, True)
            ResetFt()
        End Sub
        ''' <summary>
        ''' The inserted formatting supplies the runs for the new characters. Its length should
        ''' match text.Length to keep both in step.
        ''' </summary>
        Public Sub Insert(text As String, formatting As TextFormatting, index As Integer)
            If Not InternalInsertText(text, False, index) Then Throw New Exception()
            TextFormatting.Insert(formatting, index, True)
            ResetFt()
        End Sub
        ''' <summary>
        ''' String.Remove throws for a range outside the text, which happens before the formatting
        ''' is touched.
        ''' </summary>
        Public Sub Remove(startIndex As Integer, length As Integer)
            _Text = _Text.Remove(startIndex, length)
            TextFormatting.Remove(startIndex, length, True)
            ResetFt()
        End Sub
        ''' <summary>
        ''' Uses the line's current layout. forceBefore defaults to False.
        ''' </summary>
        Public Function GetCaretFromCharIndex(ByVal index As Integer) As Caret
            Return GetCaretFromCharIndex(Me.Ft, Me.FTdg, index, Nothing, False)
        End Function
        Public Function GetCaretFromCharIndex(ByVal index As Integer, forceBefore As Boolean) As Caret
            Return GetCaretFromCharIndex(Me.Ft, Me.FTdg, index, Nothing, forceBefore)
        End Function
        ''' <summary>
        ''' Maps a character index to a caret rectangle. An index past the end is clamped, and the
        ''' end of the text is reported as the position after the last character. Any other index is
        ''' found by walking the glyph runs in drawing order. The glyph parameter is not used by
        ''' this method.
        ''' </summary>
        Public Function GetCaretFromCharIndex(ByVal ft As FormattedText, dg As DrawingGroup, ByVal index As Integer, ByRef glyph As GlyphRun, forceBefore As Boolean) As Caret
            If index > GetText.Length Then index = Math.Min(index, GetText.Length)

            ' Empty line: no glyphs exist, so the caret goes to an edge or the centre of the line,
            ' chosen from the alignment and direction. The x offset comes from the text area's
            ' position in Document.
            If _Text Is Nothing OrElse _Text = "" OrElse index > _Text.Length Then
                Dim p As GeneralTransform = TextRenderer.TransformToVisual(Me.Document)
                Dim punktxd As Point = p.Transform(New Point(0, 0))
                Dim lineStartFormat As CharFormat = TextFormatting.GetLineStartFormat

                ' Left alignment in right-to-left text and right alignment in left-to-right text
                ' both put the caret at the far right, ActualWidth - 1. Their mirrored cases use x
                ' 0, and Center uses half the width. The caret height is the start font size.
                Select Case Properties.Alignment
                    Case TextAlignment.Left
                        If _Properties.IsRightToLeft Then
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + Me.ActualWidth - 1, 0, 0, lineStartFormat.Size), True), Me)

                        Else
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + 0, 0, 0, lineStartFormat.Size), False), Me)
                        End If

                    Case TextAlignment.Right

                        If _Properties.IsRightToLeft Then
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + 0, 0, 0, lineStartFormat.Size), False), Me)
                        Else
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + Me.ActualWidth - 1, 0, 0, lineStartFormat.Size), True), Me)
                        End If


                    Case TextAlignment.Center
                        Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + Me.ActualWidth / 2, 0, 0, lineStartFormat.Size), If(_Properties.IsRightToLeft, False, True)), Me)

                    Case TextAlignment.Justify
                        If _Properties.IsRightToLeft Then
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + Me.ActualWidth - 1, 0, 0, lineStartFormat.Size), True), Me)
                        Else
                            Return New Caret(0, _Properties.IsRightToLeft, True, New CaretPosition(New Rect(punktxd.X + 0, 0, 0, lineStartFormat.Size), False), Me)
                        End If
                End Select
            End If

            Dim glyphs As GlyphRunDrawing() = GetAllGlyphruns(dg)

            ' The end of the text has no character of its own. The caret reuses the last
            ' character's highlight bounds with index - 1, and the flag passed to CaretPosition is
            ' True for left-to-right and False for right-to-left, per the last glyph run's bidi
            ' level.
            If index = _Text.Length Then
                Dim bounds As New Rect
                bounds = ft.BuildHighlightGeometry(New Point(0, 0), index - 1, 1).Bounds

                If glyphs(glyphs.Count - 1).GlyphRun.BidiLevel = 1 Then
                    Return New Caret(index - 1, True, False, New CaretPosition(bounds, False), Me)
                Else
                    Return New Caret(index - 1, False, False, New CaretPosition(bounds, True), Me)
                End If
            End If

            Dim caretBounds As New Rect
            Dim charBegin As Integer = 0

            If index < 0 Then
                index = 0
            End If


            ' Runs are visited in drawing order, and charBegin counts the characters before run i.
            ' Example: runs of 5 and 4 characters with index 6 stop at the second run, where 5 + 4
            ' > 6.
            For i As Integer = 0 To glyphs.Count - 1
                If charBegin + glyphs(i).GlyphRun.Characters.Count > index Then
                    Dim subIndex As Integer = index - charBegin
                    caretBounds = ft.BuildHighlightGeometry(New Point(0, 0), index, 1).Bounds
                    ' Bidi level 1 is treated as right-to-left. For left-to-right runs the flag
                    ' given to CaretPosition is the inverse of forceBefore.
                    If glyphs(i).GlyphRun.BidiLevel = 1 Then
                        Return New Caret(index, True, forceBefore, New CaretPosition(caretBounds, forceBefore), Me)
                    Else
                        Return New Caret(index, False, forceBefore, New CaretPosition(caretBounds, Not forceBefore), Me)
                    End If
                End If
                charBegin += glyphs(i).GlyphRun.Characters.Count
            Next

            Throw New Exception()
        End Function
        ''' <summary>
        ''' Finds the caret nearest to horizontal position x within one subline. Runs are ordered by
        ''' baseline x so that the first and last array entries are the line's visual edges. A point
        ''' left or right of all runs falls into the edge run. If no run matches, the function ends
        ''' and returns Nothing.
        ''' </summary>
        Public Function GetCaretAtSubline(ByVal glyphs As GlyphRunDrawing(), ByVal lineBounds As Rect, ByVal x As Double) As Caret
            Dim checkX As Double = x
            Array.Sort(glyphs, AddressOf CompareGlyphs)

            ' After reversing, index 0 is the rightmost run. That is why the edge tests below swap
            ' which index counts as the first and which as the last run.
            If Ft.FlowDirection = FlowDirection.RightToLeft Then
                Array.Reverse(glyphs)
            End If

            For i As Integer = 0 To glyphs.Count - 1
                Dim attachedGlyph As GlyphRunDrawing = glyphs(i)
                ' The alignment box is relative to the run's baseline origin. B is moved into line
                ' coordinates for the hit test, while glyphBounds stays local.
                Dim glyphBounds As Rect = attachedGlyph.GlyphRun.ComputeAlignmentBox
                Dim B As Rect = glyphBounds
                B.Location = glyphBounds.Location + CType(glyphs(i).GlyphRun.BaselineOrigin, Vector)

                Dim checkBegin As Boolean = False, checkEnd As Boolean = False
                If Ft.FlowDirection = FlowDirection.RightToLeft Then
                    If B.Left <= checkX Then
                        checkBegin = True
                    ElseIf i = glyphs.Count - 1 Then
                        checkBegin = True
                    End If
                    If B.Right > checkX Then
                        checkEnd = True
                    ElseIf i = 0 Then
                        checkEnd = True
                    End If
                Else
                    If B.Left <= checkX Then
                        checkBegin = True
                    ElseIf i = 0 Then
                        checkBegin = True
                    End If
                    If B.Right > checkX Then
                        checkEnd = True
                    ElseIf i = glyphs.Count - 1 Then
                        checkEnd = True
                    End If
                End If
                If checkBegin AndAlso checkEnd Then
                    ' Converts checkX to a distance from the run's own left edge.
                    checkX -= glyphBounds.Left + attachedGlyph.GlyphRun.BaselineOrigin.X
                    Dim glyphPosition As Double = 0

                    If attachedGlyph.GlyphRun.BidiLevel = 1 Then
                        ' Right-to-left runs measure from their right edge, so the hit uses the
                        ' width minus the local x.
                        Dim hit As CharacterHit = attachedGlyph.GlyphRun.GetCaretCharacterHitFromDistance(glyphBounds.Width - checkX, Nothing)
                        glyphPosition = B.Right - attachedGlyph.GlyphRun.GetDistanceFromCaretCharacterHit(hit)
                        Dim ch As Char = attachedGlyph.GlyphRun.Characters(hit.FirstCharacterIndex)
                        ' The run's offset in the line plus the hit inside the run gives the
                        ' character index in the whole text.
                        Dim index As Integer = GetGlyphrunStartIndex(Me.FTdg, attachedGlyph) + hit.FirstCharacterIndex
                        Dim chBounds As Rect = Ft.BuildHighlightGeometry(New Point(0, 0), index, 1).Bounds

                        ' A point past the horizontal middle of the hit character marks the caret
                        ' as being after that character.
                        Dim bottomed As Boolean = If(x > chBounds.Left + chBounds.Width / 2, True, False)
                        Return New Caret(index, attachedGlyph.GlyphRun.BidiLevel, bottomed, New CaretPosition(chBounds, bottomed), Me)
                    Else
                        Dim hit As CharacterHit = attachedGlyph.GlyphRun.GetCaretCharacterHitFromDistance(checkX, Nothing)
                        glyphPosition = B.Left + attachedGlyph.GlyphRun.GetDistanceFromCaretCharacterHit(hit)
                        Dim ch As Char = attachedGlyph.GlyphRun.Characters(hit.FirstCharacterIndex)
                        Dim index As Integer = GetGlyphrunStartIndex(Me.FTdg, attachedGlyph) + hit.FirstCharacterIndex
                        Dim chBounds As Rect = Ft.BuildHighlightGeometry(New Point(0, 0), index, 1).Bounds
                        Dim bottomed As Boolean = If(x > chBounds.Left + chBounds.Width / 2, True, False)
                        Return New Caret(index, attachedGlyph.GlyphRun.BidiLevel, Not bottomed, New CaretPosition(chBounds, bottomed), Me)
                    End If
                End If
            Next
        End Function
        ''' <summary>
        ''' Uses the line's current layout.
        ''' </summary>
        Public Function GetCaretAtPoint(ByVal pt As Point) As Caret
            Return GetCaretAtPoint(Me.Ft, Me.FTdg, pt, Nothing)
        End Function
        ''' <summary>
        ''' Maps a point in line coordinates to a caret. It first picks the subline by vertical
        ''' position, then the character by x within it. The glyph parameter is not used by this
        ''' method.
        ''' </summary>
        Public Function GetCaretAtPoint(ByVal ft As FormattedText, dg As DrawingGroup, ByVal pt As Point, ByRef glyph As GlyphRun) As Caret
            If GetText.Length = 0 Then
                Return GetCaretFromCharIndex(0, True)
            End If
            ' Points below the text snap to the end of the line.
            If pt.Y > ft.Height Then
                Return GetCaretFromCharIndex(GetText.Length, True)
            End If

            For i As Integer = 0 To dg.Children.Count - 1
                If TypeOf dg.Children(i) Is DrawingGroup Then
                    Dim subGroup As DrawingGroup = CType(dg.Children(i), DrawingGroup)
                    Dim begin, ended As Boolean
                    ' Between two sublines the midpoint of the gap decides: above it belongs to
                    ' the upper subline, below it to the lower one. The first and last sublines
                    ' also take any point beyond their outer edge.
                    If subGroup.Bounds.Top <= pt.Y Then
                        begin = True
                    ElseIf i = 0 Then
                        begin = True
                    ElseIf (dg.Children(i - 1).Bounds.Bottom + dg.Children(i).Bounds.Top) / 2 <= pt.Y Then
                        begin = True
                    End If
                    If subGroup.Bounds.Bottom > pt.Y Then
                        ended = True
                    ElseIf i = dg.Children.Count - 1 Then
                        ended = True
                    ElseIf (dg.Children(i).Bounds.Bottom + dg.Children(i + 1).Bounds.Top) / 2 > pt.Y Then
                        ended = True
                    End If
                    If begin AndAlso ended Then
                        Return GetCaretAtSubline(GetGlyphruns(subGroup), subGroup.Bounds, pt.X)
                    End If
                End If
            Next
        End Function

        Public Function GetFirstCaret() As Caret
            Return GetCaretFromCharIndex(0, True)
        End Function
        Public Function GetLastCaret() As Caret
            Return GetCaretFromCharIndex(GetText.Length)
        End Function
        ''' <summary>
        ''' Keeps the horizontal position x while moving up one subline. It returns False and leaves
        ''' caret unchanged on the first subline or an empty line.
        ''' </summary>
        Public Function GetCaretAtPreviousSubLine(ByVal x As Integer, ByRef caret As Caret) As Boolean
            If GetText.Length = 0 Then Return False
            Dim glyphs As List(Of GlyphRunDrawing()) = GetLinesGlyphruns(Me.FTdg)
            ' Finds the subline holding the caret's character. GetCharacterSubline throws if that
            ' index is beyond the laid-out characters.
            Dim index = GetCharacterSubline(glyphs, caret.CharacterIndex)

            If index = 0 Then
                Return False
            End If

            index -= 1

            ' The subline index is also used to index FTdg.Children, which relies on those
            ' children being the sublines in the same order.
            caret = GetCaretAtSubline(glyphs(index), Me.FTdg.Children(index).Bounds, x)
            Return True
        End Function
        ''' <summary>
        ''' Mirrors GetCaretAtPreviousSubLine. It returns False on the last subline or an empty
        ''' line.
        ''' </summary>
        Public Function GetCaretAtNextSubLine(ByVal x As Integer, ByRef caret As Caret) As Boolean
            If GetText.Length = 0 Then Return False
            Dim glyphs As List(Of GlyphRunDrawing()) = GetLinesGlyphruns(Me.FTdg)
            Dim index = GetCharacterSubline(glyphs, caret.CharacterIndex)

            If index = glyphs.Count - 1 Then
                Return False
            End If

            index += 1

            caret = GetCaretAtSubline(glyphs(index), Me.FTdg.Children(index).Bounds, x)
            Return True
        End Function
        ''' <summary>
        ''' Unlike the other subline moves, an empty line still sets caret, to index 0, while
        ''' returning False.
        ''' </summary>
        Public Function GetCaretAtLastSubline(ByVal x As Integer, ByRef caret As Caret) As Boolean
            If GetText.Length = 0 Then
                caret = GetCaretFromCharIndex(0)
                Return False
            End If
            Dim glyphs As List(Of GlyphRunDrawing()) = GetLinesGlyphruns(Me.FTdg)
            caret = GetCaretAtSubline(glyphs(glyphs.Count - 1), Me.FTdg.Children(glyphs.Count - 1).Bounds, x)
            Return True
        End Function

        ''' <summary>
        ''' Orders runs left to right by baseline origin x, for the Array.Sort in GetCaretAtSubline.
        ''' </summary>
        Function CompareGlyphs(c1 As GlyphRunDrawing, c2 As GlyphRunDrawing) As Integer
            Dim left1 As Double = c1.GlyphRun.BaselineOrigin.X
            Dim left2 As Double = c2.GlyphRun.BaselineOrigin.X
            If left1 > left2 Then
                Return 1
            ElseIf left1 < left2 Then
                Return -1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Collects only direct GlyphRunDrawing children, without descending into nested groups.
        ''' </summary>
        Shared Function GetGlyphruns(ByVal dg As DrawingGroup) As GlyphRunDrawing()
            Dim glyphs As New List(Of GlyphRunDrawing)
            For i As Integer = 0 To dg.Children.Count - 1
                If TypeOf dg.Children(i) Is GlyphRunDrawing Then
                    glyphs.Add(CType(dg.Children(i), GlyphRunDrawing))
                End If
            Next
            Return glyphs.ToArray()
        End Function

        ''' <summary>
        ''' Depth-first and in child order, so the result matches character order for the character
        ''' counting done elsewhere.
        ''' </summary>
        Shared Function GetAllGlyphruns(ByVal dg As DrawingGroup) As GlyphRunDrawing()
            Dim glyphs As New List(Of GlyphRunDrawing)
            For i As Integer = 0 To dg.Children.Count - 1
                If TypeOf dg.Children(i) Is GlyphRunDrawing Then
                    glyphs.Add(CType(dg.Children(i), GlyphRunDrawing))
                ElseIf TypeOf dg.Children(i) Is DrawingGroup Then
                    glyphs.AddRange(GetAllGlyphruns(CType(dg.Children(i), DrawingGroup)))
                End If
            Next
            Return glyphs.ToArray()
        End Function

        ''' <summary>
        ''' One array of runs per nested DrawingGroup child, each taken as one wrapped subline.
        ''' Direct glyph runs at the top level are skipped.
        ''' </summary>
        Shared Function GetLinesGlyphruns(ByVal dg As DrawingGroup) As List(Of GlyphRunDrawing())
            Dim glyphs As New List(Of GlyphRunDrawing())
            Dim lineGlyphs As New List(Of GlyphRunDrawing)
            For i As Integer = 0 To dg.Children.Count - 1
                If TypeOf dg.Children(i) Is DrawingGroup Then
                    glyphs.Add(GetAllGlyphruns(CType(dg.Children(i), DrawingGroup)))
                End If
            Next
            Return glyphs
        End Function

        Shared Function GetGlyphrunStartIndex(ByVal dg As DrawingGroup, ByVal glyphDrawing As GlyphRunDrawing) As Integer
            Return GetGlyphrunStartIndex(GetAllGlyphruns(dg), glyphDrawing)
        End Function

        ''' <summary>
        ''' Sums the character counts of the runs before the one matched by reference. Example: runs
        ''' of 5, 3 and 4 characters put the third run at 8. A run not in the list yields the total
        ''' count.
        ''' </summary>
        Shared Function GetGlyphrunStartIndex(ByVal glyphs As GlyphRunDrawing(), ByVal glyphDrawing As GlyphRunDrawing) As Integer
            Dim index As Integer = 0
            For i As Integer = 0 To glyphs.Count - 1
                If Object.ReferenceEquals(glyphDrawing, glyphs(i)) Then
                    Return index
                End If
                index += glyphs(i).GlyphRun.Characters.Count
            Next
            Return index
        End Function

        ''' <summary>
        ''' Returns the first subline whose cumulative character count exceeds chIndex. Example:
        ''' sublines of 10 and 6 characters map index 9 to 0 and index 10 to 1. An index at or past
        ''' the total throws.
        ''' </summary>
        Shared Function GetCharacterSubline(ByVal lines As List(Of GlyphRunDrawing()), ByVal chIndex As Integer) As Integer
            Dim index As Integer = 0
            For l As Integer = 0 To lines.Count - 1
                Dim glyphs As GlyphRunDrawing() = lines(l)
                For i As Integer = 0 To glyphs.Length - 1
                    index += glyphs(i).GlyphRun.Characters.Count
                    If index > chIndex Then
                        Return l
                    End If
                Next
            Next
            Throw New Exception
        End Function


        Private Sub TextLine_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        End Sub


        ''' <summary>
        ''' Any formatting change redraws the line. UpdateLayout is only forced while the line is
        ''' visible.
        ''' </summary>
        Private Sub TextFormatting_Changed(sender As Object, e As EventArgs) Handles TextFormatting.Changed
            ResetFt()
            If Me.IsVisible Then
                Me.UpdateLayout()
            End If
        End Sub
        ''' <summary>
        ''' Hides both the bullet and the text drawing but keeps their layout.
        ''' </summary>
        Friend _HideText As Boolean
        Public Property HideText As Boolean
            Get
                Return _HideText
            End Get
            Set(value As Boolean)
                If _HideText = value Then Exit Property
                _HideText = value
                ResetFt()
            End Set
        End Property

        ''' <summary>
        ''' A snapshot of the text, the formatting data and a clone of the properties.
        ''' </summary>
        Public Function GetData() As LineData
            Return New LineData(_Text, TextFormatting.GetData(), Properties.Clone())
        End Function
        ''' <summary>
        ''' Replaces everything at once and redraws. The text is not checked for line breaks here.
        ''' </summary>
        Public Sub SetData(data As LineData)
            _Text = data.Text
            _Properties = data.Properties
            TextFormatting.SetData(data.Format)
            ResetFt()
        End Sub

        Private Sub TextLine_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            ResetFt()
        End Sub
    End Class
End Namespace
