' Implements the camera's runtime commands: reboot, close, video preview, recording, local and
' online streaming, snapshots, color, overlays and audio. Most methods follow one pattern. They
' return at once if deviceclosed is set, then hand an action to myTs.Schedule that calls the
' device object VHC with exceptions swallowed. Where state matters, the same action reads the
' device's actual state back, and that result is copied into a backing field before
' NotifyPropertyChanged is raised. The public flags therefore mirror what the device reports after
' the call, not what was requested, and they fall back to False when the status query throws. The
' start and stop methods for recording, streams and audio preview also clear the matching
' restartneeded flag, so an explicit start or stop overrides a pending automatic restart.
Imports System.Drawing

Partial Public Class Camera

#Region " SUB: REBOOTASYNC "

    ''' <summary>
    ''' Only asks the device to reboot; no status or flag is refreshed here, and a failure inside
    ''' RebootDevice is swallowed so the scheduled action itself does not throw.
    ''' </summary>
    Public Async Function RebootAsync() As Task
        If deviceclosed Then Exit Function
        'reboot
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.RebootDevice()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
    End Function

#End Region

#Region " FUNC: CLOSEASYNC "

    ''' <summary>
    ''' Tears the device down in a fixed order: overlays are cleared while the device is still open,
    ''' then CloseDevice runs, and only afterwards are deviceclosed set and the scheduler completed.
    ''' Once deviceclosed is set, the other device methods of the class return at their first line,
    ''' so completing myTs after it leaves nothing further to queue from them. A second call is
    ''' harmless because it hits the guard.
    ''' </summary>
    Friend Async Function CloseAsync() As Task
        If deviceclosed Then Exit Function
        'clear overlays
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               ' Clearing happens before CloseDevice so the overlay
                                               ' calls still reach an open device.
                                               VHC.ApplyTextOverlay(Nothing, "")
                                               VHC.ApplyImageOverlay(Nothing)
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'close the camera
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.CloseDevice()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'disable all
        _Status = VHC.CameraStatus
        NotifyPropertyChanged("Status")
        deviceclosed = True
        'SHUTDOWN VHC
        myTs.Complete()
    End Function

#End Region

#Region " FUNC: PREVIEW "

    ''' <summary>
    ''' Private; SetConfigurationAsync calls it last, once a configuration has been applied. The
    ''' final Previewing value comes from GetCurrentStatus_Previewing, so a StartPreview that fails
    ''' silently still leaves Previewing False.
    ''' </summary>
    Private Async Function StartPreviewAsync() As Task
        If deviceclosed Then Exit Function
        'START PREVIEW
        Dim previewing As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try startpreview 
                                           Try
                                               VHC.StartPreview()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               previewing = VHC.GetCurrentStatus_Previewing
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

    ''' <summary>
    ''' Mirror of StartPreviewAsync: Previewing ends as whatever the device reports after
    ''' StopPreview, so it can remain True if the stop did not take effect.
    ''' </summary>
    Private Async Function StopPreviewAsync() As Task
        If deviceclosed Then Exit Function
        'STOP PREVIEW
        Dim previewing As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try stoppreview
                                           Try
                                               VHC.StopPreview()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               previewing = VHC.GetCurrentStatus_Previewing
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

    ''' <summary>
    ''' Repaints the preview into the given window handle and rectangle, and refreshes Previewing
    ''' from the device in the same scheduled action.
    ''' </summary>
    Public Async Function RedrawPreviewAsync(ByVal handle As IntPtr, ByVal rect As Rectangle) As Task
        If deviceclosed Then Exit Function
        'REDRAW PREVIEW
        Dim previewing As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try redraw
                                           Try
                                               VHC.RedrawPreview(handle, rect)
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               previewing = VHC.GetCurrentStatus_Previewing
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'end
        _Previewing = previewing
        NotifyPropertyChanged("Previewing")
    End Function

#End Region

#Region " FUNC: RECORD "

    ' The audio choice of the last explicit start, reused when the recording is restarted.
    Private recordmuteaudio As Boolean

    ''' <summary>
    ''' Starts a recording into path. A recording already in progress is first stopped by awaiting
    ''' StopRecordAsync, before the new path is set. path and muteaudio are kept in recordpath and
    ''' recordmuteaudio so that RestartRecordAsync can start again with the same target and audio
    ''' choice. recordwarnings is reset and RecordingStartTime is stamped with Now even when the
    ''' device reports that recording did not start.
    ''' </summary>
    Public Async Function StartRecordAsync(ByVal path As String, Optional muteaudio As Boolean = False) As Task
        If deviceclosed Then Exit Function
        ' Cleared before the stop below, and StopRecordAsync clears it again, so an explicit start
        ' cancels a pending automatic record restart.
        restartneeded_videorecord = False
        'stop prev rec
        If Recording Then Await StopRecordAsync()
        'start record
        Dim nowrecording As Boolean
        'prepare mp4handler, load path
        recordpath = path
        recordmuteaudio = muteaudio
        'start recording
        Await myTs.Schedule(New Action(Sub()
                                           'set mp4handler and start recording
                                           Try
                                               ' Path and start share one Try, so if SetRecordPath
                                               ' throws, StartRecord is skipped and the status read
                                               ' below reports the outcome.
                                               VHC.SetRecordPath(path)
                                               VHC.StartRecord(muteaudio)
                                           Catch ex As Exception
                                           End Try
                                           'try get end result
                                           Try
                                               nowrecording = VHC.GetCurrentStatus_Recording
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'done
        recordwarnings = 0
        ' Taken after the scheduled action returned, so it lags the device start by however long
        ' the action waited in the queue.
        _RecordingStartTime = Now
        _Recording = nowrecording
        NotifyPropertyChanged("RecordingStartTime")
        NotifyPropertyChanged("Recording")
    End Function

    ''' <summary>
    ''' Stops recording and sets Recording to what the device reports afterwards. StartRecordAsync,
    ''' SetConfigurationAsync and UpdateVideoInfoAsync also use it. Because it clears
    ''' restartneeded_videorecord, a caller that wants a later restart must set that flag after
    ''' awaiting this method, as SetConfigurationAsync does.
    ''' </summary>
    Public Async Function StopRecordAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videorecord = False
        'STOP RECORDING
        Dim recording As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try stoprecord
                                           Try
                                               VHC.StopRecord()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               recording = VHC.GetCurrentStatus_Recording
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _Recording = recording
        NotifyPropertyChanged("Recording")
    End Function

    ''' <summary>
    ''' Stops the current recording and starts a new one with the stored recordpath and
    ''' recordmuteaudio, without going through StopRecordAsync. If StopRecord throws, the
    ''' SetRecordPath and StartRecord calls that follow it in the same Try are skipped. recordpath
    ''' stays Nothing until StartRecordAsync has run once.
    ''' </summary>
    Friend Async Function RestartRecordAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videorecord = False
        'BOTH 
        Dim recording As Boolean
        ' Stop, new path and start run in one action; audio is muted on a restart as the original
        ' start asked.
        Await myTs.Schedule(New Action(Sub()
                                           'stop current recording and start new one
                                           Try
                                               VHC.StopRecord()
                                               'restart recording
                                               VHC.SetRecordPath(recordpath)
                                               VHC.StartRecord(recordmuteaudio)
                                           Catch ex As Exception
                                           End Try
                                           'end result
                                           Try
                                               recording = VHC.GetCurrentStatus_Recording
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        ' Reset as on a fresh start, so the warning count in UpdateVideoInfoAsync begins again for
        ' the new recording.
        recordwarnings = 0
        _RecordingStartTime = Now
        _Recording = recording
        NotifyPropertyChanged("RecordingStartTime")
        NotifyPropertyChanged("Recording")
    End Function

#End Region

#Region " FUNC: LOCAL STREAMING "

    ''' <summary>
    ''' Same start-then-read-back pattern as the preview, for the local stream; clearing
    ''' restartneeded_videolocalstreaming first drops any pending automatic restart.
    ''' </summary>
    Public Async Function StartLocalStreamAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videolocalstreaming = False
        'start streaming
        Dim streaming As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try startstreaming
                                           Try
                                               VHC.StartStreamLocal()
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               streaming = VHC.GetCurrentStatus_LocalStreaming()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _Streaming = streaming
        NotifyPropertyChanged("Streaming")
    End Function

    ''' <summary>
    ''' Also clears the restart flag, so SetConfigurationAsync sets
    ''' restartneeded_videolocalstreaming only after awaiting this method.
    ''' </summary>
    Public Async Function StopLocalStreamAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videolocalstreaming = False
        'STOP STREAMING
        Dim streaming As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try stopstreaming
                                           Try
                                               VHC.StopStreamLocal()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               streaming = VHC.GetCurrentStatus_LocalStreaming()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _Streaming = streaming
        NotifyPropertyChanged("Streaming")
    End Function

#End Region

#Region " FUNC: ONLINE STREAMING "

    ''' <summary>
    ''' Online counterpart of StartLocalStreamAsync, tracked in OnlineStreaming and
    ''' restartneeded_videoonlinestreaming.
    ''' </summary>
    Public Async Function StartOnlineStreamAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videoonlinestreaming = False
        'START STREAMING
        Dim streaming As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try startstreaming
                                           Try
                                               VHC.StartStreamOnline()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               streaming = VHC.GetCurrentStatus_OnlineStreaming
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'end
        _OnlineStreaming = streaming
        NotifyPropertyChanged("OnlineStreaming")
    End Function

    ''' <summary>
    ''' OnlineStreaming ends as whatever GetCurrentStatus_OnlineStreaming reports after the stop; a
    ''' throw there leaves it False.
    ''' </summary>
    Public Async Function StopOnlineStreamAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_videoonlinestreaming = False
        'STOP ONLINE STREAMING
        Dim streaming As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try stopstreaming
                                           Try
                                               VHC.StopStreamOnline()
                                           Catch ex As Exception
                                           End Try
                                           'get end result
                                           Try
                                               streaming = VHC.GetCurrentStatus_OnlineStreaming
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'END
        _OnlineStreaming = streaming
        NotifyPropertyChanged("OnlineStreaming")
    End Function

#End Region

#Region " FUNC: SNAPSHOT "

    ''' <summary>
    ''' Returns the bitmap from VHC.TakeSnapshot(path), or Nothing when the device is closed or the
    ''' call throws, so callers must check for Nothing. The result is assigned inside the scheduled
    ''' action and read only after the await.
    ''' </summary>
    Public Async Function TakeSnapshotAsync(ByVal path As String) As Task(Of Windows.Media.Imaging.BitmapImage)
        Dim res As Windows.Media.Imaging.BitmapImage = Nothing
        If deviceclosed Then Return res
        Await myTs.Schedule(
            New Action(Sub()
                           Try
                               res = VHC.TakeSnapshot(path)
                           Catch ex As Exception
                               res = Nothing
                           End Try
                       End Sub))
        Return res
    End Function

#End Region

#Region " FUNC: COLOR "

    ''' <summary>
    ''' Pushes one color parameter to the device. Nothing is read back and no property is raised, so
    ''' the ColorParameter object remains the only record of the value.
    ''' </summary>
    Public Async Function ApplyColorAsync(ByVal clr As ColorParameter) As Task
        If deviceclosed Then Exit Function
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.ApplyColor(clr)
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
    End Function

    ''' <summary>
    ''' For s2253 and s2263 cameras, black and white is produced by setting every Saturation entry
    ''' in ColorParameters to 0 on the local objects, and this method itself sends nothing to the
    ''' device for those types. Any other camera type gets VHC.ApplyBlackAndWhite instead.
    ''' </summary>
    Public Async Function ApplyBlackAndWhiteAsync() As Task
        If deviceclosed Then Exit Function
        If Me.CameraType = VideoLibrary.CameraType.s2253 Then
            For Each clp As ColorParameter In Me.ColorParameters
                If clp.Type = VideoLibrary.ColorParameters.Saturation Then clp.Value = 0
            Next
        ElseIf Me.CameraType = VideoLibrary.CameraType.s2263 Then
            For Each clp As ColorParameter In Me.ColorParameters
                If clp.Type = VideoLibrary.ColorParameters.Saturation Then clp.Value = 0
            Next
        Else
            Await myTs.Schedule(New Action(Sub()
                                               Try
                                                   VHC.ApplyBlackAndWhite()
                                               Catch ex As Exception
                                               End Try
                                           End Sub))
        End If
    End Function

#End Region

#Region " FUNC: INFO OVERLAYS "

    ''' <summary>
    ''' Re-applies the text overlays from Overlays together with an optional error message.
    ''' textrunning is set inside the action and cleared in Finally. A call arriving while an
    ''' overlay update is executing therefore returns without queuing another one, and the flag is
    ''' reset even when the device call throws.
    ''' </summary>
    Friend Async Function ApplyTextOverlayAsync(Optional ByVal errormsg As String = "") As Task
        If deviceclosed Or textrunning Then Exit Function
        Await myTs.Schedule(New Action(Sub()
                                           'set textrunning
                                           textrunning = True
                                           'apply overlay
                                           Try
                                               VHC.ApplyTextOverlay(Overlays, errormsg)
                                           Catch ex As Exception
                                           Finally
                                               'reset boolean
                                               textrunning = False
                                           End Try
                                       End Sub))
    End Function

    ''' <summary>
    ''' Same guard scheme as ApplyTextOverlayAsync, using imagerunning. The flag is set inside the
    ''' Try, so Finally always resets it. When Overlays is Nothing, the image overlay is cleared
    ''' instead.
    ''' </summary>
    Public Async Function ApplyImageOverlayAsync() As Task
        If deviceclosed Or imagerunning Then Exit Function
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               imagerunning = True
                                               If Me.Overlays IsNot Nothing Then
                                                   VHC.ApplyImageOverlay(Me.Overlays.ImageOSD)
                                               Else
                                                   VHC.ApplyImageOverlay(Nothing)
                                               End If
                                           Catch ex As Exception
                                           Finally
                                               'reset boolean
                                               imagerunning = False
                                           End Try
                                       End Sub))
    End Function

#End Region

#Region " FUNC: AUDIO "

    ''' <summary>
    ''' Clamps the requested gain to at most 100, so 150 becomes 100 and 40 stays 40. If the clamped
    ''' value equals the current AudioGain, the method returns without touching the device or
    ''' raising a change. _AudioGain is updated before the device call, and SetAudioGain reads it
    ''' back through AudioGain, so the device receives the clamped value. The property changes even
    ''' if the device call fails.
    ''' </summary>
    Public Async Function ApplyAudioGainAsync(ByVal val As Byte) As Task
        If deviceclosed Then Exit Function
        'check
        Dim newval As Byte
        If val > 100 Then
            newval = 100
        ElseIf val < 0 Then
            newval = 0
        Else
            newval = val
        End If
        If _AudioGain = newval Then Exit Function
        'set and update
        _AudioGain = newval
        'SET AUDIOGAIN
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.SetAudioGain(AudioGain)
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'update
        NotifyPropertyChanged("AudioGain")
    End Function

    ''' <summary>
    ''' Starts audio preview and stores the device-reported state in AudioPreviewOn; like the other
    ''' start methods, it clears restartneeded_audiopreview first.
    ''' </summary>
    Public Async Function StartAudioPreviewAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_audiopreview = False
        'start record
        Dim previewing As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try startaudiopreview
                                           Try
                                               VHC.StartAudioPreview()
                                           Catch ex As Exception
                                           End Try
                                           'get return value
                                           Try
                                               previewing = VHC.GetCurrentStatus_AudioPreviewing()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'end
        _AudioPreviewOn = previewing
        NotifyPropertyChanged("AudioPreviewOn")
    End Function

    ''' <summary>
    ''' AudioPreviewOn ends as the state read back after StopAudioPreview, False if that query
    ''' throws.
    ''' </summary>
    Public Async Function StopAudioPreviewAsync() As Task
        If deviceclosed Then Exit Function
        restartneeded_audiopreview = False
        'STOP RECORDING
        Dim previewing As Boolean
        Await myTs.Schedule(New Action(Sub()
                                           'try startaudiopreview
                                           Try
                                               VHC.StopAudioPreview()
                                           Catch ex As Exception
                                           End Try
                                           'get return value
                                           Try
                                               previewing = VHC.GetCurrentStatus_AudioPreviewing()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        'end
        _AudioPreviewOn = previewing
        NotifyPropertyChanged("AudioPreviewOn")
    End Function

#End Region

End Class
