' Represents one thickness gauge whose settings are loaded from and saved to XML and whose
' readings come through its SensorHub master. ReadDataAsync opens the master's connection, fetches
' a record on a worker thread, copies serial and value from it by late-bound property lookup, then
' raises NewReading and NewStatus. A successful read sets Status to Active; while Active, more
' than three failed reads in a row set it to Lost. Master must be assigned before reading or
' configuring. CreateXmlNode and LoadFromXmlNode share element names, so a saved node can be read
' back.
Imports System.Xml
Imports StringPool

Namespace App.SensorConfig
    Friend Class ThicknessGauge : Implements SensorsLibrary.IThicknessGauge
        ''' <summary>
        ''' Counts consecutive failed reads while Active; it is reset on each success and when Lost
        ''' is declared.
        ''' </summary>
        Private TimesUnread As Integer = 0
        Public Event NewReading As EventHandler Implements SensorsLibrary.ISensor.NewReading
        Public Event NewStatus As EventHandler Implements SensorsLibrary.ISensor.NewStatus

        Private _ID As String
        Private _DeviceName As String
        Private _Master As SensorsLibrary.SensorHub
        Private _ReadingCounter As Double = Double.NaN
        Private _IsReading As Boolean
        Private _Address As Integer
        Private _Serial As String
        Private _Type As SensorsLibrary.SensorTypes = SensorsLibrary.SensorTypes.Cygnus
        Private _Status As SensorsLibrary.DeviceStatus = SensorsLibrary.DeviceStatus.Inactive
        Private _ReadingTimeStamp As DateTime
        Private _Strength As Integer
        Private _Value As Double

        Public Property ID As String Implements SensorsLibrary.ISensor.ID
            Get
                Return _ID
            End Get
            Set(value As String)
                _ID = value
            End Set
        End Property
        Public Property DeviceName As String Implements SensorsLibrary.ISensor.DeviceName
            Get
                Return _DeviceName
            End Get
            Set(value As String)
                _DeviceName = value
            End Set
        End Property
        Public Property Master As SensorsLibrary.SensorHub Implements SensorsLibrary.ISensorBase.Master
            Get
                Return _Master
            End Get
            Set(value As SensorsLibrary.SensorHub)
                _Master = value
            End Set
        End Property
        Public ReadOnly Property IsReading As Boolean Implements SensorsLibrary.IThicknessGauge.IsReading
            Get
                Return _IsReading
            End Get
        End Property
        Public ReadOnly Property Address As Integer Implements SensorsLibrary.ISensorBase.Address
            Get
                Return _Address
            End Get
        End Property
        Public ReadOnly Property Serial As String Implements SensorsLibrary.ISensorBase.Serial
            Get
                Return _Serial
            End Get
        End Property
        Public ReadOnly Property Type As SensorsLibrary.SensorTypes Implements SensorsLibrary.ISensorBase.Type
            Get
                Return _Type
            End Get
        End Property
        Public ReadOnly Property Status As SensorsLibrary.DeviceStatus Implements SensorsLibrary.ISensor.Status
            Get
                Return _Status
            End Get
        End Property
        Public ReadOnly Property ReadingTimeStamp As Date Implements SensorsLibrary.ISensor.ReadingTimeStamp
            Get
                Return _ReadingTimeStamp
            End Get
        End Property
        Public ReadOnly Property Strength As Integer Implements SensorsLibrary.IThicknessGauge.Strength
            Get
                Return _Strength
            End Get
        End Property
        Public ReadOnly Property Value As Double Implements SensorsLibrary.IThicknessGauge.Value
            Get
                Return _Value
            End Get
        End Property
        Public Property Imperial As Boolean = True Implements SensorsLibrary.IThicknessGauge.Imperial
        Public Property Velocity As Short = 2331 Implements SensorsLibrary.IThicknessGauge.Velocity
        Public Property Range As SensorsLibrary.SensorHub.CygnusRange = SensorsLibrary.SensorHub.CygnusRange.Auto Implements SensorsLibrary.IThicknessGauge.Range
        Public Property Echo As SensorsLibrary.SensorHub.CygnusEcho = SensorsLibrary.SensorHub.CygnusEcho.MultipleEcho Implements SensorsLibrary.IThicknessGauge.Echo
        Public Property DeepCoat As Boolean = False Implements SensorsLibrary.IThicknessGauge.DeepCoat
        Public Property Probe As SensorsLibrary.SensorHub.CygnusProbe = SensorsLibrary.SensorHub.CygnusProbe.S2C Implements SensorsLibrary.IThicknessGauge.Probe
        ''' <summary>
        ''' Set by LoadFromXmlNode; True when the node is Nothing or when the ID, name or address is
        ''' missing.
        ''' </summary>
        Friend ReadOnly Property HasLoadFailed As Boolean

        ''' <summary>
        ''' All settings come from LoadFromXmlNode, so callers should check HasLoadFailed after
        ''' constructing.
        ''' </summary>
        Friend Sub New(xmlnode As XmlNode)
            Me.LoadFromXmlNode(xmlnode)
        End Sub

        ''' <summary>
        ''' The id only builds the default name and is not stored in ID; for example, id 3 with no
        ''' name gives the StringTable prefix followed by "3". Address starts at -1 here, unlike the
        ''' 0 default used when loading.
        ''' </summary>
        Friend Sub New(ByVal id As Integer, Optional ByVal name As String = "")
            _Address = -1
            _Type = SensorsLibrary.SensorTypes.Cygnus
            If String.IsNullOrWhiteSpace(name) Then
                _DeviceName = StringTable.Text174() & id.ToString
            Else
                _DeviceName = name
            End If
        End Sub

        'Sensor methods

        Private Function SetConfigurationTask() As Task(Of Boolean)
            ' Runs SetConfigurationAsync to completion on a thread-pool thread, turning any
            ' exception into a False result.
            Return Task.Run(
                Function()
                    Try
                        SetConfigurationAsync().GetAwaiter().GetResult()
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End Function
                )
        End Function
        ''' <summary>
        ''' Yields Nothing when the type is not Cygnus or the hub call throws, and ReadDataAsync
        ''' treats Nothing as a failed read.
        ''' </summary>
        Private Function ReadDataTask() As Task(Of StatusRecord)
            Return Task.Run(
                Function()
                    Try
                        If _Type <> SensorsLibrary.SensorTypes.Cygnus Then Return Nothing
                        Return Master.RetrieveThicknessValue
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End Function
                )

        End Function
        Friend Async Function ReadDataAsync() As Task Implements SensorsLibrary.ISensor.ReadDataAsync
            _IsReading = True

            Dim failed As Boolean
            ' A Master of Nothing counts the same as a connection that fails to open; both jump to
            ' the failure bookkeeping at bye.
            If Not If(Master?.OpenConnectionToDevice, False) Then
                GoTo bye
            Else
                failed = False
            End If

            Dim reading As Object
            Try
                reading = Await ReadDataTask()
            Catch ex As Exception
                reading = Nothing
            End Try

            ' The record is read late-bound by a property name from StringTable, and that value
            ' converted to Boolean; True marks the read as failed. OrElse keeps CallByName from
            ' running on Nothing.
            If reading Is Nothing OrElse CallByName(reading, StringTable.Text33(), CallType.Get) Then
                failed = True
            End If

            If Not failed Then

                TimesUnread = 0

                _ReadingTimeStamp = Now

                ' Serial and Value change only on success; after a failed read they keep the last
                ' good values.
                _Serial = CStr(CallByName(reading, StringTable.Text35(), CallType.Get))
                _Value = CDbl(CallByName(reading, StringTable.Text199(), CallType.Get))

                ' NewReading is raised before the status update, so handlers see the new Value
                ' first. NewStatus is raised on every success, even when the status was already
                ' Active.
                RaiseEvent NewReading(Me, Nothing)
                If Status <> SensorsLibrary.DeviceStatus.Active Then
                    _Status = SensorsLibrary.DeviceStatus.Active
                End If
                RaiseEvent NewStatus(Me, Nothing)
                _IsReading = False
                Exit Function
            End If

bye:
            ' Failures are counted only while Active, so an Inactive or Lost gauge stays as it is.
            ' For example, an Active gauge failing four reads in a row moves the counter to 1, 2
            ' and 3, then 4 exceeds 3, so it resets to 0, sets Lost and raises NewStatus once.
            If Status = SensorsLibrary.DeviceStatus.Active Then
                TimesUnread += 1
                If TimesUnread > 3 Then
                    TimesUnread = 0
                    _Status = SensorsLibrary.DeviceStatus.Lost
                    RaiseEvent NewStatus(Me, Nothing)
                End If
            End If
            _IsReading = False
        End Function

        'Set configuration on the device
        Friend Async Function SetConfigurationAsync() As Task Implements SensorsLibrary.IThicknessGauge.SetConfigurationAsync
            ' Sends all six gauge parameters in one call through Master, which must not be
            ' Nothing. With no Await, the work finishes before the returned task does.
            Master.SetCygnusParameterSet(Imperial, Velocity, Range, Echo, DeepCoat, Probe)

        End Function
        ''' <summary>
        ''' Builds a new element named nodename with ten child values but does not attach it to the
        ''' document; the caller must insert it. Type is written here but not read back by
        ''' LoadFromXmlNode, so a loaded gauge keeps the Cygnus default.
        ''' </summary>
        Friend Function CreateXmlNode(xmlnode As XmlDocument, nodename As String) As XmlElement Implements SensorsLibrary.ISensor.CreateXmlNode
            Dim DeviceNode As XmlElement = xmlnode.CreateElement(nodename)
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, ID, StringTable.Text74())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, DeviceName, StringTable.Text113())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Address, StringTable.Text34())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Imperial, StringTable.Text175())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Velocity, StringTable.Text176())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Range, StringTable.Text177())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Echo, StringTable.Text178())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, DeepCoat, StringTable.Text179())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Probe, StringTable.Text180())
            XmlValueHelper.AppendValueElement(xmlnode, DeviceNode, Type, StringTable.Text82())
            Return DeviceNode
        End Function
        Friend Sub LoadFromXmlNode(xmlnode As XmlNode) Implements SensorsLibrary.ISensor.LoadFromXmlNode
            ' Cleared first so that reloading an existing instance does not keep an earlier
            ' failure.
            _HasLoadFailed = False
            If xmlnode Is Nothing Then
                _HasLoadFailed = True
                Exit Sub
            End If
            ID = XmlValueHelper.GetString(xmlnode, StringTable.Text74(), Nothing)
            ' The name is accepted under either of two element names.
            DeviceName = XmlValueHelper.GetStringFromAny(xmlnode, New String() {StringTable.Text113(), StringTable.Text117()}, Nothing)
            _Address = XmlValueHelper.GetInt(xmlnode, StringTable.Text34(), 0)
            Imperial = XmlValueHelper.GetBool(xmlnode, StringTable.Text175(), False)
            ' A missing velocity becomes 0, not the 2331 property default.
            Velocity = XmlValueHelper.GetInt(xmlnode, StringTable.Text176(), 0)
            ' When the parse fails, Range receives the enum's zero value, because VB writes the
            ' ByRef argument back to the property.
            System.Enum.TryParse(XmlValueHelper.GetString(xmlnode, StringTable.Text177(), String.Empty), Range)
            Echo = XmlValueHelper.GetInt(xmlnode, StringTable.Text178(), 0)
            DeepCoat = XmlValueHelper.GetBool(xmlnode, StringTable.Text179(), False)
            System.Enum.TryParse(XmlValueHelper.GetString(xmlnode, StringTable.Text180(), String.Empty), Probe)
            ' Address = Nothing compares with 0, so an address of 0, including a missing one,
            ' fails the load. ID or DeviceName equal Nothing when they are null or an empty
            ' string.
            If ID = Nothing Or DeviceName = Nothing Or Address = Nothing Then
                _HasLoadFailed = True
            End If
        End Sub
    End Class

End Namespace
