''' <summary>
''' Inside this namespace the bare name SerialPort means this structure, not
''' System.IO.Ports.SerialPort.
''' </summary>
Public Structure SerialPort
    Public HardwareId As String
    Public ComPort As String
End Structure
