' Implements an editable rich-text surface as a WPF user control: TextLine objects held in Lines,
' mirrored in a vertical stack, under an overlay that paints the selection, a blinking caret and a
' drop marker. A Caret names a line, an index and an IsCaretBefore flag. It marks the boundary at
' that index, or one past it when the flag is False, and many methods convert to that offset
' first. Editing paths from keys, mouse, typed text and drops run through RemoveText, InsertText,
' SplitLine or JoinNext, then SetCaret or SetSelection. After layout or formatting changes,
' ResetCaretPosition or UpdateSelectionArea realigns the overlay.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports WPFControls

Namespace SPTBox
    ''' <summary>
    ''' Holds the only copy of the caret and anchor state; editing paths finish by calling SetCaret
    ''' or SetSelection so the overlay geometry is rebuilt from that state.
    ''' </summary>
    Public Class Document
        Inherits UserControl

        ''' <summary>
        ''' Root Grid set as Content; CLines and SLayer share its single cell, so the overlay covers
        ''' exactly the area of the lines.
        ''' </summary>
        Public Container As Grid
        ''' <summary>
        ''' Stack of line visuals whose children are kept in the same order as Lines by the
        ''' collection handlers below; its SizeChanged drives the width and height updates at the
        ''' end of the class.
        ''' </summary>
        Friend WithEvents CLines As StackPanel
        ''' <summary>
        ''' Overlay added after CLines so it lies on top; its DG receives three drawings in order:
        ''' selection fill, caret, drop caret.
        ''' </summary>
        Friend WithEvents SLayer As RenderObject
        ''' <summary>
        ''' One pen shared by both caret drawings, so changing its brush makes the caret and the
        ''' drop marker blink together.
        ''' </summary>
        Private CaretPen As Pen
        ''' <summary>
        ''' Geometry of the caret line; UpdateCaretPosition moves its two end points rather than
        ''' creating a new geometry.
        ''' </summary>
        Private CaretPointer As LineGeometry
        ''' <summary>
        ''' Drop-position line, shown while a drag hovers and shrunk to a zero-length segment at the
        ''' origin otherwise.
        ''' </summary>
        Private DragCaretPointer As LineGeometry


        ''' <summary>
        ''' Fill for the selection; its Geometry is set to Nothing whenever the selection collapses
        ''' to a plain caret.
        ''' </summary>
        Private SelectionDrawing As GeometryDrawing

        ''' <summary>
        ''' Blink phase: True paints the caret black, False white; flipped on every tick.
        ''' </summary>
        Private isblack As Boolean
        ''' <summary>
        ''' Fires every 500 ms while the control has keyboard focus or a drag is over it; started
        ''' and stopped only in RefreshCaretPen.
        ''' </summary>
        Private WithEvents caretTicker As System.Windows.Threading.DispatcherTimer

        ''' <summary>
        ''' Builds the surface in code: the lines stack in CLines, and SLayer lies over them and
        ''' draws the selection, the caret and the drag caret in this control's coordinates.
        ''' </summary>
        Public Sub New()
            ' Created first so its WithEvents handlers are attached before any line can be added.
            _Lines = New Collection(Of TextLine)()
            Container = New Grid
            ' Top alignment lets CLines take the height of its content, which GetHeight and
            ' CLines_SizeChanged read as ActualHeight, and keeps the first line at y = 0 as
            ' GetLineIndexAt assumes.
            CLines = New StackPanel With {.VerticalAlignment = VerticalAlignment.Top}
            ' Hit testing is off so presses over the overlay reach this control and its mouse
            ' handlers.
            SLayer = New RenderObject With {.IsHitTestVisible = False}
            CaretPen = New Pen(Brushes.Black, 1)
            CaretPointer = New LineGeometry
            DragCaretPointer = New LineGeometry
            ' Alpha 100 of 255 keeps the highlight translucent so the text beneath stays readable.
            SelectionDrawing = New GeometryDrawing(New SolidColorBrush(Color.FromArgb(100, 51, 153, 255)), Nothing, Nothing)
            ' Added first, so in the children order it comes before both caret drawings.
            SLayer.DG.Children.Add(SelectionDrawing)
            SLayer.DG.Children.Add(New GeometryDrawing(Nothing, CaretPen, CaretPointer))
            SLayer.DG.Children.Add(New GeometryDrawing(Nothing, CaretPen, DragCaretPointer))
            ' 500 ms per phase, so one full black and white blink cycle takes a second.
            caretTicker = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
            ' The same 500 ms is the double-click window: MouseDown starts it, a second left press
            ' while it is still enabled counts as a double click, and its Tick stops it.
            DblClickTimer = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
            Container.Children.Add(CLines)
            Container.Children.Add(SLayer)
            Content = Container
            ' Focusable and a background let it take keys, text input and presses anywhere.
            Focusable = True
            Background = Brushes.Transparent
            ' Needed for DragEnter, DragOver and Drop to fire on this control.
            AllowDrop = True
            Cursor = Cursors.IBeam
        End Sub

        ''' <summary>
        ''' Called on each tick and whenever focus or drag state changes. Blinking runs only while
        ''' keyboard focus is within the control or a drag hovers; once the timer stops, the brush
        ''' keeps the colour of the last phase applied.
        ''' </summary>
        Public Sub RefreshCaretPen()
            If Not Me.IsKeyboardFocusWithin AndAlso Not Me.IsDragOver Then
                caretTicker.Stop()
            Else
                caretTicker.Start()
            End If
            If isblack Then
                CaretPen.Brush = Brushes.Black
            Else
                CaretPen.Brush = Brushes.White
            End If
        End Sub

        ''' <summary>
        ''' Flips the phase before RefreshCaretPen applies it, so each tick shows the other colour.
        ''' </summary>
        Private Sub caretTicker_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles caretTicker.Tick
            isblack = Not isblack
            RefreshCaretPen()
        End Sub

#Region "Lines"

        ''' <summary>
        ''' The only store of lines; its ItemInserted, ItemRemoved and PreInsertItem events keep
        ''' CLines and each line's _Document in step with it.
        ''' </summary>
        Friend WithEvents _Lines As Collection(Of TextLine)
        ''' <summary>
        ''' Exposes the live collection; adding or removing through it runs the handlers below, so
        ''' callers need not touch CLines.
        ''' </summary>
        Public ReadOnly Property Lines() As Collection(Of TextLine)
            Get
                Return _Lines
            End Get
        End Property

        ''' <summary>
        ''' Inserts the visual at the item's own index, so CLines.Children stays in Lines order,
        ''' which GetLineIndexAt and selection painting depend on; the Changed subscription lets
        ''' caret and selection follow later restyling of this line.
        ''' </summary>
        Private Sub _Lines_ItemInserted(ByVal sender As Object, ByVal index As Integer, ByVal item As TextLine) Handles _Lines.ItemInserted
            item._Document = Me
            CLines.Children.Insert(index, item)
            AddHandler item.TextFormatting.Changed, AddressOf Line_Changed

        End Sub

        ''' <summary>
        ''' Mirror of insertion: detaches the line, drops its visual at the same index and
        ''' unsubscribes, so a removed line no longer refreshes this document.
        ''' </summary>
        Private Sub _Lines_ItemRemoved(ByVal sender As Object, ByVal index As Integer, ByVal item As TextLine) Handles _Lines.ItemRemoved
            item._Document = Nothing
            CLines.Children.RemoveAt(index)
            RemoveHandler item.TextFormatting.Changed, AddressOf Line_Changed
        End Sub

        ''' <summary>
        ''' Refuses lines that already have a parent: a WPF element can belong to only one parent,
        ''' so adding it to CLines would fail.
        ''' </summary>
        Private Sub _Lines_PreInsertItem(ByVal sender As Object, ByVal index As Integer, ByVal item As TextLine, ByRef insert As Boolean) Handles _Lines.PreInsertItem
            If item.Parent IsNot Nothing Then
                insert = False
            End If
        End Sub

        ''' <summary>
        ''' Runs when any line's formatting changes, since widths and heights may shift: it redraws
        ''' the caret, repaints the selection when both ends are valid, then rebuilds the caret from
        ''' its line.
        ''' </summary>
        Public Sub Line_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
            UpdateCaretPosition(True) 'determines the final caret postion 4 the entire document
            If IsValidCaret(SelectionCaret) AndAlso IsValidCaret(caret) Then
                UpdateSelectionArea()
            End If
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Splits on CR LF, CR or LF and returns the pieces; Lineseparators receives one entry per
        ''' break telling which sequence it was, so SplitFormatting can step over the right number
        ''' of characters. Example: a CR LF b LF c gives pieces a, b, c and separators CR LF, LF.
        ''' </summary>
        Public Shared Function SplitText(ByVal text As String, ByRef Lineseparators As String()) As String()
            '---Extract lines---
            Dim res As String() = text.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
            ' Code points 13 and 10 are carriage return and line feed; the pieces alone cannot
            ' tell which of the three separators stood between them, so they are recovered from
            ' the original text.
            Dim LineSep As Char = Char.ConvertFromUtf32(13)
            Dim newLineSep As Char = Char.ConvertFromUtf32(10)
            ' Running offset into text: after adding a piece's length it points at the separator
            ' that followed that piece.
            Dim diff As Integer = 0
            '--- Get line separators ----
            ReDim Lineseparators(res.Count - 2)
            ' The array holds one entry fewer than there are pieces, as the last piece has no
            ' separator after it; empty text gives one piece and an empty array. Walk for a CR LF
            ' b LF c: i = 0 finds CR at 1 then LF, stores CR LF, diff becomes 3; i = 1 reaches 4,
            ' finds LF, diff becomes 5; i = 2 reaches 6, the text end, and stores nothing.
            For i = 0 To res.Count - 1
                diff += res(i).Length
                ' CR is tested first so a CR LF pair is recorded as a single two-character
                ' separator, matching how Split consumed it.
                If diff < text.Length AndAlso text(diff) = LineSep Then
                    '-- separator start with LineSep --
                    If text.Length > diff + 1 AndAlso text(diff + 1) = newLineSep Then
                        Lineseparators(i) = LineSep.ToString & newLineSep.ToString
                        diff += 2
                    Else
                        Lineseparators(i) = LineSep.ToString
                        diff += 1
                    End If
                ElseIf diff < text.Length AndAlso text(diff) = newLineSep Then
                    Lineseparators(i) = newLineSep.ToString
                    diff += 1
                End If
            Next
            Return res
        End Function


        ''' <summary>
        ''' Applies the same HideText value to every line; no caret or selection refresh happens
        ''' here.
        ''' </summary>
        Public Sub SetHideText(ByVal value As Boolean)
            For i = 0 To Lines.Count - 1
                Lines(i).HideText = value
            Next
        End Sub

#End Region

#Region "Selection"

        ''' <summary>
        ''' Selection anchor: the end that stays put while the caret moves. When it is not set there
        ''' is no selection; painting and editing treat anchor and caret as an unordered pair and
        ''' order them first.
        ''' </summary>
        Friend _SelectionCaret As Caret
        ''' <summary>
        ''' Horizontal position in this control's coordinates that Up and Down aim for; written by
        ''' UpdateCaretPosition.
        ''' </summary>
        Friend _TempX As Double
        Public ReadOnly Property SelectionCaret() As Caret
            Get
                Return _SelectionCaret
            End Get
        End Property


        ''' <summary>
        ''' Shorthand that collapses an empty selection and refreshes TempX.
        ''' </summary>
        Public Sub SetSelection(ByVal selCaret As Caret, ByVal caret As Caret)
            SetSelection(selCaret, caret, False, True)
        End Sub

        ''' <summary>
        ''' forceAddSelectonCaret skips both collapse tests, so mouse drags keep an anchor even when
        ''' it coincides with the caret. Otherwise an unset anchor, or one equal to the caret in
        ''' line, index and flag, becomes a plain caret through SetCaret. updateTempX False keeps
        ''' the remembered column, which Shift+Up and Shift+Down use.
        ''' </summary>
        Public Sub SetSelection(ByVal selCaret As Caret, ByVal caret As Caret, ByVal forceAddSelectonCaret As Boolean, ByVal updateTempX As Boolean)
            If forceAddSelectonCaret Then

            ElseIf Not selCaret.IsSet Then
                _SelectionCaret = Nothing
                SelectionDrawing.Geometry = Nothing
                SetCaret(caret)
                Return
            ElseIf selCaret.IsCaretBefore = caret.IsCaretBefore AndAlso selCaret.CharacterIndex = caret.CharacterIndex AndAlso selCaret.Line Is caret.Line Then
                _SelectionCaret = Nothing
                SelectionDrawing.Geometry = Nothing
                SetCaret(caret)
                Return
            End If

            ' Both ends are stored before positioning, because UpdateSelectionArea reads them back
            ' through SelectionCaret and caret.
            _SelectionCaret = selCaret
            Me._Caret = caret

            UpdateCaretPosition(updateTempX)
            UpdateSelectionArea()

        End Sub

        ''' <summary>
        ''' Drops only the anchor; the highlight geometry stays as it is until the next SetCaret or
        ''' UpdateSelectionArea.
        ''' </summary>
        Public Sub ClearSelection()
            _SelectionCaret = Nothing
        End Sub

        ''' <summary>
        ''' Returns anchor and caret ordered into document order, with their lines and line indices,
        ''' so callers can loop from i1 to i2. Order is by line index, then character index, and at
        ''' equal indices the after-form goes second. The anchor must be set and both lines must be
        ''' in Lines.
        ''' </summary>
        Public Sub GetSelectionArea(ByRef L1 As TextLine, ByRef L2 As TextLine, ByRef i1 As Integer, ByRef i2 As Integer, ByRef c1 As Caret, ByRef c2 As Caret)
            L1 = _SelectionCaret.Line
            L2 = caret.Line
            i1 = Lines.IndexOf(L1)
            i2 = Lines.IndexOf(L2)
            c1 = _SelectionCaret
            c2 = caret

            ' swapping 4 compatibility with rtl lines
            Dim swap As Boolean = False
            If i1 > i2 Then
                swap = True
            ElseIf i1 = i2 Then
                If c1.CharacterIndex > c2.CharacterIndex Then
                    swap = True
                ElseIf c1.CharacterIndex = c2.CharacterIndex AndAlso Not c1.IsCaretBefore AndAlso c2.IsCaretBefore Then
                    swap = True
                End If
            End If
            If swap Then
                Dim t As Integer = i2         'swapping parameters
                Dim t1 As TextLine = L2
                Dim t3 As Caret = c2
                i2 = i1
                L2 = L1
                c2 = c1
                i1 = t
                L1 = t1
                c1 = t3

            End If

        End Sub

        ''' <summary>
        ''' Rebuilds the highlight as one geometry per covered line from the ordered ends, each
        ''' measured from the line's own text and placed at the line's top-left in this control. An
        ''' invalid end clears the highlight to an empty group.
        ''' </summary>
        Public Sub UpdateSelectionArea()

            Dim caret1 As Caret = SelectionCaret
            Dim caret2 As Caret = caret
            Me.SetUpperAndLowerCarets(caret1, caret2)
            Dim index1 As Integer = Lines.IndexOf(caret1.Line)
            Dim index2 As Integer = Lines.IndexOf(caret2.Line)

            Dim geos As New GeometryGroup
            If Not IsValidCaret(caret1) OrElse Not IsValidCaret(caret2) Then
                geos.Children.Clear()
                SelectionDrawing.Geometry = geos
                Return
            End If

            For index = index1 To index2
                Dim start_index As Integer = 0
                Dim end_index As Integer = Lines(index).GetText.Length
                If index = index1 Then
                    start_index = caret1.CharacterIndex
                    If caret1.IsCaretBefore = False Then
                        start_index += 1
                    End If
                End If
                If index = index2 Then
                    end_index = caret2.CharacterIndex
                    If caret2.IsCaretBefore = False Then
                        end_index += 1
                    End If
                End If

                ' Lines are stacked, so this is each line's top-left inside the control; the
                ' highlight geometry is built directly at that point.
                Dim Pt As Point = Lines(index).TransformToVisual(Me).Transform(New Point(0, 0))

                If end_index - start_index > 0 Then
                    Dim len As Double = end_index - start_index
                    ' Keeps start plus length within the characters the line actually has.
                    len = Math.Min(len, Lines(index).GetText.Length - start_index)
                    Dim geo As Geometry = Lines(index).Ft.BuildHighlightGeometry(Pt, start_index, CInt(len))

                    Dim p As LineProperties = Lines(index).Properties
                    If Not p.IsRightToLeft Then
                        ' Left-to-right lines with indent or a list marker have their highlight
                        ' moved right by 40 per indent level plus, for list items, the size of the
                        ' line's start format. Example: indent 2 in a list with size 16 shifts by
                        ' 96. Right-to-left lines get no shift here.
                        If Lines(index).Properties.Indent > 0 OrElse Lines(index).Properties.IsListItem Then
                            geo.Transform = New TranslateTransform(Lines(index).Properties.Indent * 40 + If(Lines(index).Properties.IsListItem, Lines(index).TextFormatting.GetLineStartFormat().Size, 0), 0)
                        End If
                    Else
                    End If
                    geos.Children.Add(geo)
                Else
                    ' A selected empty line has no glyphs to highlight, so a rectangle the width
                    ' and height of its layout marks it as covered.
                    If Lines(index).GetText.Length = 0 Then
                        Dim rect As New Rect(Pt.X, Pt.Y, Lines(index).Ft.Width, Lines(index).Ft.Height)
                        Dim geo As Geometry = New RectangleGeometry(rect)
                        geos.Children.Add(geo)
                    End If

                End If
            Next
            SelectionDrawing.Geometry = geos
        End Sub

        ''' <summary>
        ''' Plain text of the selection, using the same span rule as UpdateSelectionArea with vbCrLf
        ''' between lines; it relies on GetSelectionArea for ordering, so the anchor must be set.
        ''' </summary>
        Public Function GetSelectionText() As String
            '' gets the selection text it assumes the selection start pos is > selection end pos
            Dim L1 As TextLine = Nothing
            Dim L2 As TextLine = Nothing
            Dim c1, c2 As Caret
            Dim i1, i2 As Integer
            GetSelectionArea(L1, L2, i1, i2, c1, c2)


            Dim text As String = ""

            For l = i1 To i2
                Dim start_index As Integer = 0
                Dim end_index As Integer = Lines(l).GetText.Length
                If l = i1 Then
                    start_index = c1.CharacterIndex
                    If c1.IsCaretBefore = False Then
                        start_index += 1
                    End If
                End If
                If l = i2 Then
                    end_index = c2.CharacterIndex
                    If c2.IsCaretBefore = False Then
                        end_index += 1
                    End If
                End If


                Dim Pt As Point = Lines(l).TransformToVisual(Me).Transform(New Point(0, 0))

                If end_index - start_index > 0 Then
                    text &= Lines(l).Ft.Text.Substring(start_index, end_index - start_index)

                    ' No break after the last line, so a selection inside one line returns just
                    ' its characters.
                    If l < i2 Then
                        text &= vbCrLf     ' add new l to text on creating new TextLine 
                    End If
                Else
                    ' Empty lines between the ends still add their line break, so blank lines
                    ' survive in the copied text.
                    If Lines(l).GetText.Length = 0 Then
                        If l < i2 Then
                            text &= vbCrLf     ' add new l to text on creating new TextLine 
                        End If
                    End If
                End If
            Next

            Return text

        End Function

        ''' <summary>
        ''' Like GetSelectionText, but also gathers formatting for the same characters into one
        ''' TextFormatting, appended in step with the text so position k in both describes the same
        ''' character; cut, copy and the drag start call it.
        ''' </summary>
        Public Sub GetSelection(ByRef text As String, ByRef formatting As TextFormatting)
            '' gets the selection text it assumes the selection start pos is > selection end pos
            Dim L1 As TextLine = Nothing
            Dim L2 As TextLine = Nothing
            Dim c1, c2 As Caret
            Dim i1, i2 As Integer
            GetSelectionArea(L1, L2, i1, i2, c1, c2)


            Dim txt As String = ""
            Dim fmt As New TextFormatting


            For l = i1 To i2
                Dim start_index As Integer = 0
                Dim end_index As Integer = Lines(l).GetText.Length
                If l = i1 Then
                    start_index = c1.CharacterIndex
                    If c1.IsCaretBefore = False Then
                        start_index += 1
                    End If
                End If
                If l = i2 Then
                    end_index = c2.CharacterIndex
                    If c2.IsCaretBefore = False Then
                        end_index += 1
                    End If
                End If

                If end_index - start_index > 0 Then
                    txt &= Lines(l).Ft.Text.Substring(start_index, end_index - start_index)
                    ' Appended at fmt.Count, the current end, so formatting pieces follow the same
                    ' order as the text pieces.
                    fmt.Insert(Lines(l).TextFormatting.GetFormatting(start_index, end_index - start_index), fmt.Count, True)
                    If l < i2 Then
                        txt &= vbCrLf     ' add new l to text on creating new TextLine
                        ' The 2 matches the two characters of vbCrLf, keeping the formatting as
                        ' long as the text; SplitFormatting counts on that when the pair is
                        ' dropped back in.
                        fmt.Insert(fmt.Count, 2, True)
                    End If
                Else
                    ' Unlike GetSelectionText, a break is added here for any line with no selected
                    ' characters, empty or not.
                    If l < i2 Then
                        txt &= vbCrLf     ' add new l to text on creating new TextLine 
                        fmt.Insert(fmt.Count, 2, True)
                    End If
                End If

            Next
            text = txt
            formatting = fmt
        End Sub

        ''' <summary>
        ''' Deletes everything between two carets given in either order. Partly covered first and
        ''' last lines are trimmed and joined; fully covered lines are removed. With updateCarets
        ''' the caret lands at the deletion point and the anchor is cleared, which InsertText relies
        ''' on when it replaces a selection and then inserts at the caret.
        ''' </summary>
        Public Sub RemoveText(ByVal caret1 As Caret, ByVal caret2 As Caret, ByVal updateCarets As Boolean)
            Me.SetUpperAndLowerCarets(caret1, caret2)
            Dim i1 As Integer = Lines.IndexOf(caret1.Line)
            Dim i2 As Integer = Lines.IndexOf(caret2.Line)
            Dim b1, b2 As Boolean
            Dim c1, c2 As Integer
            ' b1: the range starts at the very beginning of the first line.
            If caret1.CharacterIndex = 0 AndAlso caret1.IsCaretBefore = True Then
                b1 = True
            End If
            ' b2: the range reaches the line end, in either form: (length, before) here or (length
            ' - 1, after) in the next test.
            If caret2.CharacterIndex = caret2.Line.GetText.Length AndAlso caret2.IsCaretBefore = True Then
                b2 = True
            End If
            If caret2.CharacterIndex = caret2.Line.GetText.Length - 1 AndAlso caret2.IsCaretBefore = False Then
                b2 = True
            End If

            ' When both hold, the first line is kept, emptied below, instead of removed, so a line
            ' object survives where the range was.
            If b1 AndAlso b2 Then
                b1 = False
            End If

            If i1 <> i2 Then

                If Not b1 Then
                    c1 = caret1.CharacterIndex
                    If caret1.IsCaretBefore = False Then
                        c1 += 1
                    End If
                    ' Trims from the start boundary to the end of the first line.
                    caret1.Line.Remove(c1, caret1.Line.GetText.Length - c1)

                End If

                If Not b2 Then
                    c2 = caret2.CharacterIndex
                    If caret2.IsCaretBefore = False Then
                        c2 += 1
                    End If
                    ' Trims the last line from its start up to the end boundary.
                    caret2.Line.Remove(0, c2)
                End If

            Else

                c1 = caret1.CharacterIndex
                If caret1.IsCaretBefore = False Then
                    c1 += 1
                End If
                c2 = caret2.CharacterIndex
                If caret2.IsCaretBefore = False Then
                    c2 += 1
                End If
                ' Same line: removes the characters between the two boundaries, e.g. (1, after) to
                ' (4, before) removes offsets 2 and 3.
                caret2.Line.Remove(c1, c2 - c1)

            End If

            c1 = i1
            If Not b1 Then
                c1 += 1
            End If
            c2 = i2
            If Not b2 Then
                c2 -= 1
            End If


            ' Removes from the highest index down so lower indices stay valid during the loop; for
            ' a single-line range the bounds cross and nothing is removed.
            For i = c2 To c1 Step -1
                Lines.RemoveAt(i)
            Next

            ' join text

            If i1 <> i2 AndAlso Not b1 AndAlso Not b2 Then
                ' After trimming, the rest of the last line sits directly below the first line, so
                ' joining them restores a single line; the caret set inside JoinNext is replaced
                ' by the block below when updateCarets is True.
                JoinNext(caret1.Line, True)
            End If

            If updateCarets Then
                ' Same-line case: the caret goes to the start boundary as a before-form caret,
                ' exactly where the text was cut.
                If i1 = i2 Then
                    If Lines.Contains(caret1.Line) Then
                        c1 = caret1.CharacterIndex
                        If caret1.IsCaretBefore = False Then
                            c1 += 1
                        End If
                        Dim c As Caret = caret1.Line.GetCaretFromCharIndex(c1, True)
                        SetSelection(Nothing, c, False, True)
                    Else
                        ' Fallbacks when the line itself is gone: the end of the previous line,
                        ' else the first line; with no lines left it throws.
                        If i1 > 0 Then
                            SetSelection(Nothing, Lines(i1 - 1).GetLastCaret, False, True)
                        ElseIf Lines.Count > 0 Then
                            SetSelection(Nothing, Lines(0).GetFirstCaret, False, True)
                        Else
                            Throw New Exception
                        End If
                    End If
                Else
                    ' Multi-line order of preference: the join point on the kept first line, then
                    ' the start of the kept last line, then neighbouring lines.
                    If Not b1 Then
                        c1 = caret1.CharacterIndex
                        If caret1.IsCaretBefore = False Then
                            c1 += 1
                        End If
                        Dim c As Caret = caret1.Line.GetCaretFromCharIndex(c1, True)
                        SetSelection(Nothing, c, False, True)
                    ElseIf Not b2 Then
                        Dim c As Caret = caret2.Line.GetCaretFromCharIndex(0, True)
                        SetSelection(Nothing, c, False, True)
                    ElseIf Lines.IndexOf(caret1.Line) > 0 Then
                        Dim index As Integer = Lines.IndexOf(caret1.Line) - 1
                        SetSelection(Nothing, Lines(index).GetLastCaret, False, True)
                    ElseIf Lines.IndexOf(caret2.Line) < Lines.Count - 1 Then
                        Dim index As Integer = Lines.IndexOf(caret1.Line) - 1
                        SetSelection(Nothing, Lines(index).GetFirstCaret, False, True)
                    ElseIf Lines.Count > 0 Then
                        SetSelection(Nothing, Lines(0).GetFirstCaret, False, True)
                    Else
                        Throw New Exception
                    End If
                End If
            End If
        End Sub

#End Region

#Region "Caret"
        ''' <summary>
        ''' The moving end of any selection and the insertion point for typing.
        ''' </summary>
        Friend _Caret As Caret
        ''' <summary>
        ''' Read by GetAboveCaret and GetBelowCaret to keep the column during vertical moves.
        ''' </summary>
        Public ReadOnly Property TempX() As Double
            Get
                Return _TempX
            End Get
        End Property
        Public ReadOnly Property caret As Caret
            Get
                Return _Caret
            End Get
        End Property

        ''' <summary>
        ''' Plain caret placement: clears the selection and refreshes TempX.
        ''' </summary>
        Public Sub SetCaret(ByVal caret As Caret)
            SetCaret(caret, True)
        End Sub

        ''' <summary>
        ''' Sets the caret and drops anchor and highlight in one step, so a freshly placed caret
        ''' carries no stale selection; updateTempX False preserves the column for vertical moves.
        ''' </summary>
        Public Sub SetCaret(ByVal caret As Caret, ByVal updateTempX As Boolean)
            _Caret = caret
            _SelectionCaret = Nothing
            SelectionDrawing.Geometry = Nothing
            UpdateCaretPosition(updateTempX)
        End Sub

        ''' <summary>
        ''' Rebuilds the caret from its own line with the same index and form, so its stored
        ''' position matches the line's current layout after text, size or width changed, then
        ''' redraws the caret and, with a valid anchor, the highlight. The caret must be set.
        ''' </summary>
        Friend Sub ResetCaretPosition()
            _Caret = _Caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, _Caret.IsCaretBefore)
            UpdateCaretPosition(True)
            If IsValidCaret(SelectionCaret) Then
                UpdateSelectionArea()
            End If
        End Sub
        ''' <summary>
        ''' Moves the drawn caret to the caret's stored rectangle, mapped from the line's renderer
        ''' into this control; for an invalid caret it returns early and the old drawing stays where
        ''' it was.
        ''' </summary>
        Friend Sub UpdateCaretPosition(ByVal updateTempX As Boolean)
            If Not IsValidCaret(_Caret) Then
                Return
            End If
            Dim trans As Transform = _Caret.Line.TextRenderer.TransformToVisual(Me)
            Dim Pt As Point = trans.Transform(caret.Position.Rect.Location)
            Dim Rect As New Rect(Pt, caret.Position.Rect.Size)

            ' The line is drawn on the right or left edge of the rectangle as Position.IsRight
            ' says, and TempX records that same x.
            If caret.Position.IsRight Then
                CaretPointer.StartPoint = Rect.TopRight
                CaretPointer.EndPoint = Rect.BottomRight
                If updateTempX Then _TempX = Rect.TopRight.X
            Else
                CaretPointer.StartPoint = Rect.TopLeft
                CaretPointer.EndPoint = Rect.BottomLeft
                If updateTempX Then _TempX = Rect.TopLeft.X
            End If
        End Sub

        ''' <summary>
        ''' Maps a point in this control to a caret: GetLineIndexAt picks the line by y, then the
        ''' point is transformed into that line's renderer for the per-character hit test.
        ''' </summary>
        Public Function GetCaretAtPoint(ByVal pt As Point) As Caret
            Dim index As Integer = GetLineIndexAt(pt.Y)
            Dim tl As TextLine = Lines(index)
            Return tl.GetCaretAtPoint(Me.TransformToVisual(tl.TextRenderer).Transform(pt))
        End Function

        ''' <summary>
        ''' Joins l with the following line and moves the caret.
        ''' </summary>
        Public Sub JoinNext(ByVal l As TextLine)
            JoinNext(l, True)
        End Sub

        ''' <summary>
        ''' Appends the next line's text and formatting to l and removes the next line; when l is
        ''' the last line nothing happens. An empty next line is just removed. With updateCaret the
        ''' caret goes to the last character of l as it is after the join, or index 0 when l is
        ''' empty.
        ''' </summary>
        Public Sub JoinNext(ByVal l As TextLine, ByVal updateCaret As Boolean)
            Dim l1 As TextLine = l
            Dim index As Integer = Lines.IndexOf(l1)
            If index = Lines.Count - 1 Then
                Return
            End If
            Dim index_next As Integer = index + 1
            Dim l2 As TextLine = Lines(index_next)
            If l2.GetText Is Nothing OrElse l2.GetText.Length = 0 Then

                Lines.RemoveAt(index_next)

                If updateCaret Then
                    SetCaret(l1.GetCaretFromCharIndex(Math.Max(0, l1.GetText.Length - 1)))
                End If

            Else
                ' The next line leaves Lines first; the TextLine object still holds its text and
                ' formatting, which are then inserted at the end of l.
                Lines.RemoveAt(index_next)
                l1.Insert(l2.GetText, l2.TextFormatting, l1.GetText.Length)

                If updateCaret Then
                    SetCaret(l1.GetCaretFromCharIndex(l1.GetText.Length - 1))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Steps back by one boundary and returns True, or False at the document start. (i, after)
        ''' becomes (i, before), one character back; (i, before) with i &gt; 0 becomes (i - 1,
        ''' before); at index 0 it moves to the previous line's last character.
        ''' </summary>
        Public Function GetPreviousCaret(ByRef caret As Caret) As Boolean
            If caret.IsCaretBefore = False Then
                caret = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, True)
                Return True
            ElseIf caret.CharacterIndex > 0 Then
                caret = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex - 1, True)
                Return True
            Else
                Dim index As Integer = Lines.IndexOf(caret.Line)
                If index > 0 Then
                    caret = Lines(index - 1).GetCaretFromCharIndex(Lines(index - 1).GetText.Length - 1)
                    Return True
                End If
                Return False
            End If
        End Function


        ''' <summary>
        ''' Steps forward one boundary. An empty line, or an after-form on the last character,
        ''' continues at the start of the next line; False means the caret is already on the last
        ''' line's end.
        ''' </summary>
        Public Function GetNextCaret(ByRef caret As Caret) As Boolean
            If caret.Line.GetText.Length = 0 Then
                Dim index As Integer = Lines.IndexOf(caret.Line)
                If index < Lines.Count - 1 Then
                    caret = Lines(index + 1).GetCaretFromCharIndex(0, True)
                    Return True
                End If
            ElseIf caret.IsCaretBefore Then
                caret = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex)
                Return True
            ElseIf caret.CharacterIndex < caret.Line.GetText.Length - 1 Then
                caret = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex + 1)
                Return True
            Else
                Dim index As Integer = Lines.IndexOf(caret.Line)
                If index < Lines.Count - 1 Then
                    caret = Lines(index + 1).GetCaretFromCharIndex(0, True)
                    Return True
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Vertical move up: tries the previous wrapped row of the same line at TempX, else the
        ''' last row of the previous line; returns False on the first row of the first line. TempX
        ''' is passed truncated to Integer.
        ''' </summary>
        Public Function GetAboveCaret(ByRef caret As Caret) As Boolean
            Dim newCaret As Caret = caret
            If caret.Line.GetCaretAtPreviousSubLine(CInt(TempX), newCaret) Then
                caret = newCaret
                Return True
            Else
                Dim index As Integer = Lines.IndexOf(caret.Line)
                If index > 0 Then
                    newCaret = caret
                    Lines(index - 1).GetCaretAtLastSubline(CInt(TempX), newCaret)
                    caret = newCaret
                    Return True
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Vertical move down: the next wrapped row of the same line, else the next line, where
        ''' TempX is mapped into that line's renderer and hit-tested at y = 0, its top row.
        ''' </summary>
        Public Function GetBelowCaret(ByRef caret As Caret) As Boolean
            Dim newCaret As Caret = caret
            If caret.Line.GetCaretAtNextSubLine(CInt(TempX), newCaret) Then
                caret = newCaret
                Return True
            Else
                Dim index As Integer = Lines.IndexOf(caret.Line)
                If index < Lines.Count - 1 Then
                    newCaret = caret
                    Dim tl As TextLine = Lines(index + 1)
                    newCaret = tl.GetCaretAtPoint(New Point(Me.TransformToVisual(tl.TextRenderer).Transform(New Point(TempX, 0)).X, 0))
                    caret = newCaret
                    Return True
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' True when the caret is set, its line is in Lines and its index fits: any index below the
        ''' length, or the length itself only in before-form. Example for abc: (2, after) and (3,
        ''' before) are valid, (3, after) is not; an empty line accepts only (0, before).
        ''' </summary>
        Public Function IsValidCaret(ByVal caret As Caret) As Boolean
            Return caret.IsSet AndAlso Lines.Contains(caret.Line) AndAlso (caret.Line.GetText.Length > caret.CharacterIndex OrElse (caret.Line.GetText.Length >= caret.CharacterIndex AndAlso caret.IsCaretBefore = True))
        End Function

#End Region

#Region "DragCaret"

        ''' <summary>
        ''' Drop position shown while a drag hovers; separate from the caret so the selection being
        ''' dragged stays as it is.
        ''' </summary>
        Friend _DragCaret As Caret

        Public ReadOnly Property DragCaret() As Caret
            Get
                Return _DragCaret
            End Get
        End Property

        ''' <summary>
        ''' Stores the drop caret and redraws it; an invalid value hides the marker.
        ''' </summary>
        Friend Sub SetDragCaret(ByVal value As Caret)
            _DragCaret = value
            UpdateDragCaret()
        End Sub

        ''' <summary>
        ''' Draws like UpdateCaretPosition but leaves TempX alone; with no drag over or an invalid
        ''' drop caret the line shrinks to a point at the origin, which shows nothing.
        ''' </summary>
        Friend Sub UpdateDragCaret()
            If IsDragOver AndAlso IsValidCaret(_DragCaret) Then
                Dim trans As Transform = _DragCaret.Line.TextRenderer.TransformToVisual(Me)
                Dim Pt As Point = trans.Transform(_DragCaret.Position.Rect.Location)
                Dim Rect As New Rect(Pt, _DragCaret.Position.Rect.Size)

                If _DragCaret.Position.IsRight Then
                    DragCaretPointer.StartPoint = Rect.TopRight
                    DragCaretPointer.EndPoint = Rect.BottomRight
                Else
                    DragCaretPointer.StartPoint = Rect.TopLeft
                    DragCaretPointer.EndPoint = Rect.BottomLeft
                End If
            Else
                DragCaretPointer.StartPoint = New Point(0, 0)
                DragCaretPointer.EndPoint = New Point(0, 0)
            End If
        End Sub
#End Region

#Region "States"
#Region "IsDragOver"

        ''' <summary>
        ''' Raised only on real transitions of _IsDragOver; the control's own handler uses it to
        ''' start or stop the blinking.
        ''' </summary>
        Public Event IsDragOverChanged As EventHandler
        Public _IsDragOver As Boolean
        Public ReadOnly Property IsDragOver() As Boolean
            Get
                Return _IsDragOver
            End Get
        End Property

        ''' <summary>
        ''' The early return keeps the repeated DragOver calls from raising the event again.
        ''' </summary>
        Friend Sub SetIsDragOver(ByVal value As Boolean)
            If _IsDragOver = value Then Return
            _IsDragOver = value
            UpdateDragCaret()
            RaiseEvent IsDragOverChanged(Me, Nothing)
        End Sub
#End Region
#End Region

#Region "DblClickTimer"

        ''' <summary>
        ''' Running means a left press happened less than 500 ms ago.
        ''' </summary>
        Friend WithEvents DblClickTimer As System.Windows.Threading.DispatcherTimer

        ''' <summary>
        ''' One-shot: the first tick closes the double-click window.
        ''' </summary>
        Friend Sub DblClickTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles DblClickTimer.Tick
            DblClickTimer.Stop()
        End Sub

#End Region

#Region "Events"

        ''' <summary>
        ''' Set when a press lands inside a non-empty selection; MouseMove then starts a drag
        ''' instead of extending, and MouseUp places the caret at the release point.
        ''' </summary>
        Friend isDownOnSelection As Boolean
        ''' <summary>
        ''' Press position; any move away from it while pressed on the selection starts a drag.
        ''' </summary>
        Private P As Point
        Friend d_text As String
        Friend d_format As TextFormatting
        Friend d_caret As Caret
        ''' <summary>
        ''' True only while DoDragDrop runs from MouseMove, so HandleDrop can tell a drop of this
        ''' document's own selection, which must leave its old place, from text arriving from
        ''' elsewhere.
        ''' </summary>
        Private isDragSource As Boolean

        ''' <summary>
        ''' Refuses a drop point inside the current selection; accepts the internal formatted pair
        ''' or a plain string and shows the drop marker at the hovered caret. Other data gets no
        ''' effect set here.
        ''' </summary>
        Private Sub Document_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnter
            Dim caret As Caret = GetCaretAtPoint(e.GetPosition(Me))
            If IsCaretBetween(SelectionCaret, Me.Caret, caret) Then
                'if caret pos is inside the selection then we can't drop
                e.Effects = DragDropEffects.None
                e.Handled = True
                Return
            End If
            ' The internal format carries an object array of text and TextFormatting, as MouseMove
            ' packs it.
            If e.Data.GetDataPresent("SP_Internal_FormattedText") OrElse e.Data.GetDataPresent(GetType(String)) Then
                e.Effects = DragDropEffects.Move
                e.Handled = True
                SetIsDragOver(True)
                SetDragCaret(caret)
            End If
        End Sub

        ''' <summary>
        ''' Leaving hides the marker through UpdateDragCaret and lets blinking stop when focus is
        ''' elsewhere.
        ''' </summary>
        Private Sub Document_DragLeave(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragLeave
            SetIsDragOver(False)
        End Sub

        ''' <summary>
        ''' Evaluated on each move so the marker follows the pointer; over the selection the marker
        ''' is hidden and the effect is None.
        ''' </summary>
        Private Sub Document_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragOver
            Dim caret As Caret = GetCaretAtPoint(e.GetPosition(Me))
            If IsCaretBetween(SelectionCaret, Me.Caret, caret) Then
                'if caret pos is inside the selection then we can't drop
                SetDragCaret(Nothing)
                e.Effects = DragDropEffects.None
                e.Handled = True
                Return
            End If
            If e.Data.GetDataPresent("SP_Internal_FormattedText") OrElse e.Data.GetDataPresent(GetType(String)) Then
                e.Effects = DragDropEffects.Copy
                e.Handled = True
                SetIsDragOver(True)
                SetDragCaret(caret)
            End If
        End Sub

        ''' <summary>
        ''' Takes the drop only when the source allows exactly Copy, Move, both, or All; other
        ''' combinations are refused and the marker cleared. A point inside the selection is refused
        ''' as well; otherwise HandleDrop inserts the data.
        ''' </summary>
        Private Sub Document_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop
            Dim caret As Caret = GetCaretAtPoint(e.GetPosition(Me))

            If e.AllowedEffects = DragDropEffects.Copy OrElse
               e.AllowedEffects = DragDropEffects.Move OrElse
               e.AllowedEffects = (DragDropEffects.Copy Or DragDropEffects.Move) OrElse
               e.AllowedEffects = DragDropEffects.All Then
            Else
                SetIsDragOver(False)
                SetDragCaret(Nothing)
                e.Effects = DragDropEffects.None
                e.Handled = True
                Return
            End If

            If IsCaretBetween(SelectionCaret, Me.Caret, caret) Then
                'if caret pos is inside the selection then we can't drop
                SetDragCaret(Nothing)
                e.Effects = DragDropEffects.None
                e.Handled = True
                Return
            End If

            ' Both formats take the same path here; HandleDrop itself prefers the formatted one
            ' when both are present.
            If e.Data.GetDataPresent("SP_Internal_FormattedText") Then
                e.Handled = True
                SetIsDragOver(False)
                HandleDrop(caret, e)
                SetDragCaret(Nothing)

            ElseIf e.Data.GetDataPresent(GetType(String)) Then
                e.Handled = True
                SetIsDragOver(False)
                HandleDrop(caret, e)
                SetDragCaret(Nothing)


            End If
        End Sub

        ''' <summary>
        ''' Inserts dropped data at the given caret. For a drag from this same document the target
        ''' is first shifted with ModifyCaret to allow for removing the selection, then the
        ''' selection is removed, and if the target's line vanished in the join it is rebased onto
        ''' the caret RemoveText left at the join point.
        ''' </summary>
        Public Sub HandleDrop(ByVal caret As Caret, ByVal e As DragEventArgs)
            If IsValidCaret(caret) Then
                If e.Data.GetDataPresent("SP_Internal_FormattedText") Then
                    Dim data() As Object = e.Data.GetData("SP_Internal_FormattedText")
                    Dim text As String = CStr(data(0))
                    Dim fmt As TextFormatting = DirectCast(data(1), TextFormatting)

                    If isDragSource Then
                        ' Must run before RemoveText, while anchor and caret still describe the
                        ' text being moved.
                        caret = ModifyCaret(SelectionCaret, Me.Caret, caret)

                        If SelectionCaret.IsSet Then
                            RemoveText(SelectionCaret, Me.Caret, True)
                            If Not Lines.Contains(caret.Line) Then
                                caret = Me.Caret.Line.GetCaretFromCharIndex(Me.Caret.CharacterIndex + caret.CharacterIndex, caret.IsCaretBefore)
                            End If
                        End If
                    End If
                    ' The first two branches insert the same way and both report Move back to the
                    ' source.
                    If e.AllowedEffects <> DragDropEffects.Move Then
                        InsertText(caret, text, fmt, True)
                        e.Effects = DragDropEffects.Move
                    ElseIf e.AllowedEffects = DragDropEffects.Move Then
                        InsertText(caret, text, fmt, True)
                        e.Effects = DragDropEffects.Move
                    ElseIf e.AllowedEffects = DragDropEffects.Copy Then
                        InsertText(caret, text, fmt, True)
                        e.Effects = DragDropEffects.Copy
                    End If


                ElseIf e.Data.GetDataPresent(GetType(String)) Then

                    ' Plain strings go through the InsertText overload without formatting data;
                    ' their line breaks still become new lines.
                    Dim text As String = CStr(e.Data.GetData(GetType(String)))

                    If e.AllowedEffects <> DragDropEffects.Move Then
                        InsertText(caret, text, True)
                        e.Effects = DragDropEffects.Move
                    ElseIf e.AllowedEffects = DragDropEffects.Move Then
                        InsertText(caret, text, True)
                        e.Effects = DragDropEffects.Move
                    ElseIf e.AllowedEffects = DragDropEffects.Copy Then
                        InsertText(caret, text, True)
                        e.Effects = DragDropEffects.Copy
                    End If


                End If

            End If
        End Sub
        ''' <summary>
        ''' Recomputes a target caret as if the text between c1 and c2 had been removed and their
        ''' lines joined: on c2's line the removed prefix up to c2's boundary is subtracted, and on
        ''' c1's line c1's boundary is added, since the rest is appended there. Example on one line:
        ''' selection (2, before) to (5, before), target (8, before) gives 8 - 5 + 2 = 5.
        ''' </summary>
        Public Function ModifyCaret(ByVal c1 As Caret, ByVal c2 As Caret, ByVal target As Caret) As Caret
            Me.SetUpperAndLowerCarets(c1, c2)

            If target.CharacterIndex < c2.CharacterIndex Then
            Else
                If c2.Line Is target.Line Then
                    target.CharacterIndex -= c2.CharacterIndex
                    If c2.IsCaretBefore = False Then
                        target.CharacterIndex -= 1
                    End If
                End If
                If c1.Line Is target.Line Then
                    target.CharacterIndex += c1.CharacterIndex
                    If c1.IsCaretBefore = False Then
                        target.CharacterIndex += 1
                    End If
                End If
            End If
            ' A target right after c2's boundary can drop to (-1, after), the same spot as (0,
            ' before), so it is rewritten to that.
            If target.CharacterIndex = -1 AndAlso target.IsCaretBefore = False Then
                target.IsCaretBefore = True
                target.CharacterIndex = 0
            End If
            Return target
        End Function
        ''' <summary>
        ''' Drag state is part of the blink condition, so the pen is refreshed.
        ''' </summary>
        Private Sub Document_IsDragOverChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.IsDragOverChanged
            RefreshCaretPen()
        End Sub

        ''' <summary>
        ''' Focus arriving or leaving starts or stops blinking at once rather than at the next tick.
        ''' </summary>
        Private Sub Document_IsKeyboardFocusWithinChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsKeyboardFocusWithinChanged
            RefreshCaretPen()
        End Sub

        Private Sub Document_IsMouseCapturedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsMouseCapturedChanged

        End Sub

        ''' <summary>
        ''' Central key map: editing keys go to the handle helpers, Ctrl combinations to clipboard,
        ''' selection and formatting, navigation keys to the caret steppers. Each handled key sets
        ''' e.Handled so the base control does not act on it too; printable characters arrive
        ''' through TextInput instead.
        ''' </summary>
        Private Sub Document_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
            If e.Key = Key.Enter Then
                HandleEnter()
                e.Handled = True
            ElseIf e.Key = Key.Back Then
                handleBackSpace()
                e.Handled = True
            ElseIf e.Key = Key.Delete Then
                handleDelete()
                e.Handled = True
            ElseIf e.Key = Key.Tab Then
                handleTab()
                e.Handled = True
            ElseIf e.Key = Key.A AndAlso Utility.IsCtrlPressed() Then
                '--- ctrl A --
                SetSelection(GetFirstCaret, GetLastCaret)
                e.Handled = True

            ElseIf e.Key = Key.V AndAlso Utility.IsCtrlPressed() Then
                '--- ctrl V --
                Dim t As String = System.Windows.Clipboard.GetText
                ' Nothing or empty clipboard text leaves the document unchanged.
                If t IsNot Nothing AndAlso t.Length > 0 Then
                    ' The selection is removed first; InsertText then finds no anchor, since
                    ' RemoveText with updateCarets cleared it.
                    If IsValidCaret(SelectionCaret) Then
                        RemoveText(SelectionCaret, caret, True)
                    End If

                    InsertText(t)
                End If
                e.Handled = True

            ElseIf e.Key = Key.X AndAlso Utility.IsCtrlPressed() Then
                '--- ctrl X -----
                If IsValidCaret(SelectionCaret) Then

                    Dim t As String = Nothing
                    Dim fmt As TextFormatting = Nothing
                    GetSelection(t, fmt)

                    ' Clear then SetText replaces the clipboard content with the selection's plain
                    ' text; handleDelete then removes the selection, completing the cut.
                    System.Windows.Clipboard.Clear()
                    System.Windows.Clipboard.SetText(t)
                    handleDelete()
                End If
                e.Handled = True
            ElseIf e.Key = Key.C AndAlso Utility.IsCtrlPressed() Then
                '--- ctrl c -----
                If IsValidCaret(SelectionCaret) Then

                    Dim t As String = Nothing
                    Dim fmt As TextFormatting = Nothing
                    GetSelection(t, fmt)
                    System.Windows.Clipboard.Clear()
                    System.Windows.Clipboard.SetText(t)
                End If
                e.Handled = True
            ElseIf e.Key = Key.Prior OrElse e.Key = Key.Home Then
                'move caret to doc start
                If Utility.IsShiftPressed() Then
                    ' Shift extends from the existing anchor, or from the caret when there is
                    ' none, so repeated Shift+Home keeps the first anchor.
                    If IsValidCaret(SelectionCaret) Then
                        SetSelection(SelectionCaret, GetFirstCaret)
                    Else
                        SetSelection(caret, GetFirstCaret)
                    End If
                Else
                    SetCaret(GetFirstCaret)
                End If
                e.Handled = True
            ElseIf e.Key = Key.Next Or e.Key = Key.End Then
                '--- next and end -----

                If Utility.IsShiftPressed() Then
                    If IsValidCaret(SelectionCaret) Then
                        SetSelection(SelectionCaret, GetLastCaret)
                    Else
                        SetSelection(caret, GetLastCaret)
                    End If
                Else
                    SetCaret(GetLastCaret)
                End If
                e.Handled = True

            ElseIf e.Key = Key.LeftShift AndAlso Keyboard.IsKeyDown(Key.LeftCtrl) Then
                '--- task DIR Left to Right-----
                SetSelectionLeftToright()
                e.Handled = True
            ElseIf e.Key = Key.RightShift AndAlso Keyboard.IsKeyDown(Key.RightCtrl) Then
                '--- task DIR Right to Left -----
                SetSelectionRightToLeft()
                e.Handled = True

            ElseIf e.Key = Key.B AndAlso Utility.IsCtrlPressed() Then
                '------- Bold --- 
                If IsValidCaret(SelectionCaret) Then
                    Dim t As Boolean

                    ' The toggle reads the character at the anchor's boundary, not the ordered
                    ' start, and applies the opposite state to the whole selection.
                    t = SelectionCaret.Line.TextFormatting.GetFormatting(SelectionCaret.CharacterIndex + If(SelectionCaret.IsCaretBefore, 0, 1)).Bold


                    SetSelectionBold(Not t)
                End If
                e.Handled = True
            ElseIf e.Key = Key.I AndAlso Utility.IsCtrlPressed() Then
                '------- Italic --- 
                If IsValidCaret(SelectionCaret) Then

                    Dim t As Boolean

                    t = SelectionCaret.Line.TextFormatting.GetFormatting(SelectionCaret.CharacterIndex + If(SelectionCaret.IsCaretBefore, 0, 1)).Italic
                    SetSelectionItalic(Not t)
                End If
                e.Handled = True
            ElseIf e.Key = Key.U AndAlso Utility.IsCtrlPressed() Then
                '------- UnderLine --- 
                If IsValidCaret(SelectionCaret) Then
                    Dim t As Boolean

                    t = SelectionCaret.Line.TextFormatting.GetFormatting(SelectionCaret.CharacterIndex + If(SelectionCaret.IsCaretBefore, 0, 1)).Underline
                    SetSelectionUnderline(Not t)
                End If
                e.Handled = True
            ElseIf e.Key = Key.Oem4 AndAlso Utility.IsCtrlPressed() Then
                '---   Ctrl + {  ---
                DecreaseSelectionSize(2.0)
                e.Handled = True
            ElseIf e.Key = Key.Oem6 AndAlso Utility.IsCtrlPressed() Then
                '---   Ctrl + }  ---
                IncreaseSelectionSize(2.0)
                e.Handled = True
            ElseIf (e.Key = Key.Left AndAlso caret.Line.Properties.IsRightToLeft = False) OrElse (e.Key = Key.Right AndAlso caret.Line.Properties.IsRightToLeft = True) Then
                Dim c = caret
                ' At the document start GetPreviousCaret returns False, and nothing happens, Shift
                ' and Ctrl included.
                If GetPreviousCaret(c) Then
                    If Utility.IsShiftPressed() Then
                        ' Shift keeps any existing anchor and moves only the caret.
                        Me.SetSelection(If(SelectionCaret.IsSet, SelectionCaret, caret), c)
                    ElseIf Utility.IsCtrlPressed() Then
                        ' With Ctrl the caret jumps to the line's first caret, or its last on
                        ' right-to-left lines, but only when a step was possible.
                        If caret.Line.Properties.IsRightToLeft Then
                            Me.SetCaret(caret.Line.GetLastCaret)
                        Else
                            Me.SetCaret(caret.Line.GetFirstCaret)
                        End If
                    Else
                        SetCaret(c)
                    End If
                End If
                e.Handled = True

            ElseIf (e.Key = Key.Right AndAlso caret.Line.Properties.IsRightToLeft = False) OrElse (e.Key = Key.Left AndAlso caret.Line.Properties.IsRightToLeft) Then
                Dim c = caret
                If GetNextCaret(c) Then
                    If Utility.IsShiftPressed() Then
                        Me.SetSelection(If(SelectionCaret.IsSet, SelectionCaret, caret), c)
                    ElseIf Utility.IsCtrlPressed() Then
                        If caret.Line.Properties.IsRightToLeft Then
                            Me.SetCaret(caret.Line.GetFirstCaret)
                        Else
                            Me.SetCaret(caret.Line.GetLastCaret)
                        End If
                    Else
                        SetCaret(c)
                    End If
                End If
                e.Handled = True
            ElseIf e.Key = Key.Up Then
                Dim c = caret
                If GetAboveCaret(c) Then
                    If Utility.IsShiftPressed() Then
                        ' updateTempX False keeps TempX, so a run of Shift+Up presses aims at the
                        ' same x; plain Up goes through SetCaret, which takes the new caret's x.
                        Me.SetSelection(If(SelectionCaret.IsSet, SelectionCaret, caret), c, False, False)
                    Else
                        SetCaret(c)
                    End If
                End If
                e.Handled = True
            ElseIf e.Key = Key.Down Then
                Dim c = caret
                If GetBelowCaret(c) Then
                    If Utility.IsShiftPressed() Then
                        Me.SetSelection(If(SelectionCaret.IsSet, SelectionCaret, caret), c, False, False)
                    Else
                        SetCaret(c)
                    End If
                End If
                e.Handled = True
            End If

        End Sub

        ''' <summary>
        ''' Before-form at the length of the last line, the end boundary of the document; Lines must
        ''' not be empty.
        ''' </summary>
        Public Function GetLastCaret() As Caret
            Return Lines(Lines.Count - 1).GetCaretFromCharIndex(Lines(Lines.Count - 1).GetText.Length, True)
        End Function

        ''' <summary>
        ''' Before the first character of the first line.
        ''' </summary>
        Public Function GetFirstCaret() As Caret
            Return Lines(0).GetCaretFromCharIndex(0, True)
        End Function

        ''' <summary>
        ''' Left or right press while not captured: a second left press within the double-click
        ''' window, or any Ctrl+left press, selects a word; otherwise a press inside a non-empty
        ''' selection arms a drag, Shift extends and anything else places the caret. Capture routes
        ''' the following moves and release here even outside the control; a press while captured
        ''' only releases.
        ''' </summary>
        Private Sub Document_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown

            If (e.ChangedButton = Input.MouseButton.Left OrElse e.ChangedButton = Input.MouseButton.Right) AndAlso Not IsMouseCaptured Then
                Dim caret As Caret = GetCaretAtPoint(e.GetPosition(Me))
                P = e.GetPosition(Me)

                If e.ChangedButton = Input.MouseButton.Left AndAlso (DblClickTimer.IsEnabled OrElse Utility.IsCtrlPressed()) Then
                    ' task:  capture Double Mouse click from user 
                    DblClickTimer.Stop()
                    HandleDoubleClick(P, caret)
                    e.Handled = True
                    Return
                Else
                    ' Opens the window in which the next left press counts as a double click.
                    DblClickTimer.Start()
                End If
                isDownOnSelection = False
                ' IsCaretsEqual rules out an empty selection, so a press on a lone caret places
                ' the caret normally.
                If IsCaretBetween(SelectionCaret, Me.Caret, caret) AndAlso Not IsCaretsEqual(Me.Caret, SelectionCaret) Then
                    isDownOnSelection = True
                Else
                    If Utility.IsShiftPressed() Then
                        ' forceAddSelectonCaret True keeps the anchor even when the click lands on
                        ' it.
                        SetSelection(If(SelectionCaret.IsSet, SelectionCaret, Me.Caret), caret, True, True)
                    Else
                        SetCaret(caret)
                    End If
                End If
                CaptureMouse()
                e.Handled = True
            ElseIf IsMouseCaptured Then
                ReleaseMouseCapture()
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Acts only with the left button down and the mouse captured here. Pressed on the
        ''' selection: the first move starts a drag of it. Otherwise the caret follows the pointer
        ''' while the anchor stays, extending the selection.
        ''' </summary>
        Private Sub Document_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
            If e.LeftButton = Input.MouseButtonState.Pressed AndAlso IsMouseCaptured Then
                Dim pos As Point = e.GetPosition(Me)
                If isDownOnSelection Then
                    ' Any change of position counts; there is no minimum distance before a drag
                    ' starts.
                    If pos <> P Then
                        ' A drag closes the double-click window so the next press is a single
                        ' click.
                        DblClickTimer.Stop()
                        Dim da As New DataObject
                        Dim t As String = Nothing
                        Dim fmt As TextFormatting = Nothing
                        GetSelection(t, fmt)
                        ' Two formats: a plain string for other targets, and the text with its
                        ' formatting as an object array for HandleDrop in a document like this
                        ' one.
                        da.SetData(GetType(String), t)

                        da.SetData("SP_Internal_FormattedText", New Object() {t, fmt})
                        e.Handled = True

                        ' Capture is released before DoDragDrop, which runs its own pointer loop
                        ' and returns only once the drop or cancel is over.
                        ReleaseMouseCapture()
                        Dim c1 As Caret = SelectionCaret
                        Dim c2 As Caret = caret
                        ' Set around the blocking call so a Drop on this same document, which runs
                        ' during it, can recognise its own source.
                        isDragSource = True
                        Dim result As DragDropEffects = DragDrop.DoDragDrop(Me, da, DragDropEffects.Copy)
                        isDragSource = False
                        HandleDragRes(c1, c2, result)
                        ' The caret line is redrawn after the drag, since a drop may have moved or
                        ' removed text.
                        UpdateCaretPosition(True)


                    End If
                Else
                    ' Same line choice by y as GetCaretAtPoint, but the hit point is taken
                    ' directly in the line renderer's coordinates.
                    Dim index As Integer = GetLineIndexAt(e.GetPosition(Me).Y)
                    Dim tl As TextLine = Lines(index)
                    Dim caret As Caret = tl.GetCaretAtPoint(e.GetPosition(tl.TextRenderer))
                    SetSelection(If(SelectionCaret.IsSet, SelectionCaret, Me.Caret), caret, True, True)
                    e.Handled = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' A press inside a selection that did not turn into a drag collapses to a caret at the
        ''' release point. Otherwise, when anchor and caret ended identical, SetCaret drops the
        ''' anchor that forceAddSelectonCaret kept during the press and moves.
        ''' </summary>
        Private Sub Document_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
            If IsMouseCaptured Then
                If isDownOnSelection Then
                    Dim pos As Point = e.GetPosition(Me)
                    Dim index As Integer = GetLineIndexAt(pos.Y)
                    Dim tl As TextLine = Lines(index)
                    SetCaret(tl.GetCaretAtPoint(e.GetPosition(tl.TextRenderer)))
                Else
                    If SelectionCaret.IsSet AndAlso Me.Caret.Line Is SelectionCaret.Line AndAlso Me.Caret.CharacterIndex = SelectionCaret.CharacterIndex AndAlso Me.Caret.IsCaretBefore = SelectionCaret.IsCaretBefore Then
                        SetCaret(Me.Caret, True)
                    End If
                End If
                ReleaseMouseCapture()
                e.Handled = True
            End If
        End Sub

        Friend Sub HandleDragRes(ByVal c1 As Caret, ByVal c2 As Caret, ByVal res As DragDropEffects)
        End Sub

        ''' <summary>
        ''' Form-insensitive equality on one line after ordering: equal index and form, or (i,
        ''' after) against (i + 1, before), which mark the same boundary. Invalid carets give False,
        ''' so an absent anchor never counts as an empty selection.
        ''' </summary>
        Friend Function IsCaretsEqual(ByVal c1 As Caret, ByVal c2 As Caret) As Boolean
            Me.SetUpperAndLowerCarets(c1, c2)

            If Not IsValidCaret(c1) OrElse Not IsValidCaret(c2) Then
                Return False
            End If
            If c1.Line IsNot c2.Line Then
                Return False
            End If
            If c1.CharacterIndex = c2.CharacterIndex AndAlso c1.IsCaretBefore = c2.IsCaretBefore Then
                Return True
            End If

            If c1.CharacterIndex + 1 = c2.CharacterIndex AndAlso Not c1.IsCaretBefore AndAlso c2.IsCaretBefore Then
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Selects the run of same-kind characters around the clicked index using GetTextPart; an
        ''' index at the line end is clamped to the last character, and an empty line just gets the
        ''' caret at 0.
        ''' </summary>
        Public Sub HandleDoubleClick(ByVal pt As Point, ByVal c As Caret)
            If c.Line.GetText.Length = 0 Then
                SetCaret(c.Line.GetCaretFromCharIndex(0))
                Return
            End If
            Dim start_index, end_index As Integer
            Dim i As Integer = c.CharacterIndex
            If i > c.Line.GetText.Length - 1 Then
                i = c.Line.GetText.Length - 1
            End If


            GetTextPart(c.Line.GetText, i, start_index, end_index)
            Dim c1, c2 As Caret
            c1 = c.Line.GetCaretFromCharIndex(start_index, True)
            c2 = c.Line.GetCaretFromCharIndex(end_index, True)
            ' Both ends are before-forms, so the selection covers start_index up to but not
            ' including end_index.
            SetSelection(c1, c2)
        End Sub
        ''' <summary>
        ''' Grows a range outward from index while GetCharType matches: startIndex is the first
        ''' character of the run, endIndex the first index after it, or the text length. Example on
        ''' "ab  cd": index 1 gives 0 and 2, the word ab; index 2 gives 2 and 4, the two spaces.
        ''' index must lie within the text.
        ''' </summary>
        Public Shared Function GetTextPart(ByVal text As String, ByVal index As Integer, ByRef startIndex As Integer, ByRef endIndex As Integer)
            Dim c As Char = text.Substring(index, 1)
            Dim t As Integer = GetCharType(c)
            startIndex = index
            endIndex = index
            For i = index - 1 To 0 Step -1
                If GetCharType(text(i)) = t Then
                    startIndex = i
                Else
                    Exit For
                End If
            Next
            ' Runs to text.Length inclusive so a run reaching the end gets endIndex equal to the
            ' length.
            For i = index To text.Length
                If i = text.Length Then
                    endIndex = i
                    Exit For
                ElseIf GetCharType(text(i)) = t Then
                    endIndex = i
                Else
                    endIndex = i
                    Exit For
                End If
            Next
        End Function

        ''' <summary>
        ''' Character class for word selection: 0 for letters of any script and decimal digits, 1
        ''' for other characters Char.IsNumber accepts, such as superscript digits or fractions, 2
        ''' for white space, and 3 for everything else, punctuation included.
        ''' </summary>
        Public Shared Function GetCharType(ByVal c As Char) As Integer
            ' if is an a to z char or number then return 0

            If Char.IsLetter(c) OrElse Char.IsDigit(c) Then
                Return 0
            Else
                If Char.IsNumber(c) Then
                    Return 1
                ElseIf Char.IsWhiteSpace(c) Then
                    Return 2
                Else
                    Return 3
                End If
            End If

        End Function

        Private Sub Document_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        End Sub

        ''' <summary>
        ''' A press anywhere gives keyboard focus before MouseDown runs, which starts the blinking
        ''' and routes keys here.
        ''' </summary>
        Private Sub Document_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
            Focus()
        End Sub

        ''' <summary>
        ''' Typed characters, including composed input, replace any selection through InsertText.
        ''' </summary>
        Private Sub Document_TextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles Me.TextInput
            InsertText(e.Text)
            e.Handled = True
        End Sub

#End Region

#Region "InsertText"

#Region "InsertTextOverload"
        ''' <summary>
        ''' Inserts at the caret, replacing the selection, and moves the caret past the new text.
        ''' </summary>
        Public Sub InsertText(ByVal text As String)
            InsertText(text, True)
        End Sub


        ''' <summary>
        ''' Removes a set selection first, then inserts at the caret RemoveText left; with
        ''' updateCaret False the caret stays at the insertion point, before the new text.
        ''' </summary>
        Public Sub InsertText(ByVal text As String, ByVal updateCaret As Boolean)
            If SelectionCaret.IsSet Then
                RemoveText(SelectionCaret, caret, True)
            End If
            InsertText(caret, text, updateCaret)
        End Sub
#End Region

        ''' <summary>
        ''' Inserts at a given caret; an invalid caret or empty text does nothing. Text without
        ''' breaks goes into the caret's line. Text with breaks first splits the line at the caret,
        ''' appends the first piece to the head, inserts middle pieces as new lines and puts the
        ''' last piece in front of the split-off tail.
        ''' </summary>
        Public Sub InsertText(ByVal caret As Caret, ByVal text As String, ByVal updateCaret As Boolean)
            If Not IsValidCaret(caret) Then
                Return
            End If
            If text.Length = 0 Then
                Return
            End If
            Dim sep As String() = {}
            Dim arr As String() = SplitText(text, sep)
            If arr.Length > 1 Then
                ' newline
                SplitLine(caret, False)
                Dim index As Integer = Lines.IndexOf(caret.Line)
                ' Example: line abXYZ, caret (1, after), text 1 CR LF 2 CR LF 3. After the split,
                ' ab is at k and XYZ at k + 1; piece 0 makes ab1, piece 1 becomes a new line at k
                ' + 1 pushing the tail to k + 2, and piece 2 turns the tail into 3XYZ with the
                ' caret after the 3.
                For i = 0 To arr.Length - 1
                    text = arr(i)
                    If i = 0 Then
                        caret.Line.Insert(text, caret.CharacterIndex + If(caret.IsCaretBefore, 0, 1))
                    ElseIf i = arr.Length - 1 Then
                        ' index + i is the tail line, because every middle piece was inserted just
                        ' before it.
                        Dim tl As TextLine = Lines(index + i)
                        tl.Insert(text, 0)
                        Dim C As Caret = tl.GetCaretFromCharIndex(text.Length, True)
                        Dim m_IsEmpty As Boolean = tl.GetText.Length = 0
                        If m_IsEmpty Then
                            C = tl.GetCaretFromCharIndex(Math.Max(0, text.Length - 1))
                        Else
                            C = tl.GetCaretFromCharIndex(text.Length, True)

                        End If

                        If updateCaret Then
                            SetCaret(C)
                        End If
                    Else
                        ' Middle pieces become new lines; Lines.Insert also puts each into CLines
                        ' through _Lines_ItemInserted.
                        Dim tl As New TextLine
                        tl.SetText(text, True)
                        Lines.Insert(index + i, tl)
                    End If
                Next
            ElseIf arr.Length = 1 Then
                ' simple text

                Dim C As Caret
                Dim m_IsEmpty As Boolean = caret.Line.GetText.Length = 0

                ' Inserted at the caret's boundary: the index, plus one for an after-form.
                caret.Line.Insert(text, caret.CharacterIndex + If(caret.IsCaretBefore, 0, 1))
                If m_IsEmpty Then
                    ' On a line that was empty, the caret takes the index of the last inserted
                    ' character through the one-argument overload.
                    C = caret.Line.GetCaretFromCharIndex(text.Length - 1)
                Else
                    ' Same form, index moved by the inserted length, so the caret ends right after
                    ' the new text: (2, after) with xy becomes (4, after), boundary 3 + 2 = 5.
                    C = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex + text.Length, caret.IsCaretBefore)
                End If

                If updateCaret Then
                    SetCaret(C)
                End If
            End If
        End Sub


#Region "InsertTextOverload"
        ''' <summary>
        ''' Same steps as the plain InsertText, with the formatting cut per piece by SplitFormatting
        ''' so each line receives the formatting of its own characters; formatting must cover the
        ''' whole text, separators included, as GetSelection builds it.
        ''' </summary>
        Public Sub InsertText(ByVal caret As Caret, ByVal text As String, ByVal formatting As TextFormatting, ByVal updateCaret As Boolean)
            If Not IsValidCaret(caret) Then
                Return
            End If
            If text.Length = 0 Then
                Return
            End If
            'divied text insert in qouples of string and format---

            Dim arr As String()
            Dim sep As String() = Nothing
            arr = SplitText(text, sep)

            Dim fmtArr As TextFormatting() = SplitFormatting(arr, sep, formatting)


            If arr.Length > 1 Then
                ' newline
                SplitLine(caret, False)

                Dim index As Integer = Lines.IndexOf(caret.Line)
                For i = 0 To arr.Length - 1
                    text = arr(i)
                    If i = 0 Then

                        caret.Line.Insert(text, fmtArr(i), caret.CharacterIndex + If(caret.IsCaretBefore, 0, 1))
                    ElseIf i = arr.Length - 1 Then
                        Dim tl As TextLine = Lines(index + i)
                        tl.Insert(text, fmtArr(i), 0)
                        Dim C As Caret = tl.GetCaretFromCharIndex(text.Length, True)
                        Dim m_IsEmpty As Boolean = tl.GetText.Length = 0
                        If m_IsEmpty Then
                            C = tl.GetCaretFromCharIndex(Math.Max(0, text.Length - 1))
                        Else
                            C = tl.GetCaretFromCharIndex(text.Length, True)
                        End If

                        If updateCaret Then
                            SetCaret(C)
                        End If
                    Else
                        Dim tl As New TextLine
                        tl.SetText(text, fmtArr(i), True)
                        Lines.Insert(index + i, tl)
                    End If
                Next
            ElseIf arr.Length = 1 Then
                ' simple text

                Dim C As Caret
                Dim m_IsEmpty As Boolean = caret.Line.GetText.Length = 0
                caret.Line.Insert(text, formatting, caret.CharacterIndex + If(caret.IsCaretBefore, 0, 1))
                If m_IsEmpty Then
                    C = caret.Line.GetCaretFromCharIndex(text.Length - 1)
                Else
                    C = caret.Line.GetCaretFromCharIndex(caret.CharacterIndex + text.Length, caret.IsCaretBefore)
                End If
                If updateCaret Then
                    SetCaret(C)
                End If
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Cuts one TextFormatting spanning the whole text into one per piece: each piece starts
        ''' where the previous one started plus that piece's length and its separator's length.
        ''' Example for a, CR LF, b, LF, c: starts 0, 3 and 5, each one character long. separators
        ''' must come from the same SplitText call.
        ''' </summary>
        Friend Function SplitFormatting(ByVal txts As String(), ByVal separators As String(), ByVal formatting As TextFormatting) As TextFormatting()
            Dim i As Integer
            Dim t As New List(Of TextFormatting)
            i = 0

            t.Add(formatting.GetFormatting(i, txts(0).Length))
            For j = 1 To txts.Length - 1
                i += txts(j - 1).Length + separators(j - 1).Length
                t.Add(formatting.GetFormatting(i, txts(j).Length))
            Next

            Return t.ToArray
        End Function

        ''' <summary>
        ''' Tab with a selection over several lines indents each of them by one level and Shift+Tab
        ''' outdents down to 0, both followed by a repaint; otherwise Tab inserts a tab character,
        ''' replacing a one-line selection, and Shift+Tab does nothing.
        ''' </summary>
        Private Sub handleTab()
            '--------------- multi line stuff --------------------- 

            If IsValidCaret(SelectionCaret) Then
                If SelectionCaret.Line Is caret.Line Then
                    If Not Utility.IsShiftPressed() Then
                        InsertText(vbTab)
                    End If
                Else
                    Dim c1 As Caret = SelectionCaret
                    Dim c2 As Caret = caret
                    SetUpperAndLowerCarets(c1, c2)
                    Dim i1 As Integer = Lines.IndexOf(c1.Line)
                    Dim i2 As Integer = Lines.IndexOf(c2.Line)
                    If Utility.IsShiftPressed() Then
                        For i = i1 To i2
                            Lines(i).SetProperties(Lines(i).Properties.ChangeIndent(Math.Max(0, Lines(i).Properties.Indent - 1)))
                        Next
                    Else
                        For i = i1 To i2
                            Lines(i).SetProperties(Lines(i).Properties.ChangeIndent(Lines(i).Properties.Indent + 1))
                        Next
                    End If
                    ' Indent moves the text, so the highlight and the caret position are
                    ' recomputed.
                    UpdateSelectionArea()
                    ResetCaretPosition()
                End If
            Else
                If Not Utility.IsShiftPressed() Then
                    InsertText(vbTab)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Deletes the selection or one character before the caret. At the start of a line, empty
        ''' or not, the line is joined to the previous one and the caret goes to the index of that
        ''' line's former last character; at the document start nothing happens.
        ''' </summary>
        Private Sub handleBackSpace()
            Dim i As Integer = Lines.IndexOf(caret.Line)

            If SelectionCaret.IsSet Then
                'if there is selection then remove it
                RemoveText(caret, SelectionCaret, True)
            ElseIf caret.Line.GetText.Length = 0 Then
                'if caret is in empty line
                If i > 0 Then
                    Dim l As TextLine = Lines(i - 1)
                    Dim ci As Integer = Math.Max(0, l.GetText.Length - 1)

                    JoinNext(l, False)
                    SetCaret(l.GetCaretFromCharIndex(ci))
                End If
            ElseIf caret.CharacterIndex = 0 Then
                'if caret is before the 1st character in a line
                If caret.IsCaretBefore Then
                    If i > 0 Then
                        Dim l As TextLine = Lines(i - 1)
                        Dim ci As Integer = Math.Max(0, l.GetText.Length - 1)

                        JoinNext(l, False)
                        SetCaret(l.GetCaretFromCharIndex(ci))
                    End If
                Else
                    ' (0, after) sits after the first character, so that character goes and the
                    ' caret returns to (0, before).
                    caret.Line.Remove(caret.CharacterIndex, 1)
                    SetCaret(caret.Line.GetCaretFromCharIndex(0, True))
                End If
            Else
                If caret.IsCaretBefore Then
                    ' (i, before): the character at i - 1 is removed and the caret moves to (i -
                    ' 1, before), the same spot in the shortened text.
                    caret.Line.Remove(caret.CharacterIndex - 1, 1)
                    SetCaret(caret.Line.GetCaretFromCharIndex(caret.CharacterIndex - 1, True))
                Else
                    Dim c As Caret = caret
                    ' (i, after): character i is removed and the caret becomes (i, before), the
                    ' boundary where that character began.
                    c.Line.Remove(caret.CharacterIndex, 1)
                    If c.CharacterIndex = 0 Then
                        SetCaret(c.Line.GetCaretFromCharIndex(0, True))
                    Else
                        SetCaret(c.Line.GetCaretFromCharIndex(c.CharacterIndex, True))
                    End If

                End If

            End If
        End Sub

        ''' <summary>
        ''' Deletes the selection or one character after the caret; at a line end the next line is
        ''' joined on. The line-end cases test both forms: (length - 1, after) and (length, before).
        ''' </summary>
        Private Sub handleDelete()
            Dim i As Integer = Lines.IndexOf(caret.Line)
            If SelectionCaret.IsSet Then
                'if there is selection then remove it
                RemoveText(caret, SelectionCaret, True)
            ElseIf caret.Line.GetText.Length = 0 Then
                'if caret is in empty line
                If i < Lines.Count - 1 Then
                    JoinNext(Lines(i), False)
                    SetCaret(Lines(i).GetCaretFromCharIndex(0, True))
                End If
            ElseIf caret.CharacterIndex = caret.Line.GetText.Length - 1 Then  'if caret is before the last character in a line
                If caret.IsCaretBefore = False Then
                    If i < Lines.Count - 1 Then
                        Dim tl As TextLine = Lines(i)
                        Dim ci As Integer = tl.GetText.Length - 1

                        JoinNext(tl, False)
                        SetCaret(tl.GetCaretFromCharIndex(ci))
                    End If
                Else
                    caret.Line.Remove(caret.CharacterIndex, 1)
                    ' After the last character is removed, the caret goes after the new last
                    ' character.
                    SetCaret(caret.Line.GetCaretFromCharIndex(Math.Max(0, caret.Line.GetText.Length - 1), False))
                End If
            ElseIf caret.CharacterIndex = caret.Line.GetText.Length Then
                If i < Lines.Count - 1 Then
                    Dim tl As TextLine = Lines(i)
                    Dim ci As Integer = tl.GetText.Length

                    JoinNext(tl, False)
                    SetCaret(tl.GetCaretFromCharIndex(ci, True))
                End If
            Else

                If Not caret.IsCaretBefore Then
                    ' (i, after) stands between characters i and i + 1, so i + 1 is deleted and
                    ' the caret keeps its form.
                    caret.Line.Remove(caret.CharacterIndex + 1, 1)
                    SetCaret(caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, False))
                Else
                    caret.Line.Remove(caret.CharacterIndex, 1)
                    SetCaret(caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, True))
                End If
            End If
        End Sub
        ''' <summary>
        ''' Puts two carets into document order in place, by line index, then character index, with
        ''' the after-form second at equal indices. If either is not set both are returned as given,
        ''' so callers may pass an absent anchor.
        ''' </summary>
        Public Sub SetUpperAndLowerCarets(ByRef caret1 As Caret, ByRef caret2 As Caret)
            If Not caret1.IsSet OrElse Not caret2.IsSet Then
                Return
            End If

            Dim i1 As Integer = Lines.IndexOf(caret1.Line)
            Dim i2 As Integer = Lines.IndexOf(caret2.Line)

            If i1 < i2 Then
                caret1 = caret1
                caret2 = caret2
            ElseIf i1 > i2 Then
                Dim t As Caret = caret1
                caret1 = caret2
                caret2 = t
            Else
                If caret1.CharacterIndex < caret2.CharacterIndex Then
                    caret1 = caret1
                    caret2 = caret2
                ElseIf caret1.CharacterIndex > caret2.CharacterIndex Then
                    Dim t As Caret = caret1
                    caret1 = caret2
                    caret2 = t
                ElseIf caret2.IsCaretBefore AndAlso Not caret1.IsCaretBefore Then
                    Dim t As Caret = caret1
                    caret1 = caret2
                    caret2 = t
                Else
                    caret1 = caret1
                    caret2 = caret2
                End If
            End If
        End Sub
        ''' <summary>
        ''' Inclusive test of whether caret lies within the range of caret1 and caret2, given in
        ''' either order, treating (i, after) and (i + 1, before) as the same boundary. Any invalid
        ''' caret, including an unset anchor, gives False, which the drag and mouse handlers take as
        ''' no selection.
        ''' </summary>
        Public Function IsCaretBetween(ByVal caret1 As Caret, ByVal caret2 As Caret, ByVal caret As Caret) As Boolean
            If Not IsValidCaret(caret1) OrElse Not IsValidCaret(caret2) OrElse Not IsValidCaret(caret) Then
                Return False
            End If
            SetUpperAndLowerCarets(caret1, caret2)

            Dim i1 As Integer = Lines.IndexOf(caret1.Line)
            Dim i2 As Integer = Lines.IndexOf(caret2.Line)
            Dim i3 As Integer = Lines.IndexOf(caret.Line)

            If i3 < i1 OrElse i3 > i2 Then
                Return False
            End If
            ' On the first line the caret must not lie before the start boundary; matching the
            ' start in either form counts as inside.
            If i3 = i1 Then

                If caret1.CharacterIndex = caret.CharacterIndex AndAlso caret.IsCaretBefore = caret1.IsCaretBefore Then
                    Return True
                ElseIf caret1.CharacterIndex = caret.CharacterIndex + 1 AndAlso Not caret.IsCaretBefore AndAlso caret1.IsCaretBefore Then
                    Return True
                ElseIf caret1.CharacterIndex > caret.CharacterIndex Then
                    Return False
                ElseIf caret1.CharacterIndex = caret.CharacterIndex AndAlso Not caret1.IsCaretBefore Then
                    Return False
                End If
            End If
            ' On the last line, the same check against the end boundary from the other side.
            If i3 = i2 Then

                If caret2.CharacterIndex = caret.CharacterIndex AndAlso caret.IsCaretBefore = caret2.IsCaretBefore Then
                    Return True
                ElseIf caret2.CharacterIndex = caret.CharacterIndex - 1 AndAlso caret.IsCaretBefore AndAlso Not caret2.IsCaretBefore Then
                    Return True
                ElseIf caret2.CharacterIndex < caret.CharacterIndex Then
                    Return False
                ElseIf caret2.CharacterIndex = caret.CharacterIndex AndAlso caret2.IsCaretBefore Then
                    Return False
                End If
            End If
            Return True
        End Function

#Region "SplitLine - Enter"
        ''' <summary>
        ''' Enter splits the line at the caret and moves the caret to the start of the new line.
        ''' </summary>
        Private Sub HandleEnter()
            SplitLine(Me.Caret, True)

        End Sub

        ''' <summary>
        ''' Moves the text after the split boundary, with its formatting, into a new line inserted
        ''' just below, copying the line's properties so indent, list and direction carry over.
        ''' UpdateLayout runs before SetCaret because the caret is computed from laid-out text.
        ''' </summary>
        Private Sub SplitLine(ByVal splitCaret As Caret, ByVal updateCaret As Boolean)

            If Not IsValidCaret(splitCaret) Then
                Return
            End If
            ' Text remains after the boundary, so it is cut out. Example: hello at (1, after),
            ' boundary 2, moves llo to the new line and leaves he.
            If splitCaret.Line.GetText.Length > splitCaret.CharacterIndex + If(splitCaret.IsCaretBefore, 0, 1) Then
                Dim begIndex As Integer = splitCaret.CharacterIndex + If(splitCaret.IsCaretBefore, 0, 1)
                Dim endIndex As Integer = splitCaret.Line.GetText.Length
                Dim length As Integer = endIndex - begIndex
                Dim text As String = splitCaret.Line.GetText.Substring(begIndex, length)
                ' Formatting is read before Remove, while those characters still exist.
                Dim fmt As TextFormatting = splitCaret.Line.TextFormatting.GetFormatting(begIndex, length)
                Dim index As Integer = Lines.IndexOf(splitCaret.Line)
                splitCaret.Line.Remove(begIndex, length)

                ' Evaluated after Remove, so the new line is seeded with the format of the last
                ' character left on the split line; SetStartFormat below then takes the moved
                ' text's first format.
                Dim TL As New TextLine(Lines(index).TextFormatting.GetFormatting(Lines(index).TextFormatting.Count - 1))
                TL.SetProperties(splitCaret.Line.Properties)
                TL.Insert(text, fmt, 0)
                Lines.Insert(index + 1, TL)

                If fmt.Count > 0 Then
                    TL.SetStartFormat(fmt.GetFormatting(0))
                End If

                TL.UpdateLayout()
                If updateCaret Then
                    SetCaret(TL.GetCaretFromCharIndex(TL.Ft, TL.TextRenderer.DG, 0, Nothing, True))
                End If

            Else
                ' Split at the end: a new empty line carrying the last character's formatting and
                ' the same properties.
                Dim index As Integer = Lines.IndexOf(splitCaret.Line)
                Dim TL As New TextLine(Lines(index).TextFormatting.GetFormatting(Lines(index).TextFormatting.Count - 1))
                TL.SetProperties(splitCaret.Line.Properties)
                Lines.Insert(index + 1, TL)
                TL.UpdateLayout()
                If updateCaret Then
                    SetCaret(TL.GetCaretFromCharIndex(TL.Ft, TL.TextRenderer.DG, 0, Nothing, False))
                End If
            End If
        End Sub

#End Region
        ''' <summary>
        ''' Switches only the caret's line; the caret is rebuilt afterwards because its rectangle
        ''' changes with the direction.
        ''' </summary>
        Private Sub SetDirection(ByVal rightToLeft As Boolean)
            If rightToLeft Then
                If Not caret.Line.Properties.IsRightToLeft Then
                    caret.Line.SetProperties(New LineProperties(caret.Line.Properties.Indent, caret.Line.Properties.IsListItem, True, caret.Line.Properties.Alignment))
                    SetCaret(caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, caret.IsCaretBefore))
                End If
            Else
                If caret.Line.Properties.IsRightToLeft Then
                    caret.Line.SetProperties(New LineProperties(caret.Line.Properties.Indent, caret.Line.Properties.IsListItem, False, caret.Line.Properties.Alignment))
                    SetCaret(caret.Line.GetCaretFromCharIndex(caret.CharacterIndex, caret.IsCaretBefore))
                End If
            End If
        End Sub

        Public Function GetLineIndexAt(ByVal y As Double) As Integer
            If y < 0 Then
                Return 0
            End If
            Dim h As Integer = 0
            For i = 0 To Lines.Count - 1
                h = CInt(h + Lines(i).Ft.Height)
                If y < h Then
                    Return i
                End If
            Next
            Return Lines.Count - 1
        End Function

#End Region

#Region "LineProperties"

        ''' <summary>
        ''' Line properties apply to every line touched by the ordered selection, or to the caret's
        ''' line when there is none; the selected character range within those lines does not
        ''' matter.
        ''' </summary>
        Public Sub SetSelectionAlignment(ByVal align As TextAlignment)
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeAlignment(align))
                Next
            Else
                caret.Line.SetProperties(caret.Line.Properties.ChangeAlignment(align))
            End If
        End Sub

        Public Sub SetSelectionListItem(ByVal isListItem As Boolean)
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeIsListItem(isListItem))
                Next
            Else
                caret.Line.SetProperties(caret.Line.Properties.ChangeIsListItem(isListItem))
            End If
        End Sub

        ''' <summary>
        ''' Reports the upper selected line's value, not a combined one.
        ''' </summary>
        Public Function GetSelectionListItem() As Boolean
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Return c1.Line.Properties.IsListItem
            Else
                Return caret.Line.Properties.IsListItem
            End If
        End Function

        Public Sub IncreaseSelectionIndent()
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeIndent(p.Indent + 1))
                Next
            Else
                Dim p As LineProperties = caret.Line.Properties
                caret.Line.SetProperties(caret.Line.Properties.ChangeIndent(p.Indent + 1))
            End If
        End Sub

        ''' <summary>
        ''' Indent is clamped at 0.
        ''' </summary>
        Public Sub DecreaseSelectionIndent()
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeIndent(Math.Max(0, p.Indent - 1)))
                Next
            Else
                Dim p As LineProperties = caret.Line.Properties
                caret.Line.SetProperties(caret.Line.Properties.ChangeIndent(Math.Max(0, p.Indent - 1)))
            End If
        End Sub

        Public Sub SetSelectionRightToLeft()
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeIsRightToLeft(True))
                Next
            Else
                Dim p As LineProperties = caret.Line.Properties
                caret.Line.SetProperties(p.ChangeIsRightToLeft(True))
            End If
        End Sub

        Public Sub SetSelectionLeftToright()
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Dim i1 As Integer = Lines.IndexOf(c1.Line)
                Dim i2 As Integer = Lines.IndexOf(c2.Line)
                For i = i1 To i2
                    Dim p As LineProperties = Lines(i).Properties
                    Lines(i).SetProperties(p.ChangeIsRightToLeft(False))
                Next
            Else
                Dim p As LineProperties = caret.Line.Properties
                caret.Line.SetProperties(p.ChangeIsRightToLeft(False))
            End If
        End Sub

        ''' <summary>
        ''' Reports the upper selected line's direction, as GetSelectionListItem does for list
        ''' state.
        ''' </summary>
        Public Function GetSelectionRightToLeft() As Boolean
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                Return c1.Line.Properties.IsRightToLeft
            Else
                Return caret.Line.Properties.IsRightToLeft
            End If
        End Function

#End Region

#Region "CharFormatting"

        ''' <summary>
        ''' Applies a font family to the selected characters: from the start boundary to the end of
        ''' the first line, from 0 to the end boundary on the last, middle lines whole. No anchor,
        ''' or one identical to the caret, does nothing; the caret is re-derived afterwards since
        ''' glyph widths change.
        ''' </summary>
        Public Sub SetSelectionFamily(ByVal family As String)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetFamily(family, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetFamily(family, start_index, end_index - start_index, True)
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetFamily(family, start_index, end_index - start_index, True)
            End If
            ' For a single-line selection this range is empty, so only multi-line selections reach
            ' the loop body.
            For i = i1 + 1 To i2 - 1
                Lines(i).TextFormatting.SetFamily(family, 0, Lines(i).GetText.Length, True)
            Next
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Same ranges as SetSelectionFamily, applied to the foreground brush.
        ''' </summary>
        Public Sub SetSelectionForeground(ByVal foreground As Brush)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetForeground(foreground, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetForeground(foreground, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.SetForeground(foreground, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetForeground(foreground, start_index, end_index - start_index, True)
            End If
        End Sub

        ''' <summary>
        ''' Same ranges with an absolute size; the size changes line height, so ResetCaretPosition
        ''' follows.
        ''' </summary>
        Public Sub SetSelectionSize(ByVal size As Double)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetSize(size, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetSize(size, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.SetSize(size, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetSize(size, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Adds deltaSize to each selected character's size over the same ranges; the Oem6 shortcut
        ''' calls it with 2.
        ''' </summary>
        Public Sub IncreaseSelectionSize(ByVal deltaSize As Double)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.IncreaseSize(deltaSize, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.IncreaseSize(deltaSize, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.IncreaseSize(deltaSize, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.IncreaseSize(deltaSize, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Subtracts deltaSize over the same ranges; the Oem4 shortcut calls it with 2.
        ''' </summary>
        Public Sub DecreaseSelectionSize(ByVal deltaSize As Double)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.DecreaseSize(deltaSize, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.DecreaseSize(deltaSize, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.DecreaseSize(deltaSize, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.DecreaseSize(deltaSize, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Sets or clears bold over the same ranges; the Ctrl+B toggle passes the opposite of the
        ''' anchor character's state.
        ''' </summary>
        Public Sub SetSelectionBold(ByVal bold As Boolean)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetBold(bold, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetBold(bold, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.SetBold(bold, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetBold(bold, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        Public Sub SetSelectionItalic(ByVal italic As Boolean)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetItalic(italic, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetItalic(italic, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.SetItalic(italic, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetItalic(italic, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        Public Sub SetSelectionUnderline(ByVal underline As Boolean)
            If Not SelectionCaret.IsSet Then Return
            If SelectionCaret.CharacterIndex = caret.CharacterIndex AndAlso SelectionCaret.Line Is caret.Line AndAlso SelectionCaret.IsCaretBefore = caret.IsCaretBefore Then
                Return
            End If
            Dim c1 As Caret = caret
            Dim c2 As Caret = SelectionCaret
            SetUpperAndLowerCarets(c1, c2)
            Dim i1 As Integer = Lines.IndexOf(c1.Line)
            Dim i2 As Integer = Lines.IndexOf(c2.Line)
            Dim start_index, end_index As Integer
            If i1 <> i2 Then
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c1.Line.GetText.Length
                Lines(i1).TextFormatting.SetUnderline(underline, start_index, end_index - start_index, True)
                start_index = 0
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i2).TextFormatting.SetUnderline(underline, start_index, end_index - start_index, True)
                For i = i1 + 1 To i2 - 1
                    Lines(i).TextFormatting.SetUnderline(underline, 0, Lines(i).GetText.Length, True)
                Next
            Else
                start_index = c1.CharacterIndex
                If Not c1.IsCaretBefore Then start_index += 1
                end_index = c2.CharacterIndex
                If Not c2.IsCaretBefore Then end_index += 1
                Lines(i1).TextFormatting.SetUnderline(underline, start_index, end_index - start_index, True)
            End If
            ResetCaretPosition()
        End Sub

        ''' <summary>
        ''' Reads bold at the upper end of the selection, or at the caret: the character at its
        ''' boundary, clamped to the last character, so a caret at a line end reports the character
        ''' before it. Example: (3, before) on abc reads index 2. An empty line, index -1, uses the
        ''' line's start format.
        ''' </summary>
        Public Function GetSelectionBold() As Boolean
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                ' Only an empty line makes index negative here, as the clamp sets it to -1; CUInt
                ' below needs a non-negative value.
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Bold
                Else
                    Return c.Line.TextFormatting.Bold(CUInt(index))
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same lookup as GetSelectionBold, for italic.
        ''' </summary>
        Public Function GetSelectionItalic() As Boolean
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Italic
                Else
                    Return c.Line.TextFormatting.Italic(CUInt(index))
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same lookup as GetSelectionBold, for underline.
        ''' </summary>
        Public Function GetSelectionUnderLine() As Boolean
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Underline
                Else
                    Return c.Line.TextFormatting.UnderLine(CUInt(index))
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same lookup; Nothing when neither end is valid.
        ''' </summary>
        Public Function GetSelectionFamily() As String
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Family
                Else
                    Return c.Line.TextFormatting.Family(CUInt(index))
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Same lookup for the foreground brush; Nothing when neither end is valid.
        ''' </summary>
        Public Function GetSelectionForground() As Brush
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Foreground
                Else
                    Return c.Line.TextFormatting.Foreground(CUInt(index))
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Same lookup for size; 0 when neither end is valid.
        ''' </summary>
        Public Function GetSelectionSize() As Double
            Dim c As Caret = caret
            If IsValidCaret(SelectionCaret) Then
                Dim c1 As Caret = SelectionCaret
                Dim c2 As Caret = caret
                SetUpperAndLowerCarets(c1, c2)
                c = c1
            End If
            If IsValidCaret(c) Then
                Dim index As Integer = c.CharacterIndex
                If Not c.IsCaretBefore Then index += 1
                If index > c.Line.GetText.Length - 1 Then
                    index = c.Line.GetText.Length - 1
                End If
                If index < 0 Then
                    Return c.Line.TextFormatting.GetLineStartFormat().Size
                Else
                    Return c.Line.TextFormatting.Size(CUInt(index))
                End If
            End If
            Return 0
        End Function

#End Region

#Region "TestSerealization"

        ''' <summary>
        ''' Snapshot for serialization: each line's data in order plus the control's current
        ''' rendered width.
        ''' </summary>
        Public Function GetData() As DocumentData
            Dim List As List(Of LineData)
            List = New List(Of LineData)
            For i = 0 To Lines.Count - 1
                List.Add(Lines(i).GetData)
            Next

            Dim res As DocumentData
            res = New DocumentData(ActualWidth, List)

            Return res
        End Function

        ''' <summary>
        ''' Replaces the content: removes every line, last first, so each removal detaches its
        ''' visual; applies the stored width; rebuilds lines from the data; and keeps at least one
        ''' line, since caret code indexes Lines(0). Layout is forced on the control, the first line
        ''' and its renderer before SetCaret, because the caret is placed from laid-out text.
        ''' </summary>
        Public Sub SetData(ByVal data As DocumentData)

            For i = Lines.Count - 1 To 0 Step -1
                Lines.RemoveAt(i)
            Next


            ' The stored width is applied before any line is added back.
            Width = data.Width
            For i = 0 To data.Lines.Count - 1
                Dim TL As New TextLine()
                TL.SetData(data.Lines(i))
                Lines.Add(TL)
            Next

            If Lines.Count = 0 Then
                Lines.Add(New TextLine)
            End If
            UpdateLayout()
            Lines(0).UpdateLayout()
            Lines(0).TextRenderer.UpdateLayout()
            SetCaret(Lines(0).GetCaretFromCharIndex(0, True))
            UpdateLayout()

        End Sub

        ''' <summary>
        ''' Content height of the line stack, the same value CLines_SizeChanged copies into Height.
        ''' </summary>
        Public Function GetHeight() As Double
            Dim h As Double = 0
            Return CLines.ActualHeight
        End Function

        ''' <summary>
        ''' When the stack resizes, each line's LineWidth follows the control's width and the
        ''' control's Height follows the stack, so the document grows with its content; then the
        ''' highlight is repainted and the caret re-derived, or reset to the document start when it
        ''' no longer fits.
        ''' </summary>
        Private Sub CLines_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles CLines.SizeChanged
            If Lines.Count = 0 Then Exit Sub
            For i = 0 To Lines.Count - 1
                ' LineWidth takes ActualWidth of this control, not of CLines.
                Lines(i).LineWidth = ActualWidth
            Next
            Height = CLines.ActualHeight
            If IsValidCaret(SelectionCaret) Then
                UpdateSelectionArea()
            End If
            If IsValidCaret(caret) Then
                ResetCaretPosition()
            Else
                SetCaret(Lines(0).GetCaretFromCharIndex(0, True))
            End If

        End Sub


#End Region

    End Class
End Namespace
