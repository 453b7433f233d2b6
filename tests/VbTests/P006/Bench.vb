Imports DeviceStandIn
Imports SensorsLibrary

Namespace P006
  ''' <summary>The P006 tests share SensorModule's state, so they run one after the other.</summary>
  <CollectionDefinition("P006")>
  Public Class P006Collection
  End Class

  Friend Module Bench
    ''' <summary>A new temporary data folder, absolute and ending with a separator.</summary>
    Friend Function NewFolder() As String
      Dim folder = Path.Combine(Path.GetTempPath(), "p006-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
      Directory.CreateDirectory(folder)
      Return folder
    End Function

    Friend Function OpenHub(device As Device) As SensorHub
      Dim hub As New SensorHub("127.0.0.1:" & device.Port)
      hub.Open()
      Return hub
    End Function

    Friend Function LoadFile(folder As String, Optional ui As System.Windows.Threading.Dispatcher = Nothing) As XmlFile_Sensors
      Dim file As New XmlFile_Sensors(ui, folder)
      file.LoadXmlDocument()
      Return file
    End Function

    Friend Function CsvLines(name As String) As String()
      Return File.ReadAllLines(SM_RawData & Now.ToString("yyyy-MM-dd") & "_Sensor_" & name & ".csv")
    End Function

    ''' <summary>Waits up to 3 s for the Analox listener's first reading of the address.</summary>
    Friend Async Function AnaloxReadingArrives(address As Integer) As Task
      Dim waited = Stopwatch.StartNew
      While waited.ElapsedMilliseconds < 3000 AndAlso Not SM_AnaloxBroadcast.Readings.ContainsKey(address)
        Await Task.Delay(50)
      End While
    End Function

    Friend Sub Reset()
      SM_RawData = ""
      SM_SensorsFile = Nothing
      SyncLock SM_AnaloxBroadcast.ReadingsLock
        SM_AnaloxBroadcast.Readings.Clear()
      End SyncLock
    End Sub
  End Module
End Namespace
