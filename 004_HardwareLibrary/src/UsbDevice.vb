''' <summary>
''' Field-only record; every string field is Nothing until set.
''' </summary>
Public Structure UsbDevice
    Public HardwareId As String
    Public DriverDesc As String
    Public DriverGuid As String
    Public DriverInf As String
    Public DriverName As String
    Public DriverVersion As String
End Structure
