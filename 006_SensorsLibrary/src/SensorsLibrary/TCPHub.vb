Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Text

Namespace SensorsLibrary
''' <summary>
''' TCP hub that mimics the serial hub over a socket, with 300 ms timeouts. Text is read through a
''' StreamReader layered on a synchronized stream.
''' </summary>
Friend Class TCPHub : Implements ICommunicationHub

    Private client As New TcpClient
    Private stream As NetworkStream
    Private syncstream As Stream
    Private reader As StreamReader
    Private _host As String
    Private _port As Integer

    Public Sub New(host As String, port As Integer)
        _host = host
        _port = port
    End Sub

    Public Sub Open() Implements ICommunicationHub.Open
        ' A fresh TcpClient on every Open lets the hub reconnect after Close. It takes the old
        ' one's place once connected, as IsOpen may run meanwhile on another thread; the old one
        ' is closed then.
        Dim fresh As New TcpClient With {.ReceiveTimeout = 300, .SendTimeout = 300}
        fresh.Connect(_host, _port)
        client.Close()
        client = fresh
        stream = client.GetStream()
        stream.ReadTimeout = 300
        stream.WriteTimeout = 300
        ' The synchronized wrapper serializes writes and reader access on the shared stream.
        syncstream = Stream.Synchronized(stream)
        ' Latin-1 maps every byte to the character of the same code, so binary replies pass whole.
        reader = New StreamReader(syncstream, Encoding.GetEncoding(28591))
    End Sub

    Public Sub Close() Implements ICommunicationHub.Close
        reader.Dispose()
        client.Close()
    End Sub

    Public Sub Discard() Implements ICommunicationHub.Discard
        ' Flush does not drop received bytes. Only characters already buffered by the reader are
        ' discarded.
        syncstream.Flush()
        reader.DiscardBufferedData()
    End Sub

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer) Implements ICommunicationHub.Write
        syncstream.Write(buffer, offset, count)
    End Sub

    Public Function ReadByte() As Integer Implements ICommunicationHub.ReadByte
        Dim buffer(0) As Char
        Dim start = Date.Now
        ' Read returns 0 at end of stream. The loop retries until ReadTimeout ms pass, then throws
        ' TimeoutException as SerialPort does. A socket timeout surfaces as IOException instead.
        While reader.Read(buffer, 0, 1) = 0
            If Date.Now.Subtract(start).TotalMilliseconds >= Me.ReadTimeout Then Throw New TimeoutException
        End While
        ' The reader decodes Latin-1, so the character code equals the byte value.
        Return AscW(buffer(0))
    End Function

    Public Function ReadLine() As String Implements ICommunicationHub.ReadLine
        Return reader.ReadLine
    End Function

    ''' <summary>
    ''' The returned text includes value itself. "" is returned when the stream ends before value is
    ''' found.
    ''' </summary>
    Public Function ReadTo(value As String) As String Implements ICommunicationHub.ReadTo
        Dim readstr As New StringBuilder
        Dim buffer(0) As Char
        Dim len As Integer = value.Length
        Dim match As Integer = 0
        While reader.Read(buffer, 0, 1) > 0
            readstr.Append(buffer(0))
            If buffer(0) = value(match) Then
                match += 1
                If match = len Then Exit While
            Else
                ' The longest end of the text read that begins value is the match kept.
                While match > 0 AndAlso readstr.ToString(readstr.Length - match, match) <> value.Substring(0, match)
                    match -= 1
                End While
            End If
        End While
        If match <> len Then Return ""
        Return readstr.ToString
    End Function

    Public Function ReadToEnd() As String Implements ICommunicationHub.ReadToEnd
        Dim text As New StringBuilder
        Dim buffer(1023) As Char
        Try
            ' Reads until the peer closes or a timeout occurs. An error keeps the text read so far.
            Dim count As Integer = reader.Read(buffer, 0, buffer.Length)
            While count > 0
                text.Append(buffer, 0, count)
                count = reader.Read(buffer, 0, buffer.Length)
            End While
        Catch ex As Exception
        End Try
        Return text.ToString
    End Function


    Public ReadOnly Property Available As Boolean Implements ICommunicationHub.Available
        Get
            Try
                ' EndOfStream may block until data arrives. An exception, such as a timeout,
                ' reports False.
                Return Not reader.EndOfStream
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Property BaudRate As Integer Implements ICommunicationHub.BaudRate
        Get
            ' Baud rate has no meaning over TCP. 9600 is reported and assigned values are ignored.
            Return 9600
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean Implements ICommunicationHub.IsOpen
        Get
            ' Finds this socket in the OS TCP table by local and remote endpoint. A missing entry
            ' or CloseWait (the peer has closed) counts as disconnected, and the socket is then
            ' disconnected here. The client is read once, so that a reconnecting Open on another
            ' thread is not disconnected.
            Dim current As TcpClient = client
            Dim tcpConnection = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().SingleOrDefault(Function(x) current.Client.Connected AndAlso x.LocalEndPoint.Equals(current.Client.LocalEndPoint) AndAlso x.RemoteEndPoint.Equals(current.Client.RemoteEndPoint))
            Dim connected = Not (tcpConnection Is Nothing OrElse tcpConnection.State = TcpState.CloseWait) ' this last thing seems to catch disconnections in time
            If Not connected AndAlso current.Connected Then current.Client.Disconnect(True)
            Return connected
        End Get
    End Property

    Public Property ReadTimeout As Integer Implements ICommunicationHub.ReadTimeout
        Get
            Return client.ReceiveTimeout
        End Get
        Set(value As Integer)
            ' 0 restores the 300 ms default. The stream exists only after Open.
            client.ReceiveTimeout = If(value = Nothing, 300, value)
            stream.ReadTimeout = If(value = Nothing, 300, value)
        End Set
    End Property

    Public Property WriteTimeout As Integer Implements ICommunicationHub.WriteTimeout
        Get
            Return client.SendTimeout
        End Get
        Set(value As Integer)
            client.SendTimeout = If(value = Nothing, 300, value)
            stream.WriteTimeout = If(value = Nothing, 300, value)
        End Set
    End Property
End Class
End Namespace
