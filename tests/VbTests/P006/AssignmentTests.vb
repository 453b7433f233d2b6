Imports DeviceStandIn
Imports SensorsLibrary

Namespace P006
  ''' <summary>Sensors given their hubs as the program's start and poll do it.</summary>
  <Collection("P006")>
  Public Class AssignmentTests

    <Fact>
    Public Sub EachAnaloxGetsTheHubOfItsOwnDevice()
      Dim first = Devices.Start("analox:0:OK:%O2=20.4")
      Dim second = Devices.Start("analox:0:OK:%O2=17.9;%CO2=0.35")
      Dim hubs = {OpenHub(first), OpenHub(second)}
      Try
        Dim sensors As ISensor() = {New GasAnalyzer(300, "Analox 300"), New GasAnalyzer(302, "Analox 302")}
        AssignMasters(sensors, hubs)
        Assert.Same(hubs(0), sensors(0).Master)
        Assert.Same(hubs(1), sensors(1).Master)
      Finally
        hubs(0).Close() : hubs(1).Close()
        first.Close() : second.Close()
      End Try
    End Sub

    <Fact>
    Public Async Function AnAnaloxGoesLostOnceItsHubCloses() As Task
      Dim analox = Devices.Start("analox:0:OK:%O2=17.9")
      Dim hub = OpenHub(analox)
      Try
        Dim gas As New GasAnalyzer(300, "Analox") With {.Master = hub}
        StartAnaloxListener({gas})
        Await gas.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, gas.Status)

        analox.Close()
        Dim waited = Stopwatch.StartNew
        While waited.ElapsedMilliseconds < 5000 AndAlso gas.Status <> DeviceStatus.Lost
          Await gas.ReadDataAsync()
          Await Task.Delay(50)
        End While
        Assert.Equal(DeviceStatus.Lost, gas.Status)
      Finally
        hub.Close()
        analox.Close()
        Reset()
      End Try
    End Function

    <Fact>
    Public Async Function ADeviceSwitchedOnLaterIsFoundByTheRetry() As Task
      Dim late = Devices.Start("analox:0:OK:%O2=21.5")
      late.Close()
      Dim hubs = {New SensorHub("127.0.0.1:" & late.Port)}
      Dim gas As New GasAnalyzer(300, "Analox")
      Dim sensors As ISensor() = {gas}
      ConnectSensors(sensors, hubs)
      Assert.Null(gas.Master)

      late = Devices.Start($"analox:{late.Port}:OK:%O2=21.5")
      Try
        ConnectSensors(sensors, hubs)
        Assert.Same(hubs(0), gas.Master)
        Await AnaloxReadingArrives(300)
        Assert.Equal(21.5, SM_AnaloxBroadcast.Readings(300).Value1)
      Finally
        hubs(0).Close()
        late.Close()
        Reset()
      End Try
    End Function
  End Class
End Namespace
