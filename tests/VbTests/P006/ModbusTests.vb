Imports DeviceStandIn
Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class ModbusTests

    ''' <summary>
    ''' With StringTable's placeholders the date format is "Text160", so every Modbus object throws
    ''' as it is made, and a Modbus node stops the loading of the sensor file.
    ''' </summary>
    <Fact>
    Public Sub UnderThePlaceholdersNoModbusDeviceCanBeMade()
      Assert.Throws(Of InvalidCastException)(Function() New Modbus(1, "Pump"))
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Modbus><Text74>m</Text74><Text113>Pump</Text113><Text34>1</Text34><Type>Modbus</Type></Modbus></Sensors>")
      Assert.Throws(Of InvalidCastException)(Sub() LoadFile(folder).GetAllSensors())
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
