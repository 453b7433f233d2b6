' Wraps one capture device object behind an observable model whose async methods queue device
' commands on a per-camera single-thread scheduler, so commands run one at a time in the order
' they are awaited. Setup is two-step: CreateDeviceAsync builds the scheduler, device object,
' colour list and overlays, then InitalizeAsync loads settings from XML or the device and pushes
' them through SetConfigurationAsync. SetConfigurationAsync stops any running feature, applies the
' settings, and restarts what was stopped using the restartneeded_* flags. CheckDeviceLostAsync
' sets the same flags when the device disappears, so a later SetConfigurationAsync can resume that
' work. Once CloseAsync sets deviceclosed, nearly every public method returns early without
' touching the device.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Media.Imaging
Imports System.Xml


Public Class Camera
    Inherits ObservableObject

    Private Const DEBUG_SHOWTHREADID As Boolean = False                 'Option to show ThreadID in debugging messages

    ''' <summary>
    ''' Set only by CloseAsync and by a failed CreateDeviceAsync. Every async command and the
    ''' polling methods test it first, because the scheduler has been completed by then and can
    ''' accept no more work. CheckDeviceLostAsync closes the hardware but leaves this False, so the
    ''' camera can still be reconfigured later.
    ''' </summary>
    Private deviceclosed As Boolean                                     'Camera Device was closed, so anything related to camera can not be called
    ''' <summary>
    ''' Consecutive polls in UpdateVideoInfoAsync where recording was requested but GetInfo's fourth
    ''' output came back False. StartRecordAsync and RestartRecordAsync reset it to zero.
    ''' </summary>
    Private recordwarnings As Integer                                   'Counted warnings while recording
    ''' <summary>
    ''' Kept so RestartRecordAsync can start the same recording again after SetConfigurationAsync
    ''' stopped it for a reconfigure.
    ''' </summary>
    Private recordpath As String                                        'Current recordpath
    Private recordmuteaudio As Boolean                                  'Mute choice of the current recording
    ''' <summary>
    ''' Each restartneeded_* flag is set when a running feature is stopped by SetConfigurationAsync
    ''' or interrupted by CheckDeviceLostAsync. It is consumed at the end of SetConfigurationAsync,
    ''' and the matching Start/Stop method resets it to False on entry.
    ''' </summary>
    Private restartneeded_videorecord As Boolean                        'Restart videorecord after closing/lost device
    Private restartneeded_videolocalstreaming As Boolean                'Restart LocalStream after closing/lost device
    Private restartneeded_videoonlinestreaming As Boolean               'Restart OnlineStream after closing/lost device
    Private restartneeded_audiopreview As Boolean                       'Restart audioPreview after closing/lost device
    Private streamwarnings As Integer                                   'Counted warnings while streaming
    ''' <summary>
    ''' Raised inside the scheduled task and lowered in its Finally block, so a throwing overlay
    ''' call cannot leave it stuck at True.
    ''' </summary>
    Private textrunning As Boolean                                      'AdvancedOverlay is running, prevent restart
    Private imagerunning As Boolean                                     'ImageOverlay is running, prevent restart
    Private inforunning As Boolean                                      'GetInfo is running, prevent multiple runs

    ''' <summary>
    ''' Guards settings_data, which is read from caller threads (Settings, CreateXmlNode) and
    ''' written on the scheduler thread (InitalizeAsync, SetConfigurationAsync).
    ''' </summary>
    Private lockobject_settings As New Object                           'Used to lock the UserSettings
    Private settings_data As UserSettings                               'Access Locked with lockobject

    ''' <summary>
    ''' Snapshot of one audio buffer converted for plotting: Xs and Ys always have the same length,
    ''' and Level is the peak-to-peak span scaled to about 0 to 100.
    ''' </summary>
    Public Structure AudioVisualizerData
        Public Property Xs As Double()                                  'X coordinate audiowave
        Public Property Ys As Double()                                  'Y coordinate audiowave
        Public Property Level As Byte                                   'Audio level of the most recent visualized data
    End Structure

    ''' <summary>
    ''' A value type, so each assignment or property read gives an independent copy. Code can
    ''' therefore compare old and new settings without sharing state.
    ''' </summary>
    Public Structure UserSettings
        Public Property Standard As VideoStandard
        Public Property Source As VideoSource
        Public Property Deinterlace As Boolean
        Public Property Renderer As VideoRenderer
        Public Property Decoder As VideoDecoder
        Public Property Format As VideoFormat
        Public Property Quality As VideoQuality
        Public Property Bitrate As Integer
        Public Property Ratio As VideoRatio
        Public Property Preview As VideoPreview
        Public Property Channel As Byte
        Public Property Endpoint As String
    End Structure

    Private _VHC As IVideoDevice
    ''' <summary>
    ''' Assigned only in CreateDeviceAsync, on the scheduler thread. It is Nothing until that call
    ''' succeeds.
    ''' </summary>
    Private ReadOnly Property VHC As IVideoDevice                       'Access to Videohardwarecontroller
        Get
            Return _VHC
        End Get
    End Property

    Private _SerialNumber As String
    Public ReadOnly Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
    End Property

    Private _Overlays As Overlays
    Public ReadOnly Property Overlays As Overlays
        Get
            Return _Overlays
        End Get
    End Property

    Private _PreviewZoom As Zoom
    Public ReadOnly Property PreviewZoom As Zoom
        Get
            Return _PreviewZoom
        End Get
    End Property

    Private _AudioVisualizer As AudioVisualizerData
    Public ReadOnly Property AudioVisualizer As AudioVisualizerData
        Get
            Return _AudioVisualizer
        End Get
    End Property

    Private _RecordingStartTime As DateTime
    Public ReadOnly Property RecordingStartTime As DateTime             'Return startime of recording
        Get
            Return _RecordingStartTime
        End Get
    End Property

    Private _VideoInput_Type As VideoInputTypes = VideoInputTypes.NoSignal  'Videosignal type
    Public ReadOnly Property VideoInput_Type As VideoInputTypes
        Get
            Return _VideoInput_Type
        End Get
    End Property

    Private _Resolution_Preview As String                               'Resolution of the current preview
    Public ReadOnly Property Resolution_Preview As String
        Get
            Return _Resolution_Preview
        End Get
    End Property

    Private _Resolution_Recording As String                             'Resolution of the current recording
    Public ReadOnly Property Resolution_Recording As String
        Get
            Return _Resolution_Recording
        End Get
    End Property

    Private _Bitrate As Integer                                         'Current Bitrate
    Public ReadOnly Property Bitrate As Integer
        Get
            Return _Bitrate
        End Get
    End Property

    Private _Channels As Byte                                           'Number of channels when starting an audio stream
    Public ReadOnly Property Channels As Byte
        Get
            Return _Channels
        End Get
    End Property

    Private _AudioVisualizerDataEnabled As Boolean                      'Indicator if low level audio visualizer data is enabled
    Public ReadOnly Property AudioVisualizerDataEnabled As Boolean
        Get
            Return _AudioVisualizerDataEnabled
        End Get
    End Property

    ''' <summary>
    ''' Filled once in CreateDeviceAsync from the device's SupportedColors. The public property
    ''' wraps this same live list in a read-only view, so the ColorParameter objects themselves can
    ''' still be changed through it.
    ''' </summary>
    Private _colorparameters As New List(Of ColorParameter)            'List of supported color parameters
    Public ReadOnly Property ColorParameters As ReadOnlyCollection(Of ColorParameter)
        Get
            Return _colorparameters.AsReadOnly
        End Get
    End Property

    Private _devicename As String                                       'Name of the camera device
    ''' <summary>
    ''' The setter passes every value through AutoIncrementName, so the stored name never equals
    ''' another camera's name. It is forwarded to the device object only once that object exists.
    ''' </summary>
    Public Property DeviceName As String
        Get
            Return _devicename
        End Get
        Set(value As String)
            _devicename = AutoIncrementName(value)
            If VHC IsNot Nothing Then
                VHC.DeviceName = _devicename
            End If
            NotifyPropertyChanged("DeviceName")
        End Set
    End Property

    Private _filetime As Integer                                        'FileTime set filesize of the MP4-fragments
    ''' <summary>
    ''' Stored even before the device object exists; CreateDeviceAsync forwards the field value to
    ''' the device when it creates it.
    ''' </summary>
    Public Property FileTime As Integer
        Get
            Return _filetime
        End Get
        Set(value As Integer)
            _filetime = value
            If VHC IsNot Nothing Then
                VHC.FileTime = _filetime
            End If
            NotifyPropertyChanged("FileTime")
        End Set
    End Property

    ''' <summary>
    ''' Kept in the range 0 to 100 by ApplyAudioGainAsync; 30 is the value used when nothing else
    ''' sets it.
    ''' </summary>
    Private _AudioGain As Byte = 30                                     'Audio gain
    Public ReadOnly Property AudioGain As Byte
        Get
            Return _AudioGain
        End Get
    End Property

    ''' <summary>
    ''' Reads the device object directly rather than through the scheduler, and needs
    ''' CreateDeviceAsync to have succeeded first.
    ''' </summary>
    Public ReadOnly Property CameraType As CameraType                   'CameraType 
        Get
            Return VHC.CameraType
        End Get
    End Property

    Private _Status As CameraStatus                                     'Camera connection status
    Public ReadOnly Property Status As CameraStatus
        Get
            Return _Status
        End Get
    End Property

    Private _Previewing As Boolean                                      'Preview is running
    Public ReadOnly Property Previewing As Boolean
        Get
            Return _Previewing
        End Get
    End Property

    Private _Recording As Boolean                                       'Recording is running
    Public ReadOnly Property Recording As Boolean
        Get
            Return _Recording
        End Get
    End Property

    Private _Streaming As Boolean                                       'local stream is started
    Public ReadOnly Property Streaming As Boolean
        Get
            Return _Streaming
        End Get
    End Property

    Private _OnlineStreaming As Boolean                                 'online stream is running
    Public ReadOnly Property OnlineStreaming As Boolean
        Get
            Return _OnlineStreaming
        End Get
    End Property

    Private _AudioPreviewOn As Boolean                                  'AudioPreview is running
    Public ReadOnly Property AudioPreviewOn As Boolean
        Get
            Return _AudioPreviewOn
        End Get
    End Property

    ''' <summary>
    ''' The lock stops a reader from seeing the structure while another thread is halfway through
    ''' replacing it. The copy returned can be changed freely without affecting the camera.
    ''' </summary>
    Public ReadOnly Property Settings As UserSettings                   'Current User Defined Settings
        Get
            'First performance: SetConfigurationAsync creates a copy of the settings and not a reference
            'They will contain identical values, but are independent and can be compared without the needs of deep copies
            SyncLock lockobject_settings
                Return settings_data
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Read straight from the device object on the calling thread, without going through the
    ''' scheduler or checking deviceclosed.
    ''' </summary>
    Public ReadOnly Property FirmwareVersion As Integer                 'Current firmware version
        Get
            Return VHC.GetFirmwareVersion
        End Get
    End Property

    ''' <summary>
    ''' Empty on purpose: a usable camera needs CreateDeviceAsync and then InitalizeAsync, both
    ''' awaited in that order.
    ''' </summary>
    Friend Sub New() 'Using a constructor to update stuff will fail if not all XMl data has been updated
    End Sub

    ''' <summary>
    ''' Called on the caller's thread, not through the scheduler. It turns the latest raw audio
    ''' buffer into plot points, or clears the visualizer when the feature is off or no data came
    ''' back.
    ''' </summary>
    Friend Sub UpdateAudioVisualData()                                  'Update audiovisuals
        If deviceclosed Then Exit Sub
        If AudioVisualizerDataEnabled Then
            Dim ch As Byte
            Dim chbuffer() As Byte = Nothing
            Dim size As Integer
            ' ch receives the channel count and size the byte count of chbuffer. Both are used to
            ' work out how many 16-bit samples to plot.
            VHC.GetAudioVisualData(ch, chbuffer, size)
            If size = 0 Then
                _AudioVisualizer = Nothing
            Else
                ' VB's / is floating-point division and the result is rounded into an Integer; for
                ' example size 2048 with ch 2 gives 1024 points.
                Dim inputvalues As Integer = size / ch
                Dim sx(inputvalues - 1) As Double
                Dim sy(inputvalues - 1) As Double
                Dim maxy As Double = Double.NaN
                Dim miny As Double = Double.NaN
                ' Fixed spacing between points on the X axis, so point i sits at i times 0.0104.
                Dim timestep As Double = 10.4 / 10 ^ 3 'Unititiated value
                For i = 0 To inputvalues - 1
                    ' Reads one little-endian signed 16-bit sample per point, at byte offset i*2,
                    ' and divides it by 32768 so the value lies from -1 up to just under 1.
                    sy(i) = BitConverter.ToInt16(chbuffer, i * 2) / 2 ^ 15
                    If i = 0 Then
                        sx(i) = 0
                    Else
                        sx(i) = sx(i - 1) + timestep
                    End If
                    'Presets
                    If Double.IsNaN(maxy) OrElse sy(i) > maxy Then maxy = sy(i)
                    If Double.IsNaN(miny) OrElse sy(i) < miny Then miny = sy(i)
                Next
                ' Level is the peak-to-peak span times 50. For example, max 0.5 and min -0.3 give
                ' 0.8*50 = 40, and a full swing from -1 to almost 1 gives close to 100, which fits
                ' in a Byte.
                _AudioVisualizer = New AudioVisualizerData With {.Xs = sx, .Ys = sy, .Level = (maxy - miny) * 50}
            End If
        Else
            _AudioVisualizer = Nothing
        End If
        NotifyPropertyChanged("AudioVisualizer")
    End Sub

    ''' <summary>
    ''' Passes the frame request straight to the device object on the caller's thread. When the
    ''' device is closed, the ByRef arguments are returned unchanged.
    ''' </summary>
    Public Sub GetVideoData(ByRef count As UInteger, ByRef frame As Byte(), ByRef size As Integer)  'Receive current image frame
        If deviceclosed Then Exit Sub
        VHC.GetVideoData(count, frame, size)
    End Sub

    ''' <summary>
    ''' Writes the element names that LoadFromXmlNode reads back. Settings are copied under the lock
    ''' so a SetConfigurationAsync running at the same time cannot leave the XML half old and half
    ''' new.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement     'Write XML information
        'Create subentries
        Dim node_camera As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, node_camera, SerialNumber, "SerialNumber")
        XmlUtilities.AppendChild(xmlDoc, node_camera, DeviceName, "DeviceName")
        XmlUtilities.AppendChild(xmlDoc, node_camera, FileTime, "FileTime")
        XmlUtilities.AppendChild(xmlDoc, node_camera, AudioGain, "AudioGain")
        SyncLock lockobject_settings
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Standard, "Standard")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Source, "Source")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Renderer, "Renderer")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Deinterlace, "Deinterlace")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Decoder, "Decoder")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Format, "Format")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Quality, "Quality")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Bitrate, "Bitrate")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Ratio, "Ratio")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Preview, "Preview")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Channel, "Channel")
            XmlUtilities.AppendChild(xmlDoc, node_camera, settings_data.Endpoint, "Endpoint")
        End SyncLock
        'ColorParameters
        Dim node_clr As XmlElement = xmlDoc.CreateElement("ColorParameters")
        For Each param As ColorParameter In _colorparameters
            node_clr.AppendChild(param.CreateXmlNode(xmlDoc, "ClrP"))
        Next
        node_camera.AppendChild(node_clr)
        'OverlayStuff
        If Me.Overlays IsNot Nothing Then
            node_camera.AppendChild(Me.Overlays.CreateXmlNode(xmlDoc, "Overlays"))
        End If
        Return node_camera
    End Function

    ''' <summary>
    ''' Restores the state that CreateXmlNode saved. Each missing or unparsable element falls back
    ''' to a fixed default, so older or edited files still load. Overlays must already exist, which
    ''' means CreateDeviceAsync has to have run first.
    ''' </summary>
    Private Sub LoadFromXmlNode(node As XmlNode)                        'Retrieve information from XML, backward compatible
        If node Is Nothing Then Exit Sub

        'Get unique code
        _SerialNumber = XmlUtilities.LoadElement_String(node, "SerialNumber", Nothing)

        'Get devicename
        DeviceName = AutoIncrementName(XmlUtilities.LoadElement_String(node, "DeviceName", Nothing))

        'Get filetime
        FileTime = XmlUtilities.LoadElement_Integer(node, "FileTime", 30)

        'Get audiogain
        _AudioGain = XmlUtilities.LoadElement_Byte(node, "AudioGain", 30)

        'Get user defined settings
        Dim data As UserSettings = Nothing

        'Get standard subtree
        Try
            Dim n_standard As XmlNode = node.SelectSingleNode("Standard")
            If n_standard IsNot Nothing Then
                ' Enum.Parse throws on text that is not a member name or number. The Catch then
                ' uses the same default as a missing element, so a bad value never stops loading.
                data.Standard = [Enum].Parse(GetType(VideoStandard), n_standard.InnerText)
            Else
                data.Standard = VideoStandard.PAL
            End If
        Catch ex As Exception
            data.Standard = VideoStandard.PAL
        End Try

        'Get source subtree
        Try
            Dim n_source As XmlNode = node.SelectSingleNode("Source")
            If n_source IsNot Nothing Then
                data.Source = [Enum].Parse(GetType(VideoSource), n_source.InnerText)
            Else
                data.Source = VideoSource.Auto
            End If
        Catch ex As Exception
            data.Source = VideoSource.Auto
        End Try

        'Get renderer subtree
        Try
            Dim n_renderer As XmlNode = node.SelectSingleNode("Renderer")
            If n_renderer IsNot Nothing Then
                data.Renderer = [Enum].Parse(GetType(VideoRenderer), n_renderer.InnerText)
            Else
                data.Renderer = VideoRenderer.EVR
            End If
        Catch ex As Exception
            data.Renderer = VideoRenderer.EVR
        End Try

        'Get deinterlace subtree
        data.Deinterlace = XmlUtilities.LoadElement_Boolean(node, "Deinterlace", False)

        'Get decoder subtree
        Try
            Dim n_decoder As XmlNode = node.SelectSingleNode("Decoder")
            If n_decoder IsNot Nothing Then
                data.Decoder = [Enum].Parse(GetType(VideoDecoder), n_decoder.InnerText)
            Else
                data.Decoder = VideoDecoder.Default
            End If
        Catch ex As Exception
            data.Decoder = VideoDecoder.Default
        End Try

        'Check decoder setting
        If Not vm_systemnodeloaded Then
            VM_Renderer = data.Renderer
            VM_Decoder = data.Decoder
            vm_systemnodeloaded = True
        End If

        'Get format subtree
        Try
            Dim n_format As XmlNode = node.SelectSingleNode("Format")
            If n_format IsNot Nothing Then
                data.Format = [Enum].Parse(GetType(VideoFormat), n_format.InnerText)
            Else
                data.Format = VideoFormat.MP4
            End If
        Catch ex As Exception
            data.Format = VideoFormat.MP4
        End Try

        'Get quality subtree
        Try
            Dim n_quality As XmlNode = node.SelectSingleNode("Quality")
            If n_quality IsNot Nothing Then
                data.Quality = [Enum].Parse(GetType(VideoQuality), n_quality.InnerText)
            Else
                data.Quality = VideoQuality.High
            End If
        Catch ex As Exception
            data.Quality = VideoQuality.High
        End Try

        'Get bit speed subtree
        data.Bitrate = XmlUtilities.LoadElement_Integer(node, "Bitrate", 0)

        'Get Ratio subtree
        Try
            Dim n_ratio As XmlNode = node.SelectSingleNode("Ratio")
            If n_ratio IsNot Nothing Then
                data.Ratio = [Enum].Parse(GetType(VideoRatio), n_ratio.InnerText)
            Else
                data.Ratio = VideoRatio.R4_3
            End If
        Catch ex As Exception
            data.Ratio = VideoRatio.R4_3
        End Try

        'Get Preview subtree
        Try
            Dim n_preview As XmlNode = node.SelectSingleNode("Preview")
            If n_preview IsNot Nothing Then
                data.Preview = [Enum].Parse(GetType(VideoPreview), n_preview.InnerText)
            Else
                data.Preview = VideoPreview.NA
            End If
        Catch ex As Exception
            data.Preview = VideoPreview.NA
        End Try

        'Get channel subtree
        data.Channel = XmlUtilities.LoadElement_Byte(node, "Channel", 0)

        'Get endpoint subtree
        data.Endpoint = XmlUtilities.LoadElement_String(node, "Endpoint", Nothing)

        ' The whole structure is replaced in one step under the lock, so readers never see a mix
        ' of old and new fields.
        SyncLock lockobject_settings
            settings_data = data
        End SyncLock
        NotifyPropertyChanged("Settings")

        'Now load all the ColorParameters, that should exist
        Dim colornode As XmlNode = node.SelectSingleNode("ColorParameters")
        If colornode IsNot Nothing Then
            Dim clrnodes As XmlNodeList = colornode.SelectNodes("ClrP")
            If clrnodes IsNot Nothing Then
                ' Each saved ClrP node is offered to every colour parameter this device supports,
                ' and each parameter's own UpdateFromNode decides what to take from it. Saved
                ' entries for colours the device lacks reach no parameter of their own.
                For Each clrnode As XmlNode In clrnodes
                    'Match with color parameter and update
                    For Each param As ColorParameter In Me.ColorParameters
                        param.UpdateFromNode(clrnode)
                    Next
                Next
            End If
        End If

        'Load Overlay subtree
        Dim overlaysnode As XmlNode = node.SelectSingleNode("Overlays")
        If overlaysnode IsNot Nothing Then
            ' Updates the existing Overlays object in place rather than replacing it, so anything
            ' already holding a reference to it keeps working.
            Me.Overlays.UpdateFromNode(overlaysnode)
        End If
    End Sub

    ''' <summary>
    ''' Returns newname if no other camera in VM_Cameras uses it. Otherwise it adds _1, _2 and so on
    ''' until it finds a free name. For example, if SD1 and SD1_1 are taken, the result is SD1_2.
    ''' </summary>
    Friend Function AutoIncrementName(newname As String) As String
        Dim counter As Integer = 0
        Dim counterstr As String
        Dim result As String = Nothing
        Dim used As New List(Of String)
        For Each dev As Camera In VM_Cameras
            ' Leaves out this camera's own current name, so renaming a camera to the name it
            ' already has does not add a suffix.
            If dev IsNot Me Then
                used.Add(dev.DeviceName)
            End If
        Next
        Do
            If counter > 0 Then
                counterstr = "_" & counter.ToString
            Else
                counterstr = ""
            End If
            result = $"{newname}{counterstr}"
            counter += 1
        Loop While used.Contains(result)
        Return result
    End Function

    ''' <summary>
    ''' Like the other commands, it runs on the camera's scheduler and ignores device errors, so the
    ''' returned task completes normally even when the reboot fails.
    ''' </summary>
    Public Async Function RebootAsync() As Task                         'Reboot device
        If deviceclosed Then Exit Function
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.RebootDevice()                  'Reboot camera
                                Catch ex As Exception
                                End Try
                            End Sub)
    End Function

    ''' <summary>
    ''' Order matters: overlays are cleared first, then the device is closed, then its final status
    ''' is read. deviceclosed is set before the scheduler is completed, so later calls return early
    ''' instead of scheduling work on a finished scheduler.
    ''' </summary>
    Friend Async Function CloseAsync() As Task                          'Close device
        If deviceclosed Then Exit Function

        'Stop advanced Textoverlay
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.ApplyTextOverlay(Nothing, "")
                                    VHC.ApplyImageOverlay(Nothing)
                                Catch ex As Exception
                                End Try
                            End Sub)

        'Kill the device
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.CloseDevice()
                                Catch ex As Exception
                                End Try
                            End Sub)

        ' Read after the close has finished, so observers get the device's own view of the closed
        ' state.
        _Status = VHC.CameraStatus
        NotifyPropertyChanged("Status")

        deviceclosed = True

        myTs.Complete()                                                 'Terminate the thread
    End Function

    ''' <summary>
    ''' The resulting Previewing value is read back from the device after the command, not assumed,
    ''' so a failed start shows up as False.
    ''' </summary>
    Private Async Function StartPreviewAsync() As Task                  'Start preview
        If deviceclosed Then Exit Function

        'Start the preview
        Dim previewing As Boolean
        ' The start command and the status read run in one scheduled task, so no other queued
        ' command can run between them.
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StartPreview()
                                Catch ex As Exception
                                End Try

                                Try
                                    previewing = VHC.GetCurrentStatus_Previewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

    Private Async Function StopPreviewAsync() As Task                   'Stop preview
        If deviceclosed Then Exit Function

        'Stop the preview
        Dim previewing As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopPreview()
                                Catch ex As Exception
                                End Try

                                Try
                                    previewing = VHC.GetCurrentStatus_Previewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

    ''' <summary>
    ''' Redraws into the given window handle and rectangle, then refreshes Previewing from the
    ''' device, just as the start and stop methods do.
    ''' </summary>
    Public Async Function RedrawPreviewAsync(handle As IntPtr, rect As Rectangle) As Task
        If deviceclosed Then Exit Function

        'Redraw the preview
        Dim previewing As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.RedrawPreview(handle, rect)
                                Catch ex As Exception
                                End Try

                                Try
                                    previewing = VHC.GetCurrentStatus_Previewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

    ''' <summary>
    ''' Any recording already running is stopped and awaited first. The path and mute choice are
    ''' kept for RestartRecordAsync.
    ''' </summary>
    Public Async Function StartRecordAsync(path As String, Optional muteaudio As Boolean = False) As Task
        If deviceclosed Then Exit Function

        ' Cleared before anything else, so an explicit start cancels any restart still pending
        ' from a reconfigure or a lost device.
        restartneeded_videorecord = False

        'Stop record first
        If Me.Recording Then
            Await StopRecordAsync()
        End If

        'Reset recordpath
        recordpath = path
        recordmuteaudio = muteaudio

        'Start record
        Dim recording As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    ' The path has to be set before StartRecord, because the
                                    ' device is given no path in the start call itself.
                                    VHC.SetRecordPath(path)
                                    VHC.StartRecord(muteaudio)
                                Catch ex As Exception
                                End Try

                                Try
                                    recording = VHC.GetCurrentStatus_Recording
                                Catch ex As Exception
                                End Try
                            End Sub)
        ' The warning count and the start time are reset even if the device did not actually
        ' start, so RecordingStartTime means the time of the last attempt.
        recordwarnings = 0
        _RecordingStartTime = Now
        _Recording = recording
        NotifyPropertyChanged("RecordingStartTime")
        NotifyPropertyChanged("Recording")
    End Function

    ''' <summary>
    ''' Also called by SetConfigurationAsync and UpdateVideoInfoAsync. Because this method resets
    ''' the restart flag, callers that want a restart must set the flag after awaiting it.
    ''' </summary>
    Public Async Function StopRecordAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_videorecord = False

        'Stop the record
        Dim recording As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopRecord()
                                Catch ex As Exception
                                End Try

                                Try
                                    recording = VHC.GetCurrentStatus_Recording
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Recording = recording
        NotifyPropertyChanged("Recording")
    End Function

    ''' <summary>
    ''' This reuses the last path and mute choice given to StartRecordAsync.
    ''' </summary>
    Friend Async Function RestartRecordAsync() As Task                  'Restart recording (in progress)
        ' Stop, set path and start run as one scheduled task, so no other command can come between
        ' them. If recordpath is still unset because StartRecordAsync never ran, it is passed as
        ' it stands.
        If deviceclosed Then Exit Function

        restartneeded_videorecord = False

        'Stop the record and start it again
        Dim recording As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopRecord()
                                    VHC.SetRecordPath(recordpath)
                                    VHC.StartRecord(recordmuteaudio)
                                Catch ex As Exception
                                End Try

                                Try
                                    recording = VHC.GetCurrentStatus_Recording
                                Catch ex As Exception
                                End Try
                            End Sub)
        recordwarnings = 0
        _RecordingStartTime = Now
        _Recording = recording
        NotifyPropertyChanged("RecordingStartTime")
        NotifyPropertyChanged("Recording")
    End Function

    ''' <summary>
    ''' Resets its restart flag first, then sets Streaming from the device's reported state rather
    ''' than from the start call.
    ''' </summary>
    Public Async Function StartLocalStreamAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_videolocalstreaming = False

        'Start the local stream
        Dim streaming As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StartStreamLocal()
                                Catch ex As Exception
                                End Try

                                Try
                                    streaming = VHC.GetCurrentStatus_LocalStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Streaming = streaming
        NotifyPropertyChanged("Streaming")
    End Function

    ''' <summary>
    ''' Resets its restart flag so that a stop requested by the user is not undone by the end of a
    ''' later SetConfigurationAsync.
    ''' </summary>
    Public Async Function StopLocalStreamAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_videolocalstreaming = False

        'Stop the local stream
        Dim streaming As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopStreamLocal()
                                Catch ex As Exception
                                End Try

                                Try
                                    streaming = VHC.GetCurrentStatus_LocalStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        _Streaming = streaming
        NotifyPropertyChanged("Streaming")
    End Function

    ''' <summary>
    ''' Resets its restart flag first, then sets OnlineStreaming from the state the device reports
    ''' after the start call.
    ''' </summary>
    Public Async Function StartOnlineStreamAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_videoonlinestreaming = False

        'Start the online stream
        Dim onlinestreaming As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StartStreamOnline()
                                Catch ex As Exception
                                End Try

                                Try
                                    onlinestreaming = VHC.GetCurrentStatus_OnlineStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        _OnlineStreaming = onlinestreaming
        NotifyPropertyChanged("OnlineStreaming")
    End Function

    ''' <summary>
    ''' Resets its restart flag, sends the stop command, then reads back the device's reported
    ''' state.
    ''' </summary>
    Public Async Function StopOnlineStreamAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_videoonlinestreaming = False

        'Stop the online stream
        Dim onlinestreaming As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopStreamOnline()
                                Catch ex As Exception
                                End Try

                                Try
                                    onlinestreaming = VHC.GetCurrentStatus_OnlineStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        _OnlineStreaming = onlinestreaming
        NotifyPropertyChanged("OnlineStreaming")
    End Function

    ''' <summary>
    ''' Returns Nothing if the camera is closed or the device call throws; otherwise it returns the
    ''' image from the device.
    ''' </summary>
    Public Async Function TakeSnapshotAsync(path As String) As Task(Of BitmapImage)
        If deviceclosed Then Return Nothing

        Dim image As BitmapImage = Nothing
        Await myTs.Schedule(Sub()
                                Try
                                    image = VHC.TakeSnapshot(path)
                                Catch ex As Exception
                                    image = Nothing
                                End Try
                            End Sub)
        Return image
    End Function

    ''' <summary>
    ''' Sends one parameter's current value to the device. The parameter object is not changed here.
    ''' </summary>
    Public Async Function ApplyColorAsync(clr As ColorParameter) As Task
        If deviceclosed Then Exit Function

        Await myTs.Schedule(Sub()
                                Try
                                    VHC.ApplyColor(clr)
                                Catch ex As Exception
                                End Try
                            End Sub)
    End Function

    ''' <summary>
    ''' For s2253 and s2263 the Saturation parameter is set to 0 and applied to the device.
    ''' </summary>
    Public Async Function ApplyBlackAndWhiteAsync() As Task
        If deviceclosed Then Exit Function
        ' For these two camera types, black and white is done by setting the shared Saturation
        ' parameter to 0. Because that object is the one CreateXmlNode saves, the zero is also
        ' written to the XML.
        If CameraType = VideoLibrary.CameraType.s2253 Then
            For Each param As ColorParameter In ColorParameters
                If param.Type = VideoLibrary.ColorParameters.Saturation Then
                    param.Value = 0
                    Await ApplyColorAsync(param)
                End If
            Next
        ElseIf CameraType = VideoLibrary.CameraType.s2263 Then
            For Each param As ColorParameter In ColorParameters
                If param.Type = VideoLibrary.ColorParameters.Saturation Then
                    param.Value = 0
                    Await ApplyColorAsync(param)
                End If
            Next
        Else
            ' Any other camera type uses the device's own black and white command, which leaves
            ' the colour parameters untouched.
            Await myTs.Schedule(Sub()
                                    Try
                                        VHC.ApplyBlackAndWhite()
                                    Catch ex As Exception
                                    End Try
                                End Sub)
        End If
    End Function

    ''' <summary>
    ''' Sends the current Overlays to the device, with errormsg passed along as the second argument.
    ''' Calls that arrive while an earlier one is still running return without doing anything.
    ''' </summary>
    Friend Async Function ApplyTextOverlayAsync(Optional errormsg As String = "") As Task
        If deviceclosed Or textrunning Then Exit Function                      'textrunning is used to prevent double run
        Await myTs.Schedule(Sub()
                                Try
                                    textrunning = True
                                    VHC.ApplyTextOverlay(Overlays, errormsg)
                                Catch ex As Exception

                                Finally
                                    textrunning = False
                                End Try
                            End Sub)
    End Function

    ''' <summary>
    ''' Sends the overlay image to the device, or Nothing if there are no overlays. Calls that
    ''' arrive while an earlier one is still running return without doing anything.
    ''' </summary>
    Public Async Function ApplyImageOverlayAsync() As Task
        If deviceclosed Or imagerunning Then Exit Function                      'Imagerunning is used to prevent double run
        Await myTs.Schedule(Sub()
                                Try
                                    imagerunning = True
                                    If Me.Overlays IsNot Nothing Then
                                        VHC.ApplyImageOverlay(Me.Overlays.ImageOSD)
                                    Else
                                        VHC.ApplyImageOverlay(Nothing)
                                    End If
                                Catch ex As Exception

                                Finally
                                    imagerunning = False
                                End Try
                            End Sub)
    End Function

    ''' <summary>
    ''' Limits the value to 100, for example 150 becomes 100, and returns without a device call or
    ''' notification when the value has not changed. The stored gain is updated before the device
    ''' call, so it keeps the new value even if the device rejects it.
    ''' </summary>
    Public Async Function ApplyAudioGainAsync(val As Byte) As Task
        If deviceclosed Then Exit Function
        Dim newvalue As Byte
        If val > 100 Then
            newvalue = 100
        ElseIf val < 0 Then
            newvalue = 0
        Else
            newvalue = val
        End If
        If _AudioGain = newvalue Then Exit Function   'No change
        _AudioGain = newvalue
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.SetAudioGain(AudioGain)
                                Catch ex As Exception
                                End Try
                            End Sub)
        NotifyPropertyChanged("AudioGain")
    End Function

#Region "AudioPreviewing state"
    ''' <summary>
    ''' Resets its restart flag first, then sets AudioPreviewOn from the state the device reports
    ''' after the start call.
    ''' </summary>
    Public Async Function StartAudioPreviewAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_audiopreview = False

        'Start the audiopreview
        Dim audiopreviewing As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StartAudioPreview()
                                Catch ex As Exception
                                End Try

                                Try
                                    audiopreviewing = VHC.GetCurrentStatus_AudioPreviewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        _AudioPreviewOn = audiopreviewing
        NotifyPropertyChanged("AudioPreviewOn")
    End Function

    ''' <summary>
    ''' Resets its restart flag so a later reconfigure does not turn audio preview back on, then
    ''' reads back the device's reported state.
    ''' </summary>
    Public Async Function StopAudioPreviewAsync() As Task
        If deviceclosed Then Exit Function

        restartneeded_audiopreview = False

        'Stop the audiopreview
        Dim audiopreviewing As Boolean
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.StopAudioPreview()
                                Catch ex As Exception
                                End Try

                                Try
                                    audiopreviewing = VHC.GetCurrentStatus_AudioPreviewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        _AudioPreviewOn = audiopreviewing
        NotifyPropertyChanged("AudioPreviewOn")
    End Function
#End Region

#Region "Create and Initialize device"
    ''' <summary>
    ''' Its token is passed to the scheduler, which lives until CloseAsync or a failed creation
    ''' calls Complete.
    ''' </summary>
    Private cts As CancellationTokenSource                              'Cancel controller to stop and terminate
    Private myTs As SingleThreadTaskScheduler                           'Each device has a related taskscheduler

    ''' <summary>
    ''' Must finish before any other member is used. It builds the scheduler, creates the device
    ''' object on that scheduler's thread, then builds the colour list, overlays and zoom from the
    ''' device's reported capabilities.
    ''' </summary>
    Friend Async Function CreateDeviceAsync(handle As IntPtr, devIndex As Integer, defaultnameprefix As String, serial As String) As Task
        'Create taskscheduler
        cts = New CancellationTokenSource()
        myTs = New SingleThreadTaskScheduler(cts.Token)
        ' Started before the name is set or anything else is done, because the device object has
        ' to be created on this scheduler's thread.
        myTs.Start()

        'Give name
        DeviceName = AutoIncrementName($"{defaultnameprefix}{devIndex + 1}")
        ' Set through the field because the device object does not exist yet. Its value is passed
        ' to the device once the object is created.
        _filetime = 30

        'SerialNumber
        _SerialNumber = serial

        'Connect to _VHC
        ' A device class that can't even be loaded (no WPF) fails the scheduled task itself.
        Dim failure As Exception = Nothing
        ' The outer Try catches a failure of the scheduled task itself, and the inner Try catches
        ' failures of the constructors and property setters. Either way the exception is kept as
        ' the inner exception of the error thrown below.
        Try
        Await myTs.Schedule(Sub()
                                Try
                                    ' The name prefix chooses the device class. Any prefix other
                                    ' than SD or HD creates nothing, so the check below throws.
                                    If defaultnameprefix = "SD" Then
                                        _VHC = New VD_Sensoray2253(handle)
                                    ElseIf defaultnameprefix = "HD" Then
                                        _VHC = New VD_Sensoray2263(handle)
                                    End If

                                    VHC.DeviceID = devIndex
                                    VHC.DeviceName = _devicename
                                    VHC.FileTime = _filetime
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        Catch ex As Exception
            failure = ex
        End Try
        ' With no device object, the camera is marked closed and its scheduler completed before
        ' the exception is thrown, so nothing can be queued on it later.
        If VHC Is Nothing Then
            deviceclosed = True
            myTs.Complete()
            Throw New InvalidOperationException($"{DeviceName}: the {defaultnameprefix} device could not be created.", failure)
        End If

        'Define supported colorparameters
        For Each param As ColorParameters In VHC.SupportedColors
            _colorparameters.Add(New ColorParameter(param))
        Next

        'Define overlays
        _Overlays = New Overlays(VHC.TxtOSDSupported, VHC.ImageOSDSupported, VHC.AdvancedTxtOSDs)

        'Create zoom
        _PreviewZoom = New Zoom(20, 10)
    End Function

    ''' <summary>
    ''' With loadnewsettings True and no node, it uses the device's default settings and resets the
    ''' gain to 30. In every other case it loads from node, and a Nothing node leaves the current
    ''' settings as they are. Colours and settings are then pushed to the device.
    ''' </summary>
    Friend Async Function InitalizeAsync(loadnewsettings As Boolean, Optional node As XmlNode = Nothing) As Task   'Initalizing index fixed, reretrieve VHC
        If deviceclosed Then Exit Function

        'Initialize the device
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.InitializeDevice()
                                Catch ex As Exception
                                End Try
                            End Sub)

        If loadnewsettings AndAlso node Is Nothing Then
            'Try to get the default configuration from device
            Await myTs.Schedule(Sub()
                                    SyncLock lockobject_settings
                                        Try
                                            ' Runs on the scheduler thread while holding the
                                            ' settings lock, so readers never see a partly
                                            ' replaced structure. If the call throws, the previous
                                            ' settings stay.
                                            settings_data = VHC.GetDefaultSettings()
                                        Catch ex As Exception
                                        End Try
                                    End SyncLock
                                End Sub)

            'Set audiogain (default value)
            'My concept is that changing sensoray settings (audiogain) resets the driver. (Some Sensoray 2253). Some settings can not be set before initializing the device. ApplyAudioGain at this moment will thus fail.
            'The default value is never stored in XML, but only changed here. Therefore this default will be set on every start of the different camera.
            _AudioGain = 30
        Else
            'As seen, ApplyAudiogain checks the current audiogain value from XML. This comparred with a default can result in no audiogain at initalzing.
            'Added as an reminder if things are moving here later.
            LoadFromXmlNode(node)
        End If

        'Apply the color parameters to the device
        Await myTs.Schedule(Sub()
                                Try
                                    ' Every supported colour is sent, whether it came from the XML
                                    ' or from the constructor defaults.
                                    For Each param As ColorParameter In _colorparameters
                                        VHC.ApplyColor(param)
                                    Next
                                Catch ex As Exception
                                End Try
                            End Sub)

        'Apply settings, if any were loaded. Do NOT stash changes
        Await SetConfigurationAsync(settings_data, False)

        'Update status
        _Status = VHC.CameraStatus
        NotifyPropertyChanged("Status")
    End Function

    ''' <summary>
    ''' Updates the index the device object uses after the camera list has been renumbered. Unlike
    ''' the other commands, this one does not catch exceptions inside the task.
    ''' </summary>
    Friend Async Function SetVHCindexAsync(devIndex As Integer) As Task 'Initalizing index changed, so change VHC
        If deviceclosed Then Exit Function

        Await myTs.Schedule(Sub()
                                VHC.DeviceID = devIndex
                            End Sub)
    End Function
#End Region

    ''' <summary>
    ''' Each running feature is stopped first. Its restart flag is set only after its Stop method
    ''' returns, because each Stop method clears that flag on entry. After the new settings are
    ''' applied, preview is started again, and then audio preview, recording, local stream and
    ''' online stream are restarted if flagged.
    ''' </summary>
    Public Async Function SetConfigurationAsync(newsettings As UserSettings, Optional checkChanges As Boolean = False) As Task
        If deviceclosed Then Exit Function

        'Pause videorecord if any change is made, if needed
        Dim targetstatus As Boolean
        ' The device's target state is checked, meaning what has been requested, not what is
        ' currently running. This way a feature that was requested but has not started yet is
        ' still restarted.
        Await myTs.Schedule(Sub()
                                Try
                                    targetstatus = VHC.GetTargetStatus_OnlineStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        If targetstatus Then
            Await StopOnlineStreamAsync()
            restartneeded_videoonlinestreaming = True
            _OnlineStreaming = False
            NotifyPropertyChanged("OnlineStreaming")
        End If

        Await myTs.Schedule(Sub()
                                Try
                                    targetstatus = VHC.GetTargetStatus_LocalStreaming
                                Catch ex As Exception
                                End Try
                            End Sub)
        If targetstatus Then
            Await StopLocalStreamAsync()
            restartneeded_videolocalstreaming = True
            _Streaming = False
            NotifyPropertyChanged("Streaming")
        End If

        Await myTs.Schedule(Sub()
                                Try
                                    targetstatus = VHC.GetTargetStatus_Recording
                                Catch ex As Exception
                                End Try
                            End Sub)
        If targetstatus Then
            Await StopRecordAsync()
            restartneeded_videorecord = True
            _Recording = False
            NotifyPropertyChanged("Recording")
        End If

        Await myTs.Schedule(Sub()
                                Try
                                    targetstatus = VHC.GetTargetStatus_AudioPreviewing
                                Catch ex As Exception
                                End Try
                            End Sub)
        If targetstatus Then
            Await StopAudioPreviewAsync()
            restartneeded_audiopreview = True
            _AudioPreviewOn = False
            NotifyPropertyChanged("AudioPreviewOn")
        End If

        ' Preview is always stopped, even if it was not running, and it is always started again
        ' later. Nothing needs to be flagged for it.
        Await StopPreviewAsync()
        _Previewing = False
        NotifyPropertyChanged("Previewing")

        'Variables for retrieving the new settings
        Dim bitrate As Integer
        Dim channels As Byte
        Dim audiovisualdata As Boolean
        Await myTs.Schedule(Sub()
                                ' The new settings are stored and sent to the device while holding
                                ' the lock, so Settings and CreateXmlNode never see settings that
                                ' have not yet been given to the device.
                                SyncLock lockobject_settings    '_config.Clone is most important (first one to enter will set the pace)
                                    Try
                                        'Apply the new settings
                                        settings_data = newsettings
                                        'Store the changes
                                        VHC.SetConfig(settings_data, bitrate, channels, audiovisualdata, checkChanges)
                                    Catch ex As Exception
                                    End Try
                                End SyncLock
                            End Sub)

        'Update only relevant changes
        _Bitrate = bitrate
        _Channels = channels
        _AudioVisualizerDataEnabled = audiovisualdata
        NotifyPropertyChanged("Settings")
        NotifyPropertyChanged("Bitrate")
        NotifyPropertyChanged("Channels")
        NotifyPropertyChanged("AudioVisualizerDataEnabled")

        'Update info
        Dim type As VideoInputTypes = _VideoInput_Type
        Dim resprev As String = ""
        Dim resrecord As String = ""
        Dim restartadvancedOverlay As Boolean = False
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.GetInfo(type, resprev, resrecord, restartadvancedOverlay)
                                Catch ex As Exception
                                End Try
                                _VideoInput_Type = type
                                _Resolution_Preview = resprev
                                _Resolution_Recording = resrecord
                                'Resetting alpha to 255, so it will show the overlay when its not live
                                If Status <> CameraStatus.Active Then
                                    If Overlays.AdvancedTxtOSDEnabled Then
                                        For Each oTXT As Overlays.AdvancedTxt In Overlays.AdvancedTxtOSD
                                            oTXT.ChangeStatus(True)
                                        Next

                                    End If

                                End If

                                'Redraw the overlays
                                Try
                                    ' Overlays and gain are applied again after the reconfigure.
                                    ' Each call has its own Try, so a failure in one does not skip
                                    ' the others.
                                    VHC.ApplyTextOverlay(Overlays, "")
                                Catch ex As Exception
                                End Try
                                Try
                                    VHC.ApplyImageOverlay(Overlays.ImageOSD)
                                Catch ex As Exception
                                End Try

                                'Apply audiogain
                                Try
                                    VHC.SetAudioGain(AudioGain)
                                Catch ex As Exception

                                End Try
                            End Sub)

        'Start the preview again
        Await StartPreviewAsync()

        'Start audiopreview again if needed
        If restartneeded_audiopreview Then Await StartAudioPreviewAsync()

        'Restart recording if needed
        If restartneeded_videorecord Then Await RestartRecordAsync()

        'Start localstreaming again if needed
        If restartneeded_videolocalstreaming Then Await StartLocalStreamAsync()

        'Start onlinestreaming again if needed
        If restartneeded_videoonlinestreaming Then Await StartOnlineStreamAsync()
    End Function

    ''' <summary>
    ''' Polling refresh. When the camera is Active, it copies the device's current feature states
    ''' into the public properties and refreshes the input type and resolutions. Otherwise it only
    ''' sets the input type to Unknown.
    ''' </summary>
    Friend Async Function UpdateVideoInfoAsync() As Task                    'Check the current video state and information
        If deviceclosed Or inforunning Then Exit Function                              'inforunning is used to preven double run

        inforunning = True

        If Status = CameraStatus.Active Then
            'Read out the status of all features
            Dim stateinfo(5) As Boolean

            ' All six reads run in one scheduled task, so they show the device at a single moment
            ' between other commands.
            Await myTs.Schedule(Sub()
                                    Try
                                        stateinfo(0) = VHC.GetCurrentStatus_Recording
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        stateinfo(1) = VHC.GetCurrentStatus_LocalStreaming
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        stateinfo(2) = VHC.GetCurrentStatus_OnlineStreaming
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        stateinfo(3) = VHC.GetCurrentStatus_AudioPreviewing
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        stateinfo(4) = VHC.GetCurrentStatus_Previewing
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        stateinfo(5) = VHC.GetTargetStatus_Recording
                                    Catch ex As Exception

                                    End Try
                                End Sub)
            _Previewing = stateinfo(4)
            _Recording = stateinfo(0)
            _Streaming = stateinfo(1)
            _OnlineStreaming = stateinfo(2)
            _AudioPreviewOn = stateinfo(3)
            NotifyPropertyChanged("Previewing")
            NotifyPropertyChanged("Recording")
            NotifyPropertyChanged("Streaming")
            NotifyPropertyChanged("OnlineStreaming")
            NotifyPropertyChanged("AudioPreviewOn")

            'Read out of GetInfo is allowed (Not if monitorrename is runnning or right to the point when missing changes)
            Dim type As VideoInputTypes = _VideoInput_Type
            Dim resprev As String = ""
            Dim resrecord As String = ""
            Dim advancedtext As Boolean = False
            Await myTs.Schedule(Sub()
                                    Try
                                        VHC.GetInfo(type, resprev, resrecord, advancedtext)
                                    Catch ex As Exception
                                    End Try
                                End Sub)
            _VideoInput_Type = type
            _Resolution_Preview = resprev
            _Resolution_Recording = resrecord

            'Readout status recording false/ if wrong 5 times stop recording...
            If stateinfo(5) Then
                If advancedtext Then
                    recordwarnings = 0
                Else
                    If recordwarnings >= 5 Then
                        Await StopRecordAsync()
                    End If
                    recordwarnings += 1
                End If
            End If
        Else
            ' The resolutions are kept as they were; only the type is changed, and all three
            ' notifications below still fire.
            _VideoInput_Type = VideoInputTypes.Unknown
        End If


        NotifyPropertyChanged("VideoInput_Type")
        NotifyPropertyChanged("Resolution_Preview")
        NotifyPropertyChanged("Resolution_Recording")

        inforunning = False
    End Function


    ''' <summary>
    ''' Returns the device's own result, or False if the camera is closed or the update throws.
    ''' </summary>
    Public Async Function FirmwareUpdateAsync() As Task(Of Boolean)
        If deviceclosed Then Return False

        Dim result As Boolean = False
        Await myTs.Schedule(Sub()
                                Try
                                    result = VHC.FirmwareUpdate()
                                Catch ex As Exception

                                End Try
                            End Sub)
        Return result
    End Function

    ''' <summary>
    ''' Does its work only on the change into Lost: the device must report Lost while the cached
    ''' Status is something else. Repeated polls while the device stays lost therefore do nothing
    ''' after the first one.
    ''' </summary>
    Friend Async Function CheckDeviceLostAsync() As Task                'Check for device lost
        If deviceclosed OrElse Not (VHC.CameraStatus = CameraStatus.Lost And _Status <> CameraStatus.Lost) Then Exit Function

        _Status = CameraStatus.Lost
        NotifyPropertyChanged("Status")

        'Avoid parameter to throw exceptions if device is lost and something is started
        'Restart them as soon as the device is detected again (SetConfigurationAsync)
        Dim stateinfo(3) As Boolean
        ' Target states are read before the device is closed, because closing it would lose the
        ' record of what had been requested.
        Await myTs.Schedule(Sub()
                                Try
                                    stateinfo(0) = VHC.GetTargetStatus_Recording
                                Catch ex As Exception

                                End Try
                                Try
                                    stateinfo(1) = VHC.GetTargetStatus_LocalStreaming
                                Catch ex As Exception

                                End Try
                                Try
                                    stateinfo(2) = VHC.GetTargetStatus_OnlineStreaming
                                Catch ex As Exception

                                End Try
                                Try
                                    stateinfo(3) = VHC.GetTargetStatus_AudioPreviewing
                                Catch ex As Exception

                                End Try
                            End Sub)

        'Update stuff

        If stateinfo(2) Then restartneeded_videoonlinestreaming = True
        If stateinfo(1) Then restartneeded_videolocalstreaming = True
        If stateinfo(0) Then restartneeded_videorecord = True
        If stateinfo(3) Then restartneeded_audiopreview = True
        ' The hardware is closed but deviceclosed stays False and the scheduler keeps running.
        ' This allows the camera to be reinitialised later.
        Await myTs.Schedule(Sub()
                                Try
                                    VHC.CloseDevice()
                                Catch ex As Exception
                                End Try
                            End Sub)

        'Update status of camera
        _Previewing = False
        _Recording = False
        _Streaming = False
        _OnlineStreaming = False
        _AudioPreviewOn = False

        NotifyPropertyChanged("Recording")
        NotifyPropertyChanged("AudioPreviewOn")
        NotifyPropertyChanged("Previewing")
        NotifyPropertyChanged("Streaming")
        NotifyPropertyChanged("OnlineStreaming")
    End Function

End Class
