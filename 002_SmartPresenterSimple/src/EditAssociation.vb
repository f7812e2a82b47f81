' Declares a read-only Association property that returns a WPF FrameworkElement.
Imports System.Windows

Public Interface EditAssociation
    ReadOnly Property Association As FrameworkElement
End Interface
