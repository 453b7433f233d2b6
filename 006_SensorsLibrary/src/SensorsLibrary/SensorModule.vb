Imports System.Runtime.CompilerServices
Imports System.Windows.Threading

Namespace SensorsLibrary
''' <summary>
''' State the sensors share, and the jobs the program's start runs on them: give each sensor the
''' hub its device answers on, and listen to the Analox broadcasts.
''' </summary>
Friend Module SensorModule

    ''' <summary>
    ''' Folder of the raw CSV logs, ending with a separator; "" writes none.
    ''' </summary>
    Friend SM_RawData As String = ""

    ''' <summary>
    ''' The latest Analox broadcast of each Analox address, kept by StartAnaloxListener.
    ''' </summary>
    Friend SM_AnaloxBroadcast As New AnaloxBroadcast

    ''' <summary>
    ''' Runs the Modbus read loop for the UI timer; Nothing runs it in place.
    ''' </summary>
    Friend onUITimer As Action(Of Action)

    ''' <summary>
    ''' The sensor file the program loaded; SM_UpdateDepthmeter stores into it.
    ''' </summary>
    Friend SM_SensorsFile As XmlFile_Sensors

    Friend Class AnaloxBroadcast
        Friend ReadOnly ReadingsLock As New Object
        Friend ReadOnly Readings As New Dictionary(Of Integer, GasAnalyzer_Data)
    End Class

    ''' <summary>
    ''' Stores a depth meter whose surface reference changed (called from a worker thread).
    ''' </summary>
    Friend Sub SM_UpdateDepthmeter(dm As IDepthmeter)
        SM_SensorsFile?.UpdateSensor(dm)
    End Sub

    ''' <summary>
    ''' Runs action on the dispatcher's thread: in place when the caller is on it, else through
    ''' Invoke with a priority (the form of Invoke that Mono also has).
    ''' </summary>
    <Extension>
    Friend Sub InvokeOnUI(ui As Dispatcher, action As Action)
        If ui.CheckAccess() Then action() Else ui.Invoke(DispatcherPriority.Send, action)
    End Sub

    ''' <summary>
    ''' Opens each hub; a hub that fails to open stays closed, and its sensors are not read.
    ''' </summary>
    Friend Sub OpenHubs(hubs As IEnumerable(Of SensorHub))
        For Each h In hubs
            Try
                h.Open()
            Catch ex As Exception
                Trace.WriteLine(h.PortName & ": " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The sensors carry no port, so each one without a Master gets the first open hub its device
    ''' answers on (the simulations need none). Keller, SatSystems and Modbus devices can share a
    ''' bus, one sensor of a kind at an address; a hub carrying a device that talks by itself
    ''' (Analox, NMEA, Cygnus) serves that one sensor. A thickness gauge then gets its configuration.
    ''' </summary>
    Friend Sub AssignMasters(sensors As IEnumerable(Of ISensor), hubs As IEnumerable(Of SensorHub))
        Dim bus() As SensorTypes = {SensorTypes.Keller, SensorTypes.SatSystems, SensorTypes.Modbus}
        Dim served = Function(h As SensorHub) sensors.Where(Function(x) x.Master Is h)
        For Each s In sensors
            If TypeOf s Is Form OrElse s.Master IsNot Nothing Then Continue For
            Dim kind As SensorTypes = s.Type
            Dim candidates = hubs.Where(Function(h) h.IsOpen AndAlso (Not served(h).Any OrElse (bus.Contains(kind) AndAlso served(h).All(Function(x) bus.Contains(x.Type) AndAlso Not (x.Type = kind AndAlso x.Address = s.Address))))).
                OrderBy(Function(h) If(served(h).Any(Function(x) x.Type = kind), 0, 1))
            ' Probed in order, one by one: the first hub that answers is the sensor's.
            For Each h In candidates.ToList()
                If Answers(h, s) Then
                    s.Master = h
                    Exit For
                End If
            Next
            If s.Master IsNot Nothing AndAlso TypeOf s Is IThicknessGauge Then DirectCast(s, IThicknessGauge).SetConfigurationAsync()
        Next
    End Sub

    Private Function Answers(h As SensorHub, s As ISensor) As Boolean
        Try
            Select Case s.Type
                Case SensorTypes.Keller
                    Return h.Keller_InitializeSlave(CByte(s.Address))
                Case SensorTypes.SatSystems
                    Return h.SatSystems_GetModel(CUShort(s.Address)) IsNot Nothing
                Case SensorTypes.Analox
                    Return Not h.Analox_GetReadings(s.Address).IsEmpty
                Case SensorTypes.NmeaPos
                    Dim parsed As IEnumerable(Of Object) = h.Nmea_GetReadings(True)
                    Return parsed IsNot Nothing AndAlso parsed.Any(Function(o) Not TypeOf o Is Boolean)
                Case SensorTypes.Cygnus
                    Return Not h.Cygnus_GetReadings().IsEmpty
                Case SensorTypes.Modbus
                    Return h.SetSlave(s.Address)
            End Select
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For each Analox analyser with a hub, a background thread keeps the latest line of its
    ''' broadcast in SM_AnaloxBroadcast, and drops it when the analyser has been silent for 5 s or
    ''' its hub is no longer open (the thread then ends).
    ''' </summary>
    Friend Sub StartAnaloxListener(sensors As IEnumerable(Of ISensor))
        For Each s In sensors.Where(Function(x) x.Type = SensorTypes.Analox AndAlso x.Master IsNot Nothing)
            Dim hub As SensorHub = s.Master, addr As Integer = s.Address
            Dim listener As New Threading.Thread(Sub()
                                                     Dim heard As Date = Now
                                                     While hub.IsOpen
                                                         Dim reading As New GasAnalyzer_Data With {.IsEmpty = True}
                                                         Try
                                                             reading = hub.Analox_GetReadings(addr)
                                                         Catch ex As Exception
                                                             Threading.Thread.Sleep(300)
                                                         End Try
                                                         SyncLock SM_AnaloxBroadcast.ReadingsLock
                                                             If Not reading.IsEmpty Then
                                                                 SM_AnaloxBroadcast.Readings(addr) = reading
                                                                 heard = Now
                                                             ElseIf Now.Subtract(heard).TotalSeconds > 5 Then
                                                                 SM_AnaloxBroadcast.Readings.Remove(addr)
                                                             End If
                                                         End SyncLock
                                                     End While
                                                     SyncLock SM_AnaloxBroadcast.ReadingsLock
                                                         SM_AnaloxBroadcast.Readings.Remove(addr)
                                                     End SyncLock
                                                 End Sub) With {.IsBackground = True}
            listener.Start()
        Next
    End Sub

    ''' <summary>
    ''' Opens the hubs that are closed, gives a hub to the sensors that have none and starts the
    ''' Analox listener of those that get one or whose hub opened again. The start runs it, and
    ''' then the poll from time to time.
    ''' </summary>
    Friend Sub ConnectSensors(sensors As IEnumerable(Of ISensor), hubs As IEnumerable(Of SensorHub))
        Dim closed As List(Of SensorHub) = hubs.Where(Function(h) Not h.IsOpen).ToList()
        Dim waiting As List(Of ISensor) = sensors.Where(Function(s) s.Master Is Nothing OrElse closed.Contains(s.Master)).ToList()
        OpenHubs(closed)
        AssignMasters(sensors, hubs)
        StartAnaloxListener(waiting)
    End Sub

End Module
End Namespace
