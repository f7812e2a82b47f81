' A path shape made of PathNodes plus a closed flag, with helpers that give the point an end arrow
' attaches to and the path's points as computed by ShapeManager.
Imports System.Windows

Public Structure ShapeData
    Public PathNodes As List(Of PathNode)
    Public IsClosed As Boolean
    Public Sub New(isClosed As Boolean)
        Me.IsClosed = isClosed
    End Sub

    Public Function GetEndArrowPoint() As Point
        ' With no node list, the origin is returned.
        If PathNodes Is Nothing Then
            Return New Point()
        End If
        Dim node As PathNode = PathNodes(PathNodes.Count - 1)
        ' A trailing break point has no usable position of its own, so the node before it supplies
        ' its PostPoint; a single break point falls back to its own PrePoint.
        If node.NodeType = PathNodeType.BreakPoint Then
            If PathNodes.Count > 1 Then
                Dim node2 As PathNode = PathNodes(PathNodes.Count - 2)
                Return node2.PostPoint
            Else
                Dim node2 As PathNode = PathNodes(PathNodes.Count - 1)
                Return node2.PrePoint
            End If
        Else
            Dim node2 As PathNode = PathNodes(PathNodes.Count - 1)
            Return node2.PrePoint
        End If
    End Function

    Public Function GetPoints() As List(Of Point)
        Return ShapeManager.GetPoints(PathNodes)
    End Function
End Structure

    Public Class Customshape

    End Class
