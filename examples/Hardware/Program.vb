Imports HardwareLibrary

''' <summary>
''' Takes a snapshot of this machine's hardware, lists the serial hubs on its USB-serial adapters,
''' then scans each port named on the command line as a hub and reads each device found once.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim pc As New Hardware
        pc.Init()
        Console.WriteLine($"Driver signing: {pc.Certification}, firmware: {pc.FirmwareType}, Secure Boot: {pc.SecureBoot}")
        For Each port In pc.SerialPorts
            Console.WriteLine($"Serial port {port.ComPort}: {port.HardwareId}")
        Next
        For Each device In pc.UsbDevices
            Console.WriteLine($"USB device {device.HardwareId}: {device.DriverDesc}, driver {device.DriverName}")
        Next
        Dim hubs As New List(Of SerialHub)(pc.ListSerialHubs())
        Console.WriteLine($"{hubs.Count} serial hub(s) on USB-serial adapters")

        For Each portName In args
            Dim hub As New SerialHub
            hub.Open(portName)
            hub.ListSensors().Wait()
            hubs.Add(hub)
        Next
        For Each hub In hubs
            Dim kinds = [Enum].GetValues(GetType(SerialHub.SerialHubType)).Cast(Of SerialHub.SerialHubType)().Where(Function(k) (hub.HubType And k) <> 0)
            Console.WriteLine($"Hub {hub.PortName}: {String.Join(", ", kinds)}")
            hub.Open(hub.PortName)
            For Each slave In hub.Slaves
                If slave.Type = SerialHub.SlaveType.KellerDepthmeter Then
                    Console.WriteLine($"  Keller {slave.Address}: {hub.Keller_GetReading(slave.Address, 1)} bar, {hub.Keller_GetReading(slave.Address, 4)} °C")
                Else
                    Dim gas = hub.SatSystems_GetReadings(slave.Address)
                    Console.WriteLine($"  SatSystems {slave.Address} ({hub.SatSystems_GetModel(slave.Address)}): {gas.Value1} {gas.Unit1}, {gas.Value2} {gas.Unit2}")
                End If
            Next
            If (hub.HubType And SerialHub.SerialHubType.AnaloxGasSensor) <> 0 Then
                Threading.Thread.Sleep(1200)
                Dim gas = hub.Analox_GetReadings()
                Console.WriteLine($"  Analox: {gas.Value1} {gas.Unit1} at {gas.Date}")
            End If
            hub.Close()
        Next
    End Sub
End Module
