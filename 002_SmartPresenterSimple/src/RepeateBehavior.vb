''' <summary>
''' Repeat setting for an animation: either forever or a positive count. The private Boolean
''' constructor always produces a forever instance, and the public Integer constructor rejects 0 or
''' less. Forever and FromNumber build a new instance on every access, so compare with = rather than
''' Is. Equality treats two Nothing values as equal and any two forever instances as equal, and
''' otherwise compares counts; for example, FromNumber(3) = New RepeateBehavior(3) is True. Reading
''' Count on a forever instance throws, which the operators avoid by checking IsForever first.
''' </summary>
Public Class RepeateBehavior
    Private _Forever As Boolean = False
    Public Function Clone() As RepeateBehavior
        If Me.IsForever() Then Return RepeateBehavior.Forever Else Return New RepeateBehavior(_Count)
    End Function
    Public Function IsForever() As Boolean
        Return Me._Forever
    End Function
    Public Shared ReadOnly Property Forever As RepeateBehavior
        Get
            Dim Result As New RepeateBehavior(True)
            Return Result
        End Get
    End Property
    Public Shared ReadOnly Property FromNumber(ByVal Num As Integer) As RepeateBehavior
        Get
            Dim Result As New RepeateBehavior(Num)
            Return Result
        End Get
    End Property
    Private Sub New(ByVal Forever As Boolean)
        Me._Forever = True
        Me._Count = 0
    End Sub
    Public Sub New(ByVal Count_ As Integer)
        If Count_ <= 0 Then Throw New Exception("Value Cannot be 0 or less.")
        Me._Count = Count_
    End Sub
    Private _Count As Integer

    Public Shared Operator =(ByVal X As RepeateBehavior, ByVal Y As RepeateBehavior) As Boolean
        If X Is Nothing And Y Is Nothing Then Return True
        If X Is Nothing Then Return False
        If Y Is Nothing Then Return False
        If X.IsForever And Y.IsForever Then Return True
        If X.IsForever Then Return False
        If Y.IsForever Then Return False
        If X.Count <> Y.Count Then Return False
        Return True
    End Operator

    Public Shared Operator <>(ByVal X As RepeateBehavior, ByVal Y As RepeateBehavior) As Boolean
        If (X Is Nothing And Y Is Nothing) Then Return False
        If X Is Nothing Then Return True
        If Y Is Nothing Then Return True
        If X.IsForever And Y.IsForever Then Return False
        If X.IsForever Then Return True
        If Y.IsForever Then Return True
        If X.Count <> Y.Count Then Return True
        Return False
    End Operator

    Public ReadOnly Property Count() As Integer
        Get
            If Me._Forever Then Throw New Exception("Forever RepeateBehavior cannot have count for repeate.") Else Return Me._Count
        End Get
    End Property
End Class
