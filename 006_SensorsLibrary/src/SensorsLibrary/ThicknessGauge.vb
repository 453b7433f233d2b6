Namespace SensorsLibrary
Friend Class ThicknessGauge
Implements IThicknessGauge

    'Notes:
    '=====>
    'By default, sensors are declared as being capable of reading imperial or metrical output, consequently all sensor types will at least contain the 'Imperial' property. Sensors able to supply such capability will be set with this value as True, ie Mahr OP-15 digimatic micrometer. Conversely, those sensors only outeputing metrical measures must have this value set as False because the underlying 'inch-to-millimeters' conversion logic is English-applicable only. Note that la this library metric/imperial conversions are made at the reading level : the internal measuring unit is the millimeter. ie the 'Decimeter' class only outputs raw data.
    '=====


#Region "IThicknessGauge"

    'Declarations
    '============
    'Contains read errors
    '- in normal situations ie under normal conditions of use, TG's very rarely return a read error (too often, post-read analysis check that the measured values are within acceptable ranges and expected distributions ie that there are no missing zeroes or similar transcription errors > any measured value which fails to pass these tests shall be reported to the user in the normal way to ensure proper handing).
    'But, noisy environements do occasionally cause communication errors, and/or sometimes TG's may be plugged and withdrawn from their intended sockets. Because the module actively manages 'active' sensors, failure to read from these, consequently, leads to (1st) the active sensor being declared as in 'error' then (2nd) be removed from active reading. At this stage, and only at this stage, should a 'status change event be raised. In essence, in these circumstance, active sensors shall esssentially, even if temporarily, disappear.
    '- a minor complication lies in that TGs are exceedingly slow. Contrary to masterflex (2 second reading approximaltely), this is not such a big issue, but this nonetheless implies gauge reading must be asynchronous, because otherwise, for each read, all other acvite sensors shall be awaiting for their data.
    Private readerrors As Integer = 0


    'Common properties. Note that with the exception of the 'DeviceName' only, the user may not change these values's
    Public Property ID As String Implements ISensor.ID
    Public Property DeviceName As String Implements ISensor.DeviceName
    Public Property Master As SensorHub Implements ISensor.Master
    'Sensor status
    Public ReadOnly Property IsReading As Boolean Implements IThicknessGauge.IsReading
    Public ReadOnly Property Address As Integer Implements ISensor.Address
    Public ReadOnly Property Serial As String Implements ISensor.Serial
    Public ReadOnly Property Type As SensorTypes = SensorTypes.Cygnus Implements ISensor.Type
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements ISensor.Status
    Public ReadOnly Property ReadingTimeStamp As Date Implements ISensor.ReadingTimeStamp
    'Data measures
    Public ReadOnly Property Strength As Integer Implements IThicknessGauge.Strength
    Public ReadOnly Property Value As Double Implements IThicknessGauge.Value
    '- actual sensor value, possibly subject to a surface reference setting
    Private _surfacereference As Double = Double.NaN

    'Direct interface properties settings
    '====================================
    Public Property Imperial As Boolean = True Implements IThicknessGauge.Imperial
    '- imperial settings allowing for inch to millimeter conversions
    Public Property Velocity As Short = 2331 Implements IThicknessGauge.Velocity
    Public Property Range As SensorHub.CygnusRange = SensorHub.CygnusRange.Auto Implements IThicknessGauge.Range
    Public Property Echo As SensorHub.CygnusEcho = SensorHub.CygnusEcho.MultipleEcho Implements IThicknessGauge.Echo
    Public Property DeepCoat As Boolean = False Implements IThicknessGauge.DeepCoat
    Public Property Probe As SensorHub.CygnusProbe = SensorHub.CygnusProbe.S2C Implements IThicknessGauge.Probe

    Friend ReadOnly Property XmlLoadingFailed As Boolean

#End Region

#Region "Events"
    Public Event NewReading As EventHandler Implements ISensor.NewReading
    Public Event NewStatus As EventHandler Implements ISensor.NewStatus
#End Region

#Region "Creation/Destruction"

    'Creates instance from XmlNode
    Friend Sub New(ByVal node As Xml.XmlNode)
        MyBase.New()
        LoadFromXmlNode(node)
    End Sub

    'Creates instance for application
    Friend Sub New(ByVal address As Integer, Optional ByVal devicename As String = "")
        MyBase.New()
        'Key properties
        Me._Address = -1
        Me._Type = SensorTypes.Cygnus
        If String.IsNullOrWhiteSpace(devicename) Then
            ' Without a name, the address is used, e.g. address 5 gives "Serial 5".
            Me._DeviceName = "Serial " & address.ToString
        Else : Me._DeviceName = devicename
        End If
    End Sub

#End Region

#Region "Thickness routine"

    'Thickness gauge reading routines are not handled as polymorphs. However, slow ADC reading procedures can be best managed using asynchronous procedures at the deviceclass level.
    'In practice, TG's when triggered will require a heavy 2-second wait before delivering their valued. Were we to not manage this process asynchroneously, reading cycle would freeze and continuity would be lost for all ohter active sensors.

    'In a TG instance with single manager class, a 'begin reading cycle' request is issued for each TG instance and further reading occurs simultaneously.

    Private Function InitializeDeviceAsync() As Task(Of Boolean)

        Return Task.Run(Function()

                            Try

                                Me.SetConfigurationAsync().GetAwaiter().GetResult()
                                'If above call failed to produce an error, then assume setstettings was a success
                                Return True

                            Catch ex As Exception
                                'ugly but probably implies we were unable to set settings to the device ie that device is missing or in error
                                Return False
                            End Try

                        End Function)

    End Function

    'As per corresponding routine, following task and underlying thread are supervised by the 'Master' instance of the Sensor Hub class.
    Private Function ReadValuesAsync() As Task(Of ThicknessGauge_Data)

        ' The hub read can take about two seconds. Running it on the thread pool keeps other
        ' sensors' read cycles moving.
        Return Task.Run(Function()

                            Try
                                ' Only Cygnus gauges query the hub. Any other type returns an
                                ' empty reading, which ReadDataAsync counts as a read error.
                                If Me._Type = SensorTypes.Cygnus Then Return Me.Master.Cygnus_GetReadings() Else Return New ThicknessGauge_Data With {.IsEmpty = True} 'ie Type.Decimeter / Type.Meter (inhbitor only)
                            Catch ex As Exception
                                ' Exceptions become an empty reading, which the caller counts as a
                                ' read error.
                                Return New ThicknessGauge_Data With {.IsEmpty = True}
                            End Try

                        End Function)

    End Function

    Friend Function CreateXmlNode(ByVal xmlDoc As Xml.XmlDocument, ByVal nodename As String) As Xml.XmlElement Implements ISensor.CreateXmlNode
        'Create the root entry point for current sensor
        Dim node As Xml.XmlElement = xmlDoc.CreateElement(nodename)
        'Append sensor properties 'one by one to the root node
        XmlUtilities.AppendChild(xmlDoc, node, Me.ID, "ID")
        XmlUtilities.AppendChild(xmlDoc, node, Me.DeviceName, "DeviceName")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Address, "Address")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Imperial, "Imperial")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Velocity, "Velocity")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Range, "Range")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Echo, "Echo")
        XmlUtilities.AppendChild(xmlDoc, node, Me.DeepCoat, "DeepCoat")
        XmlUtilities.AppendChild(xmlDoc, node, Me.Probe, "Probe")
        ' Type is written but never read back. Loaded instances keep the Cygnus default.
        XmlUtilities.AppendChild(xmlDoc, node, Me.Type, "Type")
        Return node
    End Function

    Friend Sub LoadFromXmlNode(ByVal node As Xml.XmlNode) Implements ISensor.LoadFromXmlNode
        'Initialize
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Return
        End If
        'Load properties from XML
        ID = XmlUtilities.LoadElement_String(node, "ID", Nothing)
        ' The older element name "Name" is also accepted when "DeviceName" is absent.
        DeviceName = XmlUtilities.LoadElement_String(node, {"DeviceName", "Name"}, Nothing)
        _Address = XmlUtilities.LoadElement_Integer(node, "Address", 0)
        ' A missing Imperial element loads as False, not the True used for new instances.
        Me.Imperial = XmlUtilities.LoadElement_Boolean(node, "Imperial", False)
        ' The Integer is narrowed to Short, so a stored velocity above 32767 throws
        ' OverflowException.
        Me.Velocity = XmlUtilities.LoadElement_Integer(node, "Velocity", 0)
        ' Enum.TryParse writes the enum's default value when the text does not parse. The property
        ' is then set to that value, not left at Auto.
        [Enum].TryParse(XmlUtilities.LoadElement_String(node, "Range", String.Empty), Me.Range)
        [Enum].TryParse(XmlUtilities.LoadElement_String(node, "Echo", String.Empty), Me.Echo)
        Me.DeepCoat = XmlUtilities.LoadElement_Boolean(node, "DeepCoat", False)
        ' As with Range, an unparseable Probe becomes the enum's default value, not S2C.
        [Enum].TryParse(XmlUtilities.LoadElement_String(node, "Probe", String.Empty), Me.Probe)
        'Check that instance is valid
        If ID = Nothing Or DeviceName = Nothing Or Address = Nothing Then
            _XmlLoadingFailed = True
            Return
        End If
    End Sub

    Friend Async Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync
        'Ensure not in a parallel process
        _IsReading = True
        'Shall only perform reading operations if Master is read to provide data
        If Me.Master?.IsOpen Then

            'Query device (asynchronous) > on error, a NULL object shall be returned
            Dim Flag_Error As Boolean = False
            Dim reading As Object = Nothing
            Try : reading = Await Me.ReadValuesAsync()
            Catch ex As Exception : reading = Nothing
            End Try
            ' reading is declared as Object, so IsEmpty, Serial and Value are resolved late at run
            ' time. A Nothing result or an empty reading both take the read-error path below.
            If reading Is Nothing OrElse reading.IsEmpty Then Flag_Error = True

            'If task was successful in reading the value
            If Not Flag_Error Then
                'Reset read error accumulator
                readerrors = 0
                'Set read values to device
                Me._ReadingTimeStamp = Now
                Me._Serial = reading.Serial
                Me._Value = reading.Value
                'Fire new reading event
                RaiseEvent NewReading(Me, Nothing)
                'Update sensor status
                If Me.Status <> DeviceStatus.Active Then Me._Status = DeviceStatus.Active
                ' NewStatus is raised after every successful read, even when the status was
                ' already Active. Handlers must tolerate repeats.
                RaiseEvent NewStatus(Me, Nothing)
                'Ensure moduleis in reading state only during procedure ie avoid unnecessary thread collisions
                _IsReading = False
                Return
            End If

        End If
        'Accumulate read errors
        If Me.Status = DeviceStatus.Active Then
            ' Errors are counted only while the sensor is Active. Inactive or Lost sensors fail
            ' silently and never raise NewStatus from here.
            readerrors += 1
            'The following is necessary in the event a sensor if physiccaly removed while its object lives on : it shall then indefinitely attempt to read it, generating constant read errors
            If readerrors > 3 Then
                ' The count is cleared so that a sensor that comes back and fails again starts a
                ' fresh count of four.
                readerrors = 0
                'Update sensor status
                Me._Status = DeviceStatus.Lost
                'Fire status lost event (but NO reading event)
                RaiseEvent NewStatus(Me, Nothing)
            End If
        End If
        'Ensure moduleis in reading state only during procedure ie avoid unnecessary thread collisions
        _IsReading = False
    End Function

    Friend Async Function SetConfigurationAsync() As Task Implements IThicknessGauge.SetConfigurationAsync
        ' Master must be set before calling this, or the call throws NullReferenceException.
        Me.Master.Cygnus_SetConfiguration(Imperial, Velocity, Range, Echo, DeepCoat, Probe)
    End Function

#End Region


End Class
End Namespace
