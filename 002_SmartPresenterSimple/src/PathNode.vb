''' <summary>
''' Holds one node of a path as an anchor Point, the PrePoint and PostPoint around it, and a
''' NodeType. Each Set function copies the structure, changes one field of the copy and returns it,
''' so calls can be chained and the caller's own value stays unchanged.
''' </summary>
Public Structure PathNode
    Public Point As System.Windows.Point
    Public PrePoint As System.Windows.Point
    Public PostPoint As System.Windows.Point
    Public NodeType As PathNodeType
    ''' <summary>
    ''' NodeType is not assigned here, so it keeps the enum's default value.
    ''' </summary>
    Public Sub New(ByVal pt As System.Windows.Point, ByVal prePt As System.Windows.Point, ByVal postPt As System.Windows.Point)
        Me.Point = pt
        Me.PrePoint = prePt
        Me.PostPoint = postPt
    End Sub
    Public Sub New(ByVal pt As System.Windows.Point, ByVal prePt As System.Windows.Point, ByVal postPt As System.Windows.Point, ByVal nodeKind As PathNodeType)
        Me.Point = pt : Me.PrePoint = prePt : Me.PostPoint = postPt : Me.NodeType = nodeKind
    End Sub

    Public Function SetPrePoint(ByVal pt As System.Windows.Point) As PathNode
        ' Assigning Me copies this value-type structure, so the caller must keep the returned
        ' node.
        Dim node As PathNode = Me
        node.PrePoint = pt
        Return node
    End Function

    Public Function SetPostPoint(ByVal pt As System.Windows.Point) As PathNode
        Dim node As PathNode = Me
        node.PostPoint = pt
        Return node
    End Function

    Public Function SetPoint(ByVal pt As System.Windows.Point) As PathNode
        Dim node As PathNode = Me
        node.Point = pt
        Return node
    End Function
    Public Function SetNodeType(ByVal type As PathNodeType) As PathNode
        Dim node As PathNode = Me
        node.NodeType = type
        Return node
    End Function
End Structure
