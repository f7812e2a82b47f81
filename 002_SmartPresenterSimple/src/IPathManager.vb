Imports System.Windows

Public Interface IPathManager

    ''' <summary>
    ''' Skipped ends editing without passing nodes, unlike Complete, which receives a node list.
    ''' </summary>
    Sub Skipped()
    ''' <summary>
    ''' Called when the editing of the PathWasComplete
    ''' </summary>
    ''' <remarks></remarks>
    Sub Complete(oldData As List(Of PathNode))

    Function CanClosePath() As Boolean

End Interface
