' Represents one Modbus slave device driven by a SensorHub master. It holds the device address and
' name, a list of parameter definitions and a parallel list of readings, and it loads and saves
' them as XML. ReadDataAsync initializes the device whenever its status is not Active, then reads
' each Read-flagged parameter into the reading at the same index. On a pass with no errors it
' stamps the time, raises NewReading and, when SM_RawData is set, appends a row to a per-address
' raw-data file. Parameters and Readings must stay index-aligned, and ParametersLock is held while
' they are walked against the device.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml
Imports StringPool

Namespace SensorsLibrary
Public Class Modbus : Implements IModbus
    Public Event NewReading As EventHandler Implements IModbus.NewReading
    Public Event NewStatus As EventHandler Implements IModbus.NewStatus
    ''' <summary>
    ''' The current time is formatted with the same pattern that records use, then parsed back. The
    ''' first logged record therefore resets _sameDayCount only if its formatted timestamp differs
    ''' from this one.
    ''' </summary>
    Private _lastRecordDate As Date = CDate(Now.ToString(StringTable.Text160()))
    ''' <summary>
    ''' Numeric suffix for the raw-data file name; 0 means no suffix. It grows each time an existing
    ''' file's header does not match the current one.
    ''' </summary>
    Private _sameDayCount As Integer = 0
    ''' <summary>
    ''' Counts consecutive failed passes, but only while Status is Active. It is reset by a
    ''' successful pass or when the status switches to Lost.
    ''' </summary>
    Private consecErrs As Integer = 0

#Region "Properties"
    Public Property ID As String Implements IModbus.ID
    Public Property DeviceName As String Implements IModbus.DeviceName
    Public Property Master As SensorHub Implements IModbus.Master
    ''' <summary>
    ''' Set on entry to ReadDataAsync and cleared on each of its return paths.
    ''' </summary>
    Public ReadOnly Property IsReading As Boolean Implements IModbus.IsReading
    ''' <summary>
    ''' Modbus device's address
    ''' </summary>
    Public ReadOnly Property Address As Int32 Implements IModbus.Address
    ''' <summary>
    ''' Modbus device's serial number
    ''' </summary>
    Public ReadOnly Property Serial As String Implements IModbus.Serial
    ''' <summary>
    ''' Modbus device's sensor type
    ''' </summary>
    Public ReadOnly Property Type As SensorTypes = SensorTypes.Modbus Implements IModbus.Type
    ''' <summary>
    ''' Modbus device's init or link status
    ''' </summary>
    Public ReadOnly Property Status As DeviceStatus = DeviceStatus.Inactive Implements IModbus.Status
    ''' <summary>
    ''' Timestamp of the last successful reading
    ''' </summary>
    Public ReadOnly Property ReadingTimeStamp As Date Implements IModbus.ReadingTimeStamp
    ''' <summary>
    ''' Held by InitializeAsync and ReadDataAsync while they iterate Parameters and access the
    ''' device. Because it is public, outside code can take the same lock.
    ''' </summary>
    Public ParametersLock As New Object
    ''' <summary>
    ''' Collection of Modbus Parameter
    ''' </summary>
    Public Property Parameters As New ObservableCollection(Of Parameter) Implements IModbus.Parameters
    ''' <summary>
    ''' Observable collection of Modbus Reading
    ''' </summary>
    Public ReadOnly Property Readings As New ObservableCollection(Of Reading) Implements IModbus.Readings
    ''' <summary>
    ''' True after LoadFromXmlNode if the node was Nothing, or if ID or DeviceName is blank, or if
    ''' Address stayed at its -1 default.
    ''' </summary>
    Public ReadOnly Property IsLoadFailed As Boolean
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Modbus sensor object
    ''' </summary>
    ''' <param name="node">Node element</param>
    Friend Sub New(node As XmlNode)
        ' Nothing else is set up here; check IsLoadFailed to learn whether the node was usable.
        LoadFromXmlNode(node)
    End Sub
    ''' <summary>
    ''' Modbus sensor object
    ''' </summary>
    ''' <param name="addr">Address</param>
    ''' <param name="devName">Device Name</param>
    Friend Sub New(addr As Integer, Optional devName As String = "")
        ' The read-only property is assigned through its backing field.
        _Address = addr
        _Type = SensorTypes.Modbus
        If String.IsNullOrWhiteSpace(devName) Then
            ' A blank name falls back to a fixed prefix followed by the address, so address 5
            ' gives the prefix plus "5".
            _DeviceName = StringTable.Text112() + addr.ToString()
        Else
            _DeviceName = devName
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Runs on the thread pool and returns False if SetSlave fails or any exception escapes the
    ''' loop. A failed SetValue for one parameter is swallowed, so that parameter alone does not
    ''' fail initialization.
    ''' </summary>
    Friend Function InitializeAsync() As Task(Of Boolean)
        Return Task.Run(Function()
                            Try
                                If Not Master.SetSlave(Address) Then Return False

                                SyncLock ParametersLock
                                    For i = 0 To Parameters.Count - 1
                                        ' Bit test on Init (1), which is set in Init, InitRead
                                        ' (3), InitWrite (5) and InitReadWrite (7).
                                        If (Parameters(i).Attrib And Attribute.Init) = Attribute.Init Then
                                            Try
                                                ' Uses Readings(i) with the parameter index, so
                                                ' Readings needs at least as many entries as
                                                ' Parameters.
                                                Master.SetValue(Address, Parameters(i), Readings(i), Parameters(i).InitVal)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Next
                                End SyncLock
                                Return True
                            Catch ex As Exception
                                Return False
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Perform reading of Modbus device
    ''' </summary>
    Public Async Function ReadDataAsync() As Task Implements IModbus.ReadDataAsync
        _IsReading = True

        ' If Master is Nothing, the null-propagating test yields Nothing and the If treats it as
        ' False. Control then skips to the failure tail at the end.
        If Master?.IsOpen Then
            ' Init is retried on every pass while the status is Inactive or Lost, so a lost device
            ' is re-initialized without any outside call.
            If Status <> DeviceStatus.Active Then

                If Await InitializeAsync() Then
                    _Status = DeviceStatus.Active
                    RaiseEvent NewStatus(Me, Nothing)
                Else
                    If Status = DeviceStatus.Active Then
                        _Status = DeviceStatus.Lost
                        RaiseEvent NewStatus(Me, Nothing)
                    End If
                    ' An init failure returns early and leaves consecErrs unchanged.
                    _IsReading = False
                    Return
                End If

            End If

            ' Captured by the lambda below, so both read paths report failures through this one
            ' flag.
            Dim errs As Boolean = False

            ' When the hook is set, the read loop is passed to it as a delegate. errs is checked
            ' right after the call returns, so it reflects this pass only if the hook runs the
            ' loop before returning.
            If SensorModule.onUITimer IsNot Nothing Then
                SensorModule.onUITimer(Sub()
                                           SyncLock ParametersLock
                                               For i = 0 To Parameters.Count - 1
                                                   ' Bit test on Read (2), which is set in Read,
                                                   ' InitRead (3), ReadWrite (6) and InitReadWrite (7).
                                                   If (Parameters(i).Attrib And Attribute.Read) = Attribute.Read Then
                                                       Try
                                                           Master.ReadData(Address, Parameters(i), Readings(i))
                                                       Catch ex As Exception
                                                           ' One failure marks the whole pass as failed, but
                                                           ' the loop goes on to read the remaining parameters.
                                                           errs = True
                                                       End Try
                                                   End If
                                               Next
                                           End SyncLock
                                       End Sub)
            Else
                SyncLock ParametersLock
                    For i = 0 To Parameters.Count - 1
                        If (Parameters(i).Attrib And Attribute.Read) = Attribute.Read Then
                            Try
                                Master.ReadData(Address, Parameters(i), Readings(i))
                            Catch ex As Exception
                                errs = True
                            End Try
                        End If
                    Next
                End SyncLock
            End If

            ' A pass with no read errors; this success path also runs when no parameter has the
            ' Read flag.
            If Not errs Then
                consecErrs = 0
                _ReadingTimeStamp = Now
                RaiseEvent NewReading(Me, Nothing)
                ' Logging needs at least one parameter and a non-empty SM_RawData path.
                If Parameters.Count > 0 AndAlso SM_RawData <> "" Then
                    Dim rec As String = Nothing
                    Dim row As String = StringTable.Text19()
                    Dim header As String = StringTable.Text192()
                    'Loop modbus parameters
                    Dim headercolumns As New List(Of String)
                    For Each par In Parameters
                        ' The unit is the trimmed prepend and append texts joined by a separator,
                        ' with null or empty parts dropped. With only an append text, the unit is
                        ' just that text.
                        Dim unit As String = String.Join(StringTable.Text62(), {par.UnitPrepend?.TrimEnd(), par.UnitAppend?.TrimStart()}.Where(Function(s) Not String.IsNullOrEmpty(s)))
                        ' Two header columns are built per parameter, one here and one on the next
                        ' line, matching the raw and value columns each reading adds to the row.
                        ' Three parameters give six header columns and six row columns.
                        headercolumns.Add((If(String.IsNullOrWhiteSpace(par.Name), StringTable.Text193(), par.Name)) + If(String.IsNullOrWhiteSpace(unit), StringTable.Text62(), StringTable.Text194() + unit + StringTable.Text195()) + StringTable.Text196())
                        headercolumns.Add((If(String.IsNullOrWhiteSpace(par.Name), StringTable.Text193(), par.Name)) + If(String.IsNullOrWhiteSpace(unit), StringTable.Text62(), StringTable.Text194() + unit + StringTable.Text195()) + StringTable.Text197())
                    Next
                    header += String.Join(StringTable.Text10(), headercolumns)
                    'Loop modbus readings
                    Dim rowcolumns As New List(Of String)
                    For Each read In Readings
                        rowcolumns.Add(read.RawData)
                        ' Occurrences of the column separator inside the value are replaced so the
                        ' value cannot split into extra columns.
                        rowcolumns.Add(read.Value?.Replace(StringTable.Text10(), StringTable.Text11()))
                    Next
                    row += String.Join(StringTable.Text10(), rowcolumns)
                    'Store readings
                    'Get timestamp
                    Dim ts = Now.ToString(StringTable.Text160())
                    'If another day has passed, reset counter
                    If _lastRecordDate <> CDate(ts) Then
                        _lastRecordDate = CDate(ts)
                        _sameDayCount = 0
                    End If
                    ' The record is ts, a separator, Now in a second format, a separator, then the
                    ' data row and a newline.
                    rec = ts + StringTable.Text10() + Now.ToString(StringTable.Text182()) + StringTable.Text10() + row + Environment.NewLine
                    ' Each attempt builds a file name from the current suffix. A header mismatch
                    ' bumps the suffix and retries, so address 7 moves from the unsuffixed file to
                    ' suffix 1, then 2, until it finds a new, empty or matching file.
                    While True
                        Try
                            ' SM_RawData is concatenated directly with ts, so the path must
                            ' already end with a directory separator.
                            Directory.CreateDirectory(SM_RawData)
                            Dim filename As String = SM_RawData + ts + StringTable.Text198() + Address.ToString() + If(_sameDayCount > 0, StringTable.Text191() + _sameDayCount.ToString(), StringTable.Text19()) + StringTable.Text184()
                            ' A missing or empty file gets the header line before the first
                            ' record.
                            If Not File.Exists(filename) OrElse FileLen(filename) <= 0 Then
                                File.AppendAllText(filename, header + Environment.NewLine, Text.Encoding.UTF8)
                            ElseIf File.ReadLines(filename, Text.Encoding.UTF8)(0) <> header Then
                                _sameDayCount += 1
                                Continue While
                            End If
                            File.AppendAllText(filename, rec, Text.Encoding.UTF8)
                            Exit While
                        Catch ex As Exception
                            ' Any file error drops this record, but the pass still counts as a
                            ' success for status.
                            Exit While
                        End Try
                    End While
                End If
                _IsReading = False
                Return
            End If
        End If

        ' Reached when the master is not open or when any read failed during the pass.
        If Status = DeviceStatus.Active Then
            consecErrs += 1
            ' The device goes Lost on the fourth consecutive failure. For example, four failing
            ' passes while Active push the count to 1, 2, 3 and 4, and the fourth sets Lost,
            ' raises NewStatus and zeroes the count.
            If consecErrs > 3 Then
                consecErrs = 0
                _Status = DeviceStatus.Lost
                RaiseEvent NewStatus(Me, Nothing)
            End If
        End If

        _IsReading = False
    End Function

    ''' <summary>
    ''' Bit values where each combined member is the OR of its parts, for example InitRead = Init Or
    ''' Read = 3. Code tests single bits with And.
    ''' </summary>
    Public Enum Attribute
        <Description("Init")>
        Init = 1
        <Description("Read")>
        Read = 2
        <Description("Write")>
        Write = 4
        <Description("Init/Read")>
        InitRead = 3
        <Description("Init/Write")>
        InitWrite = 5
        <Description("Read/Write")>
        ReadWrite = 6
        <Description("Init/Read/Write")>
        InitReadWrite = 7
    End Enum
    ''' <summary>
    ''' It seems a must to call CreateXmlNode after change but before save.
    ''' </summary>
    Public Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IModbus.CreateXmlNode
        ' The device fields and each parameter's fields use the same StringTable element names
        ' that LoadFromXmlNode reads. Type is written here but not read back; on load the property
        ' keeps its Modbus initializer.
        Dim element As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, element, ID, StringTable.Text74())
        XmlUtilities.AppendChild(xmlDoc, element, DeviceName, StringTable.Text113())
        XmlUtilities.AppendChild(xmlDoc, element, Address, StringTable.Text34())
        XmlUtilities.AppendChild(xmlDoc, element, Type, StringTable.Text82())
        Dim node As XmlElement = xmlDoc.CreateElement(StringTable.Text161())
        ' ToList takes a snapshot, so the loop walks a copy rather than the live observable
        ' collection.
        For Each par In Parameters.ToList()
            Dim element2 As XmlElement = xmlDoc.CreateElement(StringTable.Text162())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Name, StringTable.Text117())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Type, StringTable.Text82())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Address, StringTable.Text34())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Count, StringTable.Text32())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Endian, StringTable.Text163())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Repres, StringTable.Text164())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Attrib, StringTable.Text165())
            XmlUtilities.AppendChild(xmlDoc, element2, par.InitVal, StringTable.Text166())
            XmlUtilities.AppendChild(xmlDoc, element2, par.MeanFilter, StringTable.Text167())
            XmlUtilities.AppendChild(xmlDoc, element2, par.UnitPrepend, StringTable.Text168())
            XmlUtilities.AppendChild(xmlDoc, element2, par.UnitAppend, StringTable.Text169())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Scale, StringTable.Text170())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Offset, StringTable.Text171())
            XmlUtilities.AppendChild(xmlDoc, element2, par.Precis, StringTable.Text172())
            node.AppendChild(element2)
        Next
        element.AppendChild(node)
        Return element
    End Function

    Public Sub LoadFromXmlNode(node As XmlNode) Implements IModbus.LoadFromXmlNode
        ' Cleared first so a reload reports only its own outcome.
        _IsLoadFailed = False
        If node Is Nothing Then
            _IsLoadFailed = True
            Exit Sub
        End If
        ID = XmlUtilities.LoadElement_String(node, StringTable.Text74(), String.Empty)
        DeviceName = XmlUtilities.LoadElement_String(node, {StringTable.Text113(), String.Empty}, Nothing)
        ' -1 is the marker for a missing address, checked at the end.
        _Address = XmlUtilities.LoadElement_Integer(node, StringTable.Text34(), -1)
        Dim node2 As XmlNode = node.SelectSingleNode(StringTable.Text161())
        ' A missing parameter container is not a failure; the device simply loads with no
        ' parameters.
        If node2 IsNot Nothing Then
            Dim nodelist As XmlNodeList = node2.SelectNodes(StringTable.Text162())
            If nodelist IsNot Nothing Then
                Dim i As Integer
                For i = 0 To nodelist.Count - 1
                    ' The address text is shared by the Parameter and its paired Reading.
                    Dim addr As String = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text34(), StringTable.Text29())
                    ' Adds to the existing collections without clearing them, so loading into an
                    ' already filled object appends entries.
                    Parameters.Add(New Parameter() With {
                        .Name = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text117(), String.Empty),
                        .Type = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text82(), String.Empty),
                        .Address = addr,
                        .Count = XmlUtilities.LoadElement_Byte(nodelist(i), StringTable.Text32(), 1),
                        .Endian = XmlUtilities.LoadElement_Enum(Of Endianness)(nodelist(i), StringTable.Text163()),
                        .Repres = XmlUtilities.LoadElement_Enum(Of Representation)(nodelist(i), StringTable.Text164()),
                        .Attrib = XmlUtilities.LoadElement_Enum(Of Attribute)(nodelist(i), StringTable.Text165()),
                        .InitVal = XmlUtilities.LoadElement_ULong(nodelist(i), StringTable.Text166(), Nothing),
                        .MeanFilter = XmlUtilities.LoadElement_Boolean(nodelist(i), StringTable.Text167(), Nothing),
                        .UnitPrepend = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text168(), String.Empty),
                        .UnitAppend = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text169(), String.Empty),
                        .Scale = XmlUtilities.LoadElement_Double(nodelist(i), StringTable.Text170(), 1.0),
                        .Offset = XmlUtilities.LoadElement_Double(nodelist(i), StringTable.Text171(), Nothing),
                        .Precis = XmlUtilities.LoadElement_Integer(nodelist(i), StringTable.Text172(), 4)})
                    ' One Reading per Parameter keeps Readings(i) aligned with Parameters(i) for
                    ' the init and read loops.
                    Readings.Add(New Reading() With {._address = addr})
                Next
            End If
        End If
        ' Parameters already added are kept even when the flag is set here.
        If String.IsNullOrWhiteSpace(ID) Or String.IsNullOrWhiteSpace(DeviceName) Or Address = -1 Then _IsLoadFailed = True
    End Sub

    ''' <summary>
    ''' Returns False if the file is missing or the document lacks the parameter container or its
    ''' list. When replace is True both collections are cleared together; otherwise new entries are
    ''' appended after existing ones.
    ''' </summary>
    Public Function LoadParametersFromXmlFile(path As String, replace As Boolean) As Boolean
        If Not File.Exists(path) Then Return False
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, external DTDs or entities are not fetched while loading.
        xmlDoc.XmlResolver = Nothing

        Try
            ' FileShare.ReadWrite lets the file be opened even while another process has it open
            ' for writing.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                xmlDoc.Load(fs)
                fs.Close()
            End Using
        Catch ex As Exception
        End Try

        ' If Load threw, the document has no DocumentElement, so the ?. chain yields Nothing and
        ' the method returns False.
        Dim node As XmlNode = xmlDoc?.DocumentElement?.SelectSingleNode(StringTable.Text173())
        If node Is Nothing Then Return False

        Dim nodelist As XmlNodeList = node.SelectNodes(StringTable.Text162())
        If nodelist Is Nothing Then Return False

        ' Clearing both collections together preserves the index pairing the read loop depends on.
        If replace Then
            Parameters.Clear()
            Readings.Clear()
        End If

        For i = 0 To nodelist.Count - 1
            Dim addr As String = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text34(), StringTable.Text29())
            Parameters.Add(New Parameter() With {
                .Name = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text117(), String.Empty),
                .Type = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text82(), String.Empty),
                .Address = addr,
                .Count = XmlUtilities.LoadElement_Byte(nodelist(i), StringTable.Text32(), 1),
                .Endian = XmlUtilities.LoadElement_Enum(Of Endianness)(nodelist(i), StringTable.Text163()),
                .Repres = XmlUtilities.LoadElement_Enum(Of Representation)(nodelist(i), StringTable.Text164()),
                .Attrib = XmlUtilities.LoadElement_Enum(Of Attribute)(nodelist(i), StringTable.Text165()),
                .InitVal = XmlUtilities.LoadElement_ULong(nodelist(i), StringTable.Text166(), Nothing),
                .MeanFilter = XmlUtilities.LoadElement_Boolean(nodelist(i), StringTable.Text167(), Nothing),
                .UnitPrepend = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text168(), String.Empty),
                .UnitAppend = XmlUtilities.LoadElement_String(nodelist(i), StringTable.Text169(), String.Empty),
                .Scale = XmlUtilities.LoadElement_Double(nodelist(i), StringTable.Text170(), 1.0),
                .Offset = XmlUtilities.LoadElement_Double(nodelist(i), StringTable.Text171(), Nothing),
                .Precis = XmlUtilities.LoadElement_Integer(nodelist(i), StringTable.Text172(), 4)})
            Readings.Add(New Reading() With {._address = addr})
        Next
        Return True
    End Function

#Region "Nested Types"
    ''' <summary>
    ''' Selects how a parameter's register data is interpreted; it is stored in XML through the enum
    ''' loader.
    ''' </summary>
    Public Enum Representation
        <Description("16-Bit Floating Point")>
        Half16BitFloat = 0
        <Description("16-Bit Signed Integer")>
        Signed16BitInteger = 1
        <Description("16-Bit Unsigned Integer")>
        Unsigned16BitInteger = 2
        <Description("32-Bit Floating Point")>
        Single32BitFloat = 3
        <Description("32-Bit Signed Integer")>
        Signed32BitInteger = 4
        <Description("32-Bit Unsigned Integer")>
        Unsigned32BitInteger = 5
        <Description("64-Bit Floating Point")>
        Double64BitFloat = 6
        <Description("64-Bit Signed Integer")>
        Signed64BitInteger = 7
        <Description("64-Bit Unsigned Integer")>
        Unsigned64BitInteger = 8
        <Description("Boolean")>
        [Boolean] = 9
        <Description("String")>
        StringASCII = 10
    End Enum

    Public Enum Endianness
        <Description("Big Endian")>
        BigEndian = 0
        <Description("Little Endian")>
        LittleEndian = 1
        <Description("Big Endian (Byte-Swapped)")>
        BigEndianByteSwapped = 2
        <Description("Little Endian (Byte-Swapped)")>
        LittleEndianByteSwapped = 3
    End Enum
    ''' <summary>
    ''' Valid (-1) and Unknown (0) lie outside the Modbus range, while 1 to 4 match the standard
    ''' exception codes for illegal function, illegal data address, illegal data value and server
    ''' device failure.
    ''' </summary>
    Public Enum State
        Valid = -1
        Unknown = 0
        IllegalFunc = 1
        IllegalAddr = 2
        IllegalVal = 3
        DeviceFail = 4
    End Enum
    ''' <summary>
    ''' A value type, so Parameters(i) returns a copy. Changing a field on that copy does not affect
    ''' the collection unless the element is assigned back.
    ''' </summary>
    Public Structure Parameter
        Public Property Name As String
        Public Property Type As String
        Public Property Address As String
        ''' <summary>
        ''' Defaults to 1 when the XML element is absent.
        ''' </summary>
        Public Property Count As Byte
        Public Property Endian As Endianness
        Public Property Repres As Representation
        Public Property Attrib As Attribute
        <Description("Initial Value")>
        Public Property InitVal As ULong
        <Description("Mean Filter")>
        Public Property MeanFilter As Boolean
        <Description("Unit (Prepend)")>
        Public Property UnitPrepend As String
        <Description("Unit (Append)")>
        Public Property UnitAppend As String
        ''' <summary>
        ''' Both loaders default Scale to 1.0, Offset to 0 (Nothing for Double) and Precis to 4.
        ''' </summary>
        Public Property Scale As Double
        Public Property Offset As Double
        <Description("Precision")>
        Public Property Precis As Integer
    End Structure
    ''' <summary>
    ''' A value type whose state, raw data and value fields are Friend, so only code in this
    ''' assembly can fill them. _address is public so the loaders can set it in an object
    ''' initializer.
    ''' </summary>
    Public Structure Reading
        Public _address As String
        Friend _rawData As String
        Friend _state As State
        Friend _value As String
        Public ReadOnly Property Address As String
            Get
                Return _address
            End Get
        End Property
        Public ReadOnly Property RawData As String
            Get
                Return _rawData
            End Get
        End Property
        Public ReadOnly Property State As State
            Get
                Return _state
            End Get
        End Property
        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property
    End Structure
#End Region

End Class
End Namespace
