Imports System.Windows.Forms
Imports System.Windows.Threading
Imports System.Xml
Imports SensorsLibrary
Imports StringPool
Imports System.ComponentModel
Imports System.Threading

Namespace App.SensorConfig
''' <summary>
''' Virtual device for testing
''' </summary>
Partial Friend Class SensorPanel
    Implements IGasAnalyzer

#Region "Private member"

    ''' <summary>
    ''' Dispatcher of the UI thread
    ''' </summary>
    Private _Dispatch As System.Windows.Threading.Dispatcher
    Private ReadOnly _SensorData As New PressureCalculator
    Private _StartValue As Double = Double.NaN

    ''' <summary>
    ''' Unique ID
    ''' </summary>
    Private _ID As String
    ''' <summary>
    ''' Name of the device
    ''' </summary>
    Private _Name As String
    ''' <summary>
    ''' SensorHub that this device is connected to
    ''' </summary>
    Private _Hub As SensorHub
    ''' <summary>
    ''' Reading activity
    ''' </summary>
    Private _Reading As Boolean
    ''' <summary>
    ''' Address
    ''' </summary>
    Private _Address As Integer
    ''' <summary>
    ''' Serial number
    ''' </summary>
    Private _Serial As String
    ''' <summary>
    ''' Sensor type
    ''' </summary>
    Private _Type As SensorTypes = SensorTypes.SatSystems
    ''' <summary>
    ''' Current sensor status
    ''' </summary>
    Private _Status As DeviceStatus = DeviceStatus.Active
    ''' <summary>
    ''' Last reading timestamp
    ''' </summary>
    Private _ReadingTS As Date
    ''' <summary>
    ''' First readout value, if any.
    ''' </summary>
    Private _Value As Double
    ''' <summary>
    ''' Units of the first readout value, if any
    ''' </summary>
    Private _Unit As String
    ''' <summary>
    ''' Second readout value, if any.
    ''' </summary>
    Private _Value2 As Double
    ''' <summary>
    ''' Units of the second readout value, if any
    ''' </summary>
    Private _Unit2 As String
    ''' <summary>
    ''' Third readout value, if any.
    ''' </summary>
    Private _Value3 As Double
    ''' <summary>
    ''' Units of the third readout value, if any
    ''' </summary>
    Private _Unit3 As String
    ''' <summary>
    ''' Fourth readout value, if any.
    ''' </summary>
    Private _Value4 As Double
    ''' <summary>
    ''' Units of the fourth readout value, if any
    ''' </summary>
    Private _Unit4 As String
    ''' <summary>
    ''' Set to true if the load process has failed
    ''' </summary>
    Private _LoadingError As Boolean

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised when a new reading is available
    ''' </summary>
    Public Event NewReading As EventHandler Implements ISensor.NewReading
    ''' <summary>
    ''' Raised when a status is updated
    ''' </summary>
    Public Event NewStatus As EventHandler Implements ISensor.NewStatus

#End Region

#Region "Properties"

    ''' <summary>
    ''' Unique stream ID
    ''' </summary>
    Public Property ID As String Implements ISensor.ID
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property
    ''' <summary>
    ''' Name of this sensor, if any
    ''' </summary>
    Public Property DeviceName As String Implements ISensor.DeviceName
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    ''' <summary>
    ''' SensorHub that this device is connected to
    ''' </summary>
    Public Property Master As SensorHub Implements ISensorBase.Master
        Get
            Return _Hub
        End Get
        Set(value As SensorHub)
            _Hub = value
        End Set
    End Property
    ''' <summary>
    ''' Retrieves a value indicating if the device is busy reading the data.
    ''' </summary>
    Public ReadOnly Property IsReading As Boolean Implements IGasAnalyzer.IsReading
        Get
            Return _Reading
        End Get
    End Property
    ''' <summary>
    ''' Address
    ''' </summary>
    Public ReadOnly Property Address As Integer Implements ISensorBase.Address
        Get
            Return _Address
        End Get
    End Property
    ''' <summary>
    ''' Serial number
    ''' </summary>
    Public ReadOnly Property Serial As String Implements ISensorBase.Serial
        Get
            Return _Serial
        End Get
    End Property
    ''' <summary>
    ''' SensorType
    ''' </summary>
    Public ReadOnly Property Type As SensorTypes Implements ISensorBase.Type
        Get
            Return _Type
        End Get
    End Property
    ''' <summary>
    ''' Current device status
    ''' </summary>
    Public ReadOnly Property Status As DeviceStatus Implements ISensor.Status
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>
    ''' Last reading timestamp
    ''' </summary>
    Public ReadOnly Property ReadingTimeStamp As Date Implements ISensor.ReadingTimeStamp
        Get
            Return _ReadingTS
        End Get
    End Property
    ''' <summary>
    ''' First readout value, if any.
    ''' </summary>
    Public ReadOnly Property Value1 As Double Implements IGasAnalyzer.Value1
        Get
            Return _Value
        End Get
    End Property
    ''' <summary>
    ''' Units of the first readout value, if any
    ''' </summary>
    Public ReadOnly Property Unit1 As String Implements IGasAnalyzer.Unit1
        Get
            Return _Unit
        End Get
    End Property
    ''' <summary>
    ''' Second readout value, if any.
    ''' </summary>
    Public ReadOnly Property Value2 As Double Implements IGasAnalyzer.Value2
        Get
            Return _Value2
        End Get
    End Property
    ''' <summary>
    ''' Units of the second readout value, if any
    ''' </summary>
    Public ReadOnly Property Unit2 As String Implements IGasAnalyzer.Unit2
        Get
            Return _Unit2
        End Get
    End Property
    ''' <summary>
    ''' Third readout value, if any.
    ''' </summary>
    Public ReadOnly Property Value3 As Double Implements IGasAnalyzer.Value3
        Get
            Return _Value3
        End Get
    End Property
    ''' <summary>
    ''' Units of the third readout value, if any
    ''' </summary>
    Public ReadOnly Property Unit3 As String Implements IGasAnalyzer.Unit3
        Get
            Return _Unit3
        End Get
    End Property
    ''' <summary>
    ''' Fourth readout value, if any.
    ''' </summary>
    Public ReadOnly Property Value4 As Double Implements IGasAnalyzer.Value4
        Get
            Return _Value4
        End Get
    End Property
    ''' <summary>
    ''' Units of the fourth readout value, if any
    ''' </summary>
    Public ReadOnly Property Unit4 As String Implements IGasAnalyzer.Unit4
        Get
            Return _Unit4
        End Get
    End Property

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Initialization with passed address
    ''' </summary>
    ''' <param name="Dispatch">Dispatcher from UI thread</param>
    ''' <param name="address">Requested address</param>
    ''' <param name="name">Device name</param>
    Friend Sub New(Dispatch As System.Windows.Threading.Dispatcher, address As Integer, Optional name As String = "")
        'Starting setup
        InitializeComponent()
        'Set as back end sensor
        _Dispatch = Dispatch
        ' The address must be set before the name, because the default name is built from Address.
        _Address = address
        '############### Name #####################
        If String.IsNullOrWhiteSpace(name) Then
            ' The default name is the table text followed by the address. For address 5, the text
            ' is followed by "5".
            DeviceName = StringTable.Text112() & Address.ToString 'Give the name
        Else
            DeviceName = name
        End If
        '######################  Show / Start #######################
        If _Dispatch IsNot Nothing Then
            ' Show and Start both touch controls, so they run on the dispatcher thread. The
            ' constructor returns only after both are done.
            _Dispatch.Invoke(Sub()
                                 Show()
                                 Start(1, address)
                             End Sub)
        Else
            Show()
            Start(1, address)
        End If
    End Sub
    ''' <summary>
    ''' Initialization with legacy 
    ''' </summary>
    ''' <param name="Dispatch">Dispatcher from UI thread</param>
    Friend Sub New(Dispatch As System.Windows.Threading.Dispatcher)
        'Starting setup
        InitializeComponent()
        _Dispatch = Dispatch
        '###################### Show / Start #######################
        If _Dispatch IsNot Nothing Then
            ' This constructor never calls Start, so Address stays 0 and the label keeps the
            ' designer's "0". The spinners keep their designer value of 1.
            _Dispatch.Invoke(Sub() Show())
        Else
            Show()
        End If
    End Sub
    ''' <summary>
    ''' Reads the current sensor values and raises the events
    ''' </summary>
    Friend Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync
        'Data readout start
        _Reading = True 'Set as busy
        'Setup data
        Dim val1, val2, val3, val4 As Double
        Dim unit1, unit2, unit3, unit4 As String

        'If I am in the wrong thread, invoke read data from UI thread
        If _Dispatch IsNot Nothing Then
            ' Invoke blocks until the UI thread has run the delegate, so the locals below are
            ' filled before they are copied into the fields. Called from the UI thread itself, it
            ' runs inline.
            _Dispatch.Invoke(Sub()
                                 'Read value from UI thread
                                 val1 = Value1Spinner.Value
                                 val2 = Value2Spinner.Value
                                 val3 = Value3Spinner.Value
                                 val4 = Value4Spinner.Value
                                 unit1 = Unit1Box.Text
                                 unit2 = Unit2Box.Text
                                 unit3 = Unit3Box.Text
                                 unit4 = Unit4Box.Text
                             End Sub)
        Else
            'Read value from UI thread
            val1 = Value1Spinner.Value
            val2 = Value2Spinner.Value
            val3 = Value3Spinner.Value
            val4 = Value4Spinner.Value
            unit1 = Unit1Box.Text
            unit2 = Unit2Box.Text
            unit3 = Unit3Box.Text
            unit4 = Unit4Box.Text
        End If
        'Put data on the carrier thing
        _Value = val1
        _Value2 = val2
        _Value3 = val3
        _Value4 = val4
        _Unit = unit1
        _Unit2 = unit2
        _Unit3 = unit3
        _Unit4 = unit4
        'Raises the new data event
        RaiseEvent NewReading(Me, Nothing)
        'Job done!
        _Reading = False
        ' The task is already complete on return, so an awaiting caller continues at once.
        ' NewReading has been raised on the calling thread before this line, not on the UI thread.
        Return Task.FromResult(Of Integer)(0)
    End Function
    ''' <summary>
    ''' Used the load the object from XML
    ''' </summary>
    ''' <param name="source">Source node</param>
    Friend Sub LoadFromXmlNode(source As XmlNode) Implements ISensor.LoadFromXmlNode
        'Preset the error
        _LoadingError = False
        ' A missing node leaves ID, name and address as they were and only marks the load as
        ' invalid.
        If source Is Nothing Then
            _LoadingError = True
            Exit Sub
        End If
        ID = XmlValueHelper.GetString(source, StringTable.Text74(), Nothing)
        ' Either of two element names is accepted, but CreateXmlNode writes only the second one.
        DeviceName = XmlValueHelper.GetStringFromAny(source, {StringTable.Text117(), StringTable.Text113()}, Nothing)
        ' A missing address reads as 0. The check below then flags the load as invalid, as it does
        ' for an empty ID or name, because in VB an empty string compares equal to Nothing.
        _Address = XmlValueHelper.GetInt(source, StringTable.Text34(), 0)
        'Finally do a check
        If ID = Nothing Or DeviceName = Nothing Or Address = 0 Then _LoadingError = True
    End Sub
    ''' <summary>
    ''' Represents the load process status
    ''' </summary>
    Friend ReadOnly Property IsInvalid As Boolean
        Get
            Return _LoadingError
        End Get
    End Property
    ''' <summary>
    ''' Creates an XMLnode to save this object
    ''' </summary>
    ''' <param name="doc">Parent document</param>
    ''' <param name="nodename">Name of the node</param>
    Friend Function CreateXmlNode(doc As XmlDocument, nodename As String) As XmlElement Implements ISensor.CreateXmlNode
        'Creates the main node
        Dim node As XmlElement = doc.CreateElement(nodename)
        'Adds the other properties
        XmlValueHelper.AppendValueElement(doc, node, ID, StringTable.Text74())
        XmlValueHelper.AppendValueElement(doc, node, DeviceName, StringTable.Text113())
        XmlValueHelper.AppendValueElement(doc, node, Address, StringTable.Text34())
        ' Unlike ReadDataAsync, this reads the controls without going through the dispatcher, so
        ' it is meant to run on the UI thread. Spinner values are stored as Decimal.
        XmlValueHelper.AppendValueElement(doc, node, Value1Spinner.Value, StringTable.Text136())
        XmlValueHelper.AppendValueElement(doc, node, Value2Spinner.Value, StringTable.Text137())
        XmlValueHelper.AppendValueElement(doc, node, Value3Spinner.Value, StringTable.Text138())
        XmlValueHelper.AppendValueElement(doc, node, Value4Spinner.Value, StringTable.Text139())

        XmlValueHelper.AppendValueElement(doc, node, Unit1Box.Text, StringTable.Text140())
        XmlValueHelper.AppendValueElement(doc, node, Unit2Box.Text, StringTable.Text141())
        XmlValueHelper.AppendValueElement(doc, node, Unit3Box.Text, StringTable.Text142())
        XmlValueHelper.AppendValueElement(doc, node, Unit4Box.Text, StringTable.Text143())

        Return node
    End Function
    ''' <summary>
    ''' Disables the mouse wheel on the numeric fields
    ''' </summary>
    Private Sub ClearHandlers(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only direct children of LayoutPanel are scanned. All four spinners sit there, so a
        ' spinner placed elsewhere would keep wheel scrolling.
        For Each ctrl As Control In LayoutPanel.Controls
            'Make this only on the NUD
            If TypeOf ctrl Is NumericUpDown Then AddHandler ctrl.MouseWheel, AddressOf MouseWheelHandle
        Next
    End Sub
    ''' <summary>
    ''' Disables the mouse wheel scroll
    ''' </summary>
    Private Sub MouseWheelHandle(sender As Object, e As MouseEventArgs)
        ' WinForms delivers MouseWheel with HandledMouseEventArgs, which makes the cast valid.
        ' Marking the event handled stops the spinner from stepping its value when the wheel turns
        ' over it.
        CType(e, System.Windows.Forms.HandledMouseEventArgs).Handled = True
    End Sub
#End Region

#Region "Internals"
    ''' <summary>
    ''' Starting sub, with the initialization data
    ''' </summary>
    ''' <param name="val">Starting value</param>
    ''' <param name="address">Address</param>
    Private Sub Start(val As Double, address As Integer)
        'Starting setup
        Value1Spinner.Value = CDec(val)
        Value2Spinner.Value = CDec(val)
        Value3Spinner.Value = CDec(val)
        Value4Spinner.Value = CDec(val)
        Unit1Box.Text = Unit1
        Unit2Box.Text = Unit2
        Unit3Box.Text = Unit3
        Unit4Box.Text = Unit4
        ' This is the only place the address label is updated. Loading from XML changes Address
        ' but not this text.
        AddressValueLabel.Text = address.ToString
    End Sub

#End Region
End Class
End Namespace
