''' <summary>
''' Values are explicit, so reordering members does not change their numbers.
''' </summary>
Public Enum VideoRenderer
    VMR7 = 0
    VMR9 = 1
    EVR = 2
End Enum
''' <summary>
''' Default is 0, so an unset VideoDecoder field holds Default.
''' </summary>
Public Enum VideoDecoder
    [Default] = 0
    DXVA2_Native = 1
    DXVA2_Copyback = 2
    Intel_QuickSync = 3
    Broadcom_CrystalHD = 4
    No_Acceleration = 5
End Enum
Public Enum VideoInputTypes
    CVBS = 0
    CVI = 1
    AHD = 2
    TVI = 3
    MJPEG = 4
    MPEG4 = 5
    H264 = 6
    H265 = 7
    Unknown = 8
    NoSignal = 9
End Enum
Public Enum VideoOSDType
    OSD_Empty = 0
    OSD_Date = 1
    OSD_Company = 2
    OSD_Diver = 3
    OSD_Depth = 4
    OSD_Temperature = 5
    OSD_Gas = 6
    OSD_Position = 7
    OSD_Thickness = 8
    OSD_Text = 9
    OSD_Clear = 10
End Enum
Public Enum VideoPreview
    NA = 0
    SD = 1
    HD = 2
End Enum
Public Enum CameraType
    unknown = 0
    s2253 = 1
    s2263 = 2
End Enum
''' <summary>
''' Inactive is 0, the value an unset CameraStatus holds.
''' </summary>
Public Enum CameraStatus
    Inactive = 0
    Active = 1
    Lost = 2
End Enum
Public Enum ColorParameters
    None = 0
    Brightness = 1
    Contrast = 2
    Saturation = 3
    Hue = 4
End Enum
Public Enum VideoStandard
    NTSC = 0
    PAL = 1
End Enum
Public Enum VideoRatio
    R4_3 = 0
    R16_9 = 1
End Enum
Public Enum VideoQuality
    Low = 0
    Medium = 1
    High = 2
    VeryHigh = 3
    Custom = 4
End Enum
''' <summary>
''' Input choice kept in the camera settings; Auto lets the device pick the input.
''' </summary>
Public Enum VideoSource
    Auto = 0
End Enum
''' <summary>
''' Container of the recordings: MP4 files (".mp4") or MPEG transport stream files (".ts").
''' </summary>
Public Enum VideoFormat
    MP4 = 0
    MPEGTS = 1
End Enum
