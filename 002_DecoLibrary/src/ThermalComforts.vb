''' <summary>
''' Thermal comfort can be either neutral-warm or cold
''' </summary>
Public Enum ThermalComforts
    ''' <summary>
    ''' Neutral_Warm is 0, the default for an unset field of this type.
    ''' </summary>
    Neutral_Warm
    Cold
End Enum
