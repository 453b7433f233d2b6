Imports DeviceStandIn

Namespace P006
  <Collection("P006")>
  Public Class StartTests

    ''' <summary>
    ''' App.exe started on a data folder with the device stand-ins: it finds each device's hub,
    ''' polls, and writes the raw CSV logs with the values the devices send; the video manager starts too.
    ''' </summary>
    <Fact>
    Public Sub TheProgramPollsTheDevicesAndLogsTheirValues()
      Dim keller = Devices.Start("keller:0:1:2.75:19.5")
      Dim sat = Devices.Start("satsystems:0:2:SAT-4:20.9 %O2;0.04 %CO2")
      Dim analox = Devices.Start("analox:0:OK:%O2=21.5")
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml",
        "<Sensors>" &
        $"<VirtualPort>127.0.0.1:{keller.Port}</VirtualPort><VirtualPort>127.0.0.1:{sat.Port}</VirtualPort><VirtualPort>127.0.0.1:{analox.Port}</VirtualPort>" &
        "<Depthmeter><ID>d</ID><DeviceName>Bell</DeviceName><Address>1</Address><Type>Keller</Type></Depthmeter>" &
        "<GasAnalyzer><ID>s</ID><DeviceName>Chamber</DeviceName><Address>2</Address><Type>SatSystems</Type></GasAnalyzer>" &
        "<GasAnalyzer><ID>a</ID><DeviceName>Analox</DeviceName><Address>300</Address><Type>Analox</Type></GasAnalyzer>" &
        "<Depthmeter><ID>ds</ID><DeviceName>Depth sim</DeviceName><Address>-887</Address><Pressure>3</Pressure></Depthmeter>" &
        "</Sensors>")
      Dim app = Path.Combine(Path.GetDirectoryName(GetType(StartTests).Assembly.Location), "App.exe")
      Dim info As New ProcessStartInfo("mono", $"""{app}"" ""{folder}""") With {.UseShellExecute = False}
      Dim raw = folder & "RawData" & Path.DirectorySeparatorChar & Now.ToString("yyyy-MM-dd") & "_Sensor_"
      Dim logs = {raw & "Depth_1.csv", raw & "SatSystems_2.csv", raw & "Analox_300.csv"}
      Using program = Process.Start(info)
        Try
          Dim waited = Stopwatch.StartNew
          While waited.ElapsedMilliseconds < 20000 AndAlso Not logs.All(Function(f) File.Exists(f) AndAlso File.ReadAllLines(f).Length >= 2)
            Assert.False(program.HasExited)
            Threading.Thread.Sleep(200)
          End While
        Finally
          If Not program.HasExited Then program.Kill()
          keller.Close() : sat.Close() : analox.Close()
        End Try
      End Using
      Assert.EndsWith(",2.75,NaN,19.5", File.ReadAllLines(logs(0))(1))
      Assert.EndsWith(",20.9,0.04,0,0", File.ReadAllLines(logs(1))(1))
      Assert.EndsWith(",21.5,0,0,0", File.ReadAllLines(logs(2))(1))
      ' The video manager started beside the sensors: no board here, so an empty camera list.
      Assert.True(File.Exists(folder & "axcameras.xml"))
    End Sub
  End Class
End Namespace
