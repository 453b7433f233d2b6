Imports HardwareLibrary

Namespace P004
  ''' <summary>
  ''' ListSensors probes every Keller and SatSystems address (about 23 s); the two scans stand in
  ''' classes of their own so that they run side by side.
  ''' </summary>
  Public Class AddressedDiscoveryTests
    <Fact>
    Public Sub ListSensorsFindsTheKellerAndSatSystemsAddresses()
      Using devices As New SerialDevices("keller:1:1:20", "keller:99:2:20", "satsystems:12:M:2;1 %O2;2 %CO2;0 A;0 S", "satsystems:254:M:2;1 %O2;2 %CO2;0 A;0 S")
        Dim hub = devices.OpenHub()
        hub.ListSensors().Wait()
        Assert.Equal({"KellerDepthmeter 1", "KellerDepthmeter 99", "SatSystemsGasSensor 12", "SatSystemsGasSensor 254"},
                     hub.Slaves.Select(Function(s) $"{s.Type} {s.Address}"))
        Assert.Equal(SerialHub.SerialHubType.KellerDepthmeter Or SerialHub.SerialHubType.SatSystemsGasSensor, hub.HubType)
        Assert.False(hub.IsOpen)
      End Using
    End Sub
  End Class

  Public Class AnaloxDiscoveryTests
    <Fact>
    Public Sub ListSensorsFindsAnAnaloxWhenNoAddressAnswers()
      Using devices As New SerialDevices("analox:%O2:20.9")
        Dim hub = devices.OpenHub()
        hub.ListSensors().Wait()
        Assert.Empty(hub.Slaves)
        Assert.Equal(SerialHub.SerialHubType.AnaloxGasSensor, hub.HubType)
        Assert.False(hub.IsOpen)
      End Using
    End Sub
  End Class
End Namespace
