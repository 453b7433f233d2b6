Imports System.Net
Imports System.Net.Sockets
Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class TransportTests

    <Fact>
    Public Sub TheTcpHubCarriesEveryByteAndSeesThePeerLeave()
      Dim listener As New TcpListener(IPAddress.Loopback, 0)
      listener.Start()
      Dim hub As ICommunicationHub = New TCPHub("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
      hub.Open()
      Try
        Using peer = listener.AcceptTcpClient(), stream = peer.GetStream()
          Dim all = Enumerable.Range(0, 256).Select(Function(b) CByte(b)).ToArray
          stream.Write(all, 0, all.Length)
          Assert.Equal(all, Enumerable.Range(0, 256).Select(Function(i) CByte(hub.ReadByte())).ToArray)
          ' The delimiter is found after a lone first character of it.
          Dim reply = System.Text.Encoding.ASCII.GetBytes("OK" & vbCr & vbCrLf)
          stream.Write(reply, 0, reply.Length)
          Assert.Equal("OK" & vbCr & vbCrLf, hub.ReadTo(vbCrLf))
          hub.Write({7, 8, 9, 200}, 1, 3)
          Dim got(2) As Byte
          Assert.Equal(3, stream.Read(got, 0, 3))
          Assert.Equal(New Byte() {8, 9, 200}, got)
          ' Text read before a timeout is kept while the peer stays connected.
          stream.Write(reply, 0, 2)
          Assert.Equal("OK", hub.ReadToEnd())
          Assert.True(hub.IsOpen)
          Assert.False(hub.Available)
        End Using
        Threading.Thread.Sleep(100)
        Assert.False(hub.IsOpen)
      Finally
        listener.Stop()
      End Try
    End Sub

    <Fact>
    Public Sub AReplyWithABadCrcOrFromAnotherDeviceIsRefused()
      Dim listener As New TcpListener(IPAddress.Loopback, 0)
      listener.Start()
      Dim hub As New SensorHub("127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
      hub.Open()
      Try
        Using peer = listener.AcceptTcpClient(), stream = peer.GetStream()
          Dim request(3) As Byte
          Dim answer = Sub(reply As Byte())
                         Threading.Tasks.Task.Run(Sub()
                                                      stream.Read(request, 0, 4)
                                                      stream.Write(reply, 0, reply.Length)
                                                    End Sub)
                       End Sub
          answer({1, &H30, 5, 20, 26, 50, 0, 0, 0, 0})
          Assert.Throws(Of InvalidDataException)(Function() hub.Keller_InitializeSlave(1))
          Assert.Equal(New Byte() {1, &H30, &H34, 0}, request)
          answer({2, &H30, 5, 20, 26, 50, 0, 0, 0, 0})
          Assert.Throws(Of InvalidDataException)(Function() hub.Keller_InitializeSlave(1))
        End Using
      Finally
        hub.Close()
        listener.Stop()
      End Try
    End Sub

    <Fact>
    Public Sub AnyOtherPortNameIsASerialPort()
      Using devices As New P004.SerialDevices("keller:1:1.25:20.5")
        Dim hub As New SensorHub(devices.PortName)
        hub.Open()
        Try
          Assert.True(hub.IsOpen)
          Assert.True(hub.Keller_InitializeSlave(1))
          Assert.Equal(20.5, hub.Keller_GetReading(1, 4), 5)
        Finally
          hub.Close()
        End Try
        Assert.False(hub.IsOpen)
      End Using
    End Sub

    <Fact>
    Public Sub APortNameWithoutHostAndPortIsASerialPort()
      Dim hub As New SensorHub(Path.Combine(Path.GetTempPath(), "no-such-port"))
      Assert.ThrowsAny(Of Exception)(Sub() hub.Open())
      Assert.False(hub.IsOpen)
    End Sub
  End Class
End Namespace
