Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class SensorFileTests

    <Fact>
    Public Sub SensorsAndHubsAreAddedListedUpdatedAndDeleted()
      Dim folder = NewFolder()
      Dim file = LoadFile(folder)
      Dim depth As New Depthmeter(1, "Bell")
      Dim gauge As New ThicknessGauge(5, "Hull")
      Assert.True(file.AddSensor(depth, False))
      Assert.True(Guid.TryParse(depth.ID, Nothing))
      Assert.True(file.AddSensor(New GasAnalyzer(2, "Sat"), False))
      Assert.True(file.AddSensor(New GasAnalyzer(300, "Analox"), False))
      Assert.True(file.AddSensor(New PositioningDevice("SN7", "GPS"), False))
      Assert.True(file.AddSensor(gauge, False))
      Assert.True(file.AddSensorHub("127.0.0.1:4001"))
      Assert.True(file.AddSensorHub("127.0.0.1:4001"))
      Assert.True(file.AddSensorHub("COM3"))

      depth.DeviceName = "Bell 2"
      Assert.True(file.UpdateSensor(depth))
      Assert.True(file.DeleteSensor(gauge))
      Assert.True(file.DeleteSensorHub("COM3"))

      Dim again = LoadFile(folder)
      Dim sensors = again.GetAllSensors()
      Assert.Equal({SensorTypes.Keller, SensorTypes.SatSystems, SensorTypes.Analox, SensorTypes.NmeaPos}, sensors.Select(Function(s) s.Type).ToArray)
      Assert.Equal("Bell 2", sensors(0).DeviceName)
      Assert.Equal("GPS", sensors(3).DeviceName)
      Assert.Equal({"127.0.0.1:4001"}, again.GetAllSensorHubs().ToArray)
      Assert.False(again.UpdateSensor(gauge))
    End Sub

    <Fact>
    Public Sub EachKindKeepsItsSettingsThroughTheFile()
      Dim folder = NewFolder()
      Dim file = LoadFile(folder)
      Dim depth As New Depthmeter(3, "Bell") With {.SurfaceReference = 1.25}
      Dim gauge As New ThicknessGauge(5, "Hull") With {.Imperial = True, .Velocity = 5920, .DeepCoat = True}
      file.AddSensor(depth, False)
      file.AddSensor(gauge, False)
      file.AddSensor(New PositioningDevice("SN7", "GPS"), False)

      Dim sensors = LoadFile(folder).GetAllSensors()
      Dim d = sensors.OfType(Of IDepthmeter).Single
      Assert.Equal(3, d.Address)
      Assert.Equal(1.25, d.SurfaceReference)
      Assert.Equal(depth.SurfaceReferenceTimeStamp.ToString("s"), d.SurfaceReferenceTimeStamp.ToString("s"))
      Dim g = sensors.OfType(Of IThicknessGauge).Single
      Assert.True(g.Imperial)
      Assert.True(g.DeepCoat)
      Assert.Equal(5920S, g.Velocity)
      Assert.Equal(SensorHub.CygnusEcho.MultipleEcho, g.Echo)
      Assert.Equal("SN7", sensors.OfType(Of IPositioningDevice).Single.Serial)
    End Sub

    <Fact>
    Public Sub NodesWithoutIdOrAddressAreSkippedAndAnUnknownTypeStopsTheLoad()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml",
        "<Sensors><Depthmeter><ID>a</ID><DeviceName>A</DeviceName><Address>1</Address><Type>Keller</Type></Depthmeter>" &
        "<Depthmeter><ID></ID><DeviceName>B</DeviceName><Address>2</Address><Type>Keller</Type></Depthmeter>" &
        "<GasAnalyzer><ID>c</ID><DeviceName>C</DeviceName><Address>0</Address><Type>SatSystems</Type></GasAnalyzer></Sensors>")
      Assert.Equal({"a"}, LoadFile(folder).GetAllSensors().Select(Function(s) s.ID).ToArray)

      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Depthmeter><ID>a</ID><DeviceName>A</DeviceName><Address>1</Address><Type>Sonar</Type></Depthmeter></Sensors>")
      Assert.Throws(Of ArgumentException)(Sub() LoadFile(folder).GetAllSensors())
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsLeftAsItIs()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Depthmeter>")
      Assert.False(LoadFile(folder).AddSensorHub("COM1"))
      Assert.Equal("<Sensors><Depthmeter>", File.ReadAllText(folder & "axsensors.xml"))
    End Sub

    <Fact>
    Public Sub AShortSurfaceReferenceTimeLoadsAsNone()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Depthmeter><ID>a</ID><DeviceName>A</DeviceName><Address>1</Address><Type>Keller</Type>" &
        "<SurfaceReferenceTimeStamp>0</SurfaceReferenceTimeStamp></Depthmeter></Sensors>")
      Assert.Equal(Date.MinValue, LoadFile(folder).GetAllSensors().OfType(Of IDepthmeter).Single.SurfaceReferenceTimeStamp)
    End Sub

    <Fact>
    Public Sub ARelativeFolderGivesNoFile()
      Dim file As New XmlFile_Sensors(Nothing, "relative" & Path.DirectorySeparatorChar)
      file.LoadXmlDocument()
      Assert.False(file.AddSensorHub("COM1"))
      Assert.Empty(file.GetAllSensors())
    End Sub
  End Class
End Namespace
