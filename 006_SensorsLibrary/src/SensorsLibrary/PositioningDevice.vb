' Represents a positioning sensor that gets parsed NMEA data through its master hub, keeps the
' latest value of each data group and tracks whether the device is alive. A device is built either
' from an XML node, which sets XmlLoadingFailed when ID or Serial is missing, or from a serial
' number, and CreateXmlNode writes ID, DeviceName, Serial and Type back out. ReadDataAsync runs
' the master's Nmea_GetReadings on a worker task, sorts each returned object into its matching
' property by type, and raises NewReading and NewStatus. Failed reads are counted only while the
' device is Active, and the fourth consecutive one marks it Lost.
Imports SensorsLibrary.NmeaParser
Imports System.Threading.Tasks
Imports System.Xml

Namespace SensorsLibrary
Friend Class PositioningDevice : Implements IPositioningDevice

    Public Event NewReading As EventHandler Implements IPositioningDevice.NewReading
    Public Event NewStatus As EventHandler Implements IPositioningDevice.NewStatus

    ''' <summary>
    ''' Consecutive failed reads while Active; a successful read resets it to zero, and so does
    ''' reaching the Lost threshold.
    ''' </summary>
    Private readerrors As Integer = 0
#Region "Device Info"
    Public Property ID As String Implements ISensor.ID
    Public Property DeviceName As String Implements ISensor.DeviceName
    Public Property Master As SensorHub Implements IPositioningDevice.Master
    Public ReadOnly Property IsReading As Boolean Implements IPositioningDevice.IsReading
    Public ReadOnly Property Serial As String Implements IPositioningDevice.Serial
    Public ReadOnly Property Address As Integer Implements IPositioningDevice.Address
    Public ReadOnly Property Type As SensorTypes = SensorTypes.NmeaPos Implements ISensor.Type
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements IPositioningDevice.Status
#End Region

#Region "Positioning Data"
    Public ReadOnly Property ReadingTimeStamp As Date Implements IPositioningDevice.ReadingTimeStamp
    Public ReadOnly Property FixedData As NmeaFixedData Implements IPositioningDevice.FixedData
    Public ReadOnly Property Position As NmeaPosition Implements IPositioningDevice.Position
    Public ReadOnly Property Precision As NmeaPrecision Implements IPositioningDevice.Precision
    Public ReadOnly Property Satellites As NmeaSatellites Implements IPositioningDevice.Satellites
    Public ReadOnly Property SpecificData As NmeaSpecificData Implements IPositioningDevice.SpecificData
    Public ReadOnly Property SpeedDirection As NmeaSpeedDirection Implements IPositioningDevice.SpeedDirection
    Public ReadOnly Property TimeDate As NmeaTimeDate Implements IPositioningDevice.TimeDate

#End Region

#Region "Initialization From Xml"
    Friend Sub New(node As XmlNode)
        Me.LoadFromXmlNode(node)
    End Sub

    Friend Sub New(serial As String, Optional devicename As String = "")
        Me._Address = -1
        Me._Serial = serial
        Me.DeviceName = devicename
    End Sub

#End Region

    ''' <summary>
    ''' Runs the blocking master call on a thread-pool task. Any exception, or a sensor type other
    ''' than NmeaPos, yields Nothing, which ReadDataAsync treats as a failed read.
    ''' </summary>
    Private Function ReadValuesAsync() As Task(Of Object)
        Return Task.Run(Of Object)(Function()
                                       Try
                                           Select Case _Type
                                               Case SensorTypes.NmeaPos
                                                   Return Me.Master.Nmea_GetReadings(False)
                                               Case Else
                                                   Return Nothing
                                           End Select
                                       Catch ex As Exception
                                           Return Nothing
                                       End Try
                                   End Function)
    End Function

    Friend ReadOnly Property XmlLoadingFailed As Boolean

    ''' <summary>
    ''' LoadFromXmlNode reads back ID, Serial and DeviceName or a Name element, but never the Type
    ''' element written here.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As System.Xml.XmlDocument, nodename As String) As XmlElement Implements ISensor.CreateXmlNode
        ' create the main node (device)
        Dim xmlDeviceNode As XmlElement = xmlDoc.CreateElement(nodename)

        ' store device properties
        XmlUtilities.AppendChild(xmlDoc, xmlDeviceNode, Me.ID, "ID")
        XmlUtilities.AppendChild(xmlDoc, xmlDeviceNode, Me.DeviceName, "DeviceName")
        XmlUtilities.AppendChild(xmlDoc, xmlDeviceNode, Me.Serial, "Serial")
        XmlUtilities.AppendChild(xmlDoc, xmlDeviceNode, Me.Type, "Type")

        Return xmlDeviceNode
    End Function

    Friend Sub LoadFromXmlNode(node As XmlNode) Implements ISensor.LoadFromXmlNode
        Me._XmlLoadingFailed = False
        If node Is Nothing Then
            Me._XmlLoadingFailed = True
            Exit Sub
        End If

        Me.ID = XmlUtilities.LoadElement_String(node, "ID")

        Me.DeviceName = XmlUtilities.LoadElement_String(node, {"DeviceName", "Name"})

        Me._Address = -1

        Me._Serial = XmlUtilities.LoadElement_String(node, {"Serial"})

        ' Or evaluates both sides, and comparing a String to Nothing with = is also true for an
        ' empty string, so a blank ID or Serial fails loading as well; the values already loaded
        ' stay assigned.
        If Me.ID = Nothing Or Me.Serial = Nothing Then Me._XmlLoadingFailed = True : Exit Sub

    End Sub

    ''' <summary>
    ''' IsReading stays set for the whole call and is cleared on both the success exit and the
    ''' failure path.
    ''' </summary>
    Friend Async Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync

        Me._IsReading = True

        ' A missing or closed master skips straight to failure counting, exactly like a read that
        ' returned nothing.
        If If(Me.Master?.IsOpen, False) Then

            Dim readfailed As Boolean = False

            'try to get positioning data from master
            Dim data As Object
            Try
                data = Await Me.ReadValuesAsync()
            Catch ex As Exception
                data = Nothing
            End Try

            If data Is Nothing Then readfailed = True

            If Not readfailed Then

                ' if we get here, everything is ok
                readerrors = 0


                'save the timestamp of this reading
                Me._ReadingTimeStamp = Now

                'assign parsed data to corresponding object(s)
                For Each dt In data

                    ' data is an Object, so the loop and these assignments bind late; each item
                    ' replaces its matching group and other types are ignored. Groups absent from
                    ' this reading keep their previous value.
                    Select Case True

                        Case TypeOf dt Is NmeaFixedData
                            Me._FixedData = dt

                        Case TypeOf dt Is NmeaPosition
                            Me._Position = dt

                        Case TypeOf dt Is NmeaPrecision
                            Me._Precision = dt

                        Case TypeOf dt Is NmeaSatellites
                            Me._Satellites = dt

                        Case TypeOf dt Is NmeaSpecificData
                            Me._SpecificData = dt

                        Case TypeOf dt Is NmeaSpeedDirection
                            Me._SpeedDirection = dt

                        Case TypeOf dt Is NmeaTimeDate
                            Me._TimeDate = dt


                    End Select
                Next


                ' ok, the device is alive
                ' raise event
                RaiseEvent NewReading(Me, Nothing)

                If Me.Status <> DeviceStatus.Active Then
                    Me._Status = DeviceStatus.Active
                End If

                ' NewStatus is raised after every successful read, whether or not the status
                ' actually changed.
                RaiseEvent NewStatus(Me, Nothing)

                Me._IsReading = False
                Exit Function

            End If

        End If

        ' Failures while Inactive or Lost are not counted. While Active, counts 1 to 3 change
        ' nothing; the fourth consecutive failure resets the count, sets Lost and raises
        ' NewStatus.
        If Me.Status = DeviceStatus.Active Then
            readerrors += 1
            If readerrors > 3 Then
                readerrors = 0
                ' mark the device as "unreadable"
                Me._Status = DeviceStatus.Lost
                RaiseEvent NewStatus(Me, Nothing)
            End If
        End If

        Me._IsReading = False

    End Function


End Class
End Namespace
