' A WinForms window that stands in for a depthmeter, with numeric pickers supplying pressure and
' temperature through the IDepthmeter interface. ReadDataAsync reads both pickers and pushes the
' pressure into a PressureCalculator buffer. The buffer's average and variation become the
' published values, and NewReading is raised. ToggleReferenceReading arms a one-shot flag so the
' next read also stores the raw pressure as surface reference, raises NewReference and runs
' SM_UpdateDepthmeter on a worker task. Whenever a dispatcher was supplied, control access goes
' through dp.Invoke; otherwise it runs on the calling thread.
Imports System.Windows.Threading
Imports System.Xml
Imports SensorsLibrary.SensorModule
Imports SensorsLibrary

Namespace App.SensorConfig
Partial Friend Class DepthmeterForm
    Inherits System.Windows.Forms.Form
    Implements SensorsLibrary.IDepthmeter

    Public Event NewReading As EventHandler Implements ISensor.NewReading
    Public Event NewMaxReading As EventHandler Implements IDepthmeter.NewMaxReading
    Public Event NewReference As EventHandler Implements IDepthmeter.NewReference
    Public Event NewStatus As EventHandler Implements ISensor.NewStatus

    ''' <summary>
    ''' When Nothing, every control access below happens directly on whatever thread calls the
    ''' method.
    ''' </summary>
    Private ReadOnly dp As Dispatcher ' Useful when in threaded mode, otherwise never used.
    ''' <summary>
    ''' Receives each raw pressure; its Average and Variation, not the raw value, feed Pressure and
    ''' PressureVariation.
    ''' </summary>
    Private buffer As New PressureCalculator()

#Region "Public properties"

    ''' <summary>
    ''' Stays NaN until a constructor copies the pressure picker or LoadFromXmlNode supplies a
    ''' value.
    ''' </summary>
    Private _surfaceReference As Double = Double.NaN

    Public Property ID As String Implements SensorsLibrary.ISensor.ID
    Public Property DeviceName As String Implements SensorsLibrary.ISensor.DeviceName

    Public Property Master As SensorsLibrary.SensorHub Implements SensorsLibrary.ISensorBase.Master

    Public ReadOnly Property IsReading As Boolean Implements SensorsLibrary.IDepthmeter.IsReading

    Public ReadOnly Property Address As Integer Implements SensorsLibrary.ISensorBase.Address

    Public ReadOnly Property Serial As String Implements SensorsLibrary.ISensorBase.Serial

    Public ReadOnly Property Type As SensorsLibrary.SensorTypes = SensorsLibrary.SensorTypes.Keller Implements SensorsLibrary.ISensorBase.Type

    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Active Implements SensorsLibrary.ISensor.Status

    Public ReadOnly Property ReadingTimeStamp As Date Implements SensorsLibrary.ISensor.ReadingTimeStamp

    Public ReadOnly Property Pressure As Double Implements SensorsLibrary.IDepthmeter.Pressure
    Public ReadOnly Property PressureVariation As Double Implements SensorsLibrary.IDepthmeter.PressureVariation
    Public ReadOnly Property Temperature As Double Implements SensorsLibrary.IDepthmeter.Temperature

    Public ReadOnly Property SurfaceReferenceTimeStamp As DateTime Implements SensorsLibrary.IDepthmeter.SurfaceReferenceTimeStamp

    ''' <summary>
    ''' Assigning through this property also stamps the time. Constructors and XML loading write the
    ''' backing field directly and set the timestamp themselves.
    ''' </summary>
    Public Property SurfaceReference As Double Implements SensorsLibrary.IDepthmeter.SurfaceReference
        Get
            Return _surfaceReference
        End Get
        Set(ByVal value As Double)
            _surfaceReference = value
            _SurfaceReferenceTimeStamp = Now
        End Set
    End Property

#End Region

#Region "Opening and closing FORM"
    ''' <summary>
    ''' Opens the test window that simulates a depthmeter.
    ''' </summary>
    ''' <param name="dp">If called by SensorDevices, makes possible to interact with SM via WinForms. Else, can be nothing.</param>
    ''' <param name="address"></param>
    ''' <param name="deviceName"></param>
    Friend Sub New(ByVal dp As Dispatcher, ByVal address As Integer, Optional ByVal deviceName As String = "")
        InitializeComponent()
        Me.dp = dp
        _Address = address

        ' A blank or whitespace name falls back to DeviceNameHeader followed by the address, so
        ' address 3 yields the header with "3" appended.
        If String.IsNullOrWhiteSpace(deviceName) Then
            _DeviceName = DeviceNameHeader & Address.ToString
        Else
            Me.DeviceName = deviceName
        End If

        ' DevUpdate sets the pressure picker to 1 and shows the address. The surface reference
        ' then copies that picker value, converted from Decimal to Double.
        If dp IsNot Nothing Then
            dp.Invoke(Sub()
                          Me.Show()
                          Me.DevUpdate(1, address)
                          _surfaceReference = NUD_Pressure.Value
                      End Sub)
        Else
            Me.Show()
            DevUpdate(1, address)
            _surfaceReference = NUD_Pressure.Value
        End If

        ' Places the reference timestamp two hours before construction, so at 10:00 it reads
        ' 08:00.
        _SurfaceReferenceTimeStamp = Now.Subtract(New TimeSpan(2, 0, 0))

    End Sub

    ''' <summary>
    ''' Skips DevUpdate, so the pressure picker keeps its designer value, and no address or name is
    ''' assigned.
    ''' </summary>
    Friend Sub New(ByVal dp As Dispatcher)
        InitializeComponent()
        Me.dp = dp

        If dp IsNot Nothing Then
            dp.Invoke(Sub()
                          Me.Show()
                          _surfaceReference = NUD_Pressure.Value
                      End Sub)
        Else
            Me.Show()
            _surfaceReference = NUD_Pressure.Value
        End If

        _SurfaceReferenceTimeStamp = Now.Subtract(New TimeSpan(2, 0, 0))
    End Sub
#End Region

#Region "GetReading"
    Friend Async Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync
        _IsReading = True

        Dim newPressure As Double
        Dim newTemperature As Double

        ' Both pickers are read inside one Invoke, so the pair comes from the same moment on the
        ' UI thread.
        If dp IsNot Nothing Then
            dp.Invoke(Sub()
                          newPressure = NUD_Pressure.Value
                          newTemperature = NUD_Temperature.Value
                      End Sub)
        Else
            newPressure = NUD_Pressure.Value
            newTemperature = NUD_Temperature.Value
        End If

        ' The raw pressure is buffered. The surface reference below takes the raw value, not the
        ' smoothed average.
        buffer.Add(newPressure)
        _Pressure = buffer.Average
        _PressureVariation = buffer.Variation
        _Temperature = newTemperature

        ' The flag is cleared before use, so one toggle produces exactly one reference capture.
        If _toggleSurfaceReading Then
            _toggleSurfaceReading = False
            SurfaceReference = newPressure

            ' NewReference fires and the SM_UpdateDepthmeter task is awaited before NewReading is
            ' raised and IsReading returns to False.
            RaiseEvent NewReference(Me, Nothing)
            Await Task.Run(Sub() SM_UpdateDepthmeter(Me))
        End If

        RaiseEvent NewReading(Me, Nothing)
        _IsReading = False

    End Function

    ''' <summary>This won't be used for queuing. Instead, the core application will assume that it's ready when asked (but will block by creating a new Task of GetReadingAsnyc(). It's to maintain SensorHub consistency.</summary>
    Public Sub ToggleReferenceReading() Implements SensorsLibrary.IDepthmeter.ToggleReferenceReading
        ' Only arms the flag; nothing happens until the next ReadDataAsync consumes it.
        _toggleSurfaceReading = True
    End Sub

    Private _toggleSurfaceReading As Boolean
#End Region

#Region "XML Import/Export"
    ''' <summary>
    ''' Set by LoadFromXmlNode and exposed through HasLoadError.
    ''' </summary>
    Private _corruptData As Boolean

    Friend ReadOnly Property HasLoadError As Boolean
        Get
            Return _corruptData
        End Get
    End Property

    ''' <summary>
    ''' The sensor offset written here is the current pressure picker value, read without going
    ''' through the dispatcher.
    ''' </summary>
    Friend Function CreateXmlNode(ByVal doc As XmlDocument, ByVal name As String) As XmlElement Implements ISensor.CreateXmlNode
        Dim el As XmlElement = doc.CreateElement(name)
        XmlValueHelper.AppendValueElement(doc, el, ID, XmlNames.GROUP_IDENTIFIER)
        XmlValueHelper.AppendValueElement(doc, el, DeviceName, XmlNames.GROUP_DEVICENAME)
        XmlValueHelper.AppendValueElement(doc, el, Address, XmlNames.GROUP_ADDRESS)

        XmlValueHelper.AppendValueElement(doc, el, NUD_Pressure.Value, XmlNames.GROUP_SENSOROFFSET)

        XmlValueHelper.AppendDateElement(doc, el, SurfaceReferenceTimeStamp, XmlNames.GROUP_SURFACEREFERENCETIMESTAMP)
        XmlValueHelper.AppendValueElement(doc, el, SurfaceReference, XmlNames.GROUP_SURFACEREFERENCE)

        Return el
    End Function

    Friend Sub LoadFromXmlNode(ByVal node As XmlNode) Implements ISensor.LoadFromXmlNode
        ' Reset first, so an earlier failed load does not leak into this one.
        _corruptData = False
        If node Is Nothing Then
            _corruptData = True
            Exit Sub
        End If

        Me.ID = XmlValueHelper.GetString(node, XmlNames.GROUP_IDENTIFIER, Nothing)
        ' Accepts the device name under either the old or the current element name.
        Me.DeviceName = XmlValueHelper.GetStringFromAny(node, {XmlNames.GROUP_OLD_DEVICENAME, XmlNames.GROUP_DEVICENAME}, Nothing)
        ' A missing address becomes 0, which the check at the end treats as corrupt.
        Me._Address = XmlValueHelper.GetInt(node, XmlNames.GROUP_ADDRESS, 0)

        Me._surfaceReference = XmlValueHelper.GetDouble(node, XmlNames.GROUP_SURFACEREFERENCE, Double.NaN)
        Me._SurfaceReferenceTimeStamp = XmlValueHelper.GetDateTime(node, XmlNames.GROUP_SURFACEREFERENCETIMESTAMP, DateTime.MinValue)

        ' Defaults to 1 when absent, the same value the address constructor puts in the picker.
        Dim sensorOffset As Double = XmlValueHelper.GetDouble(node, XmlNames.GROUP_SENSOROFFSET, 1)

        If dp IsNot Nothing Then
            dp.Invoke(Sub() DevUpdate(sensorOffset, Address))
        Else
            DevUpdate(sensorOffset, Address)
        End If

        ' Comparing with = Nothing makes an empty string count as missing. For the Integer address
        ' it means 0. All three operands are evaluated because Or does not short-circuit.
        If Me.ID = Nothing Or Me.DeviceName = Nothing Or Me.Address = Nothing Then
            _corruptData = True
        End If
    End Sub

#End Region

#Region "UI"

    ''' <summary>This happens only if in Thread-mode: if in SensorHub.Thread mode it executes properly, if opened as stand-alone doesn't have any effects.</summary>
    Private Sub KellerTestWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Scroll events won't update the numeric pickers (as designed). So to avoid controls to be edited accidentally, Scroll events
        ' are just disabled.
        For Each ctl As Control In TableLayoutPanel1.Controls
            ' Only NumericUpDown controls that are direct children of TableLayoutPanel1 get the
            ' handler.
            If TypeOf ctl Is NumericUpDown Then
                AddHandler ctl.MouseWheel, AddressOf DisableScroll
            End If
        Next

    End Sub

    Private Sub DisableScroll(sender As Object, e As MouseEventArgs)
        ' Marking the wheel event handled stops the picker from changing its value. The cast
        ' relies on WinForms passing HandledMouseEventArgs for wheel events.
        CType(e, HandledMouseEventArgs).Handled = True
    End Sub

    Private Sub DevUpdate(ByVal pressure As Double, ByVal address As Integer)
        ' The Double is converted to Decimal, and NumericUpDown rejects values outside its Minimum
        ' and Maximum with an exception.
        NUD_Pressure.Value = pressure
        Lb_Address.Text = address.ToString
    End Sub

    Private Sub PressureDown_Click(sender As Object, e As EventArgs) Handles PressureDown.Click
        ' Steps the picker down by its Increment, clamped at Minimum, exactly like the built-in
        ' arrow.
        NUD_Pressure.DownButton()
    End Sub

    Private Sub PressureUp_Click(sender As Object, e As EventArgs) Handles PressureUp.Click
        ' Steps up by Increment, clamped at Maximum.
        NUD_Pressure.UpButton()
    End Sub

    Private Sub TemperatureDown_Click(sender As Object, e As EventArgs) Handles TemperatureDown.Click
        ' Same stepping for temperature, clamped at its Minimum.
        NUD_Temperature.DownButton()
    End Sub

    Private Sub TemperatureUp_Click(sender As Object, e As EventArgs) Handles TemperatureUp.Click
        NUD_Temperature.UpButton()
    End Sub

#End Region

End Class
End Namespace
