' Brings a camera up in two stages and applies configurations. CreateDeviceAsync must run first:
' it creates the cancellation source and myTs, starts the scheduler, picks the device
' implementation, and builds the color parameter list and Overlays from what the device supports.
' InitalizeAsync then initializes the hardware, takes settings from the device defaults or an XML
' node, pushes the colors and calls SetConfigurationAsync. SetConfigurationAsync stops every
' stream, recording or audio preview whose target state is on, remembers each in its restartneeded
' flag, applies the new settings, reapplies overlays and gain, and finally starts the preview.
#Region " IMPORTS "

Imports System.Drawing
Imports System.Threading
Imports System.Xml

#End Region

Partial Public Class Camera

#Region " SUB: INITIALIZE "

    'NOTE: initialize only from Videolibrary.Manager!!
    Friend Async Function CreateDeviceAsync(ByVal handle As IntPtr, ByVal devIndex As Integer, ByVal defaultnameprefix As String, ByVal serial As String) As Task

        'start schedular
        cts = New CancellationTokenSource
        ' The scheduler is created and started before the first Schedule call below; the async
        ' methods of the class rely on myTs being set.
        myTs = New SingleThreadTaskScheduler(cts.Token)
        myTs.Start()

        'inititalize myself
        _devicename = defaultnameprefix & (devIndex + 1).ToString
        ' The base name is the prefix plus the one-based index, e.g. prefix "SD" and devIndex 0
        ' give "SD1". AutoIncrementName then appends "_1", "_2" and so on if another camera
        ' already uses that name.
        _devicename = AutoIncrementName(Me.DeviceName)
        ' Default file time of 30, pushed to the device below together with the name and index.
        _filetime = 30
        _SerialNumber = serial

        'INITIALIZE VHC
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               ' Prefix "SD" selects VD_Sensoray2253 and "HD"
                                               ' selects VD_Sensoray2263; any other prefix leaves
                                               ' _VHC unset.
                                               If defaultnameprefix = "SD" Then
                                                   _VHC = New VD_Sensoray2253(handle)
                                               ElseIf defaultnameprefix = "HD" Then
                                                   _VHC = New VD_Sensoray2263(handle)
                                               End If
                                               VHC.DeviceID = devIndex
                                               VHC.DeviceName = _devicename
                                               VHC.FileTime = _filetime
                                           Catch ex As Exception
                                               ' Unlike the other scheduled actions in the class,
                                               ' this one rethrows, so a failure to create or
                                               ' configure the device is not swallowed inside the
                                               ' action.
                                               Throw
                                           End Try
                                       End Sub))

        'create colorparameters collections
        For Each clp As ColorParameters In VHC.SupportedColors
            _colorparameters.Add(New ColorParameter(clp))
        Next

        'extract overlays
        _Overlays = New Overlays(VHC.TxtOSDSupported, VHC.ImageOSDSupported, VHC.AdvancedTxtOSDs)

        'preview zoom	
        _PreviewZoom = New Zoom(20, 10)
    End Function

#End Region

#Region " SUB: INITIALIZE "

    '*****************************************************************
    '* CAMERA INITIALIZE
    '* -only called from manager! (=not within this class)
    '* maybe load settings
    '* apply settings
    '*****************************************************************
    'NOTE: initialize only from Videolibrary.Manager!!
    Friend Async Function InitalizeAsync(ByVal loadnewsettings As Boolean, Optional ByVal node As XmlNode = Nothing) As Task
        ' loadnewsettings True with no node takes the device defaults and resets AudioGain to 30.
        ' In every other case the node is loaded, and because LoadFromXmlNode exits on Nothing,
        ' False with no node keeps the current settings. Afterwards every color parameter is
        ' pushed, and the settings go through SetConfigurationAsync, which also starts the
        ' preview.
        If deviceclosed Then Exit Function
        'INITIALIZE DEVICE
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.InitializeDevice()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        '----------------------------------------------------------------------------------
        'LOAD
        '----------------------------------------------------------------------------------
        If loadnewsettings AndAlso node Is Nothing Then
            'get defaultsettings
            Await myTs.Schedule(New Action(Sub()
                                               ' settings_data is written under the same lock that
                                               ' Settings and CreateXmlNode use to read it.
                                               SyncLock lockobject_settings
                                                   Try
                                                       settings_data = VHC.GetDefaultSettings
                                                   Catch ex As Exception
                                                   End Try
                                               End SyncLock
                                           End Sub))
            _AudioGain = 30
        Else
            LoadFromXmlNode(node)
        End If
        ' An image overlay loaded as enabled is switched off here, before SetConfigurationAsync
        ' sends the overlays to the device.
        If Overlays.ImageOSD IsNot Nothing Then Overlays.ImageOSD.Enabled = False
        '----------------------------------------------------------------------------------
        'APPLY SETTINGS
        '----------------------------------------------------------------------------------
        'apply settings
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               ' All colors go in one action; the first ApplyColor
                                               ' that throws skips the remaining parameters.
                                               For Each clp As ColorParameter In _colorparameters
                                                   VHC.ApplyColor(clp)
                                               Next
                                           Catch ex As Exception
                                           End Try
                                       End Sub))

        'SET CONFIGURATION
        Await SetConfigurationAsync(settings_data)

        'update status
        _Status = VHC.CameraStatus()
        NotifyPropertyChanged("Status")
    End Function

#End Region

#Region " SUB: SET VHC INDEX "

    ''' <summary>
    ''' Only changes the index the device object uses; name, settings and run states are untouched.
    ''' </summary>
    Friend Async Function SetVHCindexAsync(ByVal devIndex As Integer) As Task
        If deviceclosed Then Exit Function
        'INITIALIZE VHC
        Await myTs.Schedule(New Action(Sub()
                                           VHC.DeviceID = devIndex
                                       End Sub))
    End Function

#End Region

#Region " SUB: SET CONFIGURATION "

    '*****************************************************************
    '* SET CONFIGURATION
    '*****************************************************************
    Public Async Function SetConfigurationAsync(ByVal newsettings As UserSettings, Optional ByVal checkChanges As Boolean = False) As Task
        ' Four functions are checked in turn: online streaming, local streaming, recording and
        ' audio preview. For each whose device target state is on, the matching Stop method runs
        ' first, and only then is its restartneeded flag set, because every Stop method clears
        ' that flag. The backing flag is then forced False. This method does not restart any of
        ' the four itself; it leaves the flags set.
        If deviceclosed Then Exit Function

        '----------------------------------------------------------------------------------
        'SET
        '----------------------------------------------------------------------------------
        'Set Settings
        Dim restartneeded As Boolean

        ' Filled ByRef by VHC.SetConfig and then copied into Bitrate, Channels and
        ' AudioVisualizerDataEnabled; they stay 0 or False if SetConfig throws.
        Dim newbitrate As Integer
        Dim newchannels As Byte
        Dim newaudiovisualizerdataenabled As Boolean

        'online streaming
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               restartneeded = VHC.GetTargetStatus_OnlineStreaming()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        If restartneeded Then
            Await StopOnlineStreamAsync()
            ' Set after the awaited stop, which would otherwise reset it to False.
            restartneeded_videoonlinestreaming = True
            _OnlineStreaming = False
            NotifyPropertyChanged("OnlineStreaming")
        End If

        'local streaming
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               restartneeded = VHC.GetTargetStatus_LocalStreaming()
                                           Catch ex As Exception
                                               restartneeded = False
                                           End Try
                                       End Sub))
        If restartneeded Then
            Await StopLocalStreamAsync()
            restartneeded_videolocalstreaming = True
            _Streaming = False
            NotifyPropertyChanged("Streaming")
        End If

        'recording
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               restartneeded = VHC.GetTargetStatus_Recording()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        If restartneeded Then
            Await StopRecordAsync()
            restartneeded_videorecord = True
            _Recording = False
            NotifyPropertyChanged("Recording")
        End If

        'audio preview
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               restartneeded = VHC.GetTargetStatus_AudioPreviewing()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        If restartneeded Then
            Await StopAudioPreviewAsync()
            restartneeded_audiopreview = True
            _AudioPreviewOn = False
            NotifyPropertyChanged("AudioPreviewOn")
        End If

        Await myTs.Schedule(New Action(Sub()
                                           'SET CONFIG
                                           SyncLock lockobject_settings
                                               Try
                                                   settings_data = newsettings
                                                   VHC.SetConfig(settings_data, newbitrate, newchannels, newaudiovisualizerdataenabled, checkChanges)
                                               Catch ex As Exception
                                               End Try
                                           End SyncLock
                                       End Sub))

        _Bitrate = newbitrate
        _Channels = newchannels
        _AudioVisualizerDataEnabled = newaudiovisualizerdataenabled

        NotifyPropertyChanged("Settings")
        NotifyPropertyChanged("Bitrate")
        NotifyPropertyChanged("Channels")
        NotifyPropertyChanged("AudioVisualizerDataEnabled")

        'APPLY DISPLAY
        Await myTs.Schedule(New Action(Sub()
                                           ' Overlays and gain are re-sent after every
                                           ' configuration change, each in its own Try so that one
                                           ' failure does not skip the rest.
                                           Try
                                               VHC.ApplyTextOverlay(Me.Overlays, "")
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               VHC.ApplyImageOverlay(Me.Overlays.ImageOSD)
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               VHC.SetAudioGain(AudioGain)
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        ' Preview starts last, once configuration, overlays and gain are in place; its read-back
        ' sets Previewing.
        Await StartPreviewAsync()

    End Function

#End Region

End Class
