''' <summary>
''' Members with ByRef parameters may write values back into the caller's variables. The Get* subs
''' return their results only through those arguments.
''' </summary>
Friend Interface IVideoDevice
    ''' <summary>
    ''' DeviceID, DeviceName and FileTime are the only settable properties here, and every other
    ''' property is read-only.
    ''' </summary>
    Property DeviceID As Integer
    Property DeviceName As String
    Property FileTime As Integer
    ReadOnly Property CameraType As CameraType
    ReadOnly Property SupportedColors As List(Of ColorParameters)
    ReadOnly Property TxtOSDSupported As Boolean
    ReadOnly Property ImageOSDSupported As Boolean
    ReadOnly Property AdvancedTxtOSDs As Byte
    ReadOnly Property CameraStatus() As CameraStatus
    ''' <summary>
    ''' The GetCurrentStatus_* and GetTargetStatus_* functions come in matching pairs over the same
    ''' five activities, so a caller can compare the current and the target state of each one.
    ''' </summary>
    Function GetCurrentStatus_Previewing() As Boolean
    Function GetCurrentStatus_Recording() As Boolean
    Function GetCurrentStatus_LocalStreaming() As Boolean
    Function GetCurrentStatus_OnlineStreaming() As Boolean
    Function GetCurrentStatus_AudioPreviewing() As Boolean
    Function GetTargetStatus_Previewing() As Boolean
    Function GetTargetStatus_Recording() As Boolean
    Function GetTargetStatus_LocalStreaming() As Boolean
    Function GetTargetStatus_OnlineStreaming() As Boolean
    Function GetTargetStatus_AudioPreviewing() As Boolean
    Function GetFirmwareVersion() As Integer
    Sub InitializeDevice()
    ''' <summary>
    ''' The result has the same Camera.UserSettings type that SetConfig takes by reference.
    ''' </summary>
    Function GetDefaultSettings() As Camera.UserSettings
    ''' <summary>
    ''' checkChanges is optional and False when omitted.
    ''' </summary>
    Sub SetConfig(ByRef usersettings As Camera.UserSettings, ByRef bitrate As Integer, ByRef channels As Byte, ByRef audiovisualdata As Boolean, Optional ByVal checkChanges As Boolean = False)
    Sub GetInfo(ByRef inputtype As VideoInputTypes, ByRef res_prev As String, ByRef res_rec As String, ByRef validrecording As Boolean)
    Sub CloseDevice()
    Sub RebootDevice()
    Function FirmwareUpdate() As Boolean
    ''' <summary>
    ''' Start and Stop members come in pairs for preview, record, local stream, online stream and
    ''' audio preview, which are the five activities the status functions report.
    ''' </summary>
    Sub StartPreview()
    Sub RedrawPreview(ByVal containerhandle As IntPtr, ByVal rect As Drawing.Rectangle)
    Sub StopPreview()
    Sub SetRecordPath(ByRef path As String)
    Sub SetStreamPath(ByRef path As String)
    ''' <summary>
    ''' muteaudio is optional and False when omitted.
    ''' </summary>
    Sub StartRecord(Optional ByVal muteaudio As Boolean = False)
    Sub StopRecord()
    Sub StartStreamLocal()
    Sub StopStreamLocal()
    Sub StartStreamOnline()
    Sub StopStreamOnline()
    Function TakeSnapshot(ByRef path As String) As Windows.Media.Imaging.BitmapImage
    Sub ApplyColor(ByVal clr As ColorParameter)
    Sub ApplyBlackAndWhite()
    ''' <summary>
    ''' errormsg is optional and an empty string when omitted.
    ''' </summary>
    Sub ApplyTextOverlay(ByVal overlays As Overlays, Optional ByVal errormsg As String = "")
    Sub ApplyImageOverlay(ByVal imageosd As Overlays.Image)
    ''' <summary>
    ''' The gain is a Byte, so both getter and setter are limited by type to 0 through 255.
    ''' </summary>
    Function GetAudioGain() As Byte
    Sub SetAudioGain(ByVal value As Byte)
    ''' <summary>
    ''' Results come back through the ByRef arguments. size is a separate output from the array.
    ''' </summary>
    Sub GetAudioVisualData(ByRef bytesPerPoint As Byte, ByRef data() As Byte, ByRef size As Integer)
    Sub GetVideoData(ByRef count As UInteger, ByRef frame() As Byte, ByRef size As Integer)
    Sub StartAudioPreview()
    Sub StopAudioPreview()
End Interface
