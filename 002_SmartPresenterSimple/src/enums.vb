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
''' <summary>
''' The ratio-aware preset shapes, numbered as ShapeManager.GetSpecialShape maps them.
''' </summary>
Public Enum ShapeEitherFrame
    frame = 1
    frameonscreen
    sentence
    sentenceonscreen
    title
    titleonscreen
    subtitle
End Enum
Public Enum SpeicalShapes
    None
End Enum
''' <summary>
''' Why a renderer moves to a frame; the value is the renderer's animation mode.
''' </summary>
Public Enum GoToFrameSource
    ClickBack
End Enum
