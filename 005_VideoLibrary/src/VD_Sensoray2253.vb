' Drives one encoder board through the s2253 object and presents it as an IVideoDevice, covering
' setup, preview, recording, local and online streaming, color, overlays, snapshots and audio.
' StartRecord, StartStreamLocal, StartStreamOnline and their Stop counterparts only set target
' flags and then call StartingSharedStreams or StoppingSharedStreams. Those two methods reconcile
' three shared parts: one device record stream, a media callback that keeps the latest chunk and
' forwards it over loopback UDP, and an ffmpeg process that reads that UDP port and writes the
' recording file and the online stream. An encoder that exits on its own is flagged from a pool
' thread through ffmpegended and handled later by GetInfo. InitializeDevice must run before any
' other call that uses s2253, and SetConfig refreshes the video size that overlays and snapshots
' rely on.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports RenvoLor
''' <summary>
''' Board, AacMode, SnapshotSize, GetFirmwareVersion, GetDefaultSettings, SetConfig, GetInfo and
''' CameraType are overridable, so a derived board class can change them while keeping the stream
''' logic here.
''' </summary>
Friend Class VD_Sensoray2253
    Implements IVideoDevice

#Region "Variables"

    'Device:
    Protected s2253 As Sensoray
    ''' <summary>
    ''' Handed to the board in InitializeDevice through SetRemoveMsg and matched in WndProc, which
    ''' is how device removal is noticed.
    ''' </summary>
    Private Const WM_DEVICEEVENT As Int32 = &H8002
    ''' <summary>
    ''' CHANNEL goes into the default settings, while SetConfig always reports CHANNELS back through
    ''' its ch argument.
    ''' </summary>
    Const CHANNEL As Byte = 0
    Const CHANNELS As Byte = 1
    Const PREVIEWSTREAMID As Integer = 0
    Const RECORDSTREAMID As Integer = 1
    Const PREVIEWSTREAMTYPE As Integer = 0
    ReadOnly Wndhandle As IntPtr

    'Video Properites:
    Protected videoheight As Integer = 576
    Protected videowidth As Integer = 704
    Dim deinterlace As Boolean = True

    'Audio Properties:
    ReadOnly audioCB As SampleGrabberCB.callback
    ''' <summary>
    ''' Holds 8192 bytes, so AudioCallback accepts frames of at most 8191 bytes; GetAudioVisualData
    ''' hands out this same array, not a copy.
    ''' </summary>
    ReadOnly audioData(8191) As Byte
    Dim audioSize As Integer
    ReadOnly mediaCB As SampleGrabberCB.callback
    ''' <summary>
    ''' Latest encoded chunk (524288 bytes); it is changed and read only under a lock on itself,
    ''' together with mediaSize and mediaCnt.
    ''' </summary>
    ReadOnly mediaData(524287) As Byte
    Dim mediaSize As Integer
    ''' <summary>
    ''' Goes up by one for each accepted chunk; GetVideoData compares it with the caller's count to
    ''' tell whether anything new arrived.
    ''' </summary>
    Dim mediaCnt As UInteger = 0

    'Media
    Dim udpMediaSock As Socket
    Dim udpMediaEndp As IPEndPoint
    ''' <summary>
    ''' Loopback port picked in StartCallback; it goes into the ffmpeg arguments, and VideoCallback
    ''' sends to udpMediaEndp on this port.
    ''' </summary>
    Private Property UdpMediaPort As Integer = 0
    ''' <summary>
    ''' Declared WithEvents, so FFMPEGExited fires only while a process is assigned here; StopFFMPEG
    ''' clears the field before ending the process.
    ''' </summary>
    Dim WithEvents Ffmpeg As Process

    'Paths:
    Dim recordpath As String = String.Empty
    ''' <summary>
    ''' Second encoder output; set by SetConfig from the Endpoint setting and by SetStreamPath.
    ''' </summary>
    Dim streampath As String = String.Empty

    'Status:
    Friend Property DeviceID As Integer Implements IVideoDevice.DeviceID
    Friend Property DeviceName As String Implements IVideoDevice.DeviceName
    Friend Property FileTime As Integer Implements IVideoDevice.FileTime
    Friend Overridable ReadOnly Property CameraType As CameraType = CameraType.s2253 Implements IVideoDevice.CameraType
    Private ReadOnly Property CameraStatus As CameraStatus = CameraStatus.Inactive Implements IVideoDevice.CameraStatus
    Friend Property Format As VideoFormat = VideoFormat.MP4
    ''' <summary>
    ''' The underscore flags hold what the caller last asked for; the GetTargetStatus functions
    ''' return them, whatever the device actually did.
    ''' </summary>
    Dim _previewing As Boolean = False
    Dim _recording As Boolean = False
    Dim _localstreaming As Boolean = False
    Dim _onlinestreaming As Boolean = False
    Dim _audiopreviewing As Boolean = False
    Dim muteaudioonrec As Boolean = False
    ''' <summary>
    ''' recordingactive means file recording has really begun; devicerecordstarted means the device
    ''' record stream runs for any output, which includes streaming alone.
    ''' </summary>
    Dim recordingactive As Boolean = False
    Dim devicerecordstarted As Boolean = False
    ''' <summary>
    ''' Set by FFMPEGExited on a pool thread and by StartFFMPEG when the process cannot start;
    ''' GetInfo clears it and then stops online streaming.
    ''' </summary>
    Dim ffmpegended As Boolean = False
    ''' <summary>
    ''' Keeps StartCallback from registering the callback and picking a new port twice before
    ''' StopCallback runs.
    ''' </summary>
    Dim basestreamactive As Boolean = False
    ''' <summary>
    ''' True while error text is on screen, so repeated calls with the same error upload it only
    ''' once.
    ''' </summary>
    Dim erroract As Boolean = False

    ''' <summary>
    ''' The board and its AAC audio coding; the HD device class, built on this one, has its own.
    ''' </summary>
    Protected Overridable ReadOnly Property Board As Sensoray.BoardType = Sensoray.BoardType.S2253
    Protected Overridable ReadOnly Property AacMode As Sensoray.AudioMode = Sensoray.AudioMode.S2253Aac

#End Region 'Variables

#Region "Device Status"

    ''' <summary>
    ''' Asks the device itself instead of returning _previewing, so it shows what really runs; it
    ''' gives False before InitializeDevice has created s2253.
    ''' </summary>
    Friend Function GetCurrentStatus_Previewing() As Boolean Implements IVideoDevice.GetCurrentStatus_Previewing
        If s2253 Is Nothing Then Return False
        Dim previewing As Boolean
        s2253.GetPreviewStatus(previewing)
        Return previewing
    End Function

    ''' <summary>
    ''' Gives the internal recordingactive flag, which is set only once StartingSharedStreams has
    ''' begun file recording.
    ''' </summary>
    Friend Function GetCurrentStatus_Recording() As Boolean Implements IVideoDevice.GetCurrentStatus_Recording
        If s2253 Is Nothing Then Return False
        Return recordingactive
    End Function

    Friend Function GetCurrentStatus_LocalStreaming() As Boolean Implements IVideoDevice.GetCurrentStatus_LocalStreaming
        Return _localstreaming
    End Function

    Friend Function GetCurrentStatus_OnlineStreaming() As Boolean Implements IVideoDevice.GetCurrentStatus_OnlineStreaming
        Return _onlinestreaming
    End Function

    Friend Function GetCurrentStatus_AudioPreviewing() As Boolean Implements IVideoDevice.GetCurrentStatus_AudioPreviewing
        If s2253 Is Nothing Then Return False
        Dim audiorunning As Boolean
        s2253.GetAudioStatus(audiorunning)
        Return audiorunning
    End Function

    Friend Function GetTargetStatus_Previewing() As Boolean Implements IVideoDevice.GetTargetStatus_Previewing
        Return _previewing
    End Function

    Friend Function GetTargetStatus_Recording() As Boolean Implements IVideoDevice.GetTargetStatus_Recording
        Return _recording
    End Function

    Friend Function GetTargetStatus_LocalStreaming() As Boolean Implements IVideoDevice.GetTargetStatus_LocalStreaming
        Return _localstreaming
    End Function

    Friend Function GetTargetStatus_OnlineStreaming() As Boolean Implements IVideoDevice.GetTargetStatus_OnlineStreaming
        Return _onlinestreaming
    End Function

    Friend Function GetTargetStatus_AudioPreviewing() As Boolean Implements IVideoDevice.GetTargetStatus_AudioPreviewing
        Return _audiopreviewing
    End Function

#End Region 'Device Status

#Region "Device Capabilities"

    ''' <summary>
    ''' Fixed at 0 for this board; a derived class overrides it.
    ''' </summary>
    Friend Overridable Function GetFirmwareVersion() As Integer Implements IVideoDevice.GetFirmwareVersion
        Return 0
    End Function

    Friend ReadOnly Property SupportedColors As List(Of ColorParameters) Implements IVideoDevice.SupportedColors
        Get
            ' Builds a new list on each read, so a caller that changes it does not affect later
            ' reads.
            Return New List(Of ColorParameters) From {ColorParameters.Brightness, ColorParameters.Contrast, ColorParameters.Saturation, ColorParameters.Hue}
        End Get
    End Property

    Friend ReadOnly Property TxtOSDSupported As Boolean Implements IVideoDevice.TxtOSDSupported
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AdvancedTxtOSDs As Byte Implements IVideoDevice.AdvancedTxtOSDs
        Get
            Return 8
        End Get
    End Property

    Friend ReadOnly Property ImageOSDSupported As Boolean Implements IVideoDevice.ImageOSDSupported
        Get
            Return True
        End Get
    End Property

#End Region 'Device Capabilities

#Region "Opening/Closing"

    ''' <summary>
    ''' The handle is kept for SetRemoveMsg, and the window hook routes its messages to WndProc; the
    ''' callback delegates are made once here and registered with the device later.
    ''' </summary>
    Friend Sub New(ByVal handle As IntPtr)
        Wndhandle = handle
        'Hook up to the device window's WndProc to detect USB device events.
        HwndSource.FromHwnd(handle).AddHook(New HwndSourceHook(AddressOf WndProc))
        'Callbacks used by sensoray SDK:
        audioCB = AddressOf AudioCallback
        mediaCB = AddressOf VideoCallback
    End Sub

    Friend Sub InitializeDevice() Implements IVideoDevice.InitializeDevice
        ' A Lost or Inactive device gets a fresh s2253 object; an Active one is left alone.
        If _CameraStatus = CameraStatus.Active Then Exit Sub
        ' Reached only with status Inactive or Lost; CloseDevice returns at once for Inactive, so
        ' only a Lost device is torn down first.
        If s2253 IsNot Nothing Then
            CloseDevice()
            s2253 = Nothing
        End If
        s2253 = New Sensoray(Board, DeviceID)
        s2253.Open()
        s2253.SetClock(False)
        s2253.SetRemoveMsg(Wndhandle, WM_DEVICEEVENT)
        'Setup Audio:
        Dim err As Integer = s2253.StartAudio()
        ' This single code gets a message box; any other negative code leaves audio with no
        ' callback and no volume setting, and no message. Audio starts at volume -100, the same
        ' value StopAudioPreview uses.
        If err = -2147024864 Then
            MessageBox.Show("An SD encoder capture output is already used somewhere else, please correct the problem and click ""Reload Device"" when it is resolved to gain full access to its functionalities.")
        ElseIf err >= 0 Then
            s2253.RegisterAudioCallback(audioCB)
            s2253.SetAudioVolume(-100)
        End If
        'Setup Video:
        s2253.SetOutputMode(Sensoray.OutputMode.Passthru)
        s2253.SetOutputStandard(Sensoray.OutputStandard.Auto)
        s2253.SetH264Profile(Sensoray.H264Profile.High)
        s2253.SetH264Level(Sensoray.H264Level.L4_0)
        'Setup Audio:
        s2253.SetAudioInput(1)
        s2253.SetAudioMode(AacMode)
        s2253.SetAudioBitrate(Sensoray.AudioBitrate.B128)
        'Setup Overlays:
        ClearTextOverlays()
        ClearImageOverlays()

        ' Set last, so an exception in any earlier step leaves the status as it was and a later
        ' InitializeDevice tries again.
        _CameraStatus = CameraStatus.Active
    End Sub

    ''' <summary>
    ''' Needs an opened device, because the standard is read from it. The NTSC value set first is
    ''' replaced by the device's standard, and any standard other than NTSC becomes PAL.
    ''' </summary>
    Friend Overridable Function GetDefaultSettings() As Camera.UserSettings Implements IVideoDevice.GetDefaultSettings
        Dim usersettings As New Camera.UserSettings
        usersettings.Standard = VideoStandard.NTSC
        usersettings.Source = VideoSource.Auto
        usersettings.Deinterlace = True
        usersettings.Decoder = VideoDecoder.Default
        usersettings.Format = VideoFormat.MP4
        usersettings.Ratio = VideoRatio.R4_3
        usersettings.Preview = VideoPreview.SD
        usersettings.Quality = VideoQuality.High
        usersettings.Bitrate = 0
        usersettings.Renderer = VideoRenderer.EVR
        usersettings.Channel = CHANNEL
        Dim standard As Sensoray.VideoStandard
        'Get video standard
        s2253.GetVideoStandard(standard)
        If standard = Sensoray.VideoStandard.Ntsc Then usersettings.Standard = VideoStandard.NTSC Else usersettings.Standard = VideoStandard.PAL
        Return usersettings
    End Function

    ''' <summary>
    ''' Some outputs are forced whatever the input: Preview becomes SD, ch becomes CHANNELS,
    ''' audiovisualdata becomes True, and Renderer is replaced by VM_Renderer.
    ''' </summary>
    Friend Overridable Sub SetConfig(ByRef usersettings As Camera.UserSettings, ByRef br As Integer, ByRef ch As Byte, ByRef audiovisualdata As Boolean, Optional ByVal checkChanges As Boolean = False) Implements IVideoDevice.SetConfig
        ClearImageOverlays()
        'Set Static Properties:
        usersettings.Preview = VideoPreview.SD
        ch = CHANNELS
        audiovisualdata = True
        streampath = usersettings.Endpoint
        'Deinterlace:
        deinterlace = usersettings.Deinterlace
        If usersettings.Deinterlace Then s2253.SetInterlaceMode(Sensoray.InterlaceMode.Interpolate) Else s2253.SetInterlaceMode(Sensoray.InterlaceMode.Interlace)
        'Video Standard:
        Dim currentstandard As Integer, newstandard As Integer
        ' Read before the new standard is set, so the delay at the end happens only on a real
        ' change.
        s2253.GetVideoStandard(currentstandard)
        newstandard = If(usersettings.Standard = VideoStandard.NTSC, Sensoray.VideoStandard.Ntsc, Sensoray.VideoStandard.Pal)
        ' The GOP size follows the standard's frame rate: 30 for NTSC, 25 for PAL.
        s2253.SetGopSize(If(usersettings.Standard = VideoStandard.NTSC, 30, 25))
        s2253.SetVideoStandard(newstandard)
        ' Refreshes videowidth and videoheight, which overlay positions, image scaling and the
        ' snapshot buffer all depend on.
        s2253.GetRecordSize(videowidth, videoheight)
        'Renderer:
        usersettings.Renderer = VM_Renderer
        Select Case usersettings.Renderer
            Case VideoRenderer.VMR9
                s2253.SetRendererType(Sensoray.Renderer.Vmr9)
            Case VideoRenderer.VMR7
                s2253.SetRendererType(Sensoray.Renderer.Vmr7)
            Case Else
                s2253.SetRendererType(Sensoray.Renderer.Evr)
        End Select
        'Decoder:
        Select Case usersettings.Decoder
            Case VideoDecoder.DXVA2_Native
                s2253.SetDecoderType(Sensoray.Decoder.DXVA2Native)
            Case VideoDecoder.DXVA2_Copyback
                s2253.SetDecoderType(Sensoray.Decoder.DXVA2Copyback)
            Case VideoDecoder.Intel_QuickSync
                s2253.SetDecoderType(Sensoray.Decoder.IntelQuickSync)
            Case VideoDecoder.No_Acceleration
                s2253.SetDecoderType(Sensoray.Decoder.NoAcceleration)
            Case VideoDecoder.Broadcom_CrystalHD
                s2253.SetDecoderType(Sensoray.Decoder.Broadcom)
            Case Else
                s2253.SetDecoderType(Sensoray.Decoder.Microsoft)
        End Select
        'Format:
        Format = usersettings.Format
        'Bitrate:
        usersettings.Bitrate = Math.Min(Math.Max(100, usersettings.Bitrate), 20000)
        Select Case usersettings.Quality
            Case VideoQuality.Custom
                br = usersettings.Bitrate
            Case VideoQuality.VeryHigh
                br = 6000
            Case VideoQuality.High
                br = 4500
            Case VideoQuality.Medium
                br = 3000
            Case VideoQuality.Low
                br = 1500
        End Select
        s2253.SetBitrate(br)
        'Set delay (after changing video standard)
        If currentstandard = newstandard Then Exit Sub
        ' Waits five seconds only after an actual standard change; an unchanged standard returns
        ' just above.
        Threading.Thread.Sleep(5000)
    End Sub

    ''' <summary>
    ''' Also the place where an ended encoder is handled, so it must keep being polled while online
    ''' streaming runs.
    ''' </summary>
    Friend Overridable Sub GetInfo(ByRef inputtype As VideoInputTypes, ByRef res_prev As String, ByRef res_rec As String, ByRef validrecording As Boolean) Implements IVideoDevice.GetInfo
        Dim videolocked As Boolean
        ' An encoder that ended on its own or never started ends online streaming, here on the
        ' device thread.
        If ffmpegended Then
            ffmpegended = False
            StopStreamOnline()
        End If
        ' CVBS only when the lock query returns 0 and reports a lock; And evaluates both sides.
        If s2253.GetVideoLock(videolocked) = 0 And videolocked Then
            inputtype = VideoInputTypes.CVBS
        Else
            inputtype = VideoInputTypes.NoSignal
        End If
        'Preview:
        Dim width As Integer
        Dim height As Integer
        s2253.GetPreviewSize(width, height)
        res_prev = width.ToString & "x" & height.ToString
        'Record:
        s2253.GetRecordSize(videowidth, videoheight)
        res_rec = videowidth.ToString & "x" & videoheight.ToString
        ' validrecording is left as the caller passed it unless recording runs with a path set; it
        ' is then True only while the encoder process is alive.
        If Not GetCurrentStatus_Recording() OrElse String.IsNullOrWhiteSpace(recordpath) Then Exit Sub
        validrecording = Ffmpeg IsNot Nothing AndAlso Not Ffmpeg.HasExited
    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failing call does not skip the later ones; the encoder and
    ''' callback stop before the device streams.
    ''' </summary>
    Friend Sub CloseDevice() Implements IVideoDevice.CloseDevice
        If _CameraStatus = CameraStatus.Inactive Then Exit Sub
        Try : StopFFMPEG() : StopCallback() : Catch ex As Exception : End Try
        Try : s2253.StopRecord() : Catch ex As Exception : End Try
        Try : s2253.StopStream() : Catch ex As Exception : End Try
        Try : s2253.StopAudio() : Catch ex As Exception : End Try
        _previewing = False
        _recording = False
        _localstreaming = False
        _onlinestreaming = False
        _audiopreviewing = False
        recordingactive = False
        devicerecordstarted = False
        basestreamactive = False
        Try : s2253.Close() : Catch ex As Exception : End Try
        ' Only Active becomes Inactive; a Lost device stays Lost after closing, and
        ' InitializeDevice still accepts it because it is not Active.
        If _CameraStatus = CameraStatus.Active Then _CameraStatus = CameraStatus.Inactive
    End Sub

#End Region 'Opening/Closing

#Region "Advanced"

    Friend Sub RebootDevice() Implements IVideoDevice.RebootDevice
        If s2253 IsNot Nothing Then s2253.RebootEncoder()
    End Sub

    ''' <summary>
    ''' Places the unit in firmware-update mode; the SD board has none, so this gives False.
    ''' </summary>
    Friend Function FirmwareUpdate() As Boolean Implements IVideoDevice.FirmwareUpdate
        ' True only when a device object exists and FirmwareUpdateMode returns a non-negative
        ' value.
        Return s2253 IsNot Nothing AndAlso s2253.FirmwareUpdateMode() >= 0
    End Function

#End Region 'Advanced

#Region "Preview/Recording/Streaming"

    Friend Sub StartPreview() Implements IVideoDevice.StartPreview
        _previewing = True
        s2253.StartPreview()
    End Sub

    Friend Sub StopPreview() Implements IVideoDevice.StopPreview
        _previewing = False
        ' The device stream is shared with recording and streaming, so it is stopped only when
        ' none of them is wanted.
        If Not (_recording Or _localstreaming Or _onlinestreaming) Then s2253.StopStream()
    End Sub

    Friend Sub RedrawPreview(handle As IntPtr, rect As Drawing.Rectangle) Implements IVideoDevice.RedrawPreview
        s2253.RepaintPreview(handle)
        s2253.ResizePreview(rect)
    End Sub

    Friend Sub SetRecordPath(ByRef path As String) Implements IVideoDevice.SetRecordPath
        ' With path "D:\Rec\" and DeviceName "Cam1" in MP4 format this gives
        ' "D:\Rec\%Y-%m-%dT%Hh%Mm%Ss-Cam1.mp4". Format is read now, so SetConfig should come
        ' first.
        recordpath = path & "%Y-%m-%dT%Hh%Mm%Ss-" & DeviceName & If(Format = VideoFormat.MP4, ".mp4", ".ts")
    End Sub

    Friend Sub SetStreamPath(ByRef path As String) Implements IVideoDevice.SetStreamPath
        streampath = path
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub StartCallback()
        If basestreamactive Then Exit Sub
        s2253.RegisterCallback(mediaCB)
        ' Gets a free loopback port from the system, keeps its endpoint and number, then releases
        ' it so the encoder process can take it.
        Using udpclient As New UdpClient("127.0.0.1", 0)
            udpMediaEndp = udpclient.Client.LocalEndPoint
            UdpMediaPort = udpMediaEndp.Port
        End Using
        ' VideoCallback sends every chunk through this socket to udpMediaEndp.
        udpMediaSock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        basestreamactive = True
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub StopCallback()
        ' The socket is closed but the field keeps it, so a chunk arriving later fails inside
        ' VideoCallback's Try and is only stored, not sent.
        udpMediaSock?.Close()
        s2253.RegisterCallback(Nothing)
        basestreamactive = False
    End Sub

    ''' <summary>
    ''' forcerecord comes from StartRecord. The device record stream is (re)started for a forced
    ''' record, for recording not yet active, or for either stream. recordingactive is set only when
    ''' recording is wanted.
    ''' </summary>
    Private Sub StartingSharedStreams(forcerecord As Boolean)
        If forcerecord Or (_recording And Not recordingactive) Or _localstreaming Or _onlinestreaming Then
            If muteaudioonrec Then
                s2253.SetAudioMode(Sensoray.AudioMode.None)
            Else
                s2253.SetAudioMode(AacMode)
            End If
            ' The record is started with an empty file name; data reaches disk and network through
            ' the callback and the encoder.
            s2253.SetFileName("")
            s2253.StartRecord()
            devicerecordstarted = True
            If _recording Then recordingactive = True
        End If
        ' A running encoder is stopped so it can be restarted with the current output list. For
        ' example, online streaming alone followed by StartRecord restarts it with recordpath and
        ' streampath.
        If (recordingactive Or _onlinestreaming) AndAlso Ffmpeg IsNot Nothing AndAlso Not Ffmpeg.HasExited Then StopFFMPEG()
        ' Local streaming alone needs only the callback; the encoder starts only for file
        ' recording or online streaming.
        If recordingactive Or _localstreaming Or _onlinestreaming Then StartCallback()
        If recordingactive Or _onlinestreaming Then StartFFMPEG(recordingactive, _onlinestreaming, "")
    End Sub

    Private Sub StoppingSharedStreams()
        If Ffmpeg IsNot Nothing AndAlso Not Ffmpeg.HasExited Then StopFFMPEG()
        StopCallback()
        ' The device record stream is stopped when recording itself is no longer wanted, and when
        ' no output uses it any more. The encoder and callback are stopped on every call, and
        ' started again for the outputs still running.
        If recordingactive And Not _recording Then
            s2253.StopRecord()
            recordingactive = False
            devicerecordstarted = False
        End If
        If devicerecordstarted And Not (_recording Or _localstreaming Or _onlinestreaming) Then
            s2253.StopRecord()
            devicerecordstarted = False
        End If
        ' For example, StopRecord during online streaming stops the encoder, callback and device
        ' record, then restarts them for the stream alone.
        If _recording Or _localstreaming Or _onlinestreaming Then StartingSharedStreams(False)
    End Sub

    Friend Sub StartRecord(Optional muteaudio As Boolean = False) Implements IVideoDevice.StartRecord
        _recording = True
        muteaudioonrec = muteaudio
        ' Forced, so the device record starts even when a stream already keeps it running.
        StartingSharedStreams(True)
    End Sub

    Friend Sub StopRecord() Implements IVideoDevice.StopRecord
        _recording = False
        ' Cleared before StoppingSharedStreams, so GetInfo no longer reports a valid recording.
        recordpath = ""
        StoppingSharedStreams()
    End Sub

    Friend Sub StartStreamLocal() Implements IVideoDevice.StartStreamLocal
        _localstreaming = True
        StartingSharedStreams(False)
    End Sub

    Friend Sub StopStreamLocal() Implements IVideoDevice.StopStreamLocal
        _localstreaming = False
        StoppingSharedStreams()
    End Sub

    Friend Sub StartStreamOnline() Implements IVideoDevice.StartStreamOnline
        _onlinestreaming = True
        StartingSharedStreams(False)
    End Sub

    Friend Sub StopStreamOnline() Implements IVideoDevice.StopStreamOnline
        _onlinestreaming = False
        StoppingSharedStreams()
    End Sub

#End Region 'Preview/Recording/Streaming

#Region "Streaming Extra"

    ''' <summary>
    ''' Outputs go in the order recording, online stream, then local. FileTime is multiplied by 60
    ''' for the argument builder, so 15 becomes 900.
    ''' </summary>
    Private Sub StartFFMPEG(ByVal record As Boolean, ByVal stream As Boolean, Optional ByVal local As String = "")
        'Add output streams:
        Dim outputstreams As New List(Of String)
        If record Then outputstreams.Add(recordpath)
        If stream Then outputstreams.Add(streampath)
        If local IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(local) Then outputstreams.Add(local)
        'Start FFMPEG here:
        Dim started As Boolean = False
        Try
            Ffmpeg = New Process
            ' The executable folder depends on VM_IsAdmin: under Program Files when it is true,
            ' under the roaming application data folder otherwise.
            Ffmpeg.StartInfo.FileName = If(VM_IsAdmin, Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\JALVITRA", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Jalvitra") & "\AxDDM3\ffmpeg.exe"
            Ffmpeg.StartInfo.UseShellExecute = False
            ' Standard input is redirected so StopFFMPEG can send the quit key; standard error is
            ' read line by line to the console.
            Ffmpeg.StartInfo.RedirectStandardInput = True
            Ffmpeg.StartInfo.RedirectStandardError = True
            Ffmpeg.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            Ffmpeg.StartInfo.ErrorDialog = False
            Ffmpeg.StartInfo.Arguments = Utilities.SerializeFFMPEGArguments(UdpMediaPort, outputstreams, Format = VideoFormat.MP4, FileTime * 60, 0, 8000)
            Ffmpeg.StartInfo.CreateNoWindow = True
            Ffmpeg.EnableRaisingEvents = True
            AddHandler Ffmpeg.ErrorDataReceived, AddressOf FFMPEGErrorDataReceived
            Ffmpeg.Start()
            started = True
            Ffmpeg.BeginErrorReadLine()
            ' Looks up, through reflection, the type of the entry assembly's Application.Janitor
            ' field, makes a new instance and passes the process handle to its AddProcess.
            Dim janitortype As Type = Reflection.Assembly.GetEntryAssembly.GetType("AxDDM3.Application").GetField("Janitor").FieldType
            Dim janitor As Object = Activator.CreateInstance(janitortype)
            janitortype.GetMethod("AddProcess", New Type() {GetType(IntPtr)}).Invoke(janitor, New Object() {Ffmpeg.Handle})
        Catch ex As Exception
            ' A process that never started is dropped, so no one asks it whether it has exited, and
            ' counts as ended.
            If Not started Then
                Ffmpeg = Nothing
                ffmpegended = True
            End If
        End Try
    End Sub

    Private Sub StopFFMPEG()
        Try
            If Ffmpeg Is Nothing Then Exit Sub
            ' Detached first (WithEvents), so this planned exit is not taken for a failure.
            Dim stopping As Process = Ffmpeg
            Ffmpeg = Nothing
            With stopping.StandardInput
                ' "q" on standard input asks ffmpeg to finish its outputs and quit; if it has not
                ' exited within five seconds it is killed. Any exception is swallowed.
                .WriteLine("q")
                .Flush()
            End With
            If Not stopping.WaitForExit(5000) Then
                stopping.Kill()
            End If
            Ffmpeg = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each line goes to the console prefixed with the device name, so several devices can be told
    ''' apart.
    ''' </summary>
    Private Sub FFMPEGErrorDataReceived(sender As Object, e As DataReceivedEventArgs)
        If e Is Nothing OrElse e.Data Is Nothing Then Exit Sub
        Console.Write("[" & DeviceName & "]")
        Console.WriteLine(e.Data)
    End Sub

    ''' <summary>
    ''' This runs on a pool thread whenever the encoder process exits while it is still assigned to
    ''' Ffmpeg (not when StopFFMPEG ends it). GetInfo then ends online streaming on the device thread.
    ''' </summary>
    Private Sub FFMPEGExited(sender As Object, e As EventArgs) Handles Ffmpeg.Exited
        ffmpegended = True
    End Sub

#End Region 'Streaming Extra

#Region "Snapshot"

    Friend Function TakeSnapshot(ByRef path As String) As BitmapImage Implements IVideoDevice.TakeSnapshot
        Dim size As Size = SnapshotSize()
        ' Four bytes per pixel, so 704x576 needs 1,622,016 bytes.
        Dim bufferSize As Integer = size.Width * size.Height * 4
        Dim snapshot As Byte()
        ReDim snapshot(bufferSize - 1)
        Dim currentsize As Integer = 0
        Dim error_ As Integer = s2253.TakeSnapshot(snapshot, currentsize)
        ' Any nonzero result gives Nothing, and no file is written.
        If error_ = 0 Then
            'Save snapshot:
            Using bmp As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
                Dim bmpdata As BitmapData = bmp.LockBits(New Drawing.Rectangle(New Point(0, 0), bmp.Size), ImageLockMode.WriteOnly, bmp.PixelFormat)
                Marshal.Copy(snapshot, 0, bmpdata.Scan0, bufferSize)
                bmp.UnlockBits(bmpdata)
                ' Rotate180FlipX amounts to a vertical flip, so the first row of the buffer ends
                ' up at the bottom of the saved JPEG.
                bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
                bmp.Save(path, ImageFormat.Jpeg)
            End Using
            'Fill in corresponding the image box image source.
            Dim bmpi As New BitmapImage()
            ' OnLoad reads the whole image during EndInit, so the file can be closed when Using
            ' ends.
            Using fs As New FileStream(path, FileMode.Open)
                bmpi.BeginInit()
                bmpi.CacheOption = BitmapCacheOption.OnLoad
                bmpi.StreamSource = fs
                bmpi.EndInit()
                bmpi.Freeze() 'Make it threadsafe.
            End Using
            Return bmpi
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The size of the renderer's image: here the video size.
    ''' </summary>
    Protected Overridable Function SnapshotSize() As Size
        Return New Size(videowidth, videoheight)
    End Function

#End Region 'Snapshot

#Region "Color"

    ''' <summary>
    ''' Values from 0 to 100 are scaled to 0..255, so 50 gives CInt(127.5) = 128. The current device
    ''' value is read first so an unchanged value is not written again.
    ''' </summary>
    Friend Sub ApplyColor(ByVal clr As ColorParameter) Implements IVideoDevice.ApplyColor
        If clr Is Nothing Then Exit Sub
        Dim curbrightness, curcontrast, cursaturation As Integer
        Select Case clr.Type
            Case ColorParameters.Brightness
                Dim bv As Integer = CInt(clr.Value * 255 / 100)
                s2253.GetBrightness(curbrightness)
                If curbrightness = bv Then Exit Sub
                s2253.SetBrightness(bv)
            Case ColorParameters.Contrast
                Dim cv As Integer = CInt(clr.Value * 255 / 100)
                s2253.GetContrast(curcontrast)
                If curcontrast = cv Then Exit Sub
                s2253.SetContrast(cv)
            Case ColorParameters.Saturation
                Dim sv As Integer = CInt(clr.Value * 255 / 100)
                s2253.GetSaturation(cursaturation)
                If cursaturation = sv Then Exit Sub
                s2253.SetSaturation(sv)
            Case ColorParameters.Hue
                ' Hue uses -127..127 instead: 0 gives -127, 50 gives 0, 100 gives 127.
                Dim hv As Integer = CInt(clr.Value * 254 / 100 - 127)
                Dim curhue As Integer
                s2253.GetHue(curhue)
                If curhue = hv Then Exit Sub
                s2253.SetHue(hv)
        End Select
    End Sub

    Friend Sub ApplyBlackAndWhite() Implements IVideoDevice.ApplyBlackAndWhite
        Dim saturation As Integer
        s2253.GetSaturation(saturation)
        ' Writes 0 only when saturation is not already 0; ApplyColor with Saturation restores
        ' color.
        If saturation = 0 Then Exit Sub
        s2253.SetSaturation(0)
    End Sub

#End Region 'Color

#Region "Overlay"

    Friend Sub ApplyTextOverlay(ByVal overlays As Overlays, Optional ByVal errormsg As String = "") Implements IVideoDevice.ApplyTextOverlay
        ' An error message replaces every text overlay, with CRLF turned into the "^n" line break
        ' used below, and stays until a call without an error clears erroract.
        If errormsg <> "" Then
            If Not erroract Then
                ClearTextOverlays()
                UploadDefaultOSD(errormsg.Replace(vbCrLf, "^n"), True, True)
                erroract = True
            End If
            Exit Sub
        Else
            erroract = False
            If overlays Is Nothing Then Exit Sub
            'Advanced Technical Summary:
            If overlays.AdvancedTxtOSD IsNot Nothing Then
                ' When enabled, the basic text is blanked and the advanced items take over; when
                ' disabled, the advanced items are hidden and basic text follows.
                If overlays.AdvancedTxtOSDEnabled Then
                    UploadDefaultOSD(String.Empty, False)
                    UploadAdvancedOSD(overlays.AdvancedTxtOSD, True)
                    Exit Sub
                Else
                    UploadAdvancedOSD(overlays.AdvancedTxtOSD, False)
                End If
            End If
            'Basic Text Overlay:
            Dim basictext As String = ""
            If overlays.TxtOSD IsNot Nothing Then
                ' The date uses InvariantCulture, so the overlay does not change with the system
                ' locale.
                If overlays.TxtOSD.DateTextEnabled Then basictext &= Now.ToString(VM_DateFormat & " " & VM_TimeFormat, CultureInfo.InvariantCulture) & "^n"
                If overlays.TxtOSD.CompanyTextEnabled Then basictext &= overlays.TxtOSD.CompanyText & "^n"
                If overlays.TxtOSD.DiverTextEnabled Then basictext &= overlays.TxtOSD.DiverText & "^n"
                'Sensors:
                If overlays.TxtOSD.Sensor1ValEnabled And overlays.TxtOSD.Sensor2ValEnabled Then
                    basictext = basictext & overlays.TxtOSD.Sensor1Val & ", " & overlays.TxtOSD.Sensor2Val & "^n"
                ElseIf Not overlays.TxtOSD.Sensor1ValEnabled And overlays.TxtOSD.Sensor2ValEnabled Then
                    basictext = basictext & overlays.TxtOSD.Sensor2Val & "^n"
                ElseIf overlays.TxtOSD.Sensor1ValEnabled And Not overlays.TxtOSD.Sensor2ValEnabled Then
                    basictext = basictext & overlays.TxtOSD.Sensor1Val & "^n"
                End If
                'Gas:
                If overlays.TxtOSD.GasValEnabled Then basictext &= overlays.TxtOSD.GasVal & "^n"
                'Modbus:
                If overlays.TxtOSD.ModbusValEnabled Then basictext &= overlays.TxtOSD.ModbusVal & "^n"
                'Epoxy:
                If overlays.TxtOSD.PositionTextEnabled Then basictext &= overlays.TxtOSD.PositionText & "^n"
                If overlays.TxtOSD.ThicknessValEnabled Then basictext &= overlays.TxtOSD.ThicknessVal & "^n"
                'Custom:
                basictext &= overlays.TxtOSD.CustomText
            End If
            UploadDefaultOSD(basictext, True)
        End If
    End Sub

    Private Sub UploadDefaultOSD(ByVal text As String, ByVal display As Boolean, Optional ByVal errormsg As Boolean = False)
        ' The larger font is used while deinterlacing. Error text sits at (100, 200), normal text
        ' at (15, 10).
        s2253.OverlayText(text, If(deinterlace, Sensoray.OverlayMode.Font16x16, Sensoray.OverlayMode.Font8x14) Or Sensoray.OverlayMode.BackTransparent, If(errormsg, 100, 15), If(errormsg, 200, 10), &H3)
    End Sub

    ''' <summary>
    ''' Each item's overlay command slot is its position in the collection, so item 0 uses slot 0.
    ''' ClearTextOverlays blanks slots 0 to 11.
    ''' </summary>
    Private Sub UploadAdvancedOSD(ByVal AdvancedTxtOSD As ObjectModel.ReadOnlyCollection(Of Overlays.AdvancedTxt), ByVal showAT As Boolean)
        Dim command As Integer = 0
        For Each osdobj As Overlays.AdvancedTxt In AdvancedTxtOSD
            If Not showAT Then
                If osdobj.Modified Then
                    Dim dummy(0) As Byte
                    ' A hidden item that was modified gets its slot replaced by a one-byte buffer,
                    ' and is then marked unmodified.
                    s2253.OverlayData(dummy, dummy.Length, 0, 0, 8, &H3, command)
                    osdobj.ChangeStatus(False)
                End If
            Else
                Dim txt As String = ""
                If osdobj.Type = VideoOSDType.OSD_Date Then
                    txt = Now.ToString(VM_DateFormat & " " & VM_TimeFormat, CultureInfo.InvariantCulture)
                ElseIf osdobj.Type = VideoOSDType.OSD_Clear Then
                    txt = " "
                Else
                    txt = osdobj.Prepend & osdobj.Text
                End If
                ' Date items are uploaded on every call so the clock stays current; other items
                ' only when modified.
                If osdobj.Modified OrElse osdobj.Type = VideoOSDType.OSD_Date Then
                    'Font style is similar to Bit-Mask (bit = 1 means display)
                    Dim Style As Integer = 0
                    ' Style bits: bold 1, italic 2, underline 4, outline 8; bold with underline
                    ' gives 5.
                    Style = Style Or If(osdobj.Bold = True, 1, 0) Or If(osdobj.Italic = True, 2, 0) Or If(osdobj.Underline = True, 4, 0) Or If(osdobj.Outline = 0, 0, 8)
                    ' Opacity 0..100 maps to 0..8, so 50 gives 4.
                    Dim oAlpha As Integer = CInt((osdobj.Opacity) * 8 / 100)
                    'Font Problem. We don't know how long the text will turn out or which font will the camera use.
                    'Therefore we calculated it already. Firstly measure the string.
                    Dim stringsize As New Size
                    ' Measured at 0.75 times Fontsize, while the overlay itself is produced at the
                    ' full Fontsize.
                    stringsize = Utilities.MeasureString(txt, "Tahoma", 0.75F * osdobj.Fontsize, osdobj.Bold, osdobj.Italic, osdobj.Underline).ToSize()
                    'Then from this size, derive XOffset and YOffset
                    'Reminder: Position is: TopLeft = 0, TopRight = 1, BottomLeft = 2, BottomRight = 3
                    Dim xoff As Integer = CInt(If((osdobj.Position And 1) <> 0, 100 - osdobj.XOffset, osdobj.XOffset) * (videowidth - stringsize.Width) / 100)
                    Dim yoff As Integer = CInt(If((osdobj.Position And 2) <> 0, 100 - osdobj.YOffset, osdobj.YOffset) * (videoheight - stringsize.Height) / 100)
                    Dim adv As Byte() = Utilities.ProduceStringOverlay(txt, "Tahoma", osdobj.Fontsize, Style, oAlpha, False)
                    s2253.OverlayData(adv, adv.Length, xoff, yoff, oAlpha, 3, command)
                    s2253.OverlayShow(1, 3, command)
                    osdobj.ChangeStatus(False)
                End If
            End If
            command += 1
        Next
    End Sub

    Private Sub ClearTextOverlays()
        ' The basic text is cleared for the last arguments 0 to 3, then the 12 advanced slots are
        ' blanked on streams 0 to 3.
        s2253.OverlayText(" ", Sensoray.OverlayMode.Disabled, 0, 0, 0)
        s2253.OverlayText(" ", Sensoray.OverlayMode.Disabled, 0, 0, 1)
        s2253.OverlayText(" ", Sensoray.OverlayMode.Disabled, 0, 0, 2)
        s2253.OverlayText(" ", Sensoray.OverlayMode.Disabled, 0, 0, 3)
        Dim stream As Integer
        Dim blank As Byte() = Utilities.ProduceStringOverlay(" ", "Tahoma", 15, 0, 0, False)
        For commandadvancedtech = 0 To 11
            For stream = 0 To 3
                s2253.OverlayData(blank, blank.Length, 0, 0, 0, stream, commandadvancedtech)
            Next
        Next
    End Sub

    Public Sub ApplyImageOverlay(ByVal imageosd As Overlays.Image) Implements IVideoDevice.ApplyImageOverlay
        'If disabled
        If imageosd Is Nothing OrElse Not imageosd.Enabled Then
            ClearImageOverlays()
            Exit Sub
        End If
        'Load Image
        Dim sc As Double = imageosd.Scale * 0.9 / 100 + 0.1
        Dim imgbuffer As Byte() = Utilities.LoadAndScalePNG(imageosd.Path, CInt(videowidth / 4), CInt(videoheight / 4), sc, False)
        If imgbuffer Is Nothing OrElse imgbuffer.Length < 2 Then
            ClearImageOverlays()
            Exit Sub
        End If
        'get dimension
        Dim imgw As Integer = BitConverter.ToInt32(imgbuffer, 18)
        Dim imgh As Integer = BitConverter.ToInt32(imgbuffer, 22)
        Dim xoff As Integer = CInt(If((imageosd.Position And 1) <> 0, 100 - imageosd.XOffset, imageosd.XOffset) * (videowidth - imgw) / 100)
        Dim yoff As Integer = CInt(If((imageosd.Position And 2) <> 0, 100 - imageosd.YOffset, imageosd.YOffset) * (videoheight - imgh) / 100)
        ' The image goes into slot 15 on streams 0 to 2, with opacity scaled to 0..8 as for text.
        s2253.OverlayData(imgbuffer, imgbuffer.Length, xoff, yoff, CInt((imageosd.Opacity * 8) / 100), 0, 15)
        s2253.OverlayData(imgbuffer, imgbuffer.Length, xoff, yoff, CInt((imageosd.Opacity * 8) / 100), 1, 15)
        s2253.OverlayData(imgbuffer, imgbuffer.Length, xoff, yoff, CInt((imageosd.Opacity * 8) / 100), 2, 15)
    End Sub

    Private Sub ClearImageOverlays()
        Dim blank As Byte() = Utilities.ProduceStringOverlay(" ", "Tahoma", 15, 0, 0, False)
        For ic = 12 To 15
            s2253.OverlayData(blank, blank.Length, 0, 0, 0, 0, ic)
            s2253.OverlayData(blank, blank.Length, 0, 0, 0, 1, ic)
            s2253.OverlayData(blank, blank.Length, 0, 0, 0, 2, ic)
        Next
    End Sub

#End Region 'Overlay

#Region "Audio"

    Private Function AudioCallback(ByVal frame() As Byte, ByVal size As Integer) As Integer
        ' Larger frames are refused with -1 and the previous frame stays in audioData.
        If size > 8191 Then Return -1
        audioSize = size
        Buffer.BlockCopy(frame, 0, audioData, 0, size)
        Return 0 '0 = ok
    End Function

    Private Function VideoCallback(ByVal frame() As Byte, ByVal size As Integer) As Integer
        ' Refuses chunks larger than the buffer and keeps the previous one.
        If size > 524287 Then Return -1
        ' The frame, its size and its count change together, so a reader never sees them mixed.
        SyncLock mediaData
            mediaSize = size
            Buffer.BlockCopy(frame, 0, mediaData, 0, size)
            mediaCnt += 1
        End SyncLock
        ' StartCallback registers this callback before creating the socket, so a chunk arriving in
        ' between is only stored.
        If udpMediaSock Is Nothing Then Return 0
        Dim sent As Integer = 0
        Try
            While sent < size
                ' Sent in datagrams of at most 1316 bytes; a 5000-byte chunk goes as 1316, 1316,
                ' 1316 and 1052. Send errors are swallowed.
                Dim count As Integer = Math.Min(size - sent, 1316)
                udpMediaSock.SendTo(mediaData, sent, count, SocketFlags.None, udpMediaEndp)
                sent += count
            End While
        Catch ex As Exception
        End Try
        Return 0
    End Function

    Friend Function GetAudioGain() As Byte Implements IVideoDevice.GetAudioGain
        Dim agc As Boolean : Dim gain As Integer
        s2253.GetAudioGain(agc, gain)
        ' Device gain 0..127 is shown as 0..100; 127 gives 100.
        Return CByte(gain * 100 / 127)
    End Function

    Friend Sub SetAudioGain(ByVal value As Byte) Implements IVideoDevice.SetAudioGain
        ' The inverse mapping with automatic gain turned off: 50 gives CInt(63.5) = 64, which
        ' reads back as 50.
        Dim avalue As Integer = CInt(value * 127 / 100)
        s2253.SetAudioGain(False, avalue)
    End Sub

    Friend Sub GetAudioVisualData(ByRef bytesPerPoint As Byte, ByRef data() As Byte, ByRef size As Integer) Implements IVideoDevice.GetAudioVisualData
        ' Two bytes per sample point; size is the length of the last accepted frame.
        bytesPerPoint = 2
        size = audioSize
        data = audioData
    End Sub

#End Region 'Audio

#Region "Video"

    ''' <summary>
    ''' count is both input and output. If it already equals mediaCnt, size is set to 1 and nothing
    ''' is copied; otherwise the chunk is copied and count is updated. frame must hold up to 524287
    ''' bytes.
    ''' </summary>
    Friend Sub GetVideoData(ByRef count As UInteger, ByRef frame() As Byte, ByRef size As Integer) Implements IVideoDevice.GetVideoData
        SyncLock mediaData
            If count = mediaCnt Then
                size = 1
                Exit Sub
            End If
            Buffer.BlockCopy(mediaData, 0, frame, 0, mediaSize)
            size = mediaSize
            count = mediaCnt
        End SyncLock
    End Sub

#End Region 'Video

#Region "Audio Preview"

    Friend Sub StartAudioPreview() Implements IVideoDevice.StartAudioPreview
        _audiopreviewing = True
        ' Preview turns the volume up to 0; StopAudioPreview sets it back to -100, the value set
        ' when the device opens.
        s2253.SetAudioVolume(0)
    End Sub

    Friend Sub StopAudioPreview() Implements IVideoDevice.StopAudioPreview
        _audiopreviewing = False
        s2253.SetAudioVolume(-100)
    End Sub

#End Region 'Audio Preview

#Region "Event Handlers"

    ''' <summary>
    ''' Acts only while Active. A nonzero DeviceRemoval result, or an exception, marks the device
    ''' Lost and the message handled; a zero result keeps it Active.
    ''' </summary>
    Private Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Select Case msg
            Case WM_DEVICEEVENT
                If _CameraStatus = CameraStatus.Active Then
                    Dim error_ As Integer
                    Try
                        error_ = s2253.DeviceRemoval()
                    Catch ex As Exception
                        error_ = -1
                    End Try
                    If error_ Then
                        _CameraStatus = CameraStatus.Lost
                        handled = True
                    End If
                End If
        End Select
        Return IntPtr.Zero
    End Function

#End Region 'Event Handlers

End Class
