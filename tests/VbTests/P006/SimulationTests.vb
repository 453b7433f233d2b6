Imports System.Windows.Forms
Imports System.Windows.Threading
Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class SimulationTests

    Private Const Simulations As String =
      "<Sensors><GasAnalyzer><ID>g</ID><DeviceName>Gas sim</DeviceName><Address>-885</Address>" &
      "<Value1>20.5</Value1><Unit1>%O2</Unit1><Value2>3</Value2><Unit2>ppm</Unit2></GasAnalyzer>" &
      "<Depthmeter><ID>d</ID><DeviceName>Depth sim</DeviceName><Address>-890</Address><Pressure>2.5</Pressure></Depthmeter>" &
      "<Depthmeter><ID>x</ID><DeviceName>Not a simulation</DeviceName><Address>-893</Address></Depthmeter></Sensors>"

    <Fact>
    Public Sub SimulationsOpenAsWindowsAndGiveBackWhatIsTyped()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", Simulations)
      Dim sensorsfile = LoadFile(folder, Dispatcher.CurrentDispatcher)
      SM_SensorsFile = sensorsfile
      Dim sensors = sensorsfile.GetAllSensors()
      Try
        Assert.Equal(2, sensors.Count)
        Dim depth = Assert.IsType(Of DepthmeterSimulation)(sensors(0))
        Dim gas = Assert.IsType(Of GasAnalyzerSimulation)(sensors(1))
        Assert.True(depth.Visible AndAlso gas.Visible)
        Assert.Equal("Depth sim", depth.DeviceName)

        gas.ReadDataAsync().Wait()
        Assert.Equal({20.5, 3.0}, {gas.Value1, gas.Value2})
        Assert.Equal({"%O2", "ppm"}, {gas.Unit1, gas.Unit2})
        gas.NUD_Value1.Value = 12.5D
        gas.Tb_Unit1.Text = "%He"
        gas.ReadDataAsync().Wait()
        Assert.Equal(12.5, gas.Value1)
        Assert.Equal("%He", gas.Unit1)

        depth.NUD_Pressure.Value = 4D
        depth.NUD_Temperature.Value = 18D
        depth.ToggleReferenceReading()
        ' The windows put the WinForms context on this thread: the reading ends through its messages.
        Dim reading = depth.ReadDataAsync()
        Dim waited = Stopwatch.StartNew
        While Not reading.IsCompleted AndAlso waited.ElapsedMilliseconds < 5000
          Application.DoEvents()
        End While
        Assert.Equal(4.0, depth.Pressure)
        Assert.Equal(18.0, depth.Temperature)
        Assert.Equal(4.0, depth.SurfaceReference)
        Assert.Contains("<SurfaceReference>4</SurfaceReference>", File.ReadAllText(folder & "axsensors.xml"))
      Finally
        sensors.OfType(Of Form).ToList.ForEach(Sub(f) f.Close())
        Reset()
      End Try
    End Sub

    <Fact>
    Public Sub SimulationsMadeInTheProgramAreStoredAndComeBack()
      Dim folder = NewFolder()
      Dim ui = Dispatcher.CurrentDispatcher
      Dim file = LoadFile(folder, ui)
      Dim made As New List(Of Form)
      Try
        Dim gas As New GasAnalyzerSimulation(ui, -886, "Gas sim")
        Dim depth As New DepthmeterSimulation(ui, -888, "Depth sim")
        made.AddRange({gas, depth})
        gas.NUD_Value3.Value = 7.5D
        gas.Tb_Unit3.Text = "%N2"
        depth.NUD_Pressure.Value = 3.25D
        Assert.True(file.AddSensor(gas, False))
        Assert.True(file.AddSensor(depth, False))

        Dim back = LoadFile(folder, ui).GetAllSensors()
        made.AddRange(back.OfType(Of Form))
        Assert.Equal({"Depth sim", "Gas sim"}, back.Select(Function(s) s.DeviceName).ToArray)
        Dim gasback = DirectCast(back(1), GasAnalyzerSimulation)
        gasback.ReadDataAsync().Wait()
        Assert.Equal(7.5, gasback.Value3)
        Assert.Equal("%N2", gasback.Unit3)
        Assert.Equal(3.25D, DirectCast(back(0), DepthmeterSimulation).NUD_Pressure.Value)
      Finally
        made.ForEach(Sub(f) f.Close())
      End Try
    End Sub

    <Fact>
    Public Sub WithoutADispatcherNoSimulationIsMadeAndABadOneClosesItsWindow()
      Dim folder = NewFolder()
      File.WriteAllText(folder & "axsensors.xml", Simulations)
      Assert.Empty(LoadFile(folder).GetAllSensors())

      Dim before = Application.OpenForms.Count
      File.WriteAllText(folder & "axsensors.xml", "<Sensors><Depthmeter><ID></ID><DeviceName>D</DeviceName><Address>-887</Address></Depthmeter></Sensors>")
      Assert.Empty(LoadFile(folder, Dispatcher.CurrentDispatcher).GetAllSensors())
      Assert.Equal(before, Application.OpenForms.Count)
    End Sub
  End Class
End Namespace
