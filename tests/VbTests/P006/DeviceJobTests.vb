Imports DeviceStandIn
Imports SensorsLibrary

Namespace P006
  ''' <summary>Each sensor kind read through a SensorHub from the device stand-in.</summary>
  <Collection("P006")>
  Public Class DeviceJobTests

    <Fact>
    Public Async Function DepthIsReadReferencedLoggedAndLostWhenTheDeviceGoes() As Task
      Dim keller = Devices.Start("keller:0:7:1.5:21.25")
      Dim hub = OpenHub(keller)
      Dim folder = NewFolder()
      Try
        SM_RawData = folder & "raw" & Path.DirectorySeparatorChar
        SM_SensorsFile = LoadFile(folder)
        Dim depth As New Depthmeter(7, "Bell") With {.Master = hub}
        SM_SensorsFile.AddSensor(depth, False)

        Await depth.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, depth.Status)
        Assert.Equal(1.5, depth.Pressure, 5)
        Assert.Equal(21.25, depth.Temperature, 5)
        Assert.True(Double.IsNaN(depth.SurfaceReference))

        depth.ToggleReferenceReading()
        Await depth.ReadDataAsync()
        Assert.Equal(1.5, depth.SurfaceReference, 5)
        Assert.Equal(1.5, LoadFile(folder).GetAllSensors().OfType(Of IDepthmeter).Single.SurfaceReference, 5)
        Dim csv = CsvLines("Depth_7")
        Assert.Equal("Date,Timestamp,Pressure (bar),Surface Reference Pressure (bar),Temperature (C)", csv(0))
        Assert.Equal({"1.5", "1.5", "21.25"}, csv(2).Split(","c).Skip(2).ToArray)

        keller.Close()
        For i = 1 To 3
          Await depth.ReadDataAsync()
        Next
        Assert.Equal(DeviceStatus.Active, depth.Status)
        Await depth.ReadDataAsync()
        Assert.Equal(DeviceStatus.Lost, depth.Status)
      Finally
        hub.Close()
        keller.Close()
        Reset()
      End Try
    End Function

    <Fact>
    Public Sub AKellerReadBeforeInitialisationIsRefused()
      Dim keller = Devices.Start("keller:0:7:1.5:21.25")
      Dim hub = OpenHub(keller)
      Try
        Dim refused = Assert.Throws(Of SensorHub.DeviceException)(Function() hub.Keller_GetReading(7, 1))
        Assert.Equal(32, CInt(refused.Code))
        Assert.True(hub.Keller_InitializeSlave(7))
        Assert.Equal(1.5, hub.Keller_GetReading(7, 1), 5)
        Assert.ThrowsAny(Of Exception)(Function() hub.Keller_InitializeSlave(8))
      Finally
        hub.Close()
        keller.Close()
      End Try
    End Sub

    <Fact>
    Public Async Function SatSystemsIsPolledLoggedAndLostWhenItStopsAnswering() As Task
      Dim sat = Devices.Start("satsystems:0:2:SAT-4:20.9 %O2;0.04 %CO2;12 ppm;1.5 %LEL")
      Dim hub = OpenHub(sat)
      Try
        SM_RawData = NewFolder()
        Dim gas As New GasAnalyzer(2, "Chamber") With {.Master = hub}
        Assert.Equal("SAT-4", hub.SatSystems_GetModel(2))
        Await gas.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, gas.Status)
        Assert.Equal({20.9, 0.04, 12, 1.5}, {gas.Value1, gas.Value2, gas.Value3, gas.Value4})
        Assert.Equal({"%O2", "%CO2", "ppm", "%LEL"}, {gas.Unit1, gas.Unit2, gas.Unit3, gas.Unit4})
        Dim csv = CsvLines("SatSystems_2")
        Assert.Equal("Date,Timestamp,Value 1 (%O2),Value 2 (%CO2),Value 3 (ppm),Value 4 (%LEL)", csv(0))
        Assert.EndsWith(",20.9,0.04,12,1.5", csv(1))

        sat.Silent = True
        For i = 1 To 4
          Await gas.ReadDataAsync()
        Next
        Assert.Equal(DeviceStatus.Lost, gas.Status)
      Finally
        hub.Close()
        sat.Close()
        Reset()
      End Try
    End Function

    <Fact>
    Public Async Function AnaloxIsReadFromItsBroadcast() As Task
      Dim analox = Devices.Start("analox:0:OK:%O2=21.5;%CO2=0.5")
      Dim hub = OpenHub(analox)
      Try
        Dim gas As New GasAnalyzer(300, "Analox") With {.Master = hub}
        Assert.Equal(SensorTypes.Analox, gas.Type)
        StartAnaloxListener({gas})
        Await AnaloxReadingArrives(300)
        Assert.Equal("OK", SM_AnaloxBroadcast.Readings(300).Status)
        Await gas.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, gas.Status)
        Assert.Equal({21.5, 0.5}, {gas.Value1, gas.Value2})
        Assert.Equal({"%O2", "%CO2"}, {gas.Unit1, gas.Unit2})
      Finally
        hub.Close()
        analox.Close()
        Reset()
      End Try
    End Function

    <Fact>
    Public Async Function GpsSentencesComeThroughTheHub() As Task
      Dim gps = Devices.Start("gps:0:43.2965:-5.3698")
      Dim hub = OpenHub(gps)
      Try
        Dim device As New PositioningDevice("SN7", "GPS") With {.Master = hub}
        Await Task.Delay(1100)
        Await device.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, device.Status)
        Assert.Equal(43.2965, device.Position.Latitude, 4)
        Assert.Equal(-5.3698, device.Position.Longitude, 4)
        Assert.True(device.Position.IsValid)
        Assert.Equal(8, device.FixedData.SatellitesCount)
        Assert.Equal(4, device.Satellites.SatellitesCount)
        Assert.Equal(0.24F, device.SpeedDirection.KphSpeed)
        Assert.Equal(Date.UtcNow.Year, device.SpecificData.Date.Year)
      Finally
        hub.Close()
        gps.Close()
      End Try
    End Function

    <Fact>
    Public Async Function TheGaugeReadsAndTakesItsConfiguration() As Task
      Dim cygnus = Devices.Start("cygnus:0:4711:12.5")
      Dim hub = OpenHub(cygnus)
      Try
        Dim gauge As New ThicknessGauge(1, "Hull") With {.Master = hub, .Imperial = False}
        Await gauge.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, gauge.Status)
        Assert.Equal(12.5, gauge.Value, 3)

        gauge.Imperial = True
        Await gauge.SetConfigurationAsync()
        Await Task.Delay(600)
        Await gauge.ReadDataAsync()
        Assert.Equal("4711", gauge.Serial)
        Assert.Equal(12.5, gauge.Value, 1)
        Assert.NotEqual(12.5, gauge.Value)
      Finally
        hub.Close()
        cygnus.Close()
      End Try
    End Function
  End Class
End Namespace
