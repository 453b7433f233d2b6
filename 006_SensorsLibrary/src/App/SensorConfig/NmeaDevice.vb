' Represents an NMEA positioning device that asks its hub for GPS data and keeps the latest record
' of each kind. Its settings are loaded from and saved to XML, and LoadFailed reports when the ID
' or serial was missing. ReadDataAsync runs the hub query on a worker task and fills the typed
' properties from whatever records come back. It then raises NewReading and NewStatus. While the
' device is Active, repeated failed reads are counted, and a run of failures moves it to Lost.
Imports System.Xml
Imports SensorsLibrary
Imports StringPool

Namespace App.SensorConfig
Friend Class NmeaDevice : Implements IPositioningDevice


    Public Event NewReading As EventHandler Implements IPositioningDevice.NewReading
    Public Event NewStatus As EventHandler Implements IPositioningDevice.NewStatus



    ''' <summary>
    ''' Counts failed reads made while Status is Active. Any successful read resets it to 0. On the
    ''' fourth failure in a row it passes 3, Status becomes Lost and the count starts again at 0.
    ''' </summary>
    Private _connectionErrorsCount As Integer = 0


    Public Property ID As String Implements IPositioningDevice.ID
    Public Property DeviceName As String Implements IPositioningDevice.DeviceName
    Public Property Master As SensorHub Implements IPositioningDevice.Master
    Public ReadOnly Property IsReading As Boolean Implements IPositioningDevice.IsReading


    Public ReadOnly Property Serial As String Implements IPositioningDevice.Serial
    Public ReadOnly Property Address As Integer Implements IPositioningDevice.Address


    Public ReadOnly Property Type As SensorTypes = SensorTypes.NmeaPos Implements IPositioningDevice.Type
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements IPositioningDevice.Status
    Public ReadOnly Property ReadingTimeStamp As Date Implements IPositioningDevice.ReadingTimeStamp

    Public ReadOnly Property FixedData As NmeaParser.NmeaFixedData Implements IPositioningDevice.FixedData
    Public ReadOnly Property Position As NmeaParser.NmeaPosition Implements IPositioningDevice.Position
    Public ReadOnly Property Precision As NmeaParser.NmeaPrecision Implements IPositioningDevice.Precision
    Public ReadOnly Property Satellites As NmeaParser.NmeaSatellites Implements IPositioningDevice.Satellites
    Public ReadOnly Property SpecificData As NmeaParser.NmeaSpecificData Implements IPositioningDevice.SpecificData
    Public ReadOnly Property SpeedDirection As NmeaParser.NmeaSpeedDirection Implements IPositioningDevice.SpeedDirection
    Public ReadOnly Property TimeDate As NmeaParser.NmeaTimeDate Implements IPositioningDevice.TimeDate


    Friend Sub New(xmlNode As XmlNode)
        LoadFromXmlNode(xmlNode)
    End Sub

    ''' <summary>
    ''' Builds a device with no XML, so LoadFailed stays False. Address is set to -1, matching
    ''' LoadFromXmlNode.
    ''' </summary>
    Friend Sub New(deviceSerial As String, Optional portName As String = "")
        _Address = -1
        _Serial = deviceSerial
    End Sub


    ''' <summary>
    ''' The hub query runs on the thread pool. Any exception inside is swallowed and returns
    ''' Nothing, so the caller sees every kind of failure only as a Nothing result.
    ''' </summary>
    Private Function GetReadingTask() As Task(Of Object)
        Return Task.Run(Function()
                            Try
                                If Not _Type = SensorTypes.NmeaPos Then Return Nothing
                                Return Master.GetNmeaGPS(False)
                            Catch ex As Exception
                            End Try
                            Return Nothing
                        End Function)
    End Function

    ''' <summary>
    ''' Read sensor data
    ''' </summary>
    Friend Async Function ReadDataAsync() As Task Implements IPositioningDevice.ReadDataAsync


        ' IsReading is cleared on both the success and the failure exit paths.
        _IsReading = True

        ' If Master is Nothing, the null-conditional gives Nothing, which If treats as False, so
        ' the read goes straight to failure handling.
        If Master?.IsConnected Then
            Dim fail As Boolean = False


            Dim data As Object
            Try
                data = Await GetReadingTask()
            Catch ex As Exception
                data = Nothing
            End Try
            If data Is Nothing Then fail = True

            If Not fail Then


                _connectionErrorsCount = 0
                _ReadingTimeStamp = Now
                ' Each returned item is matched by its runtime type, and items of other types are
                ' ignored. If two items share a kind, the later one wins. Kinds missing from this
                ' reading keep their values from earlier reads.
                For Each v In data
                    Select Case True
                        Case TypeOf v Is NmeaParser.NmeaFixedData
                            _FixedData = CType(v, NmeaParser.NmeaFixedData)
                        Case TypeOf v Is NmeaParser.NmeaPosition
                            _Position = CType(v, NmeaParser.NmeaPosition)
                        Case TypeOf v Is NmeaParser.NmeaPrecision
                            _Precision = CType(v, NmeaParser.NmeaPrecision)
                        Case TypeOf v Is NmeaParser.NmeaSatellites
                            _Satellites = CType(v, NmeaParser.NmeaSatellites)
                        Case TypeOf v Is NmeaParser.NmeaSpecificData
                            _SpecificData = CType(v, NmeaParser.NmeaSpecificData)
                        Case TypeOf v Is NmeaParser.NmeaSpeedDirection
                            _SpeedDirection = CType(v, NmeaParser.NmeaSpeedDirection)
                        Case TypeOf v Is NmeaParser.NmeaTimeDate
                            _TimeDate = CType(v, NmeaParser.NmeaTimeDate)
                    End Select
                Next
                ' NewReading fires before the status update. NewStatus fires on every successful
                ' read, even when the device was already Active.
                RaiseEvent NewReading(Me, Nothing)
                If Status <> DeviceStatus.Active Then _Status = DeviceStatus.Active
                RaiseEvent NewStatus(Me, Nothing)
                _IsReading = False
                Exit Function
            End If
        End If

        ' Failures only count against an Active device. An Inactive or Lost device stays as it is,
        ' and the counter is left unchanged.
        If Status = DeviceStatus.Active Then
            _connectionErrorsCount += 1
            If _connectionErrorsCount > 3 Then
                _connectionErrorsCount = 0
                _Status = DeviceStatus.Lost
                RaiseEvent NewStatus(Me, Nothing)
            End If
        End If
        _IsReading = False

    End Function

    Friend ReadOnly Property LoadFailed As Boolean
        Get
            Return _isLoadingError
        End Get
    End Property

    ''' <summary>
    ''' Writes ID, DeviceName, Serial and Type as child value elements. The first three use keys
    ''' that LoadFromXmlNode reads back, but Type is not read back.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, name As String) As XmlElement Implements IPositioningDevice.CreateXmlNode
        Dim el As XmlElement

        el = xmlDoc.CreateElement(name)
        XmlValueHelper.AppendValueElement(xmlDoc, el, ID, StringTable.Text74())
        XmlValueHelper.AppendValueElement(xmlDoc, el, DeviceName, StringTable.Text113())
        XmlValueHelper.AppendValueElement(xmlDoc, el, Serial, StringTable.Text35())
        XmlValueHelper.AppendValueElement(xmlDoc, el, Type, StringTable.Text82())

        Return el
    End Function


    Private _isLoadingError As Boolean
    Friend Sub LoadFromXmlNode(xmlNode As XmlNode) Implements IPositioningDevice.LoadFromXmlNode
        ' Cleared first, so a successful reload removes an earlier load error.
        _isLoadingError = False
        If xmlNode Is Nothing Then
            _isLoadingError = True
            Exit Sub
        End If

        ID = XmlValueHelper.GetString(xmlNode, StringTable.Text74(), Nothing)
        ' The name may come from either of two element keys.
        DeviceName = XmlValueHelper.GetStringFromAny(xmlNode, {StringTable.Text113(), StringTable.Text117()}, Nothing)

        _Address = -1
        _Serial = XmlValueHelper.GetStringFromAny(xmlNode, {StringTable.Text35()}, Nothing)

        ' In VB, comparing a String with Nothing also matches the empty string, so an empty ID or
        ' Serial counts as a load error too. A missing DeviceName does not.
        If ID = Nothing Or Serial = Nothing Then
            _isLoadingError = True
        End If

    End Sub


End Class

End Namespace
