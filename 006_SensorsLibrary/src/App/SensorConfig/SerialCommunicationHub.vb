' Wraps a System.IO.Ports serial port in the library's communication-hub interface, so sensor code
' can talk to a device over a COM port with the same calls it uses for a network link. The
' constructor fixes the line settings, Open must come before any read or write, and Close both
' closes and disposes the port. Reads wait for data up to the read timeout, after which the port
' raises a TimeoutException.
Imports System.IO.Ports

Namespace App.SensorConfig
	Friend Class SerialCommunicationHub
		Implements SensorsLibrary.ICommunicationHub

#Region "Fields"

		''' <summary>
		''' Created once in the constructor and never replaced; every member forwards to it.
		''' </summary>
		Private ReadOnly _serialPort As SerialPort

#End Region

#Region "Constructor"

		Public Sub New(ByVal portName As String)
			_serialPort = New SerialPort
			_serialPort.PortName = portName
			' The port starts at 9600 baud with 50 ms read and write timeouts, which BaudRate and
			' the timeout properties can change later.
			_serialPort.BaudRate = 9600

			_serialPort.ReadTimeout = 50
            _serialPort.WriteTimeout = 50

            ' Both DTR and RTS are asserted while the port is open.
            _serialPort.DtrEnable = True
            _serialPort.RtsEnable = True
        End Sub

#End Region

#Region "Methods"

        Public Sub Open() Implements SensorsLibrary.ICommunicationHub.Open
            _serialPort.Open()
        End Sub

        Public Sub Close() Implements SensorsLibrary.ICommunicationHub.Close
            _serialPort.Close()
            ' After Dispose this instance cannot be opened again, so a later session needs a new
            ' hub.
            _serialPort.Dispose()
        End Sub

        Public Sub Discard() Implements SensorsLibrary.ICommunicationHub.Discard
            ' Drops received bytes and bytes still waiting to be sent, so the next read sees only
            ' new replies.
            _serialPort.DiscardInBuffer()
            _serialPort.DiscardOutBuffer()
        End Sub

        Public Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) Implements SensorsLibrary.ICommunicationHub.Write
            _serialPort.Write(buffer, offset, count)
        End Sub

        Public Function ReadByte() As Integer Implements SensorsLibrary.ICommunicationHub.ReadByte
            Return _serialPort.ReadByte
        End Function

        Public Function ReadLine() As String Implements SensorsLibrary.ICommunicationHub.ReadLine
            Return _serialPort.ReadLine
        End Function

        Public Function ReadTo(ByVal value As String) As String Implements SensorsLibrary.ICommunicationHub.ReadTo
            Return _serialPort.ReadTo(value)
        End Function

        Public Function ReadToEnd() As String Implements SensorsLibrary.ICommunicationHub.ReadToEnd
            ' Returns only what is already buffered and does not wait.
            Return _serialPort.ReadExisting
        End Function

#End Region

#Region "Properties"

        Public ReadOnly Property Available As Boolean Implements SensorsLibrary.ICommunicationHub.Available
            Get
                Return _serialPort.BytesToRead > 0
            End Get
        End Property

        Public Property BaudRate As Integer Implements SensorsLibrary.ICommunicationHub.BaudRate
            Get
                Return _serialPort.BaudRate
            End Get
            Set(ByVal value As Integer)
                _serialPort.BaudRate = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean Implements SensorsLibrary.ICommunicationHub.IsOpen
            Get
                Return _serialPort.IsOpen
            End Get
        End Property

        Public Property ReadTimeout As Integer Implements SensorsLibrary.ICommunicationHub.ReadTimeout
            Get
                Return _serialPort.ReadTimeout
            End Get
            Set(ByVal value As Integer)
                ' A zero timeout becomes the 50 ms default, so the port is never given a zero
                ' wait; any other value passes through unchanged.
                _serialPort.ReadTimeout = If(value = 0, 50, value)
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements SensorsLibrary.ICommunicationHub.WriteTimeout
            Get
                Return _serialPort.WriteTimeout
            End Get
            Set(ByVal value As Integer)
                _serialPort.WriteTimeout = If(value = 0, 50, value)
            End Set
        End Property

#End Region

    End Class

End Namespace
