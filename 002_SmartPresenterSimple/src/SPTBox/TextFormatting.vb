' Keeps character-by-character formatting for a piece of text as six parallel run collections:
' font family, brush, size, bold, italic and underline, all addressed by character index.
' Inserting or removing text changes all six by the same index and length, so they cover the same
' characters, and Count reads that length from Family alone. A remembered start format mirrors
' character 0 and survives when all text is removed, so new text at the start of an empty text
' still gets a format, with DefaultFormatting as the last fallback. Most mutators take
' raiseChanged, so compound operations such as Replace and Reset run their inner steps silently
' and raise Changed once at the end. GetData, SetData and Clone copy the run lists between
' instances, and the Get…Not functions scan for spans whose value differs from a given one.
Imports System.Windows.Media

Namespace SPTBox
Public Class TextFormatting

    ''' <summary>
    ''' Raised with Nothing as event args; each mutator that takes raiseChanged raises it at most
    ''' once, after all of its collection updates are done.
    ''' </summary>
    Public Event Changed As EventHandler
    ''' <summary>
    ''' Lets outside code raise Changed itself after a batch of calls made with raiseChanged set to
    ''' False.
    ''' </summary>
    Public Sub OnChanged()
        RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Each collection holds runs of equal values with a Length and a Value; an attribute can be
    ''' looked up per character by index.
    ''' </summary>
    Public Family As RangeCollection(Of String)
    Public Foreground As RangeCollection(Of Brush)
    Public Size As RangeCollection(Of Double)
    Public Bold As RangeCollection(Of Boolean)
    Public Italic As RangeCollection(Of Boolean)
    Public UnderLine As RangeCollection(Of Boolean)
    ' Text with no format of its own: the font, colour and size the toolbar starts from.
    Public Shared ReadOnly DefaultFormatting As New CharFormat("Arial", Brushes.Black, 20, False, False, False)

    Public Shared Function GetDefaultFormatting() As CharFormat
        Return DefaultFormatting
    End Function

    Public Shared Function GetDefaultFamily() As String
        Return DefaultFormatting.Family
    End Function

    Public Shared Function GetDefaultForeground() As Brush
        Return DefaultFormatting.Foreground
    End Function

    Public Shared Function GetDefaultSize() As Double
        Return DefaultFormatting.Size
    End Function

    ''' <summary>
    ''' Bold, italic and underline defaults are returned as Double: CDbl turns True into -1 and
    ''' False into 0, and the constructors turn them back with "&lt;&gt; 0", so False gives 0 and
    ''' then False again.
    ''' </summary>
    Public Shared Function GetDefaultBold() As Double
        Return CDbl(DefaultFormatting.Bold)
    End Function

    Public Shared Function GetDefaultItalic() As Double
        Return CDbl(DefaultFormatting.Italic)
    End Function

    Public Shared Function GetDefaultUnderLine() As Double
        Return CDbl(DefaultFormatting.Underline)
    End Function

    ''' <summary>
    ''' Format of the first character, kept even when the text is empty; calls that write at index 0
    ''' refresh it, while Remove refreshes it only if text remains and Clear leaves it unchanged.
    ''' </summary>
    Friend _StartFormat As CharFormat
    Public ReadOnly Property StartFormat As CharFormat
        Get
            Return _StartFormat
        End Get
    End Property

    Friend Sub SetStartFromat(ByVal value As CharFormat)
        _StartFormat = value
    End Sub

    Public Function GetStartFormat() As CharFormat
        Return _StartFormat
    End Function

    ''' <summary>
    ''' Chooses the format for new text at the very start: the first character's when text exists,
    ''' otherwise the remembered start format, or DefaultFormatting when that format's family is
    ''' empty or unset. For example, after every character is removed Count is 0, so the start
    ''' format last stored is returned.
    ''' </summary>
    Friend Function GetLineStartFormat() As CharFormat

        ' With text present, index 0 is valid, so GetFormatting(0) reads it directly and does not
        ' come back here through its below-zero branch.
        If Me.Count > 0 Then

            Return Me.GetFormatting(0)

        ElseIf _StartFormat.Family = "" Then

            Return GetDefaultFormatting()

        Else

            Return _StartFormat

        End If

    End Function

    Public Sub New()

        ' Each collection gets the default value for its attribute plus the comparer used to tell
        ' two values apart; nothing is inserted, so Count starts at 0.
        Family = New RangeCollection(Of String)(GetDefaultFamily, AddressOf Utility.StringCompare)
        Foreground = New RangeCollection(Of Brush)(GetDefaultForeground, AddressOf Utility.BrushCompare)
        Size = New RangeCollection(Of Double)(GetDefaultSize, AddressOf Utility.DoubleCompare)
        Bold = New RangeCollection(Of Boolean)(GetDefaultBold <> 0, AddressOf Utility.BoolCompare)
        Italic = New RangeCollection(Of Boolean)(GetDefaultItalic <> 0, AddressOf Utility.BoolCompare)
        UnderLine = New RangeCollection(Of Boolean)(GetDefaultUnderLine <> 0, AddressOf Utility.BoolCompare)

    End Sub

    ''' <summary>
    ''' Builds the same six collections as the parameterless constructor, then covers textLength
    ''' characters with fmt. For example, New(fmt, 5) gives five characters that all carry fmt's
    ''' family, brush, size and styles.
    ''' </summary>
    Public Sub New(ByVal fmt As CharFormat, ByVal textLength As Integer)

        Family = New RangeCollection(Of String)(GetDefaultFamily, AddressOf Utility.StringCompare)
        Foreground = New RangeCollection(Of Brush)(GetDefaultForeground, AddressOf Utility.BrushCompare)
        Size = New RangeCollection(Of Double)(GetDefaultSize, AddressOf Utility.DoubleCompare)
        Bold = New RangeCollection(Of Boolean)(GetDefaultBold <> 0, AddressOf Utility.BoolCompare)
        Italic = New RangeCollection(Of Boolean)(GetDefaultItalic <> 0, AddressOf Utility.BoolCompare)
        UnderLine = New RangeCollection(Of Boolean)(GetDefaultUnderLine <> 0, AddressOf Utility.BoolCompare)

        _StartFormat = fmt
        Insert(fmt, 0, textLength, False)

    End Sub

    ''' <summary>
    ''' Empties all six collections and refills length characters with one format; Insert is called
    ''' silently, so Changed fires at most once, here.
    ''' </summary>
    Public Sub Reset(ByVal format As CharFormat, ByVal length As Integer, raiseChanged As Boolean)

        Family.Clear()
        Foreground.Clear()
        Size.Clear()
        Bold.Clear()
        Italic.Clear()
        UnderLine.Clear()

        Insert(format, 0, length, False)

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Empties all six collections and refills them from another TextFormatting, whose runs are
    ''' copied in order starting at index 0.
    ''' </summary>
    Public Sub Reset(ByVal TextFormatting As TextFormatting, ByVal length As Integer, raiseChanged As Boolean)

        Family.Clear()
        Foreground.Clear()
        Size.Clear()
        Bold.Clear()
        Italic.Clear()
        UnderLine.Clear()

        Insert(TextFormatting, 0, 0, length, False)

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' SetRange overwrites the span from startIndex up to startIndex + length in Family only; the
    ''' other five attributes are untouched. When the span begins at 0, the start format's family
    ''' follows it, so an emptied text still starts with the new family.
    ''' </summary>
    Public Sub SetFamily(ByVal family As String,
                        ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)


        Dim endIndex As Integer = startIndex + length

        Me.Family.SetRange(CUInt(startIndex), CUInt(length), family)

        If startIndex = 0 Then _StartFormat.Family = family

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Same pattern as SetFamily, applied to the brush runs.
    ''' </summary>
    Public Sub SetForeground(ByVal foreground As Brush,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Dim endIndex As Integer = startIndex + length

        Me.Foreground.SetRange(CUInt(startIndex), CUInt(length), foreground)

        If startIndex = 0 Then _StartFormat.Foreground = foreground

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Sets one absolute size over the span; IncreaseSize and DecreaseSize change sizes relative to
    ''' each run's current value.
    ''' </summary>
    Public Sub SetSize(ByVal size As Double,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Dim endIndex As Integer = startIndex + length

        Me.Size.SetRange(CUInt(startIndex), CUInt(length), size)

        If startIndex = 0 Then _StartFormat.Size = size

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Same pattern as SetFamily, applied to the bold runs.
    ''' </summary>
    Public Sub SetBold(ByVal bold As Boolean,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)


        Me.Bold.SetRange(CUInt(startIndex), CUInt(length), bold)

        If startIndex = 0 Then _StartFormat.Bold = bold

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    Public Sub SetItalic(ByVal italic As Boolean,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Dim endIndex As Integer = startIndex + length

        Me.Italic.SetRange(CUInt(startIndex), CUInt(length), italic)

        If startIndex = 0 Then _StartFormat.Italic = italic

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Same pattern as SetFamily, applied to the underline runs.
    ''' </summary>
    Public Sub SetUnderline(ByVal underline As Boolean,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Dim endIndex As Integer = startIndex + length

        Me.UnderLine.SetRange(CUInt(startIndex), CUInt(length), underline)

        If startIndex = 0 Then _StartFormat.Underline = underline

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Walks the span one run at a time and adds deltaSize to each run's own size, so mixed sizes
    ''' keep their differences. Example: runs 0–4 at size 20 and 5–9 at size 30, with
    ''' IncreaseSize(2, 3, 5): endIndex is 8, characters 3–4 become 22, characters 5–7 become 32,
    ''' and varindex stops at 8.
    ''' </summary>
    Public Sub IncreaseSize(ByVal deltaSize As Double,
                             ByVal startIndex As Double, ByVal length As Double, raiseChanged As Boolean)

        Dim index As Integer, offset As Integer

        Dim endIndex As Integer = CInt(startIndex + length)
        Dim varindex As Double = startIndex
        While varindex < endIndex

            ' The code treats offset as the start index of the run that holds varindex and index
            ' as that run's position in Ranges; a run that starts after varindex cannot hold it,
            ' so that case throws.
            Me.Size.GetRangeIndexOffset(CInt(varindex), offset, index)

            If offset <= varindex Then

                ' The current run reaches the end of the span, so the rest is done in one call and
                ' varindex jumps straight to endIndex.
                If offset + Me.Size.Ranges(index).Length >= endIndex Then

                    ' The new size is read from the run before SetRange runs, because the
                    ' arguments are evaluated before the call.
                    Me.Size.SetRange(CUInt(varindex), CUInt(endIndex - varindex), Me.Size.Ranges(index).Value + deltaSize)
                    varindex += endIndex - varindex

                Else

                    ' Counts the characters from varindex to the end of this run, taken before
                    ' SetRange writes to Size, and uses that count both as the length written and
                    ' as the step for varindex.
                    Dim rangeEndIndex As Integer = CInt(offset + Me.Size.Ranges(index).Length - varindex)
                    Me.Size.SetRange(CUInt(varindex), CUInt(rangeEndIndex), Me.Size.Ranges(index).Value + deltaSize)
                    varindex += rangeEndIndex

                End If

            Else
                Throw New Exception
            End If

        End While

        ' The first character's size may have changed, so the start format takes its size from
        ' index 0.
        If startIndex = 0 Then
            _StartFormat.Size = Me.Size(0)
        End If

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Mirrors IncreaseSize but subtracts deltaSize from each run's size and never goes below 2.
    ''' Example: runs at sizes 20 and 3 decreased by 4 become 16 and 2.
    ''' </summary>
    Public Sub DecreaseSize(ByVal deltaSize As Double,
                             ByVal startIndex As Double, ByVal length As Double, raiseChanged As Boolean)

        Dim index As Integer, offset As Integer

        Dim endIndex As Integer = CInt(startIndex + length)
        Dim varindex As Double = startIndex
        While varindex < endIndex

            Me.Size.GetRangeIndexOffset(CInt(varindex), offset, index)

            If offset <= varindex Then

                If offset + Me.Size.Ranges(index).Length >= endIndex Then

                    ' Math.Max sets 2 as the lowest size any run can reach.
                    Me.Size.SetRange(CUInt(varindex), CUInt(endIndex - varindex), Math.Max(2, Me.Size.Ranges(index).Value - deltaSize))
                    varindex += endIndex - varindex

                Else

                    Dim rangeEndIndex As Integer = CInt(offset + Me.Size.Ranges(index).Length - varindex)
                    Me.Size.SetRange(CUInt(varindex), CUInt(rangeEndIndex), Math.Max(2, Me.Size.Ranges(index).Value - deltaSize))
                    varindex += rangeEndIndex

                End If

            Else
                Throw New Exception
            End If

        End While
        If startIndex = 0 Then
            _StartFormat.Size = Me.Size(0)
        End If

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Applies one format to every character, from 0 up to Family.Count.
    ''' </summary>
    Public Sub SetFormatting(ByVal format As CharFormat, raiseChanged As Boolean)

        Me.SetFormatting(format.Family, format.Foreground, format.Size, format.Bold, format.Italic, format.Underline, 0, Me.Family.Count, raiseChanged)

    End Sub

    Public Sub SetFormatting(ByVal format As CharFormat,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Me.SetFormatting(format.Family, format.Foreground, format.Size, format.Bold, format.Italic, format.Underline, startIndex, length, raiseChanged)

    End Sub

    ''' <summary>
    ''' Writes one character at a time across all six attributes, so a span of n characters costs 6n
    ''' single-character SetRange calls; a span starting at 0 also replaces the whole start format.
    ''' </summary>
    Public Sub SetFormatting(ByVal family As String, ByVal foreground As Brush, ByVal size As Double,
                             ByVal bold As Boolean, ByVal italic As Boolean, ByVal underLine As Boolean,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Dim endIndex As Integer = startIndex + length

        For i As Integer = startIndex To endIndex - 1
            Me.Size.SetRange(CUInt(i), 1UI, size)
            Me.Family.SetRange(CUInt(i), 1UI, family)
            Me.Foreground.SetRange(CUInt(i), 1UI, foreground)
            Me.Bold.SetRange(CUInt(i), 1UI, bold)
            Me.Italic.SetRange(CUInt(i), 1UI, italic)
            Me.UnderLine.SetRange(CUInt(i), 1UI, underLine)
        Next

        If startIndex = 0 Then SetStartFromat(New CharFormat(family, foreground, size, bold, italic, underLine))

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Shared helper that packs six values into a CharFormat without reading any instance state.
    ''' </summary>
    Public Shared Function GetFormatting(ByVal family As String, ByVal foreground As Brush, ByVal size As Double,
                           ByVal bold As Boolean, ByVal italic As Boolean, ByVal underLine As Boolean) As CharFormat
        Return New CharFormat(family, foreground, size, bold, italic, underLine)
    End Function

    ''' <summary>
    ''' Reads each attribute at index and packs them into one CharFormat. An index past the end is
    ''' clamped to the last character, for example length 4 and index 9 reads index 3. On empty
    ''' text, length - 1 is -1, so every index falls below 0 and the line start format is returned;
    ''' Insert relies on this when it passes startIndex - 1.
    ''' </summary>
    Public Function GetFormatting(ByVal index As Integer) As CharFormat

        Dim length As Integer = CInt(Me.Family.GetLength)
        If index > length - 1 Then index = length - 1
        If index < 0 Then
            Return GetLineStartFormat()
        End If

        Return New CharFormat(Me.Family(CUInt(index)), Me.Foreground(CUInt(index)),
                                     Me.Size(CUInt(index)), Me.Bold(CUInt(index)),
                                     Me.Italic(CUInt(index)), Me.UnderLine(CUInt(index)))
    End Function

    ''' <summary>
    ''' Returns a new TextFormatting whose six collections are replaced by the runs GetRanges gives
    ''' for the span, in place of the empty ones its constructor made.
    ''' </summary>
    Public Function GetFormatting(ByVal startIndex As Integer, ByVal length As Integer) As TextFormatting
        Dim fmt As New TextFormatting
        fmt.Family = Me.Family.GetRanges(startIndex, length)
        fmt.Foreground = Me.Foreground.GetRanges(startIndex, length)
        fmt.Size = Me.Size.GetRanges(startIndex, length)
        fmt.Bold = Me.Bold.GetRanges(startIndex, length)
        fmt.Italic = Me.Italic.GetRanges(startIndex, length)
        fmt.UnderLine = Me.UnderLine.GetRanges(startIndex, length)

        Return fmt
    End Function

    ''' <summary>
    ''' New text takes the format of the character just before it; at index 0, GetFormatting(-1)
    ''' falls back to GetLineStartFormat. Example: inserting 3 characters at index 5 gives all three
    ''' the format of character 4.
    ''' </summary>
    Public Sub Insert(ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)
        Dim fmt As CharFormat = GetFormatting(startIndex - 1)
        Insert(fmt, startIndex, length, raiseChanged)
    End Sub

    Public Sub Insert(ByVal format As CharFormat,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Insert(format.Family, format.Foreground, format.Size, format.Bold, format.Italic, format.Underline, startIndex, length, raiseChanged)

    End Sub

    ''' <summary>
    ''' Opens length characters at startIndex in every attribute, each with a single value, so the
    ''' six collections grow by the same amount and stay the same length.
    ''' </summary>
    Public Sub Insert(ByVal family As String, ByVal foreground As Brush, ByVal size As Double,
                             ByVal bold As Boolean, ByVal italic As Boolean, ByVal underLine As Boolean,
                             ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Me.Family.InsertRange(CUInt(startIndex), CUInt(length), family)
        Me.Foreground.InsertRange(CUInt(startIndex), CUInt(length), foreground)
        Me.Size.InsertRange(CUInt(startIndex), CUInt(length), size)
        Me.Bold.InsertRange(CUInt(startIndex), CUInt(length), bold)
        Me.Italic.InsertRange(CUInt(startIndex), CUInt(length), italic)
        Me.UnderLine.InsertRange(CUInt(startIndex), CUInt(length), underLine)

        If startIndex = 0 Then SetStartFromat(New CharFormat(family, foreground, size, bold, italic, underLine))

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Inserts the whole of another TextFormatting, taking its length from its Family.Count.
    ''' </summary>
    Public Sub Insert(ByVal TextFormatting As TextFormatting, ByVal startIndex As Integer, raiseChanged As Boolean)

        Insert(TextFormatting, startIndex, 0, TextFormatting.Family.Count, raiseChanged)
    End Sub

    ''' <summary>
    ''' Copies each source run in order to startIndex plus the lengths already copied, so the runs
    ''' land back to back. Example: source Family runs of 3 and 2 inserted at 10 go to 10 and 13.
    ''' Each attribute is walked on its own because run boundaries differ between attributes, and
    ''' the offset is summed as Long before being converted back to Integer.
    ''' </summary>
    Public Sub Insert(ByVal TextFormatting As TextFormatting, ByVal startIndex As Integer, ByVal sourceStartIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)
        Dim offset As Integer
        For i As Integer = 0 To TextFormatting.Family.Ranges.Count - 1
            Family.InsertRange(CUInt(startIndex + offset), TextFormatting.Family.Ranges(i).Length, TextFormatting.Family.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.Family.Ranges(i).Length))
        Next

        offset = 0
        For i As Integer = 0 To TextFormatting.Foreground.Ranges.Count - 1
            Foreground.InsertRange(CUInt(startIndex + offset), TextFormatting.Foreground.Ranges(i).Length, TextFormatting.Foreground.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.Foreground.Ranges(i).Length))
        Next

        offset = 0
        For i As Integer = 0 To TextFormatting.Size.Ranges.Count - 1
            Size.InsertRange(CUInt(startIndex + offset), TextFormatting.Size.Ranges(i).Length, TextFormatting.Size.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.Size.Ranges(i).Length))
        Next

        offset = 0
        For i As Integer = 0 To TextFormatting.UnderLine.Ranges.Count - 1
            UnderLine.InsertRange(CUInt(startIndex + offset), TextFormatting.UnderLine.Ranges(i).Length, TextFormatting.UnderLine.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.UnderLine.Ranges(i).Length))
        Next

        offset = 0
        For i As Integer = 0 To TextFormatting.Bold.Ranges.Count - 1
            Bold.InsertRange(CUInt(startIndex + offset), TextFormatting.Bold.Ranges(i).Length, TextFormatting.Bold.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.Bold.Ranges(i).Length))
        Next

        offset = 0
        For i As Integer = 0 To TextFormatting.Italic.Ranges.Count - 1
            Italic.InsertRange(CUInt(startIndex + offset), TextFormatting.Italic.Ranges(i).Length, TextFormatting.Italic.Ranges(i).Value)
            offset = CInt(offset + CLng(TextFormatting.Italic.Ranges(i).Length))
        Next

        ' The start format is read only after all six attributes hold the inserted runs, so it
        ' reflects the finished content at index 0.
        If startIndex = 0 Then SetStartFromat(GetFormatting(0))

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Removes the same span from all six collections so their lengths stay matched. If text
    ''' remains, the start format follows the new first character; if nothing remains, it is left as
    ''' it was, so GetLineStartFormat still returns the format the text last started with.
    ''' </summary>
    Public Sub Remove(ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)

        Me.Family.RemoveRange(startIndex, CUInt(length))
        Me.Foreground.RemoveRange(startIndex, CUInt(length))
        Me.Size.RemoveRange(startIndex, CUInt(length))
        Me.Bold.RemoveRange(startIndex, CUInt(length))
        Me.Italic.RemoveRange(startIndex, CUInt(length))
        Me.UnderLine.RemoveRange(startIndex, CUInt(length))

        If Me.Count > 0 Then SetStartFromat(GetFormatting(0))

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Removes the span and reopens the same number of characters with the format of the character
    ''' before startIndex, so the whole span takes on the preceding format; both inner steps are
    ''' silent and Changed fires once at the end.
    ''' </summary>
    Public Sub Replace(ByVal startIndex As Integer, ByVal length As Integer, raiseChanged As Boolean)
        Remove(startIndex, length, False)
        Insert(startIndex, length, False)
        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Same as the other Replace, but the reopened span takes the given format instead of the
    ''' preceding character's.
    ''' </summary>
    Public Sub Replace(ByVal startIndex As Integer, ByVal length As Integer, ByVal format As CharFormat, raiseChanged As Boolean)
        Remove(startIndex, length, False)
        Insert(format, startIndex, length, False)
        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' The overload without an argument always raises Changed; neither Clear overload resets the
    ''' start format.
    ''' </summary>
    Public Sub Clear()
        Clear(True)
    End Sub

    Public Sub Clear(ByVal raiseChanged As Boolean)
        Me.Family.Clear()
        Me.Foreground.Clear()
        Me.Size.Clear()
        Me.Bold.Clear()
        Me.Italic.Clear()
        Me.UnderLine.Clear()

        If raiseChanged Then RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Text length is the total run length of Family; the other five collections are expected to
    ''' match it because insertions and removals change all six together.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return CInt(Family.GetLength)
        End Get
    End Property

    ''' <summary>
    ''' Scans each index and collects the spans whose Bold value differs from value as
    ''' FormatRangeData(start, index just past the span, value found). Example: value True with Bold
    ''' values T F F T F gives (1, 3, False) and (4, 5, False).
    ''' </summary>
    Public Function GetBoldNot(ByVal value As Boolean) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As Boolean
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.Bold.Count - 1
            If Bold(CUInt(i)) <> value Then
                If Not flag Then
                    valueNot = Bold(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If Bold(CUInt(i)) <> valueNot Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = Bold(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ' The first index back at value closes the open span, and that index becomes
                    ' its end.
                    ranges.Add(New FormatRangeData(startIndex, i, Not value))
                End If
            End If
        Next
        ' A span that is still open when the scan ends closes at Bold.Count.
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, Bold.Count, Not value))
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Same scan as GetBoldNot, applied to the italic values.
    ''' </summary>
    Public Function GetItalicNot(ByVal value As Boolean) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As Boolean
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.Italic.Count - 1
            If Italic(CUInt(i)) <> value Then
                If Not flag Then
                    valueNot = Italic(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If Italic(CUInt(i)) <> valueNot Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = Italic(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ranges.Add(New FormatRangeData(startIndex, i, Not value))
                End If
            End If
        Next
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, Italic.Count, Not value))
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Same scan as GetBoldNot, applied to the underline values.
    ''' </summary>
    Public Function GetUnderLineNot(ByVal value As Boolean) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As Boolean
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.UnderLine.Count - 1
            If UnderLine(CUInt(i)) <> value Then
                If Not flag Then
                    valueNot = UnderLine(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If UnderLine(CUInt(i)) <> valueNot Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = UnderLine(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ranges.Add(New FormatRangeData(startIndex, i, Not value))
                End If
            End If
        Next
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, UnderLine.Count, Not value))
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Unlike the Boolean scans, consecutive characters with different sizes that both differ from
    ''' value start separate spans. Example: value 20 with sizes 20, 24, 24, 30, 20 gives (1, 3, 24)
    ''' and (3, 4, 30).
    ''' </summary>
    Public Function GetSizeNot(ByVal value As Double) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As Double
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.Size.Count - 1
            If Size(CUInt(i)) <> value Then
                If Not flag Then
                    valueNot = Size(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If Size(CUInt(i)) <> valueNot Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = Size(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                End If
            End If
        Next
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, Size.Count, valueNot))
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Same scan as GetSizeNot for family names, compared with VB's string "&lt;&gt;", which treats
    ''' Nothing and "" as equal.
    ''' </summary>
    Public Function GetFamilyNot(ByVal value As String) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As String = ""
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.Family.Count - 1
            If Family(CUInt(i)) <> value Then
                If Not flag Then
                    valueNot = Family(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If Family(CUInt(i)) <> valueNot Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = Family(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                End If
            End If
        Next
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, Family.Count, valueNot))
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Same scan for brushes, compared through Utility.BrushEquals instead of "&lt;&gt;"; valueNot
    ''' starts as Nothing until the first differing brush is found.
    ''' </summary>
    Public Function GetForegroundNot(ByVal value As Brush) As List(Of FormatRangeData)
        Dim flag As Boolean
        Dim valueNot As Brush = Nothing
        Dim ranges As New List(Of FormatRangeData)
        Dim startIndex As Integer
        For i As Integer = 0 To Me.Foreground.Count - 1
            If Not Utility.BrushEquals(Foreground(CUInt(i)), value) Then
                If Not flag Then
                    valueNot = Foreground(CUInt(i))
                    flag = True
                    startIndex = i
                Else
                    If Not Utility.BrushEquals(Foreground(CUInt(i)), valueNot) Then
                        ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                        valueNot = Foreground(CUInt(i))
                        flag = True
                        startIndex = i
                    End If
                End If
            Else
                If flag Then
                    flag = False
                    ranges.Add(New FormatRangeData(startIndex, i, valueNot))
                End If
            End If
        Next
        If flag Then
            flag = False
            ranges.Add(New FormatRangeData(startIndex, Foreground.Count, valueNot))
        End If
        Return ranges
    End Function


    ''' <summary>
    ''' Builds a new instance, carries over the start format, and fills fresh collections with new
    ''' Range entries that copy each run's length and value. These collections get only a comparer
    ''' and no default value, unlike the ones the constructors make.
    ''' </summary>
    Public Function GetData() As TextFormatting
        Dim d As New TextFormatting
        d.SetStartFromat(Me.GetStartFormat)
        d.Family = New RangeCollection(Of String)(AddressOf Utility.StringCompare)
        If Me.Family IsNot Nothing AndAlso Me.Family.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.Family.Ranges.Count - 1
                d.Family.Ranges.Add(New Range(Of String)(CInt(Me.Family.Ranges(i).Length), Me.Family.Ranges(i).Value))
            Next
        End If
        d.Size = New RangeCollection(Of Double)(AddressOf Utility.DoubleCompare)
        If Me.Size IsNot Nothing AndAlso Me.Size.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.Size.Ranges.Count - 1
                d.Size.Ranges.Add(New Range(Of Double)(CInt(Me.Size.Ranges(i).Length), Me.Size.Ranges(i).Value))
            Next
        End If
        d.UnderLine = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If Me.UnderLine IsNot Nothing AndAlso Me.UnderLine.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.UnderLine.Ranges.Count - 1
                d.UnderLine.Ranges.Add(New Range(Of Boolean)(CInt(Me.UnderLine.Ranges(i).Length), Me.UnderLine.Ranges(i).Value))
            Next
        End If
        d.Italic = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If Me.Italic IsNot Nothing AndAlso Me.Italic.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.Italic.Ranges.Count - 1
                d.Italic.Ranges.Add(New Range(Of Boolean)(CInt(Me.Italic.Ranges(i).Length), Me.Italic.Ranges(i).Value))
            Next
        End If
        d.Bold = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If Me.Bold IsNot Nothing AndAlso Me.Bold.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.Bold.Ranges.Count - 1
                d.Bold.Ranges.Add(New Range(Of Boolean)(CInt(Me.Bold.Ranges(i).Length), Me.Bold.Ranges(i).Value))
            Next
        End If
        d.Foreground = New RangeCollection(Of Brush)(AddressOf Utility.BrushCompare)
        If Me.Foreground IsNot Nothing AndAlso Me.Foreground.Ranges IsNot Nothing Then
            For i As Integer = 0 To Me.Foreground.Ranges.Count - 1
                d.Foreground.Ranges.Add(New Range(Of Brush)(CInt(Me.Foreground.Ranges(i).Length), Me.Foreground.Ranges(i).Value))
            Next
        End If
        Return d
    End Function

    ''' <summary>
    ''' Replaces this instance's contents with data's and takes data's start format. Unlike GetData,
    ''' it appends data's own Range entries instead of building new ones, and it does not raise
    ''' Changed.
    ''' </summary>
    Public Sub SetData(ByVal data As TextFormatting)
        Me.Clear(False)
        Me.SetStartFromat(data.GetStartFormat)
        Family = New RangeCollection(Of String)(AddressOf Utility.StringCompare)
        If data IsNot Nothing AndAlso data.Family IsNot Nothing AndAlso data.Family.Ranges IsNot Nothing Then
            Family.Ranges.AddRange(data.Family.Ranges)
        End If
        Size = New RangeCollection(Of Double)(AddressOf Utility.DoubleCompare)
        If data IsNot Nothing AndAlso data.Size IsNot Nothing AndAlso data.Size.Ranges IsNot Nothing Then
            Size.Ranges.AddRange(data.Size.Ranges)
        End If
        UnderLine = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If data IsNot Nothing AndAlso data.UnderLine IsNot Nothing AndAlso data.UnderLine.Ranges IsNot Nothing Then
            UnderLine.Ranges.AddRange(data.UnderLine.Ranges)
        End If
        Italic = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If data IsNot Nothing AndAlso data.Italic IsNot Nothing AndAlso data.Italic.Ranges IsNot Nothing Then
            Italic.Ranges.AddRange(data.Italic.Ranges)
        End If
        Bold = New RangeCollection(Of Boolean)(AddressOf Utility.BoolCompare)
        If data IsNot Nothing AndAlso data.Bold IsNot Nothing AndAlso data.Bold.Ranges IsNot Nothing Then
            Bold.Ranges.AddRange(data.Bold.Ranges)
        End If
        Foreground = New RangeCollection(Of Brush)(AddressOf Utility.BrushCompare)
        If data IsNot Nothing AndAlso data.Foreground IsNot Nothing AndAlso data.Foreground.Ranges IsNot Nothing Then
            Foreground.Ranges.AddRange(data.Foreground.Ranges)
        End If
    End Sub

    ''' <summary>
    ''' Cloning is the same operation as GetData.
    ''' </summary>
    Public Function Clone() As TextFormatting
        Return GetData()
    End Function

End Class
End Namespace
