''' <summary>
''' Battery states where Unknown is the default zero and Critical through Full rise in value.
''' </summary>
Public Enum BatteryLevel
    Unknown
    Charging
    Critical
    Low
    Medium
    High
    Full
End Enum
