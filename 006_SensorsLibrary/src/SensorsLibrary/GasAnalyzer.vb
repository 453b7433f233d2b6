' Models one gas analyzer reached through a SensorHub master, either by its own queries or through
' a shared Analox broadcast cache. An instance is built from an XML node or from an address, and
' the address range picks the protocol type. ReadDataAsync is the polling entry point. It first
' checks the broadcast cache under its lock. Otherwise, if the master is open, it initialises the
' device and reads values through ReadValuesAsync. It then stores the values, raises NewReading
' and NewStatus, and appends a CSV line to a daily raw-data file.
Imports System.Xml

Namespace SensorsLibrary
Friend Class GasAnalyzer
    Implements IGasAnalyzer

    ''' <summary>
    ''' Counts consecutive failed polls while the device is Active. Any successful reading resets
    ''' it, and so does the switch to Lost.
    ''' </summary>
    Private readerrors As Integer = 0

    Public Event NewReading As EventHandler Implements IGasAnalyzer.NewReading
    Public Event NewStatus As EventHandler Implements IGasAnalyzer.NewStatus

    Public Property ID As String Implements IGasAnalyzer.ID
    Public Property DeviceName As String Implements IGasAnalyzer.DeviceName
    Public Property Master As SensorHub Implements IGasAnalyzer.Master

    Public ReadOnly Property IsReading As Boolean Implements IGasAnalyzer.IsReading
    Public ReadOnly Property Address As Integer Implements IGasAnalyzer.Address
    Public ReadOnly Property Serial As String Implements IGasAnalyzer.Serial
    ''' <summary>
    ''' Only the constructors and LoadFromXmlNode set the type, so an instance keeps Undefined only
    ''' if neither assigns it.
    ''' </summary>
    Public ReadOnly Property Type As SensorTypes = SensorTypes.Undefined Implements IGasAnalyzer.Type
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements IGasAnalyzer.Status
    Public ReadOnly Property ReadingTimeStamp As Date Implements IGasAnalyzer.ReadingTimeStamp
    Public ReadOnly Property Value1 As Double Implements IGasAnalyzer.Value1
    Public ReadOnly Property Unit1 As String Implements IGasAnalyzer.Unit1
    Public ReadOnly Property Value2 As Double Implements IGasAnalyzer.Value2
    Public ReadOnly Property Unit2 As String Implements IGasAnalyzer.Unit2
    Public ReadOnly Property Value3 As Double Implements IGasAnalyzer.Value3
    Public ReadOnly Property Unit3 As String Implements IGasAnalyzer.Unit3
    Public ReadOnly Property Value4 As Double Implements IGasAnalyzer.Value4
    Public ReadOnly Property Unit4 As String Implements IGasAnalyzer.Unit4


    Friend Sub New(node As XmlNode)
        LoadFromXmlNode(node)
    End Sub

    'creates a new generic instance
    Friend Sub New(address As Integer, Optional devicename As String = "")

        ' Addresses 1 to 254 select SatSystems, and every other value, including 0, negatives and
        ' 255 or more, selects Analox. For example, 12 gives SatSystems and 255 gives Analox.
        If 1 <= address And address < 255 Then
            _Address = address
            _Type = SensorTypes.SatSystems
        Else
            _Address = address
            _Type = SensorTypes.Analox
        End If

        ' A blank or whitespace name falls back to the address, so address 7 yields "Device 7".
        If String.IsNullOrWhiteSpace(devicename) Then
            _DeviceName = "Device " & address.ToString
        Else
            _DeviceName = devicename
        End If

    End Sub

    ''' <summary>
    ''' Runs on the thread pool. A SatSystems device counts as present when the model query returns
    ''' something. An Analox device counts as present when a non-empty reading comes back carrying
    ''' this address. Undefined types, and any exception, give False; this includes CUShort
    ''' overflowing on an address outside 0 to 65535.
    ''' </summary>
    Private Function InitializeDeviceAsync() As Task(Of Boolean)
        Return Task.Run(Of Boolean)(Function()
                                        Try

                                            'checks the model and firmware version
                                            If _Type = SensorTypes.SatSystems Then
                                                Return (Master.SatSystems_GetModel(CUShort(Address)) IsNot Nothing)
                                            ElseIf _Type = SensorTypes.Analox Then
                                                Dim reading As GasAnalyzer_Data = Master.Analox_GetReadings(Address)
                                                If Not reading.IsEmpty AndAlso reading.Address = Address Then Return True
                                            End If
                                            Return False

                                        Catch ex As Exception
                                            Return False
                                        End Try
                                    End Function)
    End Function

    ''' <summary>
    ''' For Analox, a cached broadcast entry for this address is preferred over a direct query.
    ''' Other types, and any exception, yield an empty record tagged with this address, which
    ''' ReadDataAsync counts as a failed read.
    ''' </summary>
    Private Function ReadValuesAsync() As Task(Of GasAnalyzer_Data)
        Return Task.Run(Of GasAnalyzer_Data)(Function()
                                                 Try

                                                     If _Type = SensorTypes.Analox Then
                                                         ' The lock stays held during the fallback direct
                                                         ' query as well, so broadcast updates to the cache
                                                         ' wait until that query returns.
                                                         SyncLock SensorModule.SM_AnaloxBroadcast.ReadingsLock
                                                             With SensorModule.SM_AnaloxBroadcast.Readings.Values
                                                                 If .Where(Function(r) r.Address = Address).Any Then
                                                                     ' If several cached entries share this address, the
                                                                     ' first one in enumeration order is returned.
                                                                     Return .Where(Function(r) r.Address = Address).First
                                                                 Else
                                                                     Return Master.Analox_GetReadings(Address)
                                                                 End If
                                                             End With
                                                         End SyncLock
                                                     ElseIf _Type = SensorTypes.SatSystems Then
                                                         Return Master.SatSystems_GetReadings(CUShort(Address))
                                                     Else
                                                         Return New GasAnalyzer_Data With {.Address = Address, .IsEmpty = True}
                                                     End If

                                                 Catch ex As Exception
                                                     Return New GasAnalyzer_Data With {.Address = Address, .IsEmpty = True}
                                                 End Try
                                             End Function)
    End Function

#Region "XML"

    ''' <summary>
    ''' Set by LoadFromXmlNode; True means at least one required field was missing or invalid,
    ''' though the other fields were still loaded.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean

    ''' <summary>
    ''' Writes exactly the four fields that LoadFromXmlNode reads back, so element names must stay
    ''' in step between the two methods.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements ISensor.CreateXmlNode
        Dim xmlNode As XmlElement = xmlDoc.CreateElement(nodename)
        'add here the properties that must be saved by appending child nodes into xmlNode e.g. XmlUtilities.AppendChild(xmlDoc, xmlNode, _name, "Name")
        XmlUtilities.AppendChild(xmlDoc, xmlNode, ID, "ID")
        XmlUtilities.AppendChild(xmlDoc, xmlNode, DeviceName, "DeviceName")
        XmlUtilities.AppendChild(xmlDoc, xmlNode, Address, "Address")
        XmlUtilities.AppendChild(xmlDoc, xmlNode, Type, "Type")

        Return xmlNode
    End Function

    Friend Sub LoadFromXmlNode(node As XmlNode) Implements ISensor.LoadFromXmlNode
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Return
        End If

        'if node contain empty variables then XmlLoadingFailed = true, but try to read as much as possible

        ID = XmlUtilities.LoadElement_String(node, "ID", String.Empty)
        ' The name is taken from whichever of the listed element names the helper finds, with an
        ' empty string as the default.
        DeviceName = XmlUtilities.LoadElement_String(node, {"DeviceName", "Name"}, String.Empty)
        _Address = XmlUtilities.LoadElement_Integer(node, "Address", 0)
        ' The check below uses non-short-circuit Or, so all conditions are evaluated. An Address
        ' of 0 or a Type that is Undefined or not a defined enum value marks the load as failed,
        ' but the values already assigned are kept.
        _Type = XmlUtilities.LoadElement_Enum(Of SensorTypes)(node, "Type")

        'here the loaded data are tested for null or wrong values
        If String.IsNullOrWhiteSpace(ID) Or
           String.IsNullOrWhiteSpace(DeviceName) Or
           Address = 0 Or
           Type = SensorTypes.Undefined Or Not [Enum].IsDefined(GetType(SensorTypes), Type) Then _XmlLoadingFailed = True

    End Sub

#End Region

    ''' <summary>
    ''' IsReading is True for the duration of a poll, and each normal return path below sets it back
    ''' to False.
    ''' </summary>
    Friend Async Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync
        _IsReading = True

        Dim inbroadcast As Boolean = False

        ' A device present in the broadcast cache becomes Active at once, even without an open
        ' master, and NewStatus fires only when the status actually changes.
        SyncLock SensorModule.SM_AnaloxBroadcast.ReadingsLock
            If SensorModule.SM_AnaloxBroadcast.Readings.Values.Where(Function(r) r.Address = Address).Any Then
                ' if the value is present in the broadcast then use it
                inbroadcast = True
                If Status <> DeviceStatus.Active Then
                    _Status = DeviceStatus.Active
                    RaiseEvent NewStatus(Me, Nothing)
                End If
            End If
        End SyncLock

        ' When Master is Nothing, the null-conditional gives Nothing, which the If treats as
        ' False. Without a broadcast entry, that leads to the error-counting branch.
        If inbroadcast OrElse Master?.IsOpen Then

            'tries to add the device if not already present
            If Not inbroadcast AndAlso Status <> DeviceStatus.Active Then
                If Await InitializeDeviceAsync() Then
                    _Status = DeviceStatus.Active
                    RaiseEvent NewStatus(Me, Nothing)
                Else
                    If Status = DeviceStatus.Active Then
                        _Status = DeviceStatus.Lost
                        RaiseEvent NewStatus(Me, Nothing)
                    End If
                    _IsReading = False
                    Return
                End If
            End If

            ' GasAnalyzer_Data is used as a value type here, since fields are set without New. If
            ' ReadValuesAsync throws, it keeps these empty units and gets IsEmpty set.
            Dim reading As GasAnalyzer_Data
            reading.Unit1 = ""
            reading.Unit2 = ""
            reading.Unit3 = ""
            reading.Unit4 = ""
            Dim errorflag As Boolean = False

            Try
                reading = Await ReadValuesAsync()
            Catch ex As Exception
                reading.IsEmpty = True
            End Try

            ' A reading for a different address is dropped. It is neither stored nor counted as an
            ' error. An empty reading counts as an error, whatever its address.
            If Not reading.IsEmpty AndAlso Not reading.Address = Address Then
                _IsReading = False
                Return
            End If

            If reading.IsEmpty Then errorflag = True

            If Not errorflag Then

                ' A good reading clears the failure streak before the values are published.
                readerrors = 0

                _ReadingTimeStamp = Date.Now

                _Value1 = reading.Value1
                _Unit1 = reading.Unit1
                _Value2 = reading.Value2
                _Unit2 = reading.Unit2
                _Value3 = reading.Value3
                _Unit3 = reading.Unit3
                _Value4 = reading.Value4
                _Unit4 = reading.Unit4

                RaiseEvent NewReading(Me, Nothing)

                ' Raw logging is on only when a raw-data directory path is configured.
                If SensorModule.SM_RawData <> String.Empty Then

                    Dim ftext As String = Nothing
                    Dim rawtext As String = ""
                    ' The header takes its units from the current reading, but it is written only
                    ' when the day's file is first created.
                    Dim header As String = "Date,Timestamp,Value 1 (" & _Unit1 & "),Value 2 (" & _Unit2 & "),Value 3 (" & _Unit3 & "),Value 4 (" & _Unit4 & ")" & Environment.NewLine

                    Try

                        ' Decimal commas from culture-specific formatting become dots so they
                        ' don't split CSV columns; for example "12,5" becomes "12.5".
                        rawtext &= Replace(reading.Value1.ToString, ",", ".") & "," &
                                    Replace(reading.Value2.ToString, ",", ".") & "," &
                                    Replace(reading.Value3.ToString, ",", ".") & "," &
                                    Replace(reading.Value4.ToString, ",", ".")

                    Catch ex As Exception

                    End Try

                    ftext = Date.Now.ToString("yyyy-MM-dd") & "," & Date.Now.ToString("HH:mm:ss") & "," & rawtext & Environment.NewLine

                    ' Directory and file errors are swallowed, so logging problems never affect
                    ' the reading or the status.
                    Try
                        IO.Directory.CreateDirectory(SensorModule.SM_RawData)

                        ' The path is plain concatenation, so the configured directory must end
                        ' with a separator. Each day, type and address gets its own file, such as
                        ' a name ending in "_Sensor_Analox_12.csv".
                        Dim filename As String = SensorModule.SM_RawData & Date.Now.ToString("yyyy-MM-dd") & "_Sensor_" & _Type.ToString & "_" & Address.ToString & ".csv"

                        If Not IO.File.Exists(filename) Then IO.File.AppendAllText(filename, header, System.Text.Encoding.UTF8)
                        IO.File.AppendAllText(filename, ftext, System.Text.Encoding.UTF8)

                    Catch ex As Exception

                    End Try

                End If

                _IsReading = False

            Else

                ' Failures are counted only while Active, and the fourth one in a row (counter
                ' above 3) switches to Lost. For example, failures 1 to 3 keep Active, and failure
                ' 4 raises NewStatus with Lost and resets the counter to 0.
                If Status = DeviceStatus.Active Then
                    readerrors += 1
                    If readerrors > 3 Then
                        readerrors = 0
                        _Status = DeviceStatus.Lost
                        RaiseEvent NewStatus(Me, Nothing)
                    End If
                End If

                _IsReading = False

            End If

        Else

            ' Having no broadcast entry and no open master counts as a failed poll, under the same
            ' four-strikes rule used for empty readings.
            If Status = DeviceStatus.Active Then
                readerrors += 1
                If readerrors > 3 Then
                    readerrors = 0
                    _Status = DeviceStatus.Lost
                    RaiseEvent NewStatus(Me, Nothing)
                End If
            End If

            _IsReading = False

        End If

    End Function


End Class

End Namespace
