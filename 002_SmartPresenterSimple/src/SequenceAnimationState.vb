' Tracks a sequence animation through the before-run, running and completed stages.
Imports System.Windows.Media, System.Windows,System.IO
Imports sp.SmartSerialization
Public Enum SequenceAnimationState
    PreRunning
    Running
    Completed
End Enum
