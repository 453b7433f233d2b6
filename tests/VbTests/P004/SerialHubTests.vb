Imports System.Globalization
Imports System.Threading
Imports HardwareLibrary

Namespace P004
  Public Class BusDevices
    Inherits SerialDevices
    Public Sub New()
      MyBase.New("keller:5:1.013:21.5", "keller:3:2.5:18:16", "satsystems:12:OXY-CO2 Monitor:2;20.9 %O2;0.04 %CO2;3 A;1 M;4 S",
                 "satsystems:14:OXY-CO2 Monitor:2;19.5 %O2;1.25 %CO2;0 A;2 S", "satsystems:15:OXY-CO2 Monitor:")
    End Sub
  End Class

  ''' <summary>Keller and SatSystems devices on one hub, each test with the hub opened afresh.</summary>
  Public Class SerialHubTests
    Implements IClassFixture(Of BusDevices), IDisposable
    Private ReadOnly hub As SerialHub

    Public Sub New(bus As BusDevices)
      hub = bus.OpenHub()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      hub.Close()
    End Sub

    <Fact>
    Public Sub KellerReadsPressureAndTemperatureOnceInitialised()
      Assert.Throws(Of SerialHub.SerialHubNotInitializedException)(Function() hub.Keller_GetReading(5, 1))
      Assert.Equal(New Byte() {5, 20, 26, 50, 0, 0}, hub.Keller_InitializeSlave(5))
      Assert.Equal(1.013F, hub.Keller_GetReading(5, 1))
      Assert.Equal(21.5F, hub.Keller_GetReading(5, 4))
    End Sub

    <Fact>
    Public Sub KellerStatusBitsUnknownChannelsAndAbsentAddresses()
      hub.Keller_InitializeSlave(3)
      ' STAT bit 4 flags TOB1 only.
      Assert.Equal(2.5F, hub.Keller_GetReading(3, 1))
      Assert.True(Single.IsNaN(hub.Keller_GetReading(3, 4)))
      Assert.Throws(Of SerialHub.SerialHubTransmitException)(Function() hub.Keller_GetReading(3, 2))
      Assert.Throws(Of TimeoutException)(Function() hub.Keller_InitializeSlave(9))
    End Sub

    <Fact>
    Public Sub SatSystemsGivesItsModelAndReadings()
      Assert.Equal("OXY-CO2 Monitor", hub.SatSystems_GetModel(12))
      Dim gas = hub.SatSystems_GetReadings(12)
      Assert.False(gas.IsEmpty)
      Assert.Equal({20.9, 0.04}, {gas.Value1, gas.Value2})
      Assert.Equal({"%O2", "%CO2"}, {gas.Unit1, gas.Unit2})
      Assert.Equal({3US, 1US, 4US}, {gas.Alarms, gas.MutedAlarms, gas.Statuses})
      Assert.Throws(Of TimeoutException)(Function() hub.SatSystems_GetModel(13))
    End Sub

    <Fact>
    Public Sub SatSystemsReplyWithoutReadingsIsAnEmptyReading()
      Assert.True(hub.SatSystems_GetReadings(15).IsEmpty)
    End Sub

    <Fact>
    Public Sub SatSystemsReadingWithoutMutedAlarmsInACommaCulture()
      Dim culture = Thread.CurrentThread.CurrentCulture
      Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
      Try
        Dim gas = hub.SatSystems_GetReadings(14)
        Assert.Equal({19.5, 1.25}, {gas.Value1, gas.Value2})
        Assert.Equal({0US, 0US, 2US}, {gas.Alarms, gas.MutedAlarms, gas.Statuses})
      Finally
        Thread.CurrentThread.CurrentCulture = culture
      End Try
    End Sub
  End Class

  ''' <summary>A hub with one Keller device and nothing broadcasting.</summary>
  Public Class EchoTests
    Implements IDisposable
    Private ReadOnly devices As New SerialDevices("keller:1:4.25:12")

    Public Sub Dispose() Implements IDisposable.Dispose
      devices.Dispose()
    End Sub

    <Fact>
    Public Sub EchoIsSwitchedAndKellerIsReadThroughIt()
      Dim hub = devices.OpenHub()
      Assert.False(hub.Echo)
      hub.Echo = True
      Assert.True(hub.Echo)
      hub.Keller_InitializeSlave(1)
      Assert.Equal(4.25F, hub.Keller_GetReading(1, 1))
      hub.Echo = False
      Assert.False(hub.Echo)
      hub.Close()
      Assert.False(hub.IsOpen)
      hub.Open(devices.PortName)
      Assert.Equal(12.0F, hub.Keller_GetReading(1, 4))
      hub.Close()
    End Sub

    <Fact>
    Public Sub AnaloxReadingIsEmptyWithoutABroadcast()
      Dim hub = devices.OpenHub()
      Assert.True(hub.Analox_GetReadings().IsEmpty)
      hub.Close()
    End Sub
  End Class

  Public Class AnaloxTests
    <Fact>
    Public Sub AnaloxReadsTheLastBroadcastInAnyCulture()
      Dim culture = Thread.CurrentThread.CurrentCulture
      Using devices As New SerialDevices("analox:%O2:20.9")
        Dim hub = devices.OpenHub()
        Try
          For Each name In {"en-US", "de-DE"}
            Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
            Thread.Sleep(700)
            Dim gas = hub.Analox_GetReadings()
            Assert.False(gas.IsEmpty)
            Assert.Equal(20.9, gas.Value1)
            Assert.Equal("%O2", gas.Unit1)
            Assert.InRange(gas.Date, Date.Now.AddSeconds(-5), Date.Now)
          Next
        Finally
          Thread.CurrentThread.CurrentCulture = culture
          hub.Close()
        End Try
      End Using
    End Sub
  End Class
End Namespace
