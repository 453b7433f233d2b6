' Keeps sensor configuration in one XmlDocument held in memory and mirrored to a single file
' inside the folder given to the constructor. Load must run first. It either reads the file, or
' creates the folder and writes a document that holds only a root element. While the document is
' Nothing, every other method returns an empty list or False. Sensor nodes are grouped by sensor
' type: SaveSensor, UpdateSensor and DeleteSensor choose the group from the sensor's type, then
' find the node whose ID child matches the sensor's ID. Each successful change rewrites the whole
' file through SaveXmlDocument, and LoadSensors turns nodes back into sensor objects through
' LoadCommonPiece.
Imports System.IO
Imports System.Windows.Threading
Imports System.Xml

Namespace App.SensorConfig
Friend Class SensorConfigFile
    ''' <summary>
    ''' UI dispatcher handed to the panel and form objects built from Undefined-type nodes. When it
    ''' is Nothing, those nodes are skipped on load.
    ''' </summary>
    Private mDispatcher As Dispatcher
    ''' <summary>
    ''' Lock object shared by Load and SaveXmlDocument, so this instance's reads and writes of the
    ''' file do not overlap. It does not guard the in-memory document itself.
    ''' </summary>
    Private mSyncRoot As Object
    Private Const ID_NODE_NAME As String = "ID"

    Private Const SENSORS_ROOT_NODE_NAME As String = "Sensors"

    Private Const SENSOR_DEPTHMETER_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/Depthmeter"
    Private Const SENSOR_GASANALYZER_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/GasAnalyzer"
    Private Const SENSOR_MODBUS_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/Modbus"
    Private Const SENSOR_POSITIONINGDEVICE_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/PositioningDevice"
    Private Const SENSOR_THICKNESSGAUGE_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/ThicknessGauge"
    Private Const SENSOR_VIRTUALPORT_XPATH As String = "/" + SENSORS_ROOT_NODE_NAME + "/VirtualPort"

    Private Const SENSOR_DEPTHMETER_NODE_NAME As String = "Depthmeter"
    Private Const SENSOR_GASANALYZER_NODE_NAME As String = "GasAnalyzer"
    Private Const SENSOR_MODBUS_NODE_NAME As String = "Modbus"
    Private Const SENSOR_POSITIONINGDEVICE_NODE_NAME As String = "PositioningDevice"
    Private Const SENSOR_THICKNESSGAUGE_NODE_NAME As String = "ThicknessGauge"
    Private Const SENSOR_VIRTUALPORT_NODE_NAME As String = "VirtualPort"

    ''' <summary>
    ''' Stays Nothing until Load succeeds, and is reset to Nothing when Load fails. Every Friend
    ''' method checks it before touching it.
    ''' </summary>
    Private mXmlDocument As XmlDocument

    Private mFolder As String
    Private mFile As String

    Friend Sub New(ByVal uiDispatcher As System.Windows.Threading.Dispatcher, ByVal folder As String)
        mSyncRoot = New Object()
        mFolder = folder
        ' Plain concatenation with no separator inserted, so the file path is the folder text
        ' followed directly by the table text.
        mFile = folder + StringPool.StringTable.Text68()
        mDispatcher = uiDispatcher
    End Sub

    ''' <summary>
    ''' The order of the queries fixes the order of the returned list: all nodes of the first group,
    ''' then the next group, and so on, in document order within each group. Nodes that
    ''' LoadCommonPiece rejects are left out, so the list can be shorter than the number of nodes.
    ''' </summary>
    Friend Function LoadSensors() As List(Of SensorsLibrary.ISensor)
        LoadSensors = New List(Of SensorsLibrary.ISensor)
        If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
            Dim xNodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text69())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    ' CType of Nothing gives Nothing, so a rejected node simply fails the check
                    ' below. An object that does not implement the target interface makes CType
                    ' throw InvalidCastException.
                    Dim ds As SensorsLibrary.IDepthmeter = CType(LoadCommonPiece(xNodes(i)), SensorsLibrary.IDepthmeter)
                    If ds IsNot Nothing Then
                        LoadSensors.Add(ds)
                    End If
                Next
            End If
            xNodes = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text70())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    Dim ds As SensorsLibrary.IGasAnalyzer = CType(LoadCommonPiece(xNodes(i)), SensorsLibrary.IGasAnalyzer)
                    If ds IsNot Nothing Then
                        LoadSensors.Add(ds)
                    End If
                Next
            End If
            xNodes = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text71())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    Dim pd As SensorsLibrary.IPositioningDevice = CType(LoadCommonPiece(xNodes(i)), SensorsLibrary.IPositioningDevice)
                    If pd IsNot Nothing Then
                        LoadSensors.Add(pd)
                    End If
                Next
            End If
            xNodes = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text72())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    Dim tg As SensorsLibrary.IThicknessGauge = CType(LoadCommonPiece(xNodes(i)), SensorsLibrary.IThicknessGauge)
                    If tg IsNot Nothing Then
                        LoadSensors.Add(tg)
                    End If
                Next
            End If
            xNodes = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text73())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    Dim md As SensorsLibrary.IModbus = CType(LoadCommonPiece(xNodes(i)), SensorsLibrary.IModbus)
                    If md IsNot Nothing Then
                        LoadSensors.Add(md)
                    End If
                Next
            End If
        End If
        Return LoadSensors
    End Function

    ''' <summary>
    ''' Returns True when the sensor is already stored or has been written. Returns False for a null
    ''' sensor, an unmapped type, a missing document, or a node that could not be built. With update
    ''' False, a matching node is left untouched and nothing is saved, so the call only reports that
    ''' the sensor is present.
    ''' </summary>
    Friend Function SaveSensor(ByVal sensor As SensorsLibrary.ISensor, ByVal update As Boolean) As Boolean
        If sensor Is Nothing Then
            Return False
        End If

        Dim parent_xpath As String = String.Empty
        ' This type-to-group mapping is repeated in UpdateSensor, DeleteSensor and CreateXmlNode.
        ' It must stay aligned with them and with LoadCommonPiece, or stored sensors will not be
        ' matched or loaded again.
        If sensor.Type = SensorsLibrary.SensorTypes.Analox _
            Or sensor.Type = SensorsLibrary.SensorTypes.SatSystems Then
            parent_xpath = StringPool.StringTable.Text70()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Keller Then
            parent_xpath = StringPool.StringTable.Text69()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.NmeaPos Then
            parent_xpath = StringPool.StringTable.Text71()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Cygnus Then
            parent_xpath = StringPool.StringTable.Text72()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Modbus Then
            parent_xpath = StringPool.StringTable.Text73()
        End If

        If Not String.IsNullOrWhiteSpace(parent_xpath) Then
            If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
                ' A blank ID marks a new sensor: the search is skipped and a fresh GUID is
                ' assigned below.
                If Not String.IsNullOrWhiteSpace(sensor.ID) Then
                    Dim nodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(parent_xpath)
                    If nodes IsNot Nothing Then
                        For Each node As XmlNode In nodes
                            Dim pid As XmlNode = node.SelectSingleNode(StringPool.StringTable.Text74())
                            If pid IsNot Nothing Then
                                Dim id As String = pid.InnerText
                                ' Example: a Keller sensor with ID "abc" and no matching node in
                                ' its group falls out of the loop and is appended with that same
                                ' ID. A known ID that is missing from the file is therefore added,
                                ' not rejected.
                                If sensor.ID = id Then
                                    Dim parent As XmlNode = node.ParentNode
                                    ' If the node cannot be built, the loop moves on to the next
                                    ' node. The append below then builds it again, also gets
                                    ' Nothing, and the call returns False.
                                    Dim newnode As XmlElement = CreateXmlNode(mXmlDocument, sensor)
                                    If newnode IsNot Nothing Then
                                        If update Then
                                            parent.ReplaceChild(newnode, node)
                                            SaveXmlDocument()
                                        End If
                                        Return True
                                    End If
                                End If
                            End If
                        Next
                    End If
                Else
                    ' The GUID is written back into the caller's sensor object, so after the call
                    ' the sensor carries the ID that is stored in the file.
                    sensor.ID = Guid.NewGuid().ToString()
                End If
                Dim _newnode As XmlElement = CreateXmlNode(mXmlDocument, sensor)
                If _newnode IsNot Nothing Then
                    ' New nodes are appended directly under the document element, whichever group
                    ' the lookup used.
                    mXmlDocument.DocumentElement.AppendChild(_newnode)
                    SaveXmlDocument()
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unlike SaveSensor, this never appends. A sensor whose ID has no match, including a blank ID,
    ''' returns False and leaves the file as it is.
    ''' </summary>
    Friend Function UpdateSensor(ByVal sensor As SensorsLibrary.ISensor) As Boolean
        If sensor Is Nothing Then
            Return False
        End If
        Dim parent_xpath As String = String.Empty
        If sensor.Type = SensorsLibrary.SensorTypes.Analox _
            Or sensor.Type = SensorsLibrary.SensorTypes.SatSystems Then
            parent_xpath = StringPool.StringTable.Text70()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Keller Then
            parent_xpath = StringPool.StringTable.Text69()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.NmeaPos Then
            parent_xpath = StringPool.StringTable.Text71()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Cygnus Then
            parent_xpath = StringPool.StringTable.Text72()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Modbus Then
            parent_xpath = StringPool.StringTable.Text73()
        End If
        If Not String.IsNullOrWhiteSpace(parent_xpath) Then
            If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
                Dim nodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(parent_xpath)
                If nodes IsNot Nothing Then
                    For Each node As XmlNode In nodes
                        Dim pid As XmlNode = node.SelectSingleNode(StringPool.StringTable.Text74())
                        If pid IsNot Nothing Then
                            Dim id As String = pid.InnerText
                            If sensor.ID = id Then
                                Dim parent As XmlNode = node.ParentNode
                                Dim newnode As XmlElement = CreateXmlNode(mXmlDocument, sensor)
                                If newnode IsNot Nothing Then
                                    parent.ReplaceChild(newnode, node)
                                    SaveXmlDocument()
                                    Return True
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes only the first node in the group whose ID matches; any later node with the same ID
    ''' stays.
    ''' </summary>
    Friend Function DeleteSensor(ByVal sensor As SensorsLibrary.ISensor) As Boolean
        If sensor Is Nothing Then
            Return False
        End If
        Dim parent_xpath As String = String.Empty
        If sensor.Type = SensorsLibrary.SensorTypes.Analox _
            Or sensor.Type = SensorsLibrary.SensorTypes.SatSystems Then
            parent_xpath = StringPool.StringTable.Text70()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Keller Then
            parent_xpath = StringPool.StringTable.Text69()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.NmeaPos Then
            parent_xpath = StringPool.StringTable.Text71()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Cygnus Then
            parent_xpath = StringPool.StringTable.Text72()
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Modbus Then
            parent_xpath = StringPool.StringTable.Text73()
        End If

        If Not String.IsNullOrWhiteSpace(parent_xpath) Then
            If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
                Dim nodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(parent_xpath)
                If nodes IsNot Nothing Then
                    For Each node As XmlNode In nodes
                        Dim pid As XmlNode = node.SelectSingleNode(StringPool.StringTable.Text74())
                        If pid IsNot Nothing Then
                            Dim id As String = pid.InnerText
                            If sensor.ID = id Then
                                node.ParentNode.RemoveChild(node)
                                SaveXmlDocument()
                                Return True
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns an empty list when no document is loaded or no nodes match; otherwise it returns
    ''' each node's text in document order.
    ''' </summary>
    Friend Function LoadSensorNames() As List(Of String)
        LoadSensorNames = New List(Of String)
        If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
            Dim xNodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text75())
            If xNodes IsNot Nothing AndAlso xNodes.Count > 0 Then
                For i = 0 To xNodes.Count - 1 Step 1
                    LoadSensorNames.Add(xNodes(i).InnerText)
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Adding a name that is already present returns True without adding a second element. The file
    ''' is written only when a new name is added.
    ''' </summary>
    Friend Function AddName(ByVal port As String) As Boolean
        If port Is Nothing OrElse String.IsNullOrWhiteSpace(port) Then
            Return False
        End If
        If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
            Dim xNodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text75())
            If xNodes IsNot Nothing Then
                For Each xNode As XmlNode In xNodes
                    ' The match is against the element's full inner text, so the same name with
                    ' extra surrounding whitespace counts as different.
                    If port = xNode.InnerText Then
                        Return True
                    End If
                Next
            End If
            Dim xnewNode As XmlElement = mXmlDocument.CreateElement(StringPool.StringTable.Text76())
            xnewNode.InnerText = port
            If xnewNode IsNot Nothing Then
                mXmlDocument.DocumentElement.AppendChild(xnewNode)
                SaveXmlDocument()
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes only the first element whose text equals port, and returns False when no element
    ''' does.
    ''' </summary>
    Friend Function RemoveName(ByVal port As String) As Boolean
        If port Is Nothing OrElse String.IsNullOrWhiteSpace(port) Then
            Return False
        End If
        If mXmlDocument IsNot Nothing AndAlso mXmlDocument.DocumentElement IsNot Nothing Then
            Dim xNodes As XmlNodeList = mXmlDocument.DocumentElement.SelectNodes(StringPool.StringTable.Text75())
            If xNodes IsNot Nothing Then
                For Each xNode As XmlNode In xNodes
                    If Not port = xNode.InnerText Then
                        Continue For
                    End If
                    xNode.ParentNode.RemoveChild(xNode)
                    SaveXmlDocument()
                    Return True
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each mapped type gets its own element name, with Analox and SatSystems sharing one, and the
    ''' sensor builds the element itself. An unmapped type returns Nothing, which makes the calling
    ''' methods report False.
    ''' </summary>
    Private Function CreateXmlNode(ByVal xdoc As XmlDocument, ByVal sensor As SensorsLibrary.ISensor) As XmlElement
        If sensor.Type = SensorsLibrary.SensorTypes.Analox _
        Or sensor.Type = SensorsLibrary.SensorTypes.SatSystems Then
            Return sensor.CreateXmlNode(xdoc, StringPool.StringTable.Text77())
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Keller Then
            Return sensor.CreateXmlNode(xdoc, StringPool.StringTable.Text78())
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.NmeaPos Then
            Return sensor.CreateXmlNode(xdoc, StringPool.StringTable.Text79())
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Cygnus Then
            Return sensor.CreateXmlNode(xdoc, StringPool.StringTable.Text80())
        ElseIf sensor.Type = SensorsLibrary.SensorTypes.Modbus Then
            Return sensor.CreateXmlNode(xdoc, StringPool.StringTable.Text81())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a null node, for a node whose chosen type reports a load failure, and
    ''' for an Undefined node that no branch handles.
    ''' </summary>
    Private Function LoadCommonPiece(ByVal xnode As System.Xml.XmlNode) As SensorsLibrary.ISensor
        If xnode Is Nothing Then
            Return Nothing
        End If
        ' A node with no type child is treated as Undefined and goes to the dispatcher-based
        ' branch.
        Dim typeString As XmlNode = xnode.SelectSingleNode(StringPool.StringTable.Text82())
        Dim stype As SensorsLibrary.SensorTypes
        If typeString IsNot Nothing Then
            ' Enum.Parse accepts a member name or a number and throws ArgumentException for any
            ' other text. Nothing here catches that exception, so it also leaves LoadSensors.
            stype = System.Enum.Parse(GetType(SensorsLibrary.SensorTypes), typeString.InnerText)
        Else
            stype = SensorsLibrary.SensorTypes.Undefined
        End If

        ' Each type reports a load failure through its own member, which is checked before the
        ' object is returned.
        Select Case stype
            Case SensorsLibrary.SensorTypes.Keller
                Dim depthmeter As New KellerSensor(xnode)
                If depthmeter.LoadFailed() Then
                    Return Nothing
                End If
                Return depthmeter
            Case SensorsLibrary.SensorTypes.Analox, SensorsLibrary.SensorTypes.SatSystems
                Dim gasAnalyzer As New AnaloxSensor(xnode)
                If gasAnalyzer.LoadFailed() Then
                    Return Nothing
                End If
                Return gasAnalyzer
            Case SensorsLibrary.SensorTypes.NmeaPos
                Dim positioningDevice As New NmeaDevice(xnode)
                If positioningDevice.LoadFailed() Then
                    Return Nothing
                End If
                Return positioningDevice
            Case SensorsLibrary.SensorTypes.Cygnus
                Dim gauge As New ThicknessGauge(xnode)
                If gauge.HasLoadFailed() Then
                    Return Nothing
                End If
                Return gauge
            Case SensorsLibrary.SensorTypes.Modbus
                Dim modbusDevice As New SensorsLibrary.Modbus(xnode)
                If modbusDevice.XmlLoadingFailed Then
                    Return Nothing
                End If
                Return modbusDevice
            Case SensorsLibrary.SensorTypes.Undefined
                ' For Undefined nodes, a second child names the internal type, and only the values
                ' listed below produce an object.
                Dim SensorInternalType As String = xnode.SelectSingleNode(StringPool.StringTable.Text34()).InnerText
                ' Without a dispatcher, no panel or form is built and these nodes yield Nothing.
                If Not mDispatcher Is Nothing Then
                    If SensorInternalType = StringPool.StringTable.Text83() Or SensorInternalType = StringPool.StringTable.Text84() Or SensorInternalType = StringPool.StringTable.Text85() Then
                        Dim panel As New SensorPanel(mDispatcher)
                        panel.LoadFromXmlNode(xnode)
                        If panel.IsInvalid() Then
                            Return Nothing
                        End If
                        Return panel
                    ElseIf SensorInternalType = StringPool.StringTable.Text86() Or SensorInternalType = StringPool.StringTable.Text87() Or SensorInternalType = StringPool.StringTable.Text88() Or SensorInternalType = StringPool.StringTable.Text89() Or SensorInternalType = StringPool.StringTable.Text90() Or SensorInternalType = StringPool.StringTable.Text91() Then
                        Dim form As New DepthmeterForm(mDispatcher)
                        form.LoadFromXmlNode(xnode)
                        If form.HasLoadError() Then
                            Return Nothing
                        End If
                        Return form
                    End If
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new document on every call. A file that cannot be opened or parsed leaves the
    ''' document Nothing and the file as it is.
    ''' </summary>
    Friend Sub Load()
        mXmlDocument = New XmlDocument
        ' An existing file is only read. The folder check and root creation below run only when
        ' the file is missing.
        If File.Exists(mFile) Then
            Try
                SyncLock mSyncRoot
                    ' FileShare.ReadWrite lets the file open even while another handle has it open
                    ' for writing.
                    Using fileStream As New FileStream(mFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        mXmlDocument.Load(fileStream)
                        fileStream.Close()
                    End Using
                End SyncLock
                ' Returning here skips the root-creation step, so Load never rewrites an existing
                ' file.
                Return
            Catch ex As Exception
                mXmlDocument = Nothing
                Return
            End Try
        Else
            ' Only a rooted, already normalized folder is used; otherwise the document stays
            ' Nothing and no file is created. CreateDirectory does nothing when the folder already
            ' exists.
            If IsPathValid(mFolder) Then
                My.Computer.FileSystem.CreateDirectory(mFolder)
            Else
                mXmlDocument = Nothing
                Return
            End If
        End If
        Try
            ' The new file gets a single root element, so LoadSensors or LoadSensorNames on it
            ' return an empty list.
            Dim xElement As XmlElement = mXmlDocument.CreateElement(StringPool.StringTable.Text92())
            mXmlDocument.AppendChild(xElement)

            SyncLock mSyncRoot
                Using fileStream As New FileStream(mFile, FileMode.Create)
                    mXmlDocument.Save(fileStream)
                    fileStream.Close()
                End Using
            End SyncLock
        Catch ex As Exception
            mXmlDocument = Nothing
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Truncates and rewrites the whole file from the in-memory document; with no document it
    ''' returns without touching the file. Stream exceptions are not caught here and reach the
    ''' caller of the method that made the change.
    ''' </summary>
    Private Sub SaveXmlDocument()
        If mXmlDocument Is Nothing Then
            Return
        End If
        SyncLock mSyncRoot
            Using fileStream As New FileStream(mFile, FileMode.Create)
                mXmlDocument.Save(fileStream)
                fileStream.Close()
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Requires a rooted path that GetFullPath leaves unchanged. Example: "C:\Data\..\Cfg"
    ''' normalizes to "C:\Cfg", so the strings differ and the result is False. A relative "Data"
    ''' fails the rooted check first.
    ''' </summary>
    Private Function IsPathValid(ByVal pathString As String) As Boolean
        If String.IsNullOrWhiteSpace(pathString) Then
            Return False
        End If
        If Not Path.IsPathRooted(pathString) Then
            Return False
        End If
        If Not Path.GetFullPath(pathString) = pathString Then
            Return False
        End If
        Return True
    End Function

End Class
End Namespace
