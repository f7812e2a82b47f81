Imports System.Windows
Public Enum StartITemType
    File
    Template
End Enum
''' <summary>
''' An unset LoadState is NotLoaded and an unset SelectedBrushType is None, both being zero.
''' </summary>
Public Enum LoadState
    NotLoaded
    Loaded
    Failed
    Unloaded
    Loading
End Enum
Public Enum SelectedBrushType
    None
    Solid
    Linear
    Radial
    Image
End Enum
Public Enum SelectionDirection
    First
    Last
End Enum
