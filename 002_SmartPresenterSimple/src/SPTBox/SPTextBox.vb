' Value types that describe a document's content and its editing state. DocumentData holds the
' width and the lines as LineData, and each LineData pairs text with its TextFormatting and
' LineProperties; RenderDocument produces and consumes these in GetData and SetData. CharFormat
' and FormatRangeData describe character styling and ranges of a value. Caret records a caret's
' index, side and line, and CaretPosition turns its rectangle into the x coordinate and endpoints
' where it is drawn.
Imports System.Windows
Imports System.Windows.Media
Imports SmartPresenterSimple.SPTBox

Namespace SPTBox

    Public Structure DocumentData

        Dim Width As Double

        Dim Lines As Generic.List(Of LineData)

        Public Sub New(ByVal Width As Double, ByVal Lines As Generic.List(Of LineData))
            Me.Width = Width
            Me.Lines = Lines
        End Sub

    End Structure

    Public Structure LineData

        Dim Properties As LineProperties

        Dim Format As TextFormatting

        Dim Text As String

        Public Sub New(ByVal text As String, ByVal format As TextFormatting, ByVal properties As LineProperties)
            Me.Text = text
            Me.Format = format
            Me.Properties = properties
        End Sub

    End Structure

    Public Structure FormatRangeData

        Dim StartIndex As Integer

        Dim EndIndex As Integer

        Dim Value As Object

        Public Sub New(ByVal startIndex As Integer, ByVal endIndex As Integer, ByVal value As Object)
            Me.StartIndex = startIndex
            Me.EndIndex = endIndex
            Me.Value = value
        End Sub

    End Structure

    Public Structure CharFormat

        Dim Family As String

        Dim Foreground As Brush

        Dim Size As Double

        Dim Bold As Boolean

        Dim Italic As Boolean

        Dim Underline As Boolean

        Public Sub New(ByVal family As String, ByVal foreground As Brush, ByVal size As Double, ByVal bold As Boolean, ByVal italic As Boolean, ByVal underLine As Boolean)
            Me.Family = family
            Me.Foreground = foreground
            Me.Size = size
            Me.Bold = bold
            Me.Italic = italic
            Me.Underline = underLine
        End Sub

        ''' <summary>
        ''' Brushes are compared by reference, so two separate brush objects of the same colour
        ''' count as different formats.
        ''' </summary>
        Public Shared Operator =(ByVal o1 As CharFormat, ByVal o2 As CharFormat) As Boolean
            If o1.Family <> o2.Family Then Return False
            If o1.Foreground IsNot o2.Foreground Then Return False
            If o1.Size <> o2.Size Then Return False
            If o1.Bold <> o2.Bold Then Return False
            If o1.Italic <> o2.Italic Then Return False
            If o1.Underline <> o2.Underline Then Return False
            Return True
        End Operator

        Public Shared Operator <>(ByVal o1 As CharFormat, ByVal o2 As CharFormat) As Boolean
            Return Not (o1 = o2)
        End Operator

    End Structure

    Public Structure LineProperties

        Dim Indent As Integer

        Dim IsListItem As Boolean

        Dim IsRightToLeft As Boolean

        Dim Alignment As TextAlignment

        Public Sub New(ByVal indent As Integer, ByVal isListItem As Boolean, ByVal isRightToLeft As Boolean, ByVal alignment As TextAlignment)
            Me.Indent = indent
            Me.IsListItem = isListItem
            Me.IsRightToLeft = isRightToLeft
            Me.Alignment = alignment
        End Sub

        ''' <summary>
        ''' Each Change method leaves this value unchanged and returns a copy with just one field
        ''' replaced, so callers must use the returned value.
        ''' </summary>
        Public Function ChangeIndent(ByVal indent As Integer) As LineProperties
            Return New LineProperties(indent, IsListItem, IsRightToLeft, Alignment)
        End Function

        Public Function ChangeIsListItem(ByVal isListItem As Boolean) As LineProperties
            Return New LineProperties(Indent, isListItem, IsRightToLeft, Alignment)
        End Function

        Public Function ChangeIsRightToLeft(ByVal isRightToLeft As Boolean) As LineProperties
            Return New LineProperties(Indent, IsListItem, isRightToLeft, Alignment)
        End Function

        Public Function ChangeAlignment(ByVal alignment As TextAlignment) As LineProperties
            Return New LineProperties(Indent, IsListItem, IsRightToLeft, alignment)
        End Function

        Public Function Clone() As LineProperties
            Return New LineProperties(Indent, IsListItem, IsRightToLeft, Alignment)
        End Function

    End Structure

    Public Structure Caret

        ''' <summary>
        ''' A default Caret has IsSet False, and only the constructor sets it to True, which lets
        ''' callers tell an unset caret from a real one at index 0.
        ''' </summary>
        Public ReadOnly IsSet As Boolean

        Dim CharacterIndex As Integer

        Dim CaretRightToLeft As Boolean

        Dim IsCaretBefore As Boolean

        Dim Position As CaretPosition

        Dim Line As TextLine

        Public Sub New(ByVal characterIndex As Integer, ByVal caretRightToLeft As Boolean, ByVal isCaretBefore As Boolean, ByVal position As CaretPosition, ByVal line As TextLine)
            Me.IsSet = True
            Me.CharacterIndex = characterIndex
            Me.CaretRightToLeft = caretRightToLeft
            Me.IsCaretBefore = isCaretBefore
            Me.Position = position
            Me.Line = line
        End Sub

        ''' <summary>
        ''' Equality looks only at the line (by reference), the character index and the before/after
        ''' side; the direction flag and the drawn position are ignored.
        ''' </summary>
        Public Shared Operator =(ByVal c1 As Caret, ByVal c2 As Caret) As Boolean
            Return c1.Line Is c2.Line AndAlso c1.CharacterIndex = c2.CharacterIndex AndAlso c1.IsCaretBefore = c2.IsCaretBefore
        End Operator

        Public Shared Operator <>(ByVal c1 As Caret, ByVal c2 As Caret) As Boolean
            Return Not (c1 = c2)
        End Operator

    End Structure

    Public Structure CaretPosition

        Dim Rect As Rect

        ''' <summary>
        ''' IsRight picks which vertical edge of Rect is the caret: for Rect(10,5,4,20) with IsRight
        ''' set, GetX gives 14, the upper point is (14,5) and the lower point is (14,25); otherwise
        ''' x is 10.
        ''' </summary>
        Dim IsRight As Boolean

        Public Sub New(ByVal rect As Rect, ByVal isRight As Boolean)
            Me.Rect = rect
            Me.IsRight = isRight
        End Sub

        Public Function GetUpperPoint() As Windows.Point
            If IsRight Then Return Rect.TopRight
            Return Rect.TopLeft
        End Function

        Public Function GetLowerPoint() As Windows.Point
            If IsRight Then Return Rect.BottomRight
            Return Rect.BottomLeft
        End Function

        Public Function GetHeight() As Double
            Return Rect.Height
        End Function

        Public Function GetX() As Double
            If IsRight Then Return Rect.Right
            Return Rect.Left
        End Function

    End Structure

End Namespace
