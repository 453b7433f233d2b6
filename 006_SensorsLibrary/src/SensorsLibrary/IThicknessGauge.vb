Namespace SensorsLibrary
    ''' <summary>
    ''' Values are explicit, so adding a member doesn't renumber the others. Undefined is 0, the
    ''' value of an unset field.
    ''' </summary>
    Public Enum SensorTypes
        Undefined = 0
        Keller = 1
        Analox = 2
        SatSystems = 3
        Cygnus = 4
        NmeaPos = 5
        Modbus = 6
    End Enum
    ''' <summary>
    ''' DiscoverSensor Enum define the type of Sensors supported
    ''' </summary>
    Public Enum SensorHubType
        ''' <summary>
        ''' The order here differs from SensorTypes and has no Undefined member, so the same device
        ''' gets different numbers: Keller is 1 there but KellerDepthmeter is 0 here. Map between
        ''' the two enums by name, never by integer cast.
        ''' </summary>
        KellerDepthmeter = 0
        SatSystemsGasAnalyzer = 1
        AnaloxGasAnalyzer = 2
        NmeaPositioningDevice = 3
        CygnusThicknessGauge = 4
        ModbusGeneric = 5
    End Enum

    Public Interface IThicknessGauge
        Inherits ISensor

        ReadOnly Property IsReading As Boolean

        ReadOnly Property Value As Double

        ''' <summary>
        ''' Threshold level on the signal to register a thickness
        ''' </summary>
        ''' <remarks>Short-cut Property for the Strenght Configuration Property</remarks>
        ReadOnly Property Strength As Integer

        ''' <summary>
        ''' Short-cut Property for the Imperial Configuration Property
        ''' </summary>
        Property Imperial As Boolean

        ''' <summary>
        ''' Short-cut Property for the Velocity Configuration Property
        ''' </summary>
        Property Velocity As Short

        ''' <summary>
        ''' Short-cut Property for the Range Configuration Property
        ''' </summary>
        Property Range As SensorHub.CygnusRange

        ''' <summary>
        ''' Short-cut Property for the Echo Configuration Property
        ''' </summary>
        Property Echo As SensorHub.CygnusEcho

        ''' <summary>
        ''' Short-cut Property for the DeepCoat Configuration Property
        ''' </summary>
        Property DeepCoat As Boolean

        ''' <summary>
        ''' Short-cut Property for the Configuration Probe Property
        ''' </summary>
        Property Probe As SensorHub.CygnusProbe

        ''' <summary>
        ''' Asynchronously send the probe configuration to the device
        ''' </summary>
        ''' <returns>A Task that completes when the write is finished</returns>
        Function SetConfigurationAsync() As Task

    End Interface
End Namespace
