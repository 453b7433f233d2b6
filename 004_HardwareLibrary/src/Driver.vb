''' <summary>
''' Pairs a hardware ID with a driver's date, description, maker, name, path and version as text and
''' number.
''' </summary>
Public Structure Driver
    Public HardwareId As String
    Public DriverDate As String
    Public DriverDesc As String
    Public DriverMfg As String
    Public DriverName As String
    Public DriverPath As String
    Public DriverVerStr As String
    Public DriverVerVal As ULong
End Structure
