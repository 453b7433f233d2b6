' Declares the parsed NMEA data groups, such as position, precision, satellites and time, that a
' positioning sensor exposes read-only alongside the sensor members it inherits.
Imports NmeaParser
Namespace SensorsLibrary
Friend Interface IPositioningDevice : Inherits ISensor

    ReadOnly Property FixedData As NmeaFixedData
    ReadOnly Property Position As NmeaPosition
    ReadOnly Property Precision As NmeaPrecision
    ReadOnly Property Satellites As NmeaSatellites
    ReadOnly Property SpecificData As NmeaSpecificData
    ReadOnly Property SpeedDirection As NmeaSpeedDirection
    ReadOnly Property TimeDate As NmeaTimeDate

End Interface
End Namespace
