Imports DeviceStandIn
Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class ModbusTests

    <Fact>
    Public Async Function AModbusDeviceFromTheSensorFileReadsItsParametersThroughTheHub() As Task
      Dim slave As ModbusSlave = Devices.Start("modbus:0:9:10=16457;11=4059;20=65535")
      Dim hub = OpenHub(slave)
      Dim folder = NewFolder()
      Try
        File.WriteAllText(folder & "axsensors.xml", "<Sensors><Modbus><Text74>m</Text74><Text113>Pump</Text113><Text34>9</Text34><Type>Modbus</Type><Text161>" &
          "<Text162><Text82>Input</Text82><Text34>10</Text34><Text164>Single32BitFloat</Text164><Text165>Read</Text165><Text172>2</Text172></Text162>" &
          "<Text162><Text82>Holding</Text82><Text34>20</Text34><Text164>Signed16BitInteger</Text164><Text165>Read</Text165></Text162></Text161></Modbus></Sensors>")
        Dim pump As Modbus = LoadFile(folder).GetAllSensors().Single()
        pump.Master = hub
        Await pump.ReadDataAsync()
        Assert.Equal(DeviceStatus.Active, pump.Status)
        Assert.Equal({"3.14", "-1"}, pump.Readings.Select(Function(r) r.Value))
      Finally
        hub.Close()
        slave.Close()
      End Try
    End Function

    <Fact>
    Public Sub A64BitInitValueLoads()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Modbus><Text74>m</Text74><Text113>Pump</Text113><Text34>9</Text34><Type>Modbus</Type><Text161>" &
        "<Text162><Text82>Holding</Text82><Text34>10</Text34><Text164>Unsigned64BitInteger</Text164><Text165>Init</Text165><Text166>5000000000</Text166></Text162></Text161></Modbus></Sensors>")
      Dim pump As Modbus = LoadFile(folder).GetAllSensors().Single()
      Assert.Equal(5000000000UL, pump.Parameters.Single().InitVal)
    End Sub

    <Fact>
    Public Sub TheHubSelectsWritesAndReadsASlave()
      Dim slave As ModbusSlave = Devices.Start("modbus:0:9:10=0;11=0;20=16457;21=0;30=1")
      Dim hub = OpenHub(slave)
      Try
        Assert.True(hub.SetSlave(9))
        Assert.False(hub.SetSlave(8))

        Dim level As New Modbus.Parameter With {.Type = "Holding", .Address = "10", .Repres = Modbus.Representation.Unsigned32BitInteger,
                                                .Endian = Modbus.Endianness.LittleEndianByteSwapped, .Scale = 0.5, .Offset = 1, .Precis = 1}
        Dim reading As New Modbus.Reading
        hub.SetValue(9, level, reading, 70000UL)
        Assert.Equal(CUShort(70000 And &HFFFF), slave.Registers(10))
        Assert.Equal(1US, slave.Registers(11))
        hub.ReadData(9, level, reading)
        Assert.Equal(Modbus.State.Valid, reading.State)
        Assert.Equal("11700001", reading.RawData)
        Assert.Equal("35001", reading.Value)

        Dim pressure As New Modbus.Parameter With {.Type = "Input", .Address = "20", .Repres = Modbus.Representation.Single32BitFloat, .Scale = 1, .Precis = 2}
        hub.ReadData(9, pressure, reading)
        Assert.Equal("3.14", reading.Value)

        Dim valve As New Modbus.Parameter With {.Type = "Coil", .Address = "30"}
        hub.ReadData(9, valve, reading)
        Assert.Equal("True", reading.Value)

        Dim missing As New Modbus.Parameter With {.Type = "Holding", .Address = "40", .Repres = Modbus.Representation.Signed16BitInteger, .Scale = 1}
        Assert.Throws(Of SensorHub.DeviceException)(Sub() hub.ReadData(9, missing, reading))
        Assert.Equal(Modbus.State.IllegalAddr, reading.State)
      Finally
        hub.Close()
        slave.Close()
      End Try
    End Sub
  End Class
End Namespace
