' Keeps the sensor and virtual-port settings of one folder in an XML file, held in memory as
' xmlDoc, and rewrites the whole file after every change. LoadXmlDocument must run first: until it
' succeeds xmlDoc is Nothing, so every reader returns an empty list and every change returns
' False. Sensors are filed by their Type under fixed element names below the Sensors root and
' matched by their ID child. Each sensor's CreateXmlNode writes the element content, and
' GetNodeItem reads it back. Virtual ports are bare VirtualPort elements holding only a name.
Imports System.IO
Imports System.Xml

Namespace SensorsLibrary
Friend Class XmlFile_Sensors

    ''' <summary>
    ''' Needed only to build the simulated sensors in GetNodeItem; when it is Nothing, elements
    ''' without a Type child yield no sensor.
    ''' </summary>
    Private UIdispatcher As Windows.Threading.Dispatcher
    Private Const NodeID As String = "ID"
    Private Const MainNode As String = "Sensors"
    Private Const SubNodes_DM As String = "/Sensors/Depthmeter"
    Private Const SubNodes_GA As String = "/Sensors/GasAnalyzer"
    Private Const SubNodes_MB As String = "/Sensors/Modbus"
    Private Const SubNodes_PD As String = "/Sensors/PositioningDevice"
    Private Const SubNodes_TG As String = "/Sensors/ThicknessGauge"
    Private Const SubNodes_VP As String = "/Sensors/VirtualPort"
    Private Const NodeName_DM As String = "Depthmeter"
    Private Const NodeName_GA As String = "GasAnalyzer"
    Private Const NodeName_MB As String = "Modbus"
    Private Const NodeName_PD As String = "PositioningDevice"
    Private Const NodeName_TG As String = "ThicknessGauge"
    Private Const NodeName_VP As String = "VirtualPort"
    Private xmlDoc As XmlDocument
    Private folderpath As String
    Private fullpath As String
    ''' <summary>
    ''' Serializes the file streams in LoadXmlDocument and SaveXmlDocument; reads and edits of
    ''' xmlDoc itself happen outside this lock.
    ''' </summary>
    Private lockobject As New Object

#Region "Standard methods"

    ''' <summary>
    ''' No file access happens here; LoadXmlDocument must be called before any other member returns
    ''' data.
    ''' </summary>
    Friend Sub New(ui_dispatcher As Windows.Threading.Dispatcher, folderpath As String)
        Me.folderpath = folderpath
        ' The file name is appended with no separator, so folderpath must already end with one:
        ' "data\" gives "data\axsensors.xml", while "data" would give "dataaxsensors.xml".
        Me.fullpath = folderpath & "axsensors.xml"
        Me.UIdispatcher = ui_dispatcher
    End Sub

#End Region

#Region "Manage sensors in file"

    ''' <summary>
    ''' Collects sensors group by group in a fixed order: depthmeters, gas analyzers, positioning
    ''' devices, thickness gauges, then Modbus devices. VirtualPort elements are not read. Elements
    ''' that GetNodeItem can't turn into a sensor are left out, and a missing or rootless document
    ''' gives an empty list.
    ''' </summary>
    Friend Function GetAllSensors() As List(Of ISensor)

        Dim sensors As New List(Of ISensor)
        If xmlDoc Is Nothing Then Return sensors
        If xmlDoc.DocumentElement Is Nothing Then Return sensors

        ' The paths are absolute, so they only match children of a root element named Sensors.
        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes_DM)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                ' The object built depends on the element's Type child, not on the element name.
                Dim obj As IDepthmeter = GetNodeItem(nodes(i))
                If obj IsNot Nothing Then sensors.Add(obj)
            Next
        End If

        nodes = xmlDoc.DocumentElement.SelectNodes(SubNodes_GA)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                Dim obj As IGasAnalyzer = GetNodeItem(nodes(i))
                If obj IsNot Nothing Then sensors.Add(obj)
            Next
        End If

        nodes = xmlDoc.DocumentElement.SelectNodes(SubNodes_PD)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                Dim obj As IPositioningDevice = GetNodeItem(nodes(i))
                If obj IsNot Nothing Then sensors.Add(obj)
            Next
        End If

        nodes = xmlDoc.DocumentElement.SelectNodes(SubNodes_TG)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                Dim obj As IThicknessGauge = GetNodeItem(nodes(i))
                If obj IsNot Nothing Then sensors.Add(obj)
            Next
        End If

        nodes = xmlDoc.DocumentElement.SelectNodes(SubNodes_MB)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                Dim obj As IModbus = GetNodeItem(nodes(i))
                If obj IsNot Nothing Then sensors.Add(obj)
            Next
        End If

        Return sensors

    End Function

    ''' <summary>
    ''' Adds a sensor element or, for a known ID, optionally replaces it. Returns True when the ID
    ''' already exists even if updateifexists is False, in which case nothing is changed or saved.
    ''' Returns False for an unmapped type or an unloaded document.
    ''' </summary>
    Friend Function AddSensor(item As ISensor, updateifexists As Boolean) As Boolean
        If item Is Nothing Then Return False
        'define type of node
        Dim xpath As String = String.Empty
        ' Analox and SatSystems share the GasAnalyzer element. This type-to-element mapping is
        ' repeated in UpdateSensor, DeleteSensor and CreateNode, and all four must change
        ' together.
        If item.Type = SensorTypes.Analox Or
           item.Type = SensorTypes.SatSystems Then
            xpath = SubNodes_GA
        ElseIf item.Type = SensorTypes.Keller Then
            xpath = SubNodes_DM
        ElseIf item.Type = SensorTypes.NmeaPos Then
            xpath = SubNodes_PD
        ElseIf item.Type = SensorTypes.Cygnus Then
            xpath = SubNodes_TG
        ElseIf item.Type = SensorTypes.Modbus Then
            xpath = SubNodes_MB
        Else
            Return False
        End If
        'check loading
        If String.IsNullOrWhiteSpace(xpath) Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False
        'check if with this id already exists and update if updateifexists is true
        If Not String.IsNullOrWhiteSpace(item.ID) Then
            ' Only elements of the same group are searched, so an ID is matched within its type
            ' group, not across the whole file.
            Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(xpath)
            If nodes IsNot Nothing Then
                For Each node As XmlNode In nodes
                    Dim idNode As XmlNode = node.SelectSingleNode(NodeID)
                    If idNode IsNot Nothing Then
                        Dim nodeid As String = idNode.InnerText
                        If item.ID = nodeid Then
                            Dim subRoot As XmlNode = node.ParentNode
                            Dim newnode As XmlElement = CreateNode(xmlDoc, item)
                            If newnode IsNot Nothing Then
                                If updateifexists Then
                                    ' ReplaceChild keeps the sensor at its existing position in
                                    ' the file.
                                    subRoot.ReplaceChild(newnode, node)
                                    SaveXmlDocument()
                                End If
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        Else
            ' A sensor without an ID gets a new GUID written back onto the caller's object, so
            ' UpdateSensor and DeleteSensor can find it later.
            item.ID = Guid.NewGuid.ToString
        End If
        Dim newNode2 As XmlElement = CreateNode(xmlDoc, item)
        If newNode2 IsNot Nothing Then
            ' New sensors go directly under the root, after every existing element.
            xmlDoc.DocumentElement.AppendChild(newNode2)
            SaveXmlDocument()
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Replaces the first element in the sensor's type group whose ID child equals item.ID, then
    ''' saves. Unlike AddSensor, an unknown ID returns False and adds nothing.
    ''' </summary>
    Friend Function UpdateSensor(item As ISensor) As Boolean

        If item Is Nothing Then Return False
        'define type of node
        Dim xpath As String = String.Empty
        If item.Type = SensorTypes.Analox Or
            item.Type = SensorTypes.SatSystems Then
            xpath = SubNodes_GA
        ElseIf item.Type = SensorTypes.Keller Then
            xpath = SubNodes_DM
        ElseIf item.Type = SensorTypes.NmeaPos Then
            xpath = SubNodes_PD
        ElseIf item.Type = SensorTypes.Cygnus Then
            xpath = SubNodes_TG
        ElseIf item.Type = SensorTypes.Modbus Then
            xpath = SubNodes_MB
        Else
            Return False
        End If
        'check loading
        If String.IsNullOrWhiteSpace(xpath) Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False
        'update
        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(xpath)
        If nodes IsNot Nothing Then
            For Each node As XmlNode In nodes
                Dim idNode As XmlNode = node.SelectSingleNode(NodeID)
                If idNode IsNot Nothing Then
                    Dim nodeid As String = idNode.InnerText
                    If item.ID = nodeid Then
                        Dim subRoot As XmlNode = node.ParentNode
                        Dim newnode As XmlElement = CreateNode(xmlDoc, item)
                        If newnode IsNot Nothing Then
                            subRoot.ReplaceChild(newnode, node)
                            SaveXmlDocument()
                            Return True
                        End If
                    End If
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Removes the first element in the sensor's type group with a matching ID and saves; any later
    ''' elements with the same ID stay.
    ''' </summary>
    Friend Function DeleteSensor(item As ISensor) As Boolean

        If item Is Nothing Then Return False
        'define type of node
        Dim xpath As String = String.Empty
        If item.Type = SensorTypes.Analox Or
            item.Type = SensorTypes.SatSystems Then
            xpath = SubNodes_GA
        ElseIf item.Type = SensorTypes.Keller Then
            xpath = SubNodes_DM
        ElseIf item.Type = SensorTypes.NmeaPos Then
            xpath = SubNodes_PD
        ElseIf item.Type = SensorTypes.Cygnus Then
            xpath = SubNodes_TG
        ElseIf item.Type = SensorTypes.Modbus Then
            xpath = SubNodes_MB
        Else
            Return False
        End If
        'check loading
        If String.IsNullOrWhiteSpace(xpath) Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False
        'update
        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(xpath)
        If nodes IsNot Nothing Then
            For Each node As XmlNode In nodes
                Dim idNode As XmlNode = node.SelectSingleNode(NodeID)
                If idNode IsNot Nothing Then
                    Dim nodeid As String = idNode.InnerText
                    If item.ID = nodeid Then
                        node.ParentNode.RemoveChild(node)
                        SaveXmlDocument()
                        Return True
                    End If
                End If
            Next
        End If

        Return False

    End Function

#End Region

#Region "Manage virtual ports"

    ''' <summary>
    ''' Returns the text of each VirtualPort element in document order, or an empty list if no
    ''' document is loaded.
    ''' </summary>
    Friend Function GetAllSensorHubs() As List(Of String)

        Dim ports As New List(Of String)
        If xmlDoc Is Nothing Then Return ports
        If xmlDoc.DocumentElement Is Nothing Then Return ports

        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes_VP)
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            For i = 0 To nodes.Count - 1
                ports.Add(nodes(i).InnerText)
            Next
        End If

        Return ports

    End Function

    ''' <summary>
    ''' An exact, case-sensitive match with an existing port name returns True without writing, so
    ''' adding the same name twice leaves one element.
    ''' </summary>
    Friend Function AddSensorHub(portname As String) As Boolean

        If String.IsNullOrWhiteSpace(portname) Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False

        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes_VP)
        If nodes IsNot Nothing Then
            For Each node As XmlNode In nodes
                If portname = node.InnerText Then Return True
            Next
        End If
        ' The element holds only the port name as text, which is what GetAllSensorHubs and
        ' DeleteSensorHub compare against.
        Dim newnode As XmlElement = xmlDoc.CreateElement(NodeName_VP)
        newnode.InnerText = portname

        If newnode IsNot Nothing Then
            ' Appended after every existing element under the root, then the whole file is
            ' rewritten.
            xmlDoc.DocumentElement.AppendChild(newnode)
            SaveXmlDocument()
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Removes only the first VirtualPort whose text matches exactly; returns False if none
    ''' matches.
    ''' </summary>
    Friend Function DeleteSensorHub(portname As String) As Boolean

        If String.IsNullOrWhiteSpace(portname) Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False

        Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes_VP)
        If nodes Is Nothing Then Return False
        For Each node As XmlNode In nodes
            If portname = node.InnerText Then
                node.ParentNode.RemoveChild(node)
                SaveXmlDocument()
                Return True
            End If
        Next

        Return False

    End Function

#End Region

#Region "Miscellaneous"

    ''' <summary>
    ''' Picks the element name from the sensor's type and leaves the content to the sensor's own
    ''' CreateXmlNode. Any other type returns Nothing, which makes the calling method return False.
    ''' </summary>
    Private Function CreateNode(xmlDoc As XmlDocument, item As ISensor) As XmlElement

        If item.Type = SensorTypes.Analox Or
            item.Type = SensorTypes.SatSystems Then
            Return item.CreateXmlNode(xmlDoc, NodeName_GA)
        ElseIf item.Type = SensorTypes.Keller Then
            Return item.CreateXmlNode(xmlDoc, NodeName_DM)
        ElseIf item.Type = SensorTypes.NmeaPos Then
            Return item.CreateXmlNode(xmlDoc, NodeName_PD)
        ElseIf item.Type = SensorTypes.Cygnus Then
            Return item.CreateXmlNode(xmlDoc, NodeName_TG)
        ElseIf item.Type = SensorTypes.Modbus Then
            Return item.CreateXmlNode(xmlDoc, NodeName_MB)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rebuilds one sensor from an element, or returns Nothing when its load reports failure or its
    ''' type isn't handled.
    ''' </summary>
    Private Function GetNodeItem(node As XmlNode) As ISensor

        If node Is Nothing Then Return Nothing
        Dim typenode As XmlNode = node.SelectSingleNode("Type")
        Dim type As SensorTypes
        If typenode IsNot Nothing Then
            ' Text that names no SensorTypes member makes Enum.Parse throw, and nothing here
            ' catches it.
            type = [Enum].Parse(GetType(SensorTypes), typenode.InnerText)
        Else
            ' An element with no Type child is treated as a simulated sensor, chosen by its
            ' Address text.
            type = SensorTypes.Undefined
        End If

        Select Case type

            Case SensorTypes.Keller

                Dim item As New Depthmeter(node)
                If Not item.XmlLoadingFailed Then Return item

            Case SensorTypes.SatSystems, SensorTypes.Analox

                Dim item As New GasAnalyzer(node)
                If Not item.XmlLoadingFailed Then Return item

            Case SensorTypes.NmeaPos

                Dim item As New PositioningDevice(node)
                If Not item.XmlLoadingFailed Then Return item

            Case SensorTypes.Cygnus

                Dim item As New ThicknessGauge(node)
                If Not item.XmlLoadingFailed Then Return item

            Case SensorTypes.Modbus

                Dim item As New Modbus(node)
                ' Modbus reports failure through IsLoadFailed rather than XmlLoadingFailed.
                If Not item.IsLoadFailed Then Return item


            Case SensorTypes.Undefined

                ' An element with neither a Type nor an Address child throws here.
                Dim simulationaddress As String = node.SelectSingleNode("Address").InnerText
                If UIdispatcher IsNot Nothing Then

                    ' Addresses -884 to -886 build a gas analyzer simulation and -887 to -892 a
                    ' depthmeter simulation. Any other address, or a missing dispatcher, gives
                    ' Nothing.
                    If simulationaddress = "-884" Or simulationaddress = "-885" Or simulationaddress = "-886" Then
                        Dim item As New GasAnalyzerSimulation(UIdispatcher)
                        item.LoadFromXmlNode(node)
                        If Not item.XmlLoadingFailed Then Return item
                        ' A simulation that failed to load is closed before falling through to
                        ' Return Nothing.
                        item.Close()
                    ElseIf simulationaddress = "-887" Or simulationaddress = "-888" Or simulationaddress = "-889" Or
                            simulationaddress = "-890" Or simulationaddress = "-891" Or simulationaddress = "-892" Then
                        Dim item As New DepthmeterSimulation(UIdispatcher)
                        item.LoadFromXmlNode(node)
                        If Not item.XmlLoadingFailed Then Return item
                        item.Close()
                    End If

                End If

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' An existing file is kept as is; if it fails to load, the document stays Nothing. If the
    ''' folder path fails IsValidPath, or creation fails, the document stays Nothing too.
    ''' </summary>
    Friend Sub LoadXmlDocument()

        ' Each call starts from a fresh document, dropping whatever was held before.
        xmlDoc = New XmlDocument

        If File.Exists(fullpath) Then
            Dim loaded As Boolean = False
            Try
                SyncLock lockobject
                    ' Opened read-only with FileShare.ReadWrite, so the read is not refused when
                    ' another handle has the file open for writing.
                    Using fs As New FileStream(fullpath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        xmlDoc.Load(fs)
                        fs.Close()
                    End Using
                End SyncLock
                loaded = True
            Catch ex As Exception
            End Try
            ' A file that fails to parse is left on disk untouched rather than replaced with an
            ' empty one.
            If Not loaded Then xmlDoc = Nothing
            Return
            'file doesn't exist
        Else
            'define if folder name is correct and create directory structure if necassary
            If IsValidPath(folderpath) Then My.Computer.FileSystem.CreateDirectory(folderpath) Else xmlDoc = Nothing : Return
        End If
        'create document
        Try
            'header
            Dim root As XmlElement = xmlDoc.CreateElement(MainNode)
            ' A new file holds only the empty Sensors root, which the absolute XPath constants
            ' rely on.
            xmlDoc.AppendChild(root)
            'save
            SyncLock lockobject
                ' FileMode.Create replaces any file already at this path.
                Using fs As New FileStream(fullpath, FileMode.Create)
                    xmlDoc.Save(fs)
                    fs.Close()
                End Using
            End SyncLock
            Return
        Catch ex As Exception
        End Try
        'return null on failure
        xmlDoc = Nothing

    End Sub

    ''' <summary>
    ''' Rewrites the whole file after each change. Exceptions from the stream or Save are not
    ''' caught, so they reach the caller after xmlDoc has already been changed.
    ''' </summary>
    Private Sub SaveXmlDocument()
        If xmlDoc Is Nothing Then Exit Sub
        SyncLock lockobject
            Using fs As New FileStream(fullpath, FileMode.Create)
                xmlDoc.Save(fs)
                fs.Close()
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accepts only a rooted path that GetFullPath returns unchanged, so relative segments or
    ''' non-canonical separators are refused; for example "C:\a\..\b\" normalizes to "C:\b\" and
    ''' fails.
    ''' </summary>
    Private Function IsValidPath(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        If Not IO.Path.IsPathRooted(path) Then Return False
        Dim filename As String = IO.Path.GetFullPath(path)
        If filename <> path Then Return False
        Return True
    End Function

#End Region

End Class
End Namespace
