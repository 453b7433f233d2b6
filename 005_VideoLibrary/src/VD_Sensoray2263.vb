Imports System.Drawing
Imports RenvoLor

''' <summary>
''' The HD encoder board (Sensoray 2263, prefix "HD"): the SD board's device class on RenvoLor's
''' S2263 calls, with the same outputs, encoder stream, overlays and audio. It differs in its sizes
''' (records 1920x1080; previews 720x480 or 720x576, or at the record size with Preview HD), the
''' aspect ratio, the firmware version and update mode, the AHD input standards and the S2263's AAC
''' coding.
''' </summary>
Friend Class VD_Sensoray2263
    Inherits VD_Sensoray2253

    Friend Sub New(ByVal handle As IntPtr)
        MyBase.New(handle)
    End Sub

    Friend Overrides ReadOnly Property CameraType As CameraType
        Get
            Return VideoLibrary.CameraType.s2263
        End Get
    End Property

    Protected Overrides ReadOnly Property Board As Sensoray.BoardType
        Get
            Return Sensoray.BoardType.S2263
        End Get
    End Property

    Protected Overrides ReadOnly Property AacMode As Sensoray.AudioMode
        Get
            Return Sensoray.AudioMode.S2263Aac
        End Get
    End Property

    Friend Overrides Function GetFirmwareVersion() As Integer
        Dim version As Integer
        If s2253 Is Nothing OrElse s2253.GetFirmwareVersion(version) < 0 Then Return 0
        Return version
    End Function

    ''' <summary>
    ''' As the SD board's, in the 16:9 of the HD video.
    ''' </summary>
    Friend Overrides Function GetDefaultSettings() As Camera.UserSettings
        Dim usersettings As Camera.UserSettings = MyBase.GetDefaultSettings()
        usersettings.Ratio = VideoRatio.R16_9
        Return usersettings
    End Function

    ''' <summary>
    ''' As the SD board's, then the preview size (Preview HD: the record size; else SD) and the
    ''' aspect ratio.
    ''' </summary>
    Friend Overrides Sub SetConfig(ByRef usersettings As Camera.UserSettings, ByRef br As Integer, ByRef ch As Byte, ByRef audiovisualdata As Boolean, Optional ByVal checkChanges As Boolean = False)
        Dim preview As VideoPreview = usersettings.Preview
        MyBase.SetConfig(usersettings, br, ch, audiovisualdata, checkChanges)
        If preview = VideoPreview.HD Then
            usersettings.Preview = VideoPreview.HD
            s2253.SetPreviewSize(videowidth, videoheight)
        Else
            s2253.SetPreviewSize(720, If(usersettings.Standard = VideoStandard.NTSC, 480, 576))
        End If
        s2253.SetAspectRatio(If(usersettings.Ratio = VideoRatio.R16_9, Sensoray.AspectRatio.R16_9, Sensoray.AspectRatio.R4_3))
    End Sub

    ''' <summary>
    ''' A locked input is typed by the unit's AHD standard (Cvbs, Ahd, Tvi, Cvi), matched by name.
    ''' </summary>
    Friend Overrides Sub GetInfo(ByRef inputtype As VideoInputTypes, ByRef res_prev As String, ByRef res_rec As String, ByRef validrecording As Boolean)
        MyBase.GetInfo(inputtype, res_prev, res_rec, validrecording)
        Dim ahd As Sensoray.AhdStandard
        If inputtype = VideoInputTypes.CVBS AndAlso s2253.GetAhdStandard(ahd) = 0 Then [Enum].TryParse(ahd.ToString(), True, inputtype)
    End Sub

    ''' <summary>
    ''' The renderer's image has the preview size.
    ''' </summary>
    Protected Overrides Function SnapshotSize() As Size
        Dim width, height As Integer
        s2253.GetPreviewSize(width, height)
        Return New Size(width, height)
    End Function

End Class
