' Gives a TCP connection the same interface as the serial hub, so sensor code can reach a device
' by host and port. Open builds a fresh client, connects, and layers a synchronized stream and a
' StreamReader over the socket. Write goes to the stream, but every read goes through the reader,
' so text the reader has buffered is seen only by later reads. Each Open resets the timeouts to
' 300 ms.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text

Namespace App.SensorConfig
	Friend Class TcpCommunicationHub
		Implements SensorsLibrary.ICommunicationHub

#Region "Fields"

        ''' <summary>
        ''' The constructor's client is never connected; Open closes it and makes a new one.
        ''' </summary>
        Private _tcpClient As TcpClient
        Private _networkStream As NetworkStream
        Private _stream As Stream
        Private _reader As StreamReader
        Private _host As String
        Private _port As Integer

#End Region

#Region "Constructor"

        Public Sub New(ByVal host As String, ByVal port As Integer)
			_tcpClient = New TcpClient
			_host = host
			_port = port
		End Sub

#End Region

#Region "Methods"

		Public Sub Open() Implements SensorsLibrary.ICommunicationHub.Open
            ' Closing the previous client first lets Open be called again to reconnect after a
            ' dropped link.
            _tcpClient.Close()
            _tcpClient = New TcpClient With {
                .ReceiveTimeout = 300,
                .SendTimeout = 300
            }
            _tcpClient.Connect(_host, _port)
            _networkStream = _tcpClient.GetStream
			' The stream gets its own timeouts because reads and writes go through it rather than
			' through the client.
			_networkStream.ReadTimeout = 300
			_networkStream.WriteTimeout = 300
			_stream = Stream.Synchronized(_networkStream)
			' The reader decodes bytes as text, so every read, ReadByte included, returns
			' characters.
			_reader = New StreamReader(_stream)
		End Sub

		Public Sub Close() Implements SensorsLibrary.ICommunicationHub.Close
			_reader.Dispose()
			_tcpClient.Close()
		End Sub

		Public Sub Discard() Implements SensorsLibrary.ICommunicationHub.Discard
			_stream.Flush()
			' Throws away text the reader has buffered but not yet returned; data still in the
			' socket is left alone.
			_reader.DiscardBufferedData()
		End Sub

		Public Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) Implements SensorsLibrary.ICommunicationHub.Write
			_stream.Write(buffer, offset, count)
		End Sub

        Public Function ReadByte() As Integer Implements SensorsLibrary.ICommunicationHub.ReadByte
            Dim buffer(0) As Char
            Dim startTime = Date.Now

            Try
                ' Read returns 0 once the stream has ended, so the loop keeps retrying until
                ' ReadTimeout milliseconds have passed, then throws TimeoutException.
                While _reader.Read(buffer, 0, 1) = 0
                    If Date.Now.Subtract(startTime).TotalMilliseconds >= Me.ReadTimeout Then
                        Throw New TimeoutException
                    End If
                End While
            Catch ex As IOException When TypeOf ex.InnerException Is SocketException AndAlso
                    DirectCast(ex.InnerException, SocketException).SocketErrorCode = SocketError.TimedOut
                ' A socket receive timeout arrives as an IOException that wraps a SocketException
                ' with TimedOut. It is rethrown as TimeoutException so callers can handle both
                ' hubs the same way.
                Throw New TimeoutException(ex.Message, ex)
            End Try

            Return Asc(buffer(0))

        End Function

        Public Function ReadLine() As String Implements SensorsLibrary.ICommunicationHub.ReadLine
            Return _reader.ReadLine
        End Function

        Public Function ReadTo(ByVal value As String) As String Implements SensorsLibrary.ICommunicationHub.ReadTo
            ' Bypasses the missing StreamReader.ReadTo implementation.

            Dim stringBuilder As New StringBuilder
            Dim buffer(0) As Char
            Dim length = value.Length
            Dim position = 0

            ' The builder keeps everything read, including any text before the marker. position
            ' counts how many leading characters of value the tail of that text matches, and value
            ' must not be empty.
            While _reader.Read(buffer, 0, 1) > 0
                stringBuilder.Append(buffer(0))
                If buffer(0) = value.Chars(position) Then
                    position += 1
                    If position = length Then
                        Exit While
                    End If
                Else
                    ' On a mismatch, position drops to the longest prefix of value that still ends
                    ' the text. Example with value "OK!" and input "xOOK!": x leaves 0, O gives 1,
                    ' the second O fails against K but "O" still matches so position stays 1, then
                    ' K gives 2 and ! gives 3, and "xOOK!" is returned.
                    While position > 0 AndAlso stringBuilder.ToString(stringBuilder.Length - position, position) <> value.Substring(0, position)
                        position -= 1
                    End While
                End If
            End While

            If position <> length Then
                ' The stream ended before the whole marker arrived, and the text read so far is
                ' dropped.
                Return ""
            End If

            Return stringBuilder.ToString
        End Function

        Public Function ReadToEnd() As String Implements SensorsLibrary.ICommunicationHub.ReadToEnd
            Dim text As New StringBuilder
            Dim buffer(1023) As Char
            Try
                Dim count As Integer = _reader.Read(buffer, 0, buffer.Length)
                While count > 0
                    text.Append(buffer, 0, count)
                    count = _reader.Read(buffer, 0, buffer.Length)
                End While
            Catch ex As Exception
                ' A timeout or a closed connection ends the text instead of an exception; what was
                ' read before it is kept.
            End Try
            Return text.ToString
        End Function

#End Region

#Region "Properties"

        Public Property BaudRate As Integer Implements SensorsLibrary.ICommunicationHub.BaudRate
            Get
                ' A socket has no baud rate, so 9600 is reported and any value set is ignored.
                Return 9600
            End Get
            Set(ByVal value As Integer)
                Return
            End Set
        End Property

        Public ReadOnly Property Available As Boolean Implements SensorsLibrary.ICommunicationHub.Available
            Get
                Try
                    ' EndOfStream may read from the socket when the reader's buffer is empty, so
                    ' this can wait up to the read timeout; any exception counts as no data.
                    Return Not _reader.EndOfStream
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean Implements SensorsLibrary.ICommunicationHub.IsOpen
            Get
                ' Looks up the operating system's active TCP connections for the one whose
                ' endpoints match this client. A socket that no longer reports Connected matches
                ' nothing.
                Dim connectionInfo = IPGlobalProperties.GetIPGlobalProperties.GetActiveTcpConnections.SingleOrDefault(
                    Function(x)
                        Return _tcpClient.Client.Connected AndAlso
                            x.LocalEndPoint.Equals(_tcpClient.Client.LocalEndPoint) AndAlso
                            x.RemoteEndPoint.Equals(_tcpClient.Client.RemoteEndPoint)
                    End Function)

                Dim connectionState = connectionInfo IsNot Nothing AndAlso
                    connectionInfo.State <> TcpState.CloseWait

                If Not connectionState AndAlso _tcpClient.Connected Then
                    ' Side effect of reading this property: a link judged closed while the client
                    ' still reports Connected is disconnected, and the socket may be reused.
                    _tcpClient.Client.Disconnect(True)
                End If

                Return connectionState

            End Get
        End Property

        Public Property ReadTimeout As Integer Implements SensorsLibrary.ICommunicationHub.ReadTimeout
            Get
                Return _tcpClient.ReceiveTimeout
            End Get
            Set(ByVal value As Integer)
                ' Zero maps to the 300 ms default. The setter needs a prior Open because the
                ' stream exists only after it, and the next Open resets the value to 300.
                _tcpClient.ReceiveTimeout = If(value = 0, 300, value)
                _networkStream.ReadTimeout = If(value = 0, 300, value)
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements SensorsLibrary.ICommunicationHub.WriteTimeout
            Get
                Return _tcpClient.SendTimeout
            End Get
            Set(ByVal value As Integer)
                _tcpClient.SendTimeout = If(value = 0, 300, value)
                _networkStream.WriteTimeout = If(value = 0, 300, value)
            End Set
        End Property

#End Region

    End Class

End Namespace
