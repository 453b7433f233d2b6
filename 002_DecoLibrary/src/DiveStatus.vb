''' <summary>
''' Stages of a dive, from depth-meter setup through completion to archiving.
''' </summary>
Public Enum DiveStatus
    ConfiguringDepthmeters
    ReadyToDive
    Descent
    BottomWork
    Ascent
    WaterDecompression
    SurfaceDecompression
    Completed
    Archived
End Enum
