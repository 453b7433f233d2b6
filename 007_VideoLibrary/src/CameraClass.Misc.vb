' Holds the polling and recovery routines. UpdateVideoInfoAsync reads run states, input type and
' resolutions from the device, and stops a recording after repeated polls without the warning
' signal. FirmwareUpdateAsync runs the device's firmware update. CheckDeviceLostAsync reacts once
' when the device reports it is lost: it remembers in the restartneeded flags what should be
' running, closes the device and clears every run flag.
#Region " IMPORTS "

Imports System.Drawing

#End Region

Partial Public Class Camera

#Region " SUB: UPDATE INFO "

    '*****************************************************************
    '* UPDATE THE INFOLABELS
    '*****************************************************************
    Friend Async Function UpdateVideoInfoAsync() As Task
        ' inforunning prevents overlapping polls: a call made while a previous update is still in
        ' progress returns at once.
        If deviceclosed Or inforunning Then Exit Function
        inforunning = True
        '----------------------------------------------------------------------------------
        'UPDATE THE STREAM INFORMATION
        '----------------------------------------------------------------------------------
        If Status = CameraStatus.Active Then
            'GET VIDEO STATUS / PREVIEWING STATUS
            Dim VideoInput_Type As VideoInputTypes
            Dim Resolution_Preview As String
            Dim Resolution_Recording As String
            Dim warning As Boolean
            '----------------------------------------------------------------------------------
            'GET AND APPLY STATUS INFO
            '----------------------------------------------------------------------------------
            Dim bools(5) As Boolean
            ' All six status queries share one scheduled action, and each has its own Try so a
            ' failing query leaves only its own slot False.
            Await myTs.Schedule(New Action(Sub()
                                               'GET STATUSINFO
                                               '*****************
                                               '*** bools(0) *** GET RECORD STATUS
                                               '*****************
                                               Try
                                                   bools(0) = VHC.GetCurrentStatus_Recording
                                               Catch ex As Exception
                                               End Try
                                               '*******************
                                               '*** bools(1) *** LOCAL STREAMING STATUS
                                               '*******************
                                               Try
                                                   bools(1) = VHC.GetCurrentStatus_LocalStreaming()
                                               Catch ex As Exception
                                               End Try
                                               '********************
                                               '*** bools(2) *** ONLINE STREAMING STATUS
                                               '********************
                                               Try
                                                   bools(2) = VHC.GetCurrentStatus_OnlineStreaming()
                                               Catch ex As Exception
                                               End Try
                                               '********************
                                               '*** bools(3) *** AUDIO PREVIEWING STATUS
                                               '********************
                                               Try
                                                   bools(3) = VHC.GetCurrentStatus_AudioPreviewing()
                                               Catch ex As Exception
                                               End Try
                                               '*******************
                                               '*** bools(4) *** VIDEO PREVIEWING STATUS
                                               '*******************
                                               Try
                                                   bools(4) = VHC.GetCurrentStatus_Previewing
                                               Catch ex As Exception
                                               End Try
                                               '*******************
                                               '*** bools(5) *** CHECK FOR RECORDING PROBLEMS
                                               '********************
                                               Try
                                                   ' Unlike bools(0), this uses
                                                   ' GetTargetStatus_Recording, and only this value
                                                   ' decides whether the warning count below is
                                                   ' updated.
                                                   bools(5) = VHC.GetTargetStatus_Recording
                                               Catch ex As Exception
                                               End Try
                                           End Sub))
            _Previewing = bools(4)
            _Recording = bools(0)
            _Streaming = bools(1)
            _OnlineStreaming = bools(2)
            _AudioPreviewOn = bools(3)
            NotifyPropertyChanged("Previewing")
            NotifyPropertyChanged("Recording")
            NotifyPropertyChanged("Streaming")
            NotifyPropertyChanged("OnlineStreaming")
            NotifyPropertyChanged("AudioPreviewOn")
            '----------------------------------------------------------------------------------
            'GET AND REFELCT INPUTTYPE
            '----------------------------------------------------------------------------------
            Resolution_Preview = ""
            Resolution_Recording = ""
            warning = False
            ' GetInfo fills all four locals ByRef; they keep the defaults set just above if it
            ' throws.
            Await myTs.Schedule(New Action(Sub()
                                               'get inputtype
                                               Try
                                                   VHC.GetInfo(VideoInput_Type, Resolution_Preview, Resolution_Recording, warning)
                                               Catch ex As Exception
                                               End Try
                                           End Sub))
            _VideoInput_Type = VideoInput_Type
            _Resolution_Preview = Resolution_Preview
            _Resolution_Recording = Resolution_Recording
            ' While bools(5) is set, a True warning resets recordwarnings and each False adds one.
            ' With warning False on successive polls, the count goes 0, 1, 2, 3, 4, 5. On the
            ' sixth such poll it is already 5, so StopRecordAsync runs. StartRecordAsync and
            ' RestartRecordAsync reset the count to 0.
            If bools(5) Then
                If warning Then
                    recordwarnings = 0
                Else
                    If recordwarnings >= 5 Then Await StopRecordAsync()
                    recordwarnings += 1
                End If
            End If
        Else
            ' When the camera is not Active, only the input type is reset; the resolutions keep
            ' their last values but are still re-announced below.
            _VideoInput_Type = VideoInputTypes.Unknown
        End If
        NotifyPropertyChanged("VideoInput_Type")
        NotifyPropertyChanged("Resolution_Preview")
        NotifyPropertyChanged("Resolution_Recording")
        inforunning = False
    End Function

#End Region

#Region " FUNC: UPDATE FIRMWARE "

    ''' <summary>
    ''' Returns False when the device is closed or the update call throws; otherwise it returns
    ''' whatever VHC.FirmwareUpdate returns.
    ''' </summary>
    Public Async Function FirmwareUpdateAsync() As Task(Of Boolean)
        If deviceclosed Then Return False
        Dim res As Boolean = False
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               res = VHC.FirmwareUpdate
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        Return res
    End Function

#End Region

#Region " SUB: CHECK DEVICE LOST "

    '*****************************************************************
    '* WARNING
    '*****************************************************************
    Friend Async Function CheckDeviceLostAsync() As Task
        ' Acts only on the transition into Lost: the device must report Lost while the cached
        ' _Status is not yet Lost, so later calls do nothing until _Status changes again.
        ' CameraStatus is read directly, outside the scheduler.
        If deviceclosed OrElse VHC.CameraStatus <> CameraStatus.Lost OrElse _Status = CameraStatus.Lost Then Exit Function
        '----------------------------------------------------------------------------------
        'HANDLE THE LOST DEVICE
        '----------------------------------------------------------------------------------
        'update status
        _Status = CameraStatus.Lost
        NotifyPropertyChanged("Status")

        'STOP / START CHECK 
        'AudioPreview does not matter: directsound doesnt care about the driver
        Dim bools(3) As Boolean
        ' Target states are captured before CloseDevice runs. Each True value sets its
        ' restartneeded flag, and a flag that is already True stays True.
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               bools(0) = VHC.GetTargetStatus_Recording()
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               bools(1) = VHC.GetTargetStatus_LocalStreaming()
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               bools(2) = VHC.GetTargetStatus_OnlineStreaming()
                                           Catch ex As Exception
                                           End Try
                                           Try
                                               bools(3) = VHC.GetTargetStatus_AudioPreviewing()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))
        If bools(2) Then restartneeded_videoonlinestreaming = True
        If bools(1) Then restartneeded_videolocalstreaming = True
        If bools(0) Then restartneeded_videorecord = True
        If bools(3) Then restartneeded_audiopreview = True

        'CLOSE
        Await myTs.Schedule(New Action(Sub()
                                           Try
                                               VHC.CloseDevice()
                                           Catch ex As Exception
                                           End Try
                                       End Sub))

        'STOP CURRENT STREAMS
        _Previewing = False
        ' All run flags are forced False without asking the device, since it has just been closed.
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

#End Region

End Class
