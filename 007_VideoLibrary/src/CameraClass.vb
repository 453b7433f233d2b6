' Declares the Camera object's shared state, its public properties, XML persistence, naming and
' the two value types it exposes. The backing fields written by the other parts of the class live
' here. deviceclosed, once set by CloseAsync, makes the device methods return early. The
' restartneeded flags record what must be brought back, recordwarnings and recordpath serve
' recording, and settings_data is guarded by lockobject_settings. Most status properties are
' read-only views of fields that the async methods update and announce through
' NotifyPropertyChanged, while CameraType and FirmwareVersion query the device directly.
' CreateXmlNode and LoadFromXmlNode write and read the same element names.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Xml

Partial Public Class Camera
    Inherits ObservableObject

#Region " MEMBERS "

    Private Const DEBUG_SHOWTHREADID As Boolean = False

    ''' <summary>
    ''' Set only by CloseAsync and checked at the start of the device methods, so those methods send
    ''' nothing after the camera is closed.
    ''' </summary>
    Private deviceclosed As Boolean

    ''' <summary>
    ''' Counts polls in UpdateVideoInfoAsync without the recording warning; the record start methods
    ''' reset it to 0.
    ''' </summary>
    Private recordwarnings As Integer
    ''' <summary>
    ''' Path of the last StartRecordAsync, reused by RestartRecordAsync.
    ''' </summary>
    Private recordpath As String

    ''' <summary>
    ''' Set True when a run state had to be dropped by SetConfigurationAsync or
    ''' CheckDeviceLostAsync; every explicit start or stop of the same function clears it.
    ''' </summary>
    Private restartneeded_videorecord As Boolean
    Private restartneeded_videolocalstreaming As Boolean
    Private restartneeded_videoonlinestreaming As Boolean
    Private restartneeded_audiopreview As Boolean

    Private streamwarnings As Integer

    ''' <summary>
    ''' Re-entry guards for the text and image overlay methods, set and cleared only inside those
    ''' methods.
    ''' </summary>
    Private textrunning As Boolean
    Private imagerunning As Boolean

    ''' <summary>
    ''' Guards UpdateVideoInfoAsync against overlapping runs.
    ''' </summary>
    Private inforunning As Boolean

    'PRIVATE PROPERTIES
    Private lockobject_settings As New Object
    ''' <summary>
    ''' Every access is wrapped in SyncLock on lockobject_settings: in Settings, CreateXmlNode,
    ''' LoadFromXmlNode, InitalizeAsync and SetConfigurationAsync.
    ''' </summary>
    Private settings_data As UserSettings

    'SCHEDULER
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' Created and started in CreateDeviceAsync, and completed in CloseAsync.
    ''' </summary>
    Private myTs As SingleThreadTaskScheduler

#End Region

#Region " PROPERTIES "

    Public ReadOnly Property SerialNumber As String
    ''' <summary>
    ''' Set in CreateDeviceAsync. DeviceName, FileTime, CameraType, FirmwareVersion and the data
    ''' methods use it directly and assume that has happened.
    ''' </summary>
    Private ReadOnly Property VHC As IVideoDevice
    Public ReadOnly Property Overlays As Overlays
    Public ReadOnly Property PreviewZoom As Zoom
    Public ReadOnly Property AudioVisualizer As AudioVisualizerData
    Public ReadOnly Property RecordingStartTime As DateTime

    'STATUS
    Public ReadOnly Property VideoInput_Type As VideoInputTypes
    Public ReadOnly Property Resolution_Preview As String
    Public ReadOnly Property Resolution_Recording As String
    Public ReadOnly Property Bitrate As Integer
    Public ReadOnly Property Channels As Byte
    Public ReadOnly Property AudioVisualizerDataEnabled As Boolean

    Private _colorparameters As New List(Of ColorParameter)
    ''' <summary>
    ''' Returns a read-only wrapper over the live list, so callers cannot add or remove entries but
    ''' do see the entries CreateDeviceAsync adds.
    ''' </summary>
    Public ReadOnly Property ColorParameters As ObjectModel.ReadOnlyCollection(Of ColorParameter)
        Get
            Return _colorparameters.AsReadOnly
        End Get
    End Property

    Private _devicename As String
    Public Property DeviceName As String
        Get
            Return _devicename
        End Get
        Set(ByVal value As String)
            ' Every assigned name goes through AutoIncrementName, so assigning "SD1" while another
            ' camera has it stores "SD1_1" if that is free.
            _devicename = AutoIncrementName(value)
            VHC.DeviceName = _devicename
            Me.NotifyPropertyChanged("DeviceName")
        End Set
    End Property
    Private _filetime As Integer
    Public Property FileTime As Integer
        Get
            Return _filetime
        End Get
        Set(ByVal value As Integer)
            ' The device is set first and then the field; if VHC.FileTime throws, the stored value
            ' and the notification are skipped.
            VHC.FileTime = value
            _filetime = value
            NotifyPropertyChanged("FileTime")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 30, the same value InitalizeAsync and LoadFromXmlNode fall back to;
    ''' ApplyAudioGainAsync caps it at 100.
    ''' </summary>
    Private _AudioGain As Byte = 30
    Public ReadOnly Property AudioGain As Byte
        Get
            Return _AudioGain
        End Get
    End Property

    Public ReadOnly Property CameraType As CameraType
        Get
            ' Read straight from VHC on the caller's context, not through the scheduler.
            Return VHC.CameraType
        End Get
    End Property

    Private _Status As CameraStatus
    Public ReadOnly Property Status As CameraStatus
        Get
            Return _Status
        End Get
    End Property
    Private _Previewing As Boolean
    Public ReadOnly Property Previewing As Boolean
        Get
            Return _Previewing
        End Get
    End Property
    Private _Recording As Boolean
    Public ReadOnly Property Recording As Boolean
        Get
            Return _Recording
        End Get
    End Property
    Private _Streaming As Boolean
    Public ReadOnly Property Streaming As Boolean
        Get
            Return _Streaming
        End Get
    End Property
    Private _OnlineStreaming As Boolean
    Public ReadOnly Property OnlineStreaming As Boolean
        Get
            Return _OnlineStreaming
        End Get
    End Property
    Private _AudioPreviewOn As Boolean
    Public ReadOnly Property AudioPreviewOn As Boolean
        Get
            Return _AudioPreviewOn
        End Get
    End Property

    'CONFIGURATION
    Public ReadOnly Property Settings As UserSettings
        Get
            ' UserSettings is a structure, so the caller receives a copy taken under the lock and
            ' cannot change the stored settings through it.
            SyncLock lockobject_settings
                Return settings_data
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion As Integer
        Get
            ' Queries the device directly each time, outside the scheduler.
            Return VHC.GetFirmwareVersion()
        End Get
    End Property

#End Region

#Region " CONSTRUCTOR  "

    Friend Sub New()
    End Sub

#End Region

#Region " INTERNAL SUBS "

    ''' <summary>
    ''' Builds AudioVisualizer from the device's latest audio buffer, or sets it to Nothing when
    ''' visualizer data is disabled or the buffer is empty, and raises the change either way. Each
    ''' sample is read as a 16-bit value and divided by 32768, giving a range from -1 up to just
    ''' under 1. X positions start at 0 and grow by step_x per sample.
    ''' </summary>
    Friend Sub UpdateAudioVisualData()
        If deviceclosed Then Exit Sub
        If AudioVisualizerDataEnabled Then
            Dim SampleSize As Byte
            Dim Buffer() As Byte = Nothing
            Dim Count As Integer
            VHC.GetAudioVisualData(SampleSize, Buffer, Count)
            If Count = 0 Then
                _AudioVisualizer = Nothing
            Else
                ' Converts the byte count to a sample count: Count 960 with SampleSize 2 gives 480
                ' samples. The loop then reads two bytes per sample at offset i*2.
                Dim samplecount As Integer = CInt(Count / SampleSize)
                Dim values(samplecount - 1) As Double
                Dim xs(samplecount - 1) As Double
                Dim ymax As Double = Double.NaN
                Dim ymin As Double = Double.NaN
                Dim step_x As Double = 0.0104
                For i As Integer = 0 To samplecount - 1
                    values(i) = BitConverter.ToInt16(Buffer, i * 2) / 32768
                    If i = 0 Then
                        xs(i) = 0
                    Else
                        xs(i) = xs(i - 1) + step_x
                    End If
                    If Double.IsNaN(ymax) OrElse (values(i) > ymax) Then ymax = values(i)
                    If Double.IsNaN(ymin) OrElse (values(i) < ymin) Then ymin = values(i)
                Next
                ' Level is the peak-to-peak span times 50: ymax 0.5 and ymin -0.3 give 40, and a
                ' full-scale swing gives about 100.
                _AudioVisualizer = New AudioVisualizerData With {.Xs = xs, .Ys = values, .Level = CByte((ymax - ymin) * 50)}
            End If
        Else
            _AudioVisualizer = Nothing
        End If
        NotifyPropertyChanged("AudioVisualizer")
    End Sub

    ''' <summary>
    ''' Passes straight through to VHC; when the device is closed, the ByRef arguments are left as
    ''' the caller passed them.
    ''' </summary>
    Public Sub GetVideoData(ByRef count As UInt32, ByRef frame() As Byte, ByRef size As Integer)
        If deviceclosed Then Exit Sub
        VHC.GetVideoData(count, frame, size)
    End Sub

    '*** THREADDESIGN: WORKERTHREADS ONLY
    Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
        ' Writes serial, name, file time and gain, then the eight settings fields read under the
        ' lock, then one ClrP element per color parameter inside ColorParameters, and finally
        ' Overlays when present. LoadFromXmlNode reads the same element names back.
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, node, Me.SerialNumber, "SerialNumber")
        XmlUtilities.AppendChild(xmlDoc, node, Me.DeviceName, "DeviceName")
        XmlUtilities.AppendChild(xmlDoc, node, Me.FileTime, "FileTime")
        XmlUtilities.AppendChild(xmlDoc, node, Me.AudioGain, "AudioGain")
        'Settings
        SyncLock lockobject_settings
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Standard, "Standard")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Renderer, "Renderer")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Decoder, "Decoder")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Quality, "Quality")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Ratio, "Ratio")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Preview, "Preview")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Channel, "Channel")
            XmlUtilities.AppendChild(xmlDoc, node, settings_data.Endpoint, "Endpoint")
        End SyncLock
        'Color
        Dim clrpnode As XmlElement = xmlDoc.CreateElement("ColorParameters")
        For Each clr As ColorParameter In _colorparameters
            clrpnode.AppendChild(clr.CreateXmlNode(xmlDoc, "ClrP"))
        Next
        node.AppendChild(clrpnode)
        'Overlays 
        If Me.Overlays IsNot Nothing Then node.AppendChild(Me.Overlays.CreateXmlNode(xmlDoc, "Overlays"))
        Return node
    End Function

#End Region

#Region " PRIVATE SUBS "

    '*** THREADDESIGN: WORKERTHREADS ONLY
    Private Sub LoadFromXmlNode(ByVal node As XmlNode)
        ' Nothing leaves every value unchanged. Each enum setting falls back to a fixed default
        ' when its element is missing or does not parse: PAL, EVR, Default, High, R4_3 and NA.
        ' FileTime is set through its property, so the device receives it too.
        If node Is Nothing Then Exit Sub
        'DEVICE
        _SerialNumber = XmlUtilities.LoadElement_String(node, "SerialNumber", Nothing)
        _devicename = XmlUtilities.LoadElement_String(node, "DeviceName", Nothing)
        'neuer name generieren, falls kein noderoot.. daf'r gegen den neuen loscnode name vergleichen
        _devicename = AutoIncrementName(Me.DeviceName)
        Me.FileTime = XmlUtilities.LoadElement_Integer(node, "FileTime", 0)
        _AudioGain = XmlUtilities.LoadElement_Byte(node, "AudioGain", CByte(30))
        'SETTINGS
        Dim newsettings As New UserSettings
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Standard")
            If node1 IsNot Nothing Then newsettings.Standard = CType([Enum].Parse(GetType(VideoStandard), node1.InnerText), VideoStandard) Else newsettings.Standard = VideoStandard.PAL
        Catch ex As Exception
            newsettings.Standard = VideoStandard.PAL
        End Try
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Renderer")
            If node1 IsNot Nothing Then newsettings.Renderer = CType([Enum].Parse(GetType(VideoRenderer), node1.InnerText), VideoRenderer) Else newsettings.Renderer = VideoRenderer.EVR
        Catch ex As Exception
            newsettings.Renderer = VideoRenderer.EVR
        End Try
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Decoder")
            If node1 IsNot Nothing Then newsettings.Decoder = CType([Enum].Parse(GetType(VideoDecoder), node1.InnerText), VideoDecoder) Else newsettings.Decoder = VideoDecoder.Default
        Catch ex As Exception
            newsettings.Decoder = VideoDecoder.Default
        End Try
        ' Only the first camera loaded while vm_systemnodeloaded is False copies its renderer and
        ' decoder into VideoModule; later cameras leave those shared values alone.
        If VideoModule.vm_systemnodeloaded = False Then
            VideoModule.VM_Renderer = newsettings.Renderer
            VideoModule.VM_Decoder = newsettings.Decoder
            VideoModule.vm_systemnodeloaded = True
        End If
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Quality")
            If node1 IsNot Nothing Then newsettings.Quality = CType([Enum].Parse(GetType(VideoQuality), node1.InnerText), VideoQuality) Else newsettings.Quality = VideoQuality.High
        Catch ex As Exception
            newsettings.Quality = VideoQuality.High
        End Try
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Ratio")
            If node1 IsNot Nothing Then newsettings.Ratio = CType([Enum].Parse(GetType(VideoRatio), node1.InnerText), VideoRatio) Else newsettings.Ratio = VideoRatio.R4_3
        Catch ex As Exception
            newsettings.Ratio = VideoRatio.R4_3
        End Try
        Try
            Dim node1 As XmlNode = node.SelectSingleNode("Preview")
            If node1 IsNot Nothing Then newsettings.Preview = CType([Enum].Parse(GetType(VideoPreview), node1.InnerText), VideoPreview) Else newsettings.Preview = VideoPreview.NA
        Catch ex As Exception
            newsettings.Preview = VideoPreview.NA
        End Try
        newsettings.Channel = XmlUtilities.LoadElement_Byte(node, "Channel", CByte(0))
        newsettings.Endpoint = XmlUtilities.LoadElement_String(node, "Endpoint", Nothing)
        SyncLock lockobject_settings
            settings_data = newsettings
        End SyncLock
        NotifyPropertyChanged("Settings")
        'COLORPARAMETERS
        Dim node_clrparams As XmlNode = node.SelectSingleNode("ColorParameters")
        If node_clrparams IsNot Nothing Then
            Dim nodelist As XmlNodeList = node_clrparams.SelectNodes("ClrP")
            If nodelist IsNot Nothing Then
                ' Each ClrP element is offered to every color parameter through UpdateFromNode,
                ' which decides whether it applies.
                For Each child As XmlNode In nodelist
                    For Each clp As ColorParameter In Me.ColorParameters
                        clp.UpdateFromNode(child)
                    Next
                Next
            End If
        End If
        'OVERLAYS
        Dim node_overlays As XmlNode = node.SelectSingleNode("Overlays")
        ' Overlays is created in CreateDeviceAsync, so it is expected to exist by the time a node
        ' is loaded.
        If node_overlays IsNot Nothing Then Me.Overlays.UpdateFromNode(node_overlays)
    End Sub

    '*** THREADDESIGN: MASTERTHREAD ONLY
    Friend Function AutoIncrementName(ByVal newname As String) As String
        ' Collects the names of all other cameras in VideoModule.VM_Cameras, then tries newname,
        ' newname_1, newname_2 and so on, returning the first that is not taken. For example, with
        ' "SD1" and "SD1_1" in use, "SD1" comes back as "SD1_2". The camera's own current name is
        ' excluded, so giving a camera its own name leaves it unchanged.
        Dim incr As Integer = 0
        Dim suffix As String
        Dim uniquename As String = Nothing
        Dim cur_names As New List(Of String)
        For Each cc As Camera In VideoModule.VM_Cameras
            If cc IsNot Me Then cur_names.Add(cc.DeviceName)
        Next
        Do
            If incr > 0 Then suffix = "_" & incr.ToString Else suffix = ""
            uniquename = String.Format("{0}{1}", newname, suffix)
            incr += 1
        Loop While cur_names.Contains(uniquename)
        Return uniquename
    End Function

#End Region

#Region " INTERNAL CLASSES "

    ''' <summary>
    ''' Filled by UpdateAudioVisualData: Xs and Ys hold one entry per sample, and Level is the
    ''' scaled peak-to-peak span.
    ''' </summary>
    Public Structure AudioVisualizerData
        Public Property Xs() As Double()
        Public Property Ys() As Double()
        Public Property Level() As Byte
    End Structure

    ''' <summary>
    ''' A value type copied on every hand-off; CreateXmlNode and LoadFromXmlNode persist it field by
    ''' field.
    ''' </summary>
    Public Structure UserSettings
        Public Property Standard() As VideoStandard
        Public Property Renderer() As VideoRenderer
        Public Property Decoder() As VideoDecoder
        Public Property Quality() As VideoQuality
        Public Property Ratio() As VideoRatio
        Public Property Preview() As VideoPreview
        Public Property Channel() As Byte
        Public Property Endpoint() As String
    End Structure

#End Region

End Class
