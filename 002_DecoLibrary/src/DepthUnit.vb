''' <summary>
''' Units in which a table family's depths can be expressed.
''' </summary>
Public Enum DepthUnit
    FSW
    FFW
    MSW
    MFW
    M
    Ft
End Enum
