' Wraps one depth sensor reached through a SensorHub master at a byte address, with settings saved
' and restored as XML. ReadDataAsync is meant to be called repeatedly: it initializes the slave
' when not active, reads pressure and temperature, smooths pressure through FilteredData, raises
' events, and can append a line to a daily CSV file. ToggleReferenceReading only arms the
' readsurface flag, and the next good reading then becomes the surface reference and is passed to
' SensorModule. Repeated failures while active turn the status to Lost, and the next call then
' tries initialization again.
Imports System.Xml

Namespace SensorsLibrary
#Region "Depthmeter"
    Friend Class Depthmeter
        Implements IDepthmeter

        Public Event NewReading As EventHandler Implements IDepthmeter.NewReading
        Public Event NewMaxReading As EventHandler Implements IDepthmeter.NewMaxReading
        Public Event NewReference As EventHandler Implements IDepthmeter.NewReference
        Public Event NewStatus As EventHandler Implements IDepthmeter.NewStatus

        ''' <summary>
        ''' Counts failed read cycles while the status is Active. A good reading resets it to zero.
        ''' </summary>
        Dim readerrors As Integer = 0
        Private filtereddata As New FilteredData
        Dim readsurface As Boolean
        ''' <summary>
        ''' NaN means no surface reference exists. LoadFromXmlNode keeps NaN paired with a
        ''' Date.MinValue timestamp.
        ''' </summary>
        Dim _surfacereference As Double = Double.NaN

#Region " Properties "
        Public Property ID As String Implements IDepthmeter.ID

        Public Property DeviceName As String Implements IDepthmeter.DeviceName

        Public Property Master As SensorHub Implements IDepthmeter.Master

        Public ReadOnly Property IsReading As Boolean Implements IDepthmeter.IsReading

        Public ReadOnly Property Address As Integer Implements IDepthmeter.Address

        Public ReadOnly Property Serial As String Implements IDepthmeter.Serial

        Public ReadOnly Property Type As SensorTypes = SensorTypes.Keller Implements IDepthmeter.Type

        Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements IDepthmeter.Status

        Public ReadOnly Property ReadingTimeStamp As Date Implements IDepthmeter.ReadingTimeStamp

        Public ReadOnly Property Pressure As Double Implements IDepthmeter.Pressure

        Public ReadOnly Property PressureVariation As Double Implements IDepthmeter.PressureVariation

        Public ReadOnly Property Temperature As Double Implements IDepthmeter.Temperature

        Public ReadOnly Property SurfaceReferenceTimeStamp As Date Implements IDepthmeter.SurfaceReferenceTimeStamp

        Public Property SurfaceReference As Double Implements IDepthmeter.SurfaceReference
            Get
                Return _surfacereference
            End Get
            Set(value As Double)
                _surfacereference = value
                ' Every assignment through the property stamps the current time. LoadFromXmlNode
                ' writes the backing fields directly so the saved timestamp survives.
                _SurfaceReferenceTimeStamp = Now
            End Set
        End Property
#End Region

#Region " Constructors "
        Friend Sub New(node As XmlNode)
            LoadFromXmlNode(node)
        End Sub

        Friend Sub New(address As Integer, Optional devicename As String = "")
            If address >= 1 And address < 255 Then
                Me._Address = address
            Else
                Me._Address = -1
            End If
            If String.IsNullOrWhiteSpace(devicename) Then
                Me._DeviceName = "Device " & address.ToString
            Else
                Me._DeviceName = devicename
            End If
        End Sub
#End Region

#Region " Depthmeter Control "

        Private Function InitializeDeviceAsync() As Task(Of Boolean)
            Return Task.Run(Function()
                                Try
                                    ' An Address of -1 makes CByte throw OverflowException, which
                                    ' is caught here and reported as a failed initialization.
                                    Return Master.Keller_InitializeSlave(CByte(Address))
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function)
        End Function

        Private Function ReadPressureAsync() As Task(Of Double)
            Return Task.Run(Function()
                                Try
                                    ' Reads channel 1 for pressure. Any exception yields 0.0,
                                    ' which ReadDataAsync treats as a failed reading.
                                    Return Master.Keller_GetReading(CByte(Address), 1)
                                Catch ex As Exception
                                    Return 0.0
                                End Try
                            End Function)
        End Function

        Private Function ReadTemperatureAsync() As Task(Of Double)
            Return Task.Run(Function()
                                Try
                                    ' Reads channel 4 for temperature. As with pressure, 0.0
                                    ' signals failure.
                                    Return Master.Keller_GetReading(CByte(Address), 4)
                                Catch ex As Exception
                                    Return 0.0
                                End Try
                            End Function)
        End Function

        Public Sub ToggleReferenceReading() Implements IDepthmeter.ToggleReferenceReading
            ' Only sets a flag that ReadDataAsync consumes on the next successful reading. Several
            ' calls before then collapse into one reference capture.
            readsurface = True
        End Sub

        Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IDepthmeter.CreateXmlNode
            Dim node As XmlElement = xmlDoc.CreateElement(nodename)
            ' Saves only identity, address, type and surface reference. Readings and status are
            ' not persisted.
            XmlUtilities.AppendChild(xmlDoc, node, ID, "ID")
            XmlUtilities.AppendChild(xmlDoc, node, DeviceName, "DeviceName")
            XmlUtilities.AppendChild(xmlDoc, node, Address, "Address")
            XmlUtilities.AppendChild(xmlDoc, node, Type, "Type")
            XmlUtilities.AppendChild(xmlDoc, node, SurfaceReference, "SurfaceReference")
            XmlUtilities.AppendChild(xmlDoc, node, SurfaceReferenceTimeStamp, "SurfaceReferenceTimeStamp")
            Return node
        End Function

        Friend Sub LoadFromXmlNode(node As XmlNode) Implements IDepthmeter.LoadFromXmlNode
            _XmlLoadingFailed = False
            If node Is Nothing Then
                _XmlLoadingFailed = True
                Exit Sub
            End If

            ID = XmlUtilities.LoadElement_String(node, "ID", String.Empty)
            DeviceName = XmlUtilities.LoadElement_String(node, {"DeviceName", String.Empty}, Nothing)
            _Address = XmlUtilities.LoadElement_Integer(node, "Address", -1)
            _surfacereference = XmlUtilities.LoadElement_Double(node, "SurfaceReference", Double.NaN)
            _SurfaceReferenceTimeStamp = XmlUtilities.LoadElement_Date(node, "SurfaceReferenceTimeStamp", Date.MinValue)

            ' Enforces the pairing rule: a reference without a timestamp, or a timestamp without a
            ' reference, is cleared to NaN and MinValue together.
            If Double.IsNaN(SurfaceReference) Then
                _SurfaceReferenceTimeStamp = Date.MinValue
            ElseIf SurfaceReferenceTimeStamp = Date.MinValue Then
                _surfacereference = Double.NaN
            End If

            ' Marks the load as failed but keeps whatever values were read.
            If String.IsNullOrWhiteSpace(ID) Or String.IsNullOrWhiteSpace(DeviceName) Or Address = -1 Then
                _XmlLoadingFailed = True
            End If
        End Sub

#End Region

        Private _XmlLoadingFailed As Boolean
        Friend ReadOnly Property XmlLoadingFailed As Boolean
            Get
                Return _XmlLoadingFailed
            End Get
        End Property

        Friend Async Function ReadDataAsync() As Task Implements IDepthmeter.ReadDataAsync
            ' IsReading stays true for the whole call. Each exit path below clears it.
            _IsReading = True

            ' If Master is Nothing, the null-conditional yields Nothing, which If treats as False,
            ' so control falls to the error counting at the end.
            If Me.Master?.IsOpen Then
                'inicializar sensor
                If Status <> DeviceStatus.Active Then
                    If Await InitializeDeviceAsync() Then
                        _Status = DeviceStatus.Active
                        RaiseEvent NewStatus(Me, Nothing)
                    Else
                        If Me.Status = DeviceStatus.Active Then
                            _Status = DeviceStatus.Lost
                            RaiseEvent NewStatus(Me, Nothing)
                        End If
                        _IsReading = False
                        Exit Function
                    End If
                End If
                'leer sensor
                Dim pressure As Double = Double.NaN, temperature As Double = Double.NaN
                Dim geterror As Boolean = False
                Try
                    pressure = Await ReadPressureAsync()
                    temperature = Await ReadTemperatureAsync()
                Catch ex As Exception
                    pressure = Double.NaN
                    temperature = Double.NaN
                End Try
                ' Zero is treated as a failure because the read helpers return 0.0 on exceptions.
                ' A genuine zero reading is therefore also rejected.
                If pressure = 0 OrElse Double.IsNaN(pressure) OrElse temperature = 0 OrElse Double.IsNaN(temperature) Then geterror = True

                'guardar sensor 
                If Not geterror Then
                    readerrors = 0
                    _ReadingTimeStamp = Now
                    filtereddata.NewData(pressure)
                    ' Pressure is exposed as the filtered mean, not the raw value just read.
                    _Pressure = filtereddata.MeanValue
                    _PressureVariation = filtereddata.MeanVariation
                    _Temperature = temperature
                    If readsurface Then
                        readsurface = False
                        ' The reference uses the raw pressure of this reading, not the filtered
                        ' mean.
                        SurfaceReference = pressure
                        RaiseEvent NewReference(Me, Nothing)
                        ' The module update is awaited before NewReading fires, so listeners see
                        ' the reference already handed on.
                        Await Task.Run(Sub() SensorModule.SM_UpdateDepthmeter(Me))
                    End If
                    RaiseEvent NewReading(Me, Nothing)

                    ' CSV logging is on only when SM_RawData holds a path.
                    If SM_RawData <> String.Empty Then
                        Dim data As String = ""
                        Dim header As String = "Date,Timestamp,Pressure (bar),Surface Reference Pressure (bar),Temperature (C)" & Environment.NewLine
                        Try
                            ' Replaces decimal commas so the values do not split CSV columns. For
                            ' example, "1,013" becomes "1.013". The CSV holds the filtered
                            ' pressure.
                            data &= Replace(_Pressure.ToString, ",", ".") & "," & Replace(SurfaceReference.ToString, ",", ".") & "," & Replace(_Temperature.ToString, ",", ".")
                        Catch ex As Exception
                        End Try
                        Dim lineData As String = $"{Now.ToString("yyyy-MM-dd")},{Now.ToString("HH:mm:ss")},{data}{Environment.NewLine}"
                        Try
                            IO.Directory.CreateDirectory(SM_RawData)
                            ' SM_RawData is concatenated with no separator, so the file lands
                            ' inside that directory only when the path ends with one. This gives
                            ' one file per day per address, such as
                            ' "2024-05-01_Sensor_Depth_3.csv".
                            Dim filename As String = SM_RawData & Now.ToString("yyyy-MM-dd") & "_" & "Sensor_Depth_" & Address.ToString & ".csv"
                            'crear archivo con el encabezado
                            If Not IO.File.Exists(filename) Then IO.File.AppendAllText(filename, header, System.Text.Encoding.UTF8)
                            'escribir data de la lectura
                            IO.File.AppendAllText(filename, lineData, System.Text.Encoding.UTF8)
                        Catch ex As Exception
                        End Try
                    End If

                    _IsReading = False
                    Exit Function
                End If
            End If

            ' Failures count only while Active. Failures 1 to 3 keep that status, the 4th
            ' (readerrors > 3) sets Lost and resets the counter, and the next call then retries
            ' initialization.
            If Me.Status = DeviceStatus.Active Then
                readerrors += 1
                If readerrors > 3 Then
                    readerrors = 0
                    _Status = DeviceStatus.Lost
                    RaiseEvent NewStatus(Me, Nothing)
                End If
            End If
            _IsReading = False

        End Function
    End Class
#End Region


End Namespace
