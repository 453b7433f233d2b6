' Simulates a gas analyzer as a Windows form. Four numeric boxes and four unit text boxes stand in
' for the instrument's readings. Each ReadDataAsync call copies the boxes into the Value and Unit
' properties and raises NewReading, so a reader gets what the user last entered. CreateXmlNode
' saves what the boxes show. LoadFromXmlNode restores those values into the backing fields and
' pushes them back into the boxes through SetValues. When a UI dispatcher is given, the
' constructors, reading and loading send their control access through it.
Imports System.Threading.Thread
Namespace SensorsLibrary
    Friend Class GasAnalyzerSimulation : Inherits System.Windows.Forms.Form : Implements IGasAnalyzer
        Public Event NewReading As EventHandler Implements ISensor.NewReading
        Public Event NewStatus As EventHandler Implements ISensor.NewStatus
        ''' <summary>
        ''' When Nothing, the controls are used directly on the calling thread, so that thread must
        ''' own the form.
        ''' </summary>
        Private UIdispatcher As System.Windows.Threading.Dispatcher
        Private filtereddata As New FilteredData
        Private _surfacereference As Double = Double.NaN


#Region "Public properties"
        Public Property ID As String Implements ISensor.ID
        Public Property DeviceName As String Implements ISensor.DeviceName
        Public Property Master As SensorHub Implements ISensor.Master
        Public ReadOnly Property IsReading As Boolean Implements IGasAnalyzer.IsReading
        Public ReadOnly Property Address As Integer Implements ISensor.Address
        Public ReadOnly Property Serial As String Implements ISensor.Serial
        Public ReadOnly Property Type As SensorTypes = SensorTypes.SatSystems Implements ISensor.Type
        Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Active Implements ISensor.Status
        Public ReadOnly Property ReadingTimeStamp As Date Implements ISensor.ReadingTimeStamp
        Public ReadOnly Property Value1 As Double Implements IGasAnalyzer.Value1
        Public ReadOnly Property Unit1 As String Implements IGasAnalyzer.Unit1

        Public ReadOnly Property Value2 As Double Implements IGasAnalyzer.Value2
        Public ReadOnly Property Unit2 As String Implements IGasAnalyzer.Unit2

        Public ReadOnly Property Value3 As Double Implements IGasAnalyzer.Value3
        Public ReadOnly Property Unit3 As String Implements IGasAnalyzer.Unit3

        Public ReadOnly Property Value4 As Double Implements IGasAnalyzer.Value4
        Public ReadOnly Property Unit4 As String Implements IGasAnalyzer.Unit4

#End Region

        ''' <summary>
        ''' Shows the form and fills its boxes and address label from the fields set above. The
        ''' fields must be assigned before SetValues runs, because SetValues reads them rather than
        ''' its arguments.
        ''' </summary>
        Friend Sub New(ByVal ui_dispatcher As System.Windows.Threading.Dispatcher, ByVal deviceaddress As Integer, Optional ByVal devicename As String = "")


            ' This call is required by the designer.
            InitializeComponent()


            ' Add any initialization after the InitializeComponent() call.

            Me.UIdispatcher = ui_dispatcher

            Me._Address = deviceaddress

            ' A blank or whitespace name falls back to the address, for example address 5 gives
            ' "Device 5".
            If String.IsNullOrWhiteSpace(devicename) Then
                Me.DeviceName = "Device " & Me.Address.ToString
            Else
                Me.DeviceName = devicename

            End If

            ' The boxes start at the starting value 1, which SetValues takes from these fields.
            Me._Value1 = 1.0 : Me._Value2 = 1.0 : Me._Value3 = 1.0 : Me._Value4 = 1.0

            'il form è aperto su un thread diverso
            If Me.UIdispatcher IsNot Nothing Then
                Me.UIdispatcher.InvokeOnUI(Sub()

                                           Me.Show()

                                           ' The units are still Nothing here, so this sets
                                           ' the unit boxes to empty text.
                                           Me.SetValues(1.0, deviceaddress)
                                       End Sub)
            Else
                Me.Show()
                Me.SetValues(1.0, deviceaddress)
            End If


        End Sub
        ''' <summary>
        ''' Sets no address, name or value fields, so Address stays 0 and the boxes keep their
        ''' designer values until LoadFromXmlNode calls SetValues.
        ''' </summary>
        Friend Sub New(ByVal ui_dispatcher As System.Windows.Threading.Dispatcher)


            ' This call is required by the designer.
            InitializeComponent()


            ' Add any initialization after the InitializeComponent() call.

            Me.UIdispatcher = ui_dispatcher


            'il form è aperto su un thread diverso
            If Me.UIdispatcher IsNot Nothing Then
                Me.UIdispatcher.InvokeOnUI(Sub()

                                           Me.Show()


                                       End Sub)
            Else
                Me.Show()

            End If


        End Sub


        ''' <summary>
        ''' Runs synchronously and returns an already completed task. IsReading is True only while
        ''' the boxes are copied and the NewReading handlers run.
        ''' </summary>
        Friend Function ReadDataAsync() As Task Implements ISensor.ReadDataAsync

            _IsReading = True


            Dim val1_ As Double
            Dim val2_ As Double
            Dim val3_ As Double
            Dim val4_ As Double
            Dim unit1_ As String
            Dim unit2_ As String
            Dim unit3_ As String
            Dim unit4_ As String

            ' The locals are filled inside the lambda and copied to the fields after the call
            ' returns. The copy therefore depends on InvokeOnUI having run the lambda by then.
            If UIdispatcher IsNot Nothing Then
                UIdispatcher.InvokeOnUI(Sub()
                                        val1_ = NUD_Value1.Value
                                        val2_ = NUD_Value2.Value
                                        val3_ = NUD_Value3.Value
                                        val4_ = NUD_Value4.Value
                                        unit1_ = Tb_Unit1.Text
                                        unit2_ = Tb_Unit2.Text
                                        unit3_ = Tb_Unit3.Text
                                        unit4_ = Tb_Unit4.Text
                                    End Sub)
            Else
                val1_ = NUD_Value1.Value
                val2_ = NUD_Value2.Value
                val3_ = NUD_Value3.Value
                val4_ = NUD_Value4.Value
                unit1_ = Tb_Unit1.Text
                unit2_ = Tb_Unit2.Text
                unit3_ = Tb_Unit3.Text
                unit4_ = Tb_Unit4.Text
            End If


            ' NumericUpDown.Value is a Decimal, so each value is converted to Double here.
            _Value1 = val1_
            _Value2 = val2_
            _Value3 = val3_
            _Value4 = val4_

            _Unit1 = unit1_
            _Unit2 = unit2_
            _Unit3 = unit3_
            _Unit4 = unit4_


            ' Handlers run before IsReading is reset, so a handler sees IsReading as True along
            ' with the new values and units.
            RaiseEvent NewReading(Me, Nothing)

            _IsReading = False
            Return Task.FromResult(0)

        End Function



#Region "SERIALIZE"
        Private _XmlLoadingFailed As Boolean
        Friend ReadOnly Property XmlLoadingFailed() As Boolean

            Get
                Return Me._XmlLoadingFailed
            End Get

        End Property

        ''' <summary>
        ''' Values and units are taken from the controls, not the fields, so the saved state is what
        ''' the boxes show even if ReadDataAsync never ran. The controls are read on the calling
        ''' thread without the dispatcher.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal nodename As String) As System.Xml.XmlElement Implements ISensor.CreateXmlNode
            Dim node As System.Xml.XmlElement = xmlDoc.CreateElement(nodename)
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.ID, "ID")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.DeviceName, "DeviceName")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.Address, "Address")

            Call XmlUtilities.AppendChild(xmlDoc, node, Me.NUD_Value1.Value, "Value1")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.NUD_Value2.Value, "Value2")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.NUD_Value3.Value, "Value3")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.NUD_Value4.Value, "Value4")

            Call XmlUtilities.AppendChild(xmlDoc, node, Me.Tb_Unit1.Text, "Unit1")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.Tb_Unit2.Text, "Unit2")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.Tb_Unit3.Text, "Unit3")
            Call XmlUtilities.AppendChild(xmlDoc, node, Me.Tb_Unit4.Text, "Unit4")

            Return node
        End Function


        ''' <summary>
        ''' ID, name, address, and the values and units written by CreateXmlNode are read back.
        ''' </summary>
        Friend Sub LoadFromXmlNode(ByVal node As System.Xml.XmlNode) Implements ISensor.LoadFromXmlNode
            Me._XmlLoadingFailed = False
            If node Is Nothing Then
                Me._XmlLoadingFailed = True
                Exit Sub
            End If
            Me.ID = XmlUtilities.LoadElement_String(node, "ID", Nothing)
            ' Accepts either a Name or a DeviceName element, so nodes saved under either tag load.
            Me.DeviceName = XmlUtilities.LoadElement_String(node, {"Name", "DeviceName"}, Nothing)
            Me._Address = XmlUtilities.LoadElement_Integer(node, "Address", 0)
            ' A missing value element loads as 0 and a missing unit as an empty string.
            Me._Value1 = XmlUtilities.LoadElement_Double(node, "Value1", 0) : Me._Unit1 = XmlUtilities.LoadElement_String(node, "Unit1", "")
            Me._Value2 = XmlUtilities.LoadElement_Double(node, "Value2", 0) : Me._Unit2 = XmlUtilities.LoadElement_String(node, "Unit2", "")
            Me._Value3 = XmlUtilities.LoadElement_Double(node, "Value3", 0) : Me._Unit3 = XmlUtilities.LoadElement_String(node, "Unit3", "")
            Me._Value4 = XmlUtilities.LoadElement_Double(node, "Value4", 0) : Me._Unit4 = XmlUtilities.LoadElement_String(node, "Unit4", "")
            ' The fields are pushed into the boxes only after all of them are loaded.
            ' NumericUpDown rejects a value outside its Minimum and Maximum, so a stored value
            ' must fit the boxes' range.
            If Me.UIdispatcher IsNot Nothing Then
                Me.UIdispatcher.InvokeOnUI(Sub() Me.SetValues(1.0, Me.Address))
            Else
                Me.SetValues(1.0, Me.Address)
            End If

            ' In VB an empty string compares equal to Nothing, and Address = Nothing means Address
            ' = 0. So a node with Address 0, or none, is flagged as failed even though its values
            ' were already shown.
            If Me.ID = Nothing Or Me.DeviceName = Nothing Or Me.Address = Nothing Then Me._XmlLoadingFailed = True



        End Sub
#End Region

        ''' <summary>
        ''' Only NumericUpDown boxes that are direct children of TableLayoutPanel1 are covered.
        ''' </summary>
        Private Sub GasAnalyzerSimulation_Load(sender As Object, e As EventArgs) Handles MyBase.Load

            'Se ci sono dei Numericupdown allora annullo il mouse 
            For Each ctl As Control In TableLayoutPanel1.Controls
                If TypeOf (ctl) Is System.Windows.Forms.NumericUpDown Then
                    AddHandler ctl.MouseWheel, AddressOf Ctl_MouseWheel
                End If
            Next
        End Sub

        Private Sub Ctl_MouseWheel(sender As Object, e As MouseEventArgs)
            ' Marking the wheel event handled keeps the box from stepping its value, so scrolling
            ' over the form cannot change a simulated reading.
            DirectCast(e, HandledMouseEventArgs).Handled = True
        End Sub

        ''' <summary>
        ''' Copies the Value and Unit properties into the boxes and the given address into the
        ''' label, so the properties must already hold the wanted state. It touches controls, so
        ''' callers route it through the dispatcher when one is set.
        ''' </summary>
        Private Sub SetValues(ByVal pressure As Double, ByVal address As Integer)

            NUD_Value1.Value = Me.Value1
            NUD_Value2.Value = Me.Value2
            NUD_Value3.Value = Me.Value3
            NUD_Value4.Value = Me.Value4

            Tb_Unit1.Text = Me.Unit1
            Tb_Unit2.Text = Me.Unit2
            Tb_Unit3.Text = Me.Unit3
            Tb_Unit4.Text = Me.Unit4

            Lb_Address.Text = address.ToString
        End Sub


    End Class

End Namespace
