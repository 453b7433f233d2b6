' Implements the communication hub over a serial port, passing each call straight to the port. The
' port is set to 9600 baud with 50 ms timeouts and DTR and RTS raised, but opens only when Open is
' called. Close also disposes the port, so reopening needs a new SerialHub.
Imports System.IO.Ports

Namespace SensorsLibrary
Friend Class SerialHub : Implements ICommunicationHub

    Private device As SerialPort

    Public Sub New(portname As String)
        device = New SerialPort
        device.PortName = portname
        device.BaudRate = 9600
        ' With these timeouts, a read that gets no data within 50 ms throws TimeoutException.
        device.ReadTimeout = 50
        device.WriteTimeout = 50
        device.DtrEnable = True
        device.RtsEnable = True
    End Sub

    Public Sub Open() Implements ICommunicationHub.Open
        device.Open()
    End Sub

    Public Sub Close() Implements ICommunicationHub.Close
        device.Close()
        device.Dispose()
    End Sub

    Public Sub Discard() Implements ICommunicationHub.Discard
        device.DiscardInBuffer()
        device.DiscardOutBuffer()
    End Sub

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer) Implements ICommunicationHub.Write
        device.Write(buffer, offset, count)
    End Sub

    Public Function ReadByte() As Integer Implements ICommunicationHub.ReadByte
        Return device.ReadByte
    End Function

    Public Function ReadLine() As String Implements ICommunicationHub.ReadLine
        Return device.ReadLine()
    End Function

    Public Function ReadTo(value As String) As String Implements ICommunicationHub.ReadTo
        Return device.ReadTo(value)
    End Function

    Public Function ReadToEnd() As String Implements ICommunicationHub.ReadToEnd
        ' ReadExisting returns whatever is buffered now without waiting for more data.
        Return device.ReadExisting
    End Function

    Public ReadOnly Property Available As Boolean Implements ICommunicationHub.Available
        Get
            ' True as soon as at least one received byte waits in the input buffer.
            Return device.BytesToRead > 0
        End Get
    End Property

    Public Property BaudRate As Integer Implements ICommunicationHub.BaudRate
        Get
            Return device.BaudRate
        End Get
        Set(value As Integer)
            device.BaudRate = value
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean Implements ICommunicationHub.IsOpen
        Get
            Return device.IsOpen
        End Get
    End Property

    Public Property ReadTimeout As Integer Implements ICommunicationHub.ReadTimeout
        Get
            Return device.ReadTimeout
        End Get
        Set(value As Integer)
            ' An Integer compared to Nothing means zero, so setting 0 restores the 50 ms default
            ' instead of meaning no wait.
            device.ReadTimeout = If(value = Nothing, 50, value)
        End Set
    End Property

    Public Property WriteTimeout As Integer Implements ICommunicationHub.WriteTimeout
        Get
            Return device.WriteTimeout
        End Get
        Set(value As Integer)
            device.WriteTimeout = If(value = Nothing, 50, value)
        End Set
    End Property
End Class
End Namespace
