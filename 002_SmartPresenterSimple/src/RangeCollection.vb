''' <summary>
''' Stores a sequence of values as consecutive runs, each a Range with a Length and a Value, held in
''' one list so that a run's start offset is the sum of the lengths before it. Every lookup walks
''' the list from the front, adding lengths until it reaches the wanted offset. GetRangeIndexOffset
''' is the shared locator that InsertRange, RemoveRange and GetRanges build on. Inserts split a run
''' when they land inside it, and removals trim or split the runs at both ends. When a Comparer is
''' given, neighbouring runs it reports equal are joined, and SetRange is a removal followed by an
''' insert at the same offset.
''' </summary>
Public Class RangeCollection(Of TValue)
    ''' <summary>
    ''' Decides whether two values count as the same, which is what lets adjacent runs be joined
    ''' into one.
    ''' </summary>
    Public Delegate Function Equal(ByVal v1 As TValue, ByVal v2 As TValue) As Boolean
    ''' <summary>
    ''' Returned by ValueAt only while the collection holds no runs.
    ''' </summary>
    Public Property DefaultValue As TValue
        Get
            Return _DefaultValue
        End Get
        Set(ByVal value As TValue)
            _DefaultValue = value
        End Set
    End Property
    Public ReadOnly Property Ranges() As List(Of Range(Of TValue))
        Get
            Return _Ranges
        End Get
    End Property
    Public _DefaultValue As TValue
    Friend ReadOnly _Ranges As New List(Of Range(Of TValue))
    ''' <summary>
    ''' May be Nothing; then InsertRange never merges and RemoveRange never joins runs.
    ''' </summary>
    Friend ReadOnly Comparer As Equal
    Public Sub New(ByVal comparer As Equal)
        Me.Comparer = comparer
    End Sub
    Public Sub New(ByVal defaultValue As TValue, ByVal comparer As Equal)
        Me.New(comparer)
        Me._DefaultValue = defaultValue
    End Sub
    Public Function GetRangeOffset(ByVal index As UInteger) As UInteger
        ' Count - 1 is an Integer, so with no runs the bound is -1 and every index throws.
        If index > _Ranges.Count - 1 Then Throw New ArgumentOutOfRangeException("index is outside bounds of the array")
        Dim offset As UInteger = 0
        ' Sums the lengths of the runs before index, so index 0 gives 0; with lengths 3, 4, 5,
        ' index 2 gives 7.
        For i As Integer = 0 To CInt(Fix(index - 1))
            offset += _Ranges(i).Length
        Next
        Return offset
    End Function
    Public Function GetOffsets() As UInteger()
        Dim offsets(_Ranges.Count) As UInteger
            Dim offset As UInteger = 0
            ' Each slot receives the start offset of the run at the same position.
            For i As Integer = 0 To _Ranges.Count - 1
                offsets(i) = offset
                offset += _Ranges(i).Length
            Next
            Return offsets
    End Function
    Public Function GetLength() As UInteger
        Dim length As UInteger = 0
        For i As Integer = 0 To _Ranges.Count - 1
            length += _Ranges(i).Length
        Next
        Return length
    End Function
    Public Function GetRangeIndexAtIndex(ByVal index As UInteger) As UInteger
        Dim offset As UInteger = 0
        For i As UInteger = 0 To _Ranges.Count - 1
            ' Returns the first run whose end lies past index; an index at or beyond the total
            ' length falls through to the last run.
            If offset + _Ranges(CInt(Fix(i))).Length > index Then Return i
            offset += _Ranges(CInt(Fix(i))).Length
        Next
        Return _Ranges.Count - 1
    End Function
    ''' <summary>
    ''' With lengths 3, 4, 5, offset 5 gives index 1 and start 3, and offset 20 gives the last run,
    ''' index 2 with start 7; with no runs both results are 0.
    ''' </summary>
    Public Sub GetRangeIndexOffset(ByVal offset As Integer, ByRef RetOffset As Integer, ByRef RetIndex As Integer)
        If offset < 0 Then
            offset = 0
        End If
        Dim position As UInteger = 0
        For i As Integer = 0 To _Ranges.Count - 1
            If position + _Ranges(i).Length > offset Then
                RetOffset = CInt(Fix(position))
                RetIndex = i
                Return
            End If
            position += _Ranges(i).Length
        Next
        If _Ranges.Count > 0 Then
            position -= _Ranges(_Ranges.Count - 1).Length
        End If
        RetOffset = CInt(Fix(position))
        RetIndex = If(_Ranges.Count > 0, _Ranges.Count - 1, 0)
    End Sub
    ''' <summary>
    ''' Cuts one run into two with the same value, the first offset long; length 7 split at 2 gives
    ''' 2 and 5. An offset of 0 or at least the run's length changes nothing and returns False.
    ''' </summary>
    Friend Function SplitRangeAt(ByVal rangeIndex As UInteger, ByVal offset As UInteger) As Boolean
        If offset = 0 Or offset >= _Ranges(CInt(Fix(rangeIndex))).Length Then
            Return False
        End If
        Dim back As UInteger = _Ranges(CInt(Fix(rangeIndex))).Length
        _Ranges(CInt(Fix(rangeIndex))).Length = offset
        _Ranges.Insert(CInt(Fix(rangeIndex + 1)), New Range(Of TValue)(CInt(Fix(back - offset)), _Ranges(CInt(Fix(rangeIndex))).Value))
        Return True
    End Function
    Public Sub InsertRange(ByVal offset As UInteger, ByVal length As UInteger, ByVal value As TValue)
        If length = 0 Then
            Return
        End If
            InsertRange(CInt(Fix(offset)), New Range(Of TValue)(CInt(Fix(length)), value))
    End Sub
    Public Sub InsertRange(ByVal offset As Integer, ByVal range As Range(Of TValue))
        Dim _from As Integer
        If range.Length = 0 Then
            Return
        End If
        Dim _toIndex, _fromOffset As Integer
        Dim MergeFirst, MergeSecond As Boolean
        GetRangeIndexOffset(offset, _fromOffset, _from)
        ' An offset on a run boundary inserts before that run; otherwise the run is split so the
        ' new range goes between its halves. At or past the end the split is refused and _toIndex
        ' becomes one past the last run, so lengths 3, 4 with offset 7 append the range at index
        ' 2.
        If offset - _fromOffset = 0 Then
            _toIndex = _from
        Else
            SplitRangeAt(CUInt(_from), CUInt(offset - _fromOffset))
            _toIndex = _from + 1
        End If
        If Comparer IsNot Nothing Then
            ' Each merge check needs that neighbour to exist: the run just before the insert
            ' point, or the run at it.
            MergeFirst = Not (_toIndex - 1 <= -1 OrElse _toIndex - 1 >= _Ranges.Count OrElse Not Comparer(range.Value, _Ranges(_toIndex - 1).Value)) = True
            MergeSecond = Not (_toIndex <= -1 OrElse _toIndex >= _Ranges.Count OrElse Not Comparer(range.Value, _Ranges(_toIndex).Value)) = True
            ' When both neighbours match, the right one is removed and its length plus the new
            ' length go to the left one, so three runs become one.
            If MergeFirst And MergeSecond Then
                Dim x1 As Integer = CInt(Fix(_Ranges(_toIndex).Length))
                _Ranges.RemoveAt(_toIndex)
                _toIndex -= 1
                _Ranges(_toIndex).Length += CUInt(Fix(range.Length + x1))
            ElseIf MergeFirst Then
                _toIndex -= 1
                _Ranges(_toIndex).Length += CUInt(Fix(range.Length))
            ElseIf MergeSecond Then
                _Ranges(_toIndex).Length += CUInt(Fix(range.Length))
            Else
                _Ranges.Insert(_toIndex, range)
            End If
        Else
            _Ranges.Insert(_toIndex, range)
        End If
    End Sub
    Public Sub RemoveRange(ByVal offset As Integer, ByVal length As UInteger)
        If length <= 0 Then
            Return
        End If
        ' A negative offset cuts the part before 0 off the length.
        If offset < 0 Then
            length = CUInt(length + offset)
            offset = 0
        End If
        Dim _fromOffset, _from As Integer
        Dim x As Range(Of TValue)
        GetRangeIndexOffset(offset, _fromOffset, _from)
        ' When the removed span ends inside its first run, that run is only shortened and dropped
        ' at zero; _from then steps back so the join check compares the run before with whatever
        ' now follows.
        If _from < _Ranges.Count AndAlso _
          _fromOffset + _Ranges(_from).Length >= offset + length Then
            x = _Ranges(_from)
            x.Length -= length
            If _Ranges(_from).Length = 0 Then
                _Ranges.RemoveAt(_from)
            End If
            _from -= 1
        Else
            ' Otherwise a start inside a run splits it so the removed part begins its own run, and
            ' a start on a boundary deletes the whole first run.
            If _fromOffset < offset Then
                SplitRangeAt(CUInt(_from), CUInt(offset - _fromOffset))
            ElseIf _fromOffset = offset AndAlso _from < _Ranges.Count Then
                length -= _Ranges(_from).Length
                _Ranges.RemoveAt(_from)
                _from -= 1
            End If
            ' Whole runs are deleted while length remains; a last, partly covered run is split at
            ' the remaining length and its front removed. Running out of runs ends the loop.
            Do While length <> 0 AndAlso _from + 1 < _Ranges.Count
                If _Ranges(_from + 1).Length > length Then
                    SplitRangeAt(CUInt(_from + 1), length)
                    _Ranges.RemoveAt(_from + 1)
                    Exit Do
                End If
                length -= _Ranges(_from + 1).Length
                _Ranges.RemoveAt(_from + 1)
            Loop
        End If
        ' The runs on either side of the removed span are now neighbours and are joined when the
        ' Comparer finds their values equal.
        If _from > -1 AndAlso _from < _Ranges.Count Then
            ' merge later ranges
            If _from + 1 < _Ranges.Count Then
                If Comparer IsNot Nothing AndAlso Comparer(_Ranges(_from).Value, _Ranges(_from + 1).Value) Then
                    x = _Ranges(_from)
                    x.Length += _Ranges(_from + 1).Length
                    _Ranges.RemoveAt(_from + 1)
                End If
            End If
        End If
    End Sub
    Public Sub SetRange(ByVal offset As UInteger, ByVal length As UInteger, ByVal value As TValue)
        SetRange(CInt(Fix(offset)), New Range(Of TValue)(CInt(Fix(length)), value))
    End Sub
    ''' <summary>
    ''' Removing value.Length positions before inserting means existing positions are replaced
    ''' rather than shifted.
    ''' </summary>
    Public Sub SetRange(ByVal offset As Integer, ByVal value As Range(Of TValue))
        RemoveRange(offset, value.Length)
        InsertRange(offset, value)
    End Sub
    ''' <summary>
    ''' Copies positions startIndex up to startIndex + length into a new collection with the same
    ''' default and Comparer, with offsets rebased to 0.
    ''' </summary>
    Public Function GetRanges(ByVal startIndex As Integer, ByVal length As Integer) As RangeCollection(Of TValue)
        Dim collection As _
          New RangeCollection(Of TValue)(DefaultValue, Comparer)
        Dim endIndex As Integer = startIndex + length
        Dim i As Integer = startIndex
        Do While i < endIndex
            Dim baseOffset, index As Integer
            Dim c As Integer
            GetRangeIndexOffset(i, baseOffset, index)
            ' Each pass copies either the rest of the current run or only up to endIndex. With
            ' lengths 3, 4, 5 and GetRanges(2, 4), the passes copy 1 position of run 0 and 3 of
            ' run 1.
            If Ranges(index).Length + baseOffset >= endIndex Then
                collection.InsertRange(CUInt(Fix(i - startIndex)), CUInt(Fix(endIndex - i)), Ranges(index).Value)
                i += (endIndex - i)
            Else
                c = CInt(baseOffset + Ranges(index).Length - i)
                ' Past the last run the locator returns that run again and c is not positive, so
                ' copying stops before endIndex.
                If c <= 0 Then Exit Do
                collection.InsertRange(CUInt(Fix(i - startIndex)), CUInt(Fix(c)), Ranges(index).Value)
                i += c
            End If
        Loop
        Return collection
    End Function
    Default Public ReadOnly Property ValueAt(ByVal index As UInteger) As TValue
        Get
            If _Ranges.Count = 0 Then
                Return DefaultValue
            End If
            ' An index past the total length yields the last run's value, not DefaultValue.
            Return _Ranges(CInt(Fix(GetRangeIndexAtIndex(index)))).Value
        End Get
    End Property
    Public Sub Clear()
        ' Only the runs are dropped; DefaultValue is kept.
        _Ranges.Clear()
    End Sub
    ''' <summary>
    ''' Counts runs, not positions; GetLength sums positions.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _Ranges.Count
        End Get
    End Property
End Class
