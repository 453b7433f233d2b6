' Simulates a pressure depth meter as a Windows form whose numeric controls stand in for hardware
' readings. Each ReadDataAsync call copies the pressure and temperature controls (through the UI
' dispatcher when one was supplied), pushes the pressure through a FilteredData instance and
' publishes its mean and variation before raising NewReading. ToggleReferenceReading only sets a
' flag; the next read turns the raw pressure into the surface reference, stamps it, raises
' NewReference and runs SM_UpdateDepthmeter on a worker task. CreateXmlNode and LoadFromXmlNode
' persist identity, the control's pressure setting and the surface reference with its timestamp.
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports System.Windows.Threading
Imports System.Xml
Imports SensorsLibrary.XmlUtilities

Namespace SensorsLibrary
''' <summary>
''' Every reading comes from the form's controls, so the form is shown as soon as it is constructed.
''' </summary>
Friend Class DepthmeterSimulation

    Inherits Form
    Implements IDepthmeter

    Public Event NewReading As EventHandler Implements IDepthmeter.NewReading
    Public Event NewMaxReading As EventHandler Implements IDepthmeter.NewMaxReading
    Public Event NewReference As EventHandler Implements IDepthmeter.NewReference
    Public Event NewStatus As EventHandler Implements IDepthmeter.NewStatus

    Public Property ID As String Implements IDepthmeter.ID
    Public Property DeviceName As String Implements IDepthmeter.DeviceName
    Public Property Master As SensorHub Implements IDepthmeter.Master
    Public ReadOnly Property IsReading As Boolean Implements IDepthmeter.IsReading
    Public ReadOnly Property Address As Integer Implements IDepthmeter.Address
    Public ReadOnly Property Serial As String Implements IDepthmeter.Serial
    Public ReadOnly Property Type As SensorTypes = SensorTypes.Keller Implements IDepthmeter.Type
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Active Implements IDepthmeter.Status
    Public ReadOnly Property ReadingTimeStamp As Date Implements IDepthmeter.ReadingTimeStamp
    Public ReadOnly Property Pressure As Double Implements IDepthmeter.Pressure
    Public ReadOnly Property PressureVariation As Double Implements IDepthmeter.PressureVariation
    Public ReadOnly Property Temperature As Double Implements IDepthmeter.Temperature
    Public ReadOnly Property SurfaceReferenceTimeStamp As Date Implements IDepthmeter.SurfaceReferenceTimeStamp
    ''' <summary>
    ''' Assigning through this setter also stamps the time; code that writes the backing field
    ''' directly leaves the timestamp as it was.
    ''' </summary>
    Public Property SurfaceReference As Double Implements IDepthmeter.SurfaceReference
        Get
            Return _surfacereference
        End Get
        Set(value As Double)
            _surfacereference = value
            _SurfaceReferenceTimeStamp = Now
        End Set
    End Property
    ''' <summary>
    ''' Accumulates raw pressures across reads; Pressure and PressureVariation are its mean and mean
    ''' variation, not the latest control value.
    ''' </summary>
    Private filtereddata As New FilteredData
    ''' <summary>
    ''' When Nothing, control access happens on the calling thread instead of being marshalled.
    ''' </summary>
    Private UIdispatcher As Dispatcher

    ''' <summary>
    ''' A blank or whitespace-only name falls back to the address, so address 3 gives "Device 3";
    ''' the pressure control starts at 1.
    ''' </summary>
    Friend Sub New(ui_dispatcher As Dispatcher,
                   deviceaddress As Integer,
                   Optional devicename As String = "")

        ' ce appel est requis par le concepteur.
        InitializeComponent()

        UIdispatcher = ui_dispatcher

        _Address = deviceaddress
        If String.IsNullOrWhiteSpace(devicename) Then
            Me.DeviceName = "Device " & Address.ToString
        Else : Me.DeviceName = devicename
        End If

        If UIdispatcher IsNot Nothing Then
            UIdispatcher.InvokeOnUI(Sub()
                                    Show()
                                    SetValues(1, deviceaddress)
                                    _surfacereference = NUD_Pressure.Value
                                End Sub)
        Else

            Show()
            SetValues(1, deviceaddress)
            _surfacereference = NUD_Pressure.Value
        End If
        'add a few hours in time, in case the newly created sensor has a surface timestamp. Ensure it is overwritten during loading process
        _SurfaceReferenceTimeStamp = Now.Subtract(New TimeSpan(2, 0, 0))
    End Sub
    Friend Sub New(ui_dispatcher As Dispatcher)

        ' ce appel est requis par le concepteur.
        InitializeComponent()

        UIdispatcher = ui_dispatcher

        If UIdispatcher IsNot Nothing Then
            UIdispatcher.InvokeOnUI(Sub()
                                    Show()
                                    _surfacereference = NUD_Pressure.Value
                                End Sub)

        Else
            Show()
            _surfacereference = NUD_Pressure.Value
        End If
        'add a few hours in time, in case the newly created sensor has a surface timestamp. Ensure it is overwritten during loading process
        _SurfaceReferenceTimeStamp = Now.Subtract(New TimeSpan(2, 0, 0))

    End Sub

    ''' <summary>
    ''' Repeated calls before the next read collapse into a single reference capture.
    ''' </summary>
    Public Sub ToggleReferenceReading() Implements IDepthmeter.ToggleReferenceReading
        readsurface = True
    End Sub
    Private readsurface As Boolean

    ''' <summary>
    ''' The pressure saved is the control's setting, not the filtered Pressure, so a reload restores
    ''' what the user dialled in.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As System.Xml.XmlElement Implements ISensor.CreateXmlNode
        Dim elt As XmlElement
        elt = xmlDoc.CreateElement(nodename)
        AppendChild(xmlDoc, elt, ID, NameOf(ID))
        AppendChild(xmlDoc, elt, DeviceName, NameOf(DeviceName))
        AppendChild(xmlDoc, elt, Address, NameOf(Address))
        AppendChild(xmlDoc, elt, NUD_Pressure.Value, NameOf(Pressure))
        AppendChild(xmlDoc, elt, SurfaceReferenceTimeStamp, NameOf(SurfaceReferenceTimeStamp))
        AppendChild(xmlDoc, elt, SurfaceReference, NameOf(SurfaceReference))
        Return elt
    End Function

    Friend ReadOnly Property XmlLoadingFailed As Boolean
    ''' <summary>
    ''' Missing fields get defaults: SurfaceReference becomes NaN, its timestamp Date.MinValue and
    ''' the pressure 1.
    ''' </summary>
    Friend Sub LoadFromXmlNode(node As XmlNode) Implements ISensor.LoadFromXmlNode
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Exit Sub
        End If

        ID = LoadElement_String(node, NameOf(ID), Nothing)
        ' Both Name and DeviceName are passed as candidate element names.
        DeviceName = LoadElement_String(node, {NameOf(Name), NameOf(DeviceName)}, Nothing)
        _Address = LoadElement_Integer(node, NameOf(Address), 0)
        _surfacereference = LoadElement_Double(node, NameOf(SurfaceReference), Double.NaN)
        _SurfaceReferenceTimeStamp = LoadElement_Date(node, NameOf(SurfaceReferenceTimeStamp), Date.MinValue)

        Dim lpressure As Double = LoadElement_Double(node, NameOf(Pressure), 1)
        If UIdispatcher IsNot Nothing Then
            UIdispatcher.InvokeOnUI(Sub() SetValues(lpressure, Address))
        Else : SetValues(lpressure, Address)
        End If

        ' In Visual Basic a string compared with Nothing is also equal when empty, so an empty ID
        ' or name fails too; for the Integer Address, Nothing means 0.
        If ID = Nothing Or DeviceName = Nothing Or Address = Nothing Then
            _XmlLoadingFailed = True
        End If

    End Sub

    ''' <summary>
    ''' Only NumericUpDown controls directly inside TableLayoutPanel1 get the wheel handler.
    ''' </summary>
    Private Sub DepthmeterSimulation_Load(sender As Object, e As EventArgs) Handles Me.Load

        For Each ctl As Control In TableLayoutPanel1.Controls
            If TypeOf ctl Is NumericUpDown Then
                AddHandler ctl.MouseWheel, AddressOf Ctl_MouseWheel
            End If

        Next
    End Sub
    Private Sub Ctl_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Marking the wheel event handled stops the NumericUpDown from stepping its value when the
        ' user scrolls over the form.
        DirectCast(e, HandledMouseEventArgs).Handled = True
    End Sub


    ''' <summary>
    ''' NaN until a constructor copies the pressure control or a load supplies a stored value.
    ''' </summary>
    Private _surfacereference As Double = Double.NaN

    Private Sub SetValues(pressure As Double, address As Integer)

        NUD_Pressure.Value = pressure
        Lb_Address.Text = address.ToString

    End Sub

    ''' <summary>
    ''' These buttons step the controls by their own increment, the same as the built-in spin
    ''' arrows.
    ''' </summary>
    Private Sub PressureDown_Click(sender As Object, e As EventArgs) Handles PressureDown.Click

        NUD_Pressure.DownButton()

    End Sub

    Private Sub PressureUp_Click(sender As Object, e As EventArgs) Handles PressureUp.Click

        NUD_Pressure.UpButton()

    End Sub

    Private Sub TemperatureDown_Click(sender As Object, e As EventArgs) Handles TemperatureDown.Click

        NUD_Temperature.DownButton()

    End Sub

    Private Sub TemperatureUp_Click(sender As Object, e As EventArgs) Handles TemperatureUp.Click

        NUD_Temperature.UpButton()

    End Sub

    ''' <summary>
    ''' IsReading stays True from the control copy until NewReading has been raised, including the
    ''' awaited update when a reference is taken.
    ''' </summary>
    Friend Async Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync

        _IsReading = True

        Dim lpressure, ltemperature As Double
        If UIdispatcher IsNot Nothing Then
            UIdispatcher.InvokeOnUI(Sub()
                                    lpressure = NUD_Pressure.Value
                                    ltemperature = NUD_Temperature.Value
                                End Sub)
        Else
            lpressure = NUD_Pressure.Value
            ltemperature = NUD_Temperature.Value
        End If

        ' The filter receives the raw control value; the published Pressure is whatever mean the
        ' filter now holds.
        filtereddata.NewData(lpressure)
        _Pressure = filtereddata.MeanValue
        _PressureVariation = filtereddata.MeanVariation
        _Temperature = ltemperature
        If readsurface Then
            readsurface = False
            ' The reference uses the raw pressure of this read, not the filtered mean, and goes
            ' through the property so its timestamp is refreshed.
            SurfaceReference = lpressure
            RaiseEvent NewReference(Me, Nothing)
            ' NewReference is raised before this update starts, and NewReading only after it
            ' completes.
            Await Task.Run(Sub() SM_UpdateDepthmeter(Me))
        End If
        RaiseEvent NewReading(Me, Nothing)
        _IsReading = False

    End Function

End Class
End Namespace
