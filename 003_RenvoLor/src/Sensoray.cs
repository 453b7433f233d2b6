using System;
using System.Linq;
using System.Text;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security;
using DirectShowLib;

namespace RenvoLor
{
    public class Sensoray
    {
        #region Enums
        public enum AhdStandard
        {
            Cvbs,
            Ahd,
            Tvi,
            Cvi
        }
        public enum AspectRatio
        {
            None, R4_3, R16_9
        }
        public enum AudioBitrate
        {
            B96 = 96,
            B128 = 128,
            B192 = 192,
            B224 = 224,
            B256 = 256
        }
        public enum AudioMode
        {
            None, S2253Pcm, S2253Aac, S2263Mp3 = 2, S2263Aac = 1
        }
        public enum BoardType
        {
            S2253, S2263
        }
        public enum ChromaFilter
        {
            f1_2244MHz,   //! Flat 1.2244 MHz low-pass filter.
            f0_8782MHz,   //! Flat 0.8782 MHz low-pass filter.
            f0_7297MHz,   //! Flat 0.7297 MHz low-pass filter.
            f0_4986MHz,   //! Flat 0.4986 MHz low-pass filter.
            wf1_4170MHz,  //! Weighted .99/1.4170 MHz chroma filter.
            wf1_0303MHz,  //! Weighted .79/1.0303 MHz chroma filter.
            wf0_8438MHz,  //! Weighted .61/0.8438 MHz chroma filter.
            wf0_5537MHz   //! Weighted .42/0.5537 MHz chroma filter.
        }
        public enum CombFilter
        {
            None,           //! No comb filter
            Chrominance,    //! Apply trap filter to chrominance
            Adaptive,       //! Apply adaptive comb filter to chrominance
            Both            //! Apply trap filter to chrominance and adaptive comb filter
        }
        public enum Decoder
        {
            Microsoft, D3D11, DXVA2Native, DXVA2Copyback, IntelQuickSync, Broadcom, NoAcceleration = 6
        }
        public enum ErrorType
        {
            Success = 0,        // Command completed successfully
            Unspecified = -1,   // Command completed unsuccessfully (non-specific)
            NotRunning = -2,    // Command could not complete because the preview or record graph was not running
            Running = -3,       // Command could not complete because the preview or record graph was running
            Timeout = -4,       // Command could not complete because of a REcEVENT timeout
        }
        public enum H264Level
        {
            L1B = 9,
            L1_0 = 10,
            L1_1 = 11,
            L1_2 = 12,
            L1_3 = 13,
            L2_0 = 20,
            L2_1 = 21,
            L2_2 = 22,
            L3_0 = 30,
            L3_1 = 31,
            L3_2 = 32,
            L4_0 = 40,
            L4_1 = 41,
            L4_2 = 42,
            L5_0 = 50
        }
        public enum H264Profile
        {
            Baseline = 66,
            Main = 77,
            High = 100
        }
        public enum InterlaceMode
        {
            Deinterlace = -1,        // Should only be used with the decoder
            Interpolate,             // Interpolate input field to 16-line input (default - faster)
            Interlace,               // Interlace input for 480-line input (higher performance)
            FieldTop,                // Frames have only top field
            FieldBottom,             // Frames have only bottom field
            FieldInterlaced,         // Frames have an interlaced bottom field. (must be allowed by application )
            FieldSeqTB,              // Frame has alternating top followed by bottom field.
            FieldSeqBT,              // Frame has alternating top followed by bottom field.
            FieldAlternate,          // Frame has alternating top field followed by none.
            FieldInterlacedTB,       // Frames have an interlaced top field (must be allowed by application)
            FieldInterlacedBT
        }
        public enum Output
        {
            //! Composite video analog output
            Cvideo = 0,
            //! Digital video interface video output
            Dvi = 0x02,
        }
        public enum OutputMode
        {
            // Output-to-preview functions (S2253)
            Idle = 0,       //!< Output display idle
            Passthru = 1,   //!< Output decompressed preview data
            Colorbars = 2,  //!< Output internal color bars
            PassthruSd = 6,  //!< Output decompressed preview data internally windowed to 720x480 or 720x576
        }
        public enum OutputStandard
        {
            Auto = 0,
            Vga = 4,
            Ntsc = 5,
            Pal = 6,
            m480P60 = 7,
            m576P50 = 8,
            m720P60 = 9,
            m720P50 = 10,
            m720P30 = 11,
            m1080I60 = 12,
            m1080I50 = 13,
            m1080P30 = 14,
            m1080P25 = 15,
            m1080P24 = 16
        }
        public enum OverlayMode
        {
            Disabled = 0x00,
            Font8x14 = 0x01,
            Font16x16 = 0x02,
            BackSolid = 0x00,
            BackTransparent = 0x04,
            BackShaded = 0x08,
            BackDarkShaded = 0x0c,
            DateMMDDYYYY = 0x00,
            DateDDMMYYYY = 0x10,
            DateMMDDYY = 0x20,
            DateDDMMYY = 0x30,
            DateMMMDDYYYY = 0x40,
            DateDDMMMYYYY = 0x50,
            DateMMMDDYY = 0x60,
            DateDDMMMYY = 0x70,
            DateMMMDDcYYYY = 0x80,
            DateDDMMMYYYY2 = 0x90,
            DateMMMDDcYY = 0xa0,
            DateDDMMMYY2 = 0xb0,
            SecondsNone = 0x000,
            SecondsTenths = 0x100,
            SecondsHundredths = 0x200,
            SecondsThousandths = 0x300
        }
        public enum OverlayStyle
        {
            Bold = 0x01,           //!< Characters drawn bold
            Italic = 0x02,         //!< Characters drawn italic
            Underline = 0x04,      //!< Characters drawn underlined
            Outline = 0x08,        //!< Characters drawn with an outline
            Shadow = 0x10          //!< Characters drawn with a shadow
        }
        public enum Renderer
        {
            Evr, Vmr9, Vmr7
        }
        private enum S2253Parameters
        {
            S2253_FIRMWARE_VERSION = 0,
            S2253_GPIO_INPUT_ENABLE,
            S2253_GPIO_INPUT_VALUE,
            S2253_GPIO_OUTPUT_VALUE,
            S2253_CLOCK,
            S2253_INPUT_VIDEO_STANDARD,
            S2253_CAPTURE_STATE,
            S2253_CAPTURE_WIDTH,
            S2253_CAPTURE_HEIGHT,
            S2253_CAPTURE_FORMAT,
            S2253_CAPTURE_BITRATE,
            S2253_CAPTURE_BITRATE_MODE,
            S2253_CAPTURE_JPEG_QUALITY,
            S2253_CAPTURE_DECIMATION,
            S2253_PREVIEW_STATE,
            S2253_PREVIEW_WIDTH,
            S2253_PREVIEW_HEIGHT,
            S2253_PREVIEW_FORMAT,
            S2253_PREVIEW_BITRATE,
            S2253_PREVIEW_BITRATE_MODE,
            S2253_PREVIEW_JPEG_QUALITY,
            S2253_PREVIEW_DECIMATION,
            S2253_RECORD_STATE,
            S2253_RECORD_FORMAT,
            S2253_RECORD_BITRATE,
            S2253_RECORD_SAMPLERATE,
            S2253_RECORD_INPUT,
            S2253_PLAYBACK_STATE,
            S2253_PLAYBACK_FORMAT,
            S2253_PLAYBACK_SAMPLERATE,
            S2253_DEBUG_MESSAGE,
            S2253_LOG_MESSAGE,
            S2253_KLOG_MESSAGE,
            S2253_SET_OSD,
            S2253_BRIGHTNESS,
            S2253_CONTRAST,
            S2253_SATURATION,
            S2253_HUE,
            S2253_INTERPOLATE,
            S2253_ECHO_TIMESTAMP,
            S2253_FIRST_SCR,
            S2253_TIMESTAMP,
            S2253_RECORD_ADTS,
            S2253_RECORD_CHANNELS,
            S2253_MFG_INFO,
            S2253_CAPTURE_CROP_LEFT,
            S2253_CAPTURE_CROP_RIGHT,
            S2253_CAPTURE_FLIP,
            S2253_CAPTURE_ABITRATE,
            S2253_CAPTURE_ADTS,
            S2253_CAPTURE_GOPSIZE,
            S2253_CAPTURE_IDRFRAMES,
            S2253_CAPTURE_ACHANNELS,
            S2253_PREVIEW_CROP_LEFT,
            S2253_PREVIEW_CROP_RIGHT,
            S2253_PREVIEW_FLIP,
            S2253_PREVIEW_ABITRATE,
            S2253_PREVIEW_ADTS,
            S2253_PREVIEW_GOPSIZE,
            S2253_PREVIEW_IDRFRAMES,
            S2253_PREVIEW_ACHANNELS,
            S2253_RECORD_VOLUME,
            S2253_RECORD_AGC,
            S2253_PLAYBACK_CHANNELS,
            S2253_PLAYBACK_VOLUME,
            S2253_SYSTEM_REBOOT,
            S2253_OUTPUT_MODE,
            S2253_OUTPUT_VIDEO_STANDARD,
            S2253_OUTPUT_STATE,
            S2253_OUTPUT_FORMAT,
            S2253_OUTPUT_DECIMATION,
            S2253_CAPTURE_USER_DATA,
            S2253_CAPTURE_USER_INTERVAL,
            S2253_CAPTURE_ASPECT_RATIO,       //! H264 sample aspect ratio (0,1=square pixels, 2=16:9 version 1, 3=16:9 version 2, 4=16:9 version 3)
            S2253_CAPTURE_IFRAME_HDR,
            S2253_CAPTURE_H264_PROFILE,
            S2253_CAPTURE_H264_LEVEL,
            S2253_CAPTURE_AUDIO_DELAY,
            S2253_CAPTURE_CC_ENABLE,
            S2253_PREVIEW_USER_DATA,
            S2253_PREVIEW_USER_INTERVAL,
            S2253_PREVIEW_ASPECT_RATIO,       //! H264 sample aspect ratio (0,1=square pixels, 2=16:9 version 1, 3=16:9 version 2, 4=16:9 version 3)
            S2253_PREVIEW_IFRAME_HDR,
            S2253_PREVIEW_H264_PROFILE,
            S2253_PREVIEW_H264_LEVEL,
            S2253_PREVIEW_AUDIO_DELAY,
            S2253_PREVIEW_CC_ENABLE,
            S2253_OUTPUT_WIDTH,
            S2253_OUTPUT_HEIGHT,
            S2253_OUTPUT_LATENCY_MODE,
            S2253_INPUT_HVLOCK,
            S2253_INPUT_SEL,
            S2253_XLED_MODE,
            S2253_FRAME_COUNTER,
            S2253_TV_VCR_MODE,
            S2253_CAPTURE_TIMEOUTS,
            S2253_INPUT_H_ADJUST,
            S2253_INPUT_V_ADJUST,
            S2253_INPUT_FIELD_MODE,
            S2253TB_ENCODER_RESET,
            S2253TB_ENCODER_READ,
            S2253TB_GPS_DATA,
            S2253TB_GPS_READSTATUS,
            S2253TB_GPIO_CONFIG,
            S2253TB_GPIO_WRITE,
            S2253TB_GPIO_READ,
            S2253TB_ECHO,
            S2253TB_GPS_ENABLE,
            S2253TB_VERSION_READ,
            S2253TB_COMSTAT_READ,
            S2253TB_XIO_ENABLE,
            S2253TB_XIO_READ,
            S2253TB_XIO_PAUSE,
            S2253TB_GPS_LATITUDE,
            S2253TB_GPS_LONGITUDE,
            S2253TB_GPS_SPEED,
            S2253TB_GPS_COURSE,
            S2253TB_GPS_UTC_TIME,
            S2253TB_GPS_UTC_DATE,
            S2253TB_GPS_SATELLITES,
            S2253TB_GPS_LOCK,
            S2253TB_GPS_GGA,
            S2253TB_GPS_GSA,
            S2253TB_GPS_GSV,
            S2253TB_GPS_RMC,
            S2253TB_ENC_ASYNCEN,
            S2253TB_ONLINE,
            S2253TB_ENCODER_LOAD,
            S2253TB_SUSPEND,
            S2253_CAPTURE_INTRAFRAMEQP,       // Intraframe QP (If > -1, minimum is overridden to this)
            S2253_CAPTURE_INTERPFRAMEQP,      // Interpframe QP (If > -1, minimum is overridden to this)
            S2253_CAPTURE_TRIGGER,
            S2253_CAPTURE_INTERLACE,
            S2253_CAPTURE_PIXELRANGE,
            S2253_CAPTURE_RESERVED6,
            S2253_CAPTURE_RESERVED7,
            S2253_CAPTURE_RESERVED8,
            S2253_PREVIEW_INTRAFRAMEQP,       // Intraframe QP (If > -1, minimum is overridden to this)
            S2253_PREVIEW_INTERPFRAMEQP,      // Interpframe QP (If > -1, minimum is overridden to this)
            S2253_PREVIEW_TRIGGER,
            S2253_PREVIEW_INTERLACE,
            S2253_PREVIEW_PIXELRANGE,
            S2253_PREVIEW_RESERVED6,
            S2253_PREVIEW_RESERVED7,
            S2253_PREVIEW_RESERVED8,
            S2253_INPUT_CROP_LEFT,            // Specify non-zero value if different from output width
            S2253_INPUT_CROP_TOP,             // Specify non-zero value if different from output height
            S2253_INPUT_CROP_WIDTH,
            S2253_INPUT_CROP_HEIGHT,
            S2253_EXT_CLKDIV,
            S2253_OUTPUT_TRIGGER,
            S2253_INPUT_FREEZE,               // Freeze the video input (easier on your analog switcher)
            S2253_FREEZE_TRIGGER,             // Freeze the video input and CLOSED CAPTION data
            S2253_READ_EEPROM,
            S2253_BOOTLOADER_VERSION,         // Returns: 0x00FMmmBB F or n = pcb file, M=Major, m=minor, BB=internal
            S2253_READ_FILE,
            S2253_OUTPUT_VGA,                 // Toggle VGA output mode
            S2253_USB_RESET,
            S2253TB_GPS_ALTITUDE,
            S2253_BLACK_LEVEL,
            S2253_CPU_LOAD,
            S2253TB_ENCODER_SCALE_FACTOR,
            S2253TB_ENCODER_READ_SCALED,
            S2253_VIDREG_WRITE,
            S2253_INPUT_AUTOGAIN,
            S2253_INPUT_AUTOBRIGHTNESS,
            S2253_MPEG_TS_PID_PMT,            // Returns: PID of the transport stream (MPEG2 TS) program mapping table. The program number is fixed 1.
            S2253_MPEG_TS_PID_AUDIO,          // Returns: PID video or audio PES packets. Read-only.
            S2253_MPEG_TS_PID_VIDEO,          // Set: video PID (Caution: must also re-write program map - see demo program) Set: PID of video PES packet.
            S2253_MPEG_TS_PID_PCR,
            S2253_MPEG_TS_PES_ID_AUDIO,       // Set: first audio pid in MPEG-2 ts transport stream
            S2253_MPEG_TS_PES_ID_VIDEO,       // Set: first video pid in MPEG-2 ts transport stream (sets video_pid_presented_rs and audio_pid_presented_rs to video_pid_rs and audio_pid_rs)
            S2253_DIPSWITCH_READ,
            S2253_MPEG2_PROFILE,
            S2253_MPEG2_LEVEL,
            S2253_DEINTERLACE,
            S2253_LAST_PARAM = S2253_MPEG2_PROFILE
        }
        private enum S2253Mp4fType
        {
            MP4F_H264_VIDEO=0,
            MP4F_H264_AUDIOVIDEO,
            MP4F_MPEG4_VIDEO,
            MP4F_MPEG4_AUDIOVIDEO
        }
        private enum S2263XUCommands
        {
            XU_COMMAND_FW_UPLOAD = 1,
            XU_COMMAND_STOP_STREAM_A = 2,
            XU_COMMAND_STOP_STREAM_B = 3,
            XU_COMMAND_REBOOT = 4,
            XU_COMMAND_CAPTURE_PAUSE = 5,
            XU_COMMAND_CAPTURE_RESUME = 6,
            XU_COMMAND_PREVIEW_PAUSE = 7,
            XU_COMMAND_PREVIEW_RESUME = 8,
            XU_COMMAND_DISABLE_NO_LOCK_MSG = 9,
            XU_COMMAND_ENABLE_NO_LOCK_MSG = 10,
            XU_COMMAND_TEST_WATCHDOG_RESET = 11,
            XU_COMMAND_SNAPSHOT = 12,
            XU_COMMAND_COLORKILLER_ENABLE = 13,
            XU_COMMAND_COLORKILLER_DISABLE = 14,
            XU_COMMAND_ENABLE_DEBUG_PORT = 15,
            XU_COMMAND_USB_PHY_RESET = 16,
            XU_COMMAND_CAPTURE_RESTART = 17,
            XU_COMMAND_PREVIEW_RESTART = 18
        }
        private enum S2263XUControls
        {
            XU_CONTROL_BASE = 0,
            XU_BITRATE,
            XU_GOPSIZE,
            XU_RATEMODE,
            XU_FIRMWARE_VERSION,
            XU_SERIAL_NUMBER,
            XU_H264_LEVEL,
            XU_H264_PROFILE,
            XU_CAPTURE_CROP = XU_BITRATE,
            XU_PREVIEW_CROP = XU_GOPSIZE,
            XU_PRIVACY_MASK = XU_RATEMODE,
            XU_BOARD_INFO = XU_SERIAL_NUMBER,
            XU_CLOCK = XU_H264_LEVEL,
            XU_CAPTURE_FC = XU_H264_PROFILE,
            XU_CAPTURE_INTERLACED,
            XU_PREVIEW_FC = XU_CAPTURE_INTERLACED,
            XU_PREVIEW_INTERLACED,
            XU_OVERLAY_CHECK = XU_PREVIEW_INTERLACED,
            XU_VIDDEC_FRAMERATE,
            XU_VIDDEC_INFO = XU_VIDDEC_FRAMERATE,
            XU_VIDDEC_WIDTH,
            XU_OVERLAY_HEADER = XU_VIDDEC_WIDTH,
            XU_VIDDEC_HEIGHT,
            XU_OVERLAY_DATA = XU_VIDDEC_HEIGHT,
            XU_VIDDEC_INTERLACED,
            XU_CAPTURE_PARAMS = XU_VIDDEC_INTERLACED,
            XU_FIRMWARE_TIMESTAMP,
            XU_PREVIEW_PARAMS = XU_FIRMWARE_TIMESTAMP,
            XU_VIDEO_LOCK,
            XU_AUDIO_INPUT,
            XU_CAPTURE_STATE,
            XU_DEINT_PARAMS = XU_CAPTURE_STATE,
            XU_PREVIEW_STATE,
            XU_RESERVED1,
            XU_AUDIO_PARAMS = XU_RESERVED1,
            XU_AUDIO_BITRATE,
            XU_AUDIO_VOLUME,
            XU_AUDIO_SAMPLERATE,
            XU_AUDIO_CHANNELS,
            XU_AUDIO_ENCODING,
            XU_COMMAND,
            XU_JPEG_QUALITY,
            XU_DISPLAY_PARAMS = XU_JPEG_QUALITY,
            XU_CAPTURE_MODE,
            XU_TEMP_SENSOR = XU_CAPTURE_MODE,
            XU_LOG_DATA,
            XU_RESERVED2,
            XU_GPIO = XU_RESERVED2,
            XU_DEBUG_REG_ADDR,
            XU_DEBUG_REG_VALUE,
            XU_INTERRUPTS,
            XU_VIDEO_INPUT = XU_INTERRUPTS,
            XU_VIDEO_STATS,
            XU_TRACE_DATA,
            XU_VIDDEC_REG_ADDR,
            XU_VIDDEC_REG_VALUE,
            XU_FRAMESIZE_RINGBUFFER,
            XU_OVERLAY_DATA60
        }
        public enum StreamType
        {
            MPEGTSAudio = 0,
            MPEGTSNoAudio = 1,
            H264ES = 2
        }
        public enum VideoStandard
        {
            Ntsc = 1,
            Pal = 16
        }
        #endregion
        //------------------------------------------------------------------------
        #region Constructors
        public Sensoray(BoardType type, int index)
        {
            m_type = type;
            m_index = index;

            if (type == BoardType.S2263)
            {
                m_rWidth = 1920;
                m_rHeight = 1080;
                m_vWidth = 720;
                m_vHeight = 480;
            }
            else
            {
                m_vWidth = m_rWidth = 720;
                m_vHeight = m_rHeight = 576;
            }
        }

        #region IDisposable Support
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                StopAudio();
                StopRecord();
                StopStream();

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        ~Sensoray()
        {
            Dispose(false);
        }
        #endregion
        #endregion
        //------------------------------------------------------------------------
        #region Private variables
        private static readonly Guid DeviceSpecific = new Guid(0x941c7ac0u, 0xC559, 0x11d0, 0x8A, 0x2B, 0x00, 0xA0, 0xC9, 0x25, 0x5A, 0xC1);
        private static readonly Guid ExtensionUnit2263 = new Guid(0x19a97b43, 0x727d, 0x6321, 0x82, 0x57, 0x37, 0x84, 0x19, 0x26, 0x76, 0x48);
        private static readonly Guid MediaSubTypeH4ts = new Guid(0x53543448u, 0x0000, 0x0010, 0x80, 0x00, 0x00, 0xAA, 0x00, 0x38, 0x9B, 0x71);
        private static readonly Guid MrVideoMixerService = new Guid(0x073cd2fcu, 0x6cf4, 0x40b7, 0x88, 0x59, 0xe8, 0x95, 0x52, 0xc8, 0x41, 0xf8);
        private static readonly Guid MrVideoRenderService = new Guid(0x1092a86cu, 0xab1a, 0x459a, 0xA3, 0x36, 0x83, 0x1f, 0xbc, 0x4d, 0x11, 0xff);
        private static readonly Guid OsrDeviceInterface = new Guid(0xF5B84621u, 0x7BEF, 0x46D2, 0x98, 0xAE, 0xF3, 0x24, 0xA0, 0x71, 0x40, 0x81);
        private static readonly Guid VideoSelector = new Guid(0xDFF229E4u, 0xF70F, 0x11d0, 0xB9, 0x17, 0x00, 0xA0, 0xC9, 0x22, 0x31, 0x96);

        private bool disposedValue;
        private int m_index;
        private int m_framerate = 25;
        private BoardType m_type;
        private AudioMode m_aMode = AudioMode.None;
        private VideoStandard m_standard = VideoStandard.Pal;
        private int m_rWidth, m_rHeight, m_vWidth, m_vHeight;
        private int m_firmware = -1;
        private IntPtr m_handle;
        private Renderer m_preview = Renderer.Evr;
        private Decoder m_accel = Decoder.Microsoft;
        private InterlaceMode m_interl = InterlaceMode.Interpolate;
        private object m_lockI2C = new object();
        private string m_file = "";
        private bool m_videoRunning = false;
        private bool m_audioRunning = false;
        private bool m_recordRunning = false;
        private bool m_previewRunning = false;
        private bool m_decodedRunning = false;
        private object m_s2253CfgLock = new object();
        private SampleGrabberCB m_rCallback;
        private SampleGrabberCB m_vCallback;
        private SampleGrabberCB m_aCallback;
        private string m_captureUsb;
        private string m_captureUvc;
        private WinUSB m_winusb;
        #endregion
        //------------------------------------------------------------------------
        #region Private graph objects
        private IGraphBuilder m_sGraph;
        private IGraphBuilder m_rGraph;
        private IGraphBuilder m_vGraph;
        private IGraphBuilder m_aGraph;
        private IBaseFilter m_sCapture;
        private IBaseFilter m_aCapture;
        private IBaseFilter m_aSample;
        private IBaseFilter m_aRenderer;
        private IBaseFilter m_vCrossbar;
        private IBaseFilter m_vCapture;
        private IBaseFilter m_vSample;
        private IBaseFilter m_vTsoutput;
        private IBaseFilter m_vDemux;
        private IBaseFilter m_vDecoder;
        private IBaseFilter m_vColorconv;
        private IBaseFilter m_vRenderer;
        private IBaseFilter m_rCrossbar;
        private IBaseFilter m_rCapture;
        private IBaseFilter m_rSample;
        private IBaseFilter m_vTee;
        private IBaseFilter m_rNull;
        private IBaseFilter m_dump;
        private IMediaControl m_rMedia;
        private IMediaControl m_vMedia;
        private IMediaControl m_aMedia;
        private IMediaEventEx m_sEvent;
        private IMediaFilter m_rFilt;
        private IMediaFilter m_vFilt;
        private IBasicAudio m_aBasic;
        private ISampleGrabber m_rISample;
        private ISampleGrabber m_vISample;
        private ISampleGrabber m_aISample;
        private IVMRFilterConfig m_vV7Filt;
        private IVMRWindowlessControl m_vV7Ctrl;
        private IVMRDeinterlaceControl m_vV7Deint;
        private IVMRFilterConfig9 m_vV9Filt;
        private IVMRWindowlessControl9 m_vV9Ctrl;
        private IVMRDeinterlaceControl9 m_vV9Deint;
        private IMFGetService m_vMfSvc;
        private object m_vOMfCtrl;
        private object m_vOMfDeint;
        private IMFVideoDisplayControl m_vMfCtrl;
        private IMFVideoMixerControl2 m_vMfDeint;
        private IQualProp m_vQualProp;
        private IAMAnalogVideoDecoder m_rAnDec;
        private IAMAnalogVideoDecoder m_vAnDec;
        private IAMVideoProcAmp m_sProcess;

        private IKsControl m_ksControl;
        private int m_nodeId;
        #endregion
        //-----------------------------------------------------------------------
        #region Graph building methods
        [MethodImplAttribute(MethodImplOptions.AggressiveInlining)]
        private void AddVideoDecoder()
        {
            if (m_accel == Decoder.Microsoft)
            {
                m_vDecoder = (IBaseFilter)new MicrosoftDTVDVDVideoDecoder();
            }
            else if (m_accel == Decoder.Broadcom)
            {
                m_vDecoder = (IBaseFilter)new BroadcomVideoDecoder();
            }
            else 
            {
                m_vDecoder = (IBaseFilter)new LAVVideoDecoder();
                var lavSetting = (ILAVVideoSettings)m_vDecoder;
                lavSetting.SetRuntimeConfig(true);
                lavSetting.SetTrayIcon(false);

                //Determine the type of hardware acceleration for the video decoder
                var hwAccel = LAVHWAccel.HWAccel_None;
                switch (m_accel)
                {
                    case Decoder.D3D11: hwAccel = LAVHWAccel.HWAccel_D3D11; break;
                    case Decoder.DXVA2Native: hwAccel = LAVHWAccel.HWAccel_DXVA2Native; break;
                    case Decoder.DXVA2Copyback: hwAccel = LAVHWAccel.HWAccel_DXVA2; break;
                    case Decoder.IntelQuickSync: hwAccel = LAVHWAccel.HWAccel_QuickSync; break;
                    case Decoder.NoAcceleration: hwAccel = LAVHWAccel.HWAccel_None; break;
                }
                lavSetting.SetHWAccel(hwAccel);
            }
            
            m_vGraph.AddFilter(m_vDecoder, "Video Decoder");            
        }
        [MethodImplAttribute(MethodImplOptions.AggressiveInlining)]
        private void AddVideoRenderer()
        {
            //Select the renderer and initial formatting
            switch (m_preview)
            {
                case Renderer.Vmr7:
                    m_vRenderer = (IBaseFilter)new VideoMixingRenderer();
                    m_vV7Filt = (IVMRFilterConfig)m_vRenderer;
                    m_vV7Filt.SetRenderingMode(VMRMode.Windowless);
                    m_vV7Filt.SetNumberOfStreams(1);
                    m_vV7Ctrl = (IVMRWindowlessControl)m_vRenderer;
                    m_vV7Ctrl.SetAspectRatioMode(VMRAspectRatio.None);
                    m_vV7Deint = (IVMRDeinterlaceControl)m_vRenderer;
                    m_vV7Deint.SetDeinterlacePrefs(m_interl == InterlaceMode.Interlace ? VMRDeinterlacePrefs.NextBest : 0);
                    break;
                case Renderer.Vmr9:
                    m_vRenderer = (IBaseFilter)new VideoMixingRenderer9();
                    m_vV9Filt = (IVMRFilterConfig9)m_vRenderer;
                    m_vV9Filt.SetRenderingMode(VMRMode9.Windowless);
                    m_vV9Filt.SetNumberOfStreams(1);
                    m_vV9Ctrl = (IVMRWindowlessControl9)m_vRenderer;
                    m_vV9Ctrl.SetAspectRatioMode(VMRAspectRatio9.None);
                    m_vV9Deint = (IVMRDeinterlaceControl9)m_vRenderer;
                    m_vV9Deint.SetDeinterlacePrefs(m_interl == InterlaceMode.Interlace ? VMR9DeinterlacePrefs.NextBest : 0);
                    break;
                case Renderer.Evr:
                    m_vRenderer = (IBaseFilter)new EnhancedVideoRenderer();
                    m_vMfSvc = (IMFGetService)m_vRenderer;
                    Guid service = MrVideoRenderService;
                    Guid iid = typeof(IMFVideoDisplayControl).GUID;
                    m_vMfSvc.GetService(ref service, ref iid, out m_vOMfCtrl);
                    m_vMfCtrl = (IMFVideoDisplayControl)m_vOMfCtrl;
                    m_vMfCtrl.SetAspectRatioMode(MFVideoARMode.None);
                    service = MrVideoMixerService;
                    iid = typeof(IMFVideoMixerControl2).GUID;
                    m_vMfSvc.GetService(ref service, ref iid, out m_vOMfDeint);
                    m_vMfDeint = (IMFVideoMixerControl2)m_vOMfDeint;
                    m_vMfDeint.SetMixingPrefs(m_interl == InterlaceMode.Interlace ? MFVideoMixPrefs.DoDeinterlace : 0);
                    break;
            }
            
            m_vQualProp = (IQualProp)m_vRenderer;
            m_vGraph.AddFilter(m_vRenderer, "Video Renderer");
        }
        private void GetAudioCaptureFilter(out IBaseFilter filter, out string devicepath)
        {
            object o = null;
            DsDevice[] dev = DsDevice.GetDevicesOfCat(FilterCategory.AMKSAudio);
            DsDevice d = null;

            try
            {
                switch (m_type)
                {
                    case BoardType.S2253: d = dev.ToList().FindAll(x => x.Name == "Sensoray 2253 Audio")[m_index]; break;
                    case BoardType.S2263: d = dev.ToList().FindAll(x => x.Name == "Sensoray Model 2263 Audio")[m_index]; break;
                }
                Guid iid = typeof(IBaseFilter).GUID;
                d.Mon.BindToObject(null, null, ref iid, out o);
                filter = (IBaseFilter)o;
                devicepath = d.DevicePath;
            }
            catch (Exception)
            {
                filter = null;
                if (o != null)
                    ComObjects.Release(o);
                devicepath = null;
            }
            finally
            {
                foreach (var de in dev)
                    de.Dispose();
            }
        }
        private void GetAudioOutputFilter(out IBaseFilter filter, string name = "")
        {
            object o = null;
            DsDevice[] dev = DsDevice.GetDevicesOfCat(FilterCategory.AudioRendererCategory);
            DsDevice d = null;

            try
            {
                if (name != "")
                    d = dev.ToList().Find(x => x.Name.Contains(name));
                else
                    d = dev.ToList().Find(x => x.Name == "Default DirectSound Device");
                Guid iid = typeof(IBaseFilter).GUID;
                d.Mon.BindToObject(null, null, ref iid, out o);
                filter = (IBaseFilter)o;
            }
            catch (Exception)
            {
                filter = null;
                if (o != null)
                    ComObjects.Release(o);
            }
            finally
            {                
                foreach (var de in dev)
                    de.Dispose();
            }
        }
        private void GetCrossbarCaptureFilter(out IBaseFilter filter, string devicepath, bool preview = false)
        {
            filter = null;
            if (m_type != BoardType.S2253)
                return;

            object o = null;
            devicepath = devicepath.Substring(0, devicepath.LastIndexOf('#'));
            DsDevice[] dev = DsDevice.GetDevicesOfCat(FilterCategory.AMKSCrossbar);
            DsDevice d = null;

            try
            {
                d = dev.ToList().FindAll(x => x.DevicePath.Contains(devicepath))[preview ? 0 : 1];
                Guid iid = typeof(IBaseFilter).GUID;
                d.Mon.BindToObject(null, null, ref iid, out o);
                filter = (IBaseFilter)o;
            }
            catch (Exception)
            {
                filter = null;
                if (o != null)
                    ComObjects.Release(o);
            }
            finally
            {
                foreach (var de in dev)
                    de.Dispose();
            }
        }
        private void GetVideoCaptureFilter(out IBaseFilter filter, out string devicepath, bool preview = false)
        {
            object o = null;
            DsDevice[] dev = DsDevice.GetDevicesOfCat(FilterCategory.AMKSCapture);
            DsDevice d = null;

            try
            {
                switch (m_type)
                {
                    case BoardType.S2253: d = preview ? dev.ToList().FindAll(x => x.Name == "Sensoray 2253 Capture A")[m_index] : dev.ToList().FindAll(x => x.Name == "Sensoray 2253 Capture B")[m_index]; break;
                    case BoardType.S2263: d = dev.ToList().FindAll(x => x.Name == "Sensoray Model 2263 Video")[m_index]; break;
                }
                Guid iid = typeof(IBaseFilter).GUID;
                d.Mon.BindToObject(null, null, ref iid, out o);
                filter = (IBaseFilter)o;
                devicepath = d.DevicePath;
            }
            catch (Exception)
            {
                filter = null;
                if (o != null)
                    ComObjects.Release(o);
                devicepath = null;
            }
            finally
            {
                foreach (var de in dev)
                    de.Dispose();
            }
        }
        int BuildAudioGraph()
        {
            m_aGraph = (IGraphBuilder)new FilterGraph();
            m_aMedia = (IMediaControl)m_aGraph;
            m_aBasic = (IBasicAudio)m_aGraph;

            IPin capOut, smpIn, smpOut, rndIn;

            GetAudioCaptureFilter(out m_aCapture, out string device);
            if (m_aCapture == null)
                return -1;
            m_aGraph.AddFilter(m_aCapture, "Capture");

            m_aSample = (IBaseFilter)new SampleGrabber();
            m_aISample = (ISampleGrabber)m_aSample;
            m_aGraph.AddFilter(m_aSample, "Sample");

            GetAudioOutputFilter(out m_aRenderer);
            if (m_aRenderer == null)
                return -1;
            m_aGraph.AddFilter(m_aRenderer, "Renderer");

            capOut = DsFindPin.ByDirection(m_aCapture, PinDirection.Output, 0);
            smpIn = DsFindPin.ByDirection(m_aSample, PinDirection.Input, 0);
            m_aGraph.Connect(capOut, smpIn);

            smpOut = DsFindPin.ByDirection(m_aSample, PinDirection.Output, 0);
            rndIn = DsFindPin.ByDirection(m_aRenderer, PinDirection.Input, 0);
            m_aGraph.Connect(smpOut, rndIn);

            return 0;
        }
        int BuildPreviewGraph()
        {
            // Where we're going we don't need null renderers
            m_vGraph = (IGraphBuilder)new FilterGraph();
            m_vMedia = (IMediaControl)m_vGraph;
            m_vFilt = (IMediaFilter)m_vGraph;

            // Variables to be used to fill media types            
            short bpp = 24;
            short ypp = 16;
            int imgsz = m_vWidth * m_vHeight * bpp / 8;
            int ysz = m_vWidth * m_vHeight * ypp / 8;

            byte[] buff = MediaSubType.MJPG.ToByteArray();
            int compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;

            // Set capture media type
            VideoInfoHeader vHdr = new VideoInfoHeader()
            {
                AvgTimePerFrame = 10000000 / m_framerate,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_vWidth,
                    Height = m_vHeight,
                    Planes = 1,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType cType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.MJPG,
                formatSize = Marshal.SizeOf(vHdr),
                fixedSizeSamples = true,
                sampleSize = imgsz
            };
            cType.formatPtr = Marshal.AllocCoTaskMem(cType.formatSize);
            Marshal.StructureToPtr(vHdr, cType.formatPtr, false);

            buff = MediaSubType.UYVY.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            //Set render media type
            vHdr = new VideoInfoHeader()
            {
                AvgTimePerFrame = 10000000 / m_framerate,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_vWidth,
                    Height = m_vHeight,
                    Planes = 1,
                    BitCount = ypp,
                    Compression = compr,
                    ImageSize = ysz
                }
            };
            AMMediaType rType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.UYVY,
                formatSize = Marshal.SizeOf(vHdr),
                fixedSizeSamples = true,
                sampleSize = ysz
            };
            rType.formatPtr = Marshal.AllocCoTaskMem(rType.formatSize);
            Marshal.StructureToPtr(vHdr, rType.formatPtr, false);
            
            // Create the capture filter
            GetVideoCaptureFilter(out m_vCapture, out string devicepath, true);
            if (m_vCapture == null)
                return -1;
            m_vAnDec = (IAMAnalogVideoDecoder)m_vCapture;
            m_vAnDec.put_TVFormat((int)m_standard);
            m_vGraph.AddFilter(m_vCapture, "Capture");

            // Create needed filters and add them to the graph
            if (m_type == BoardType.S2253)
            {
                //Crossbar is only necessary for 2253
                GetCrossbarCaptureFilter(out m_vCrossbar, devicepath, true);
                if (m_vCrossbar == null)
                    return -1;
                m_vGraph.AddFilter(m_vCrossbar, "Crossbar");
                //Register appropriate decoder
                if (m_accel == Decoder.Microsoft || m_accel == Decoder.Broadcom)
                {
                    m_vDecoder = (IBaseFilter)new MJPEGDecompressor();
                    m_vGraph.AddFilter(m_vDecoder, "Decoder");
                }
                else
                {
                    m_vDecoder = (IBaseFilter)new LAVVideoDecoder();
                    var lavSetting = (ILAVVideoSettings)m_vDecoder;
                    lavSetting.SetRuntimeConfig(true);
                    lavSetting.SetTrayIcon(false);
                    m_vGraph.AddFilter(m_vDecoder, "Decoder");
                }
            }
            else if (m_type == BoardType.S2263)
            {
                // For 2263 use the hardware decoder, and a color converter because LAV decoder can only output 30bit RGB
                m_vDecoder = (IBaseFilter)new AVIDecompressor();
                m_vGraph.AddFilter(m_vDecoder, "Decoder");
                m_vColorconv = (IBaseFilter)new ColorSpaceConverter();
                m_vGraph.AddFilter(m_vColorconv, "Color Converter");
            }
            AddVideoRenderer();
            
            // Connect capture filters -> decoder -> renderer
            if (m_type == BoardType.S2253)
            {
                var src = DsFindPin.ByDirection(m_vCrossbar, PinDirection.Output, 0);
                var dest = DsFindPin.ByDirection(m_vCapture, PinDirection.Input, 0);
                m_vGraph.Connect(src, dest);

                src = DsFindPin.ByDirection(m_vCapture, PinDirection.Output, 0);
                dest = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
                m_vGraph.ConnectDirect(src, dest, cType);

                src = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
                dest = DsFindPin.ByExactName(m_vRenderer, m_preview == Renderer.Evr ? "EVR Input0" : "VMR Input0");
                m_vGraph.Connect(src, dest);
            }
            else if (m_type == BoardType.S2263)
            {
                var src = DsFindPin.ByDirection(m_vCapture, PinDirection.Output, 0);
                var dest = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
                m_vGraph.ConnectDirect(src, dest, rType);

                src = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
                dest = DsFindPin.ByDirection(m_vColorconv, PinDirection.Input, 0);
                m_vGraph.Connect(src, dest);

                src = DsFindPin.ByDirection(m_vColorconv, PinDirection.Output, 0);
                dest = DsFindPin.ByExactName(m_vRenderer, m_preview == Renderer.Evr ? "EVR Input0" : "VMR Input0");
                m_vGraph.Connect(src, dest);
            }


            DsUtils.FreeAMMediaType(cType);
            DsUtils.FreeAMMediaType(rType);

            return 0;
        }
        int BuildDecodedPreviewGraph()
        {
            if (m_type != BoardType.S2263)
                return 0;

            // Where we're going we don't need null renderers
            m_vGraph = (IGraphBuilder)new FilterGraph();
            m_vMedia = (IMediaControl)m_vGraph;
            m_vFilt = (IMediaFilter)m_vGraph;

            // Variables to be used to fill media types            
            short bpp = 24;
            byte[] buff;
            int compr;
            int imgsz = m_rWidth * m_rHeight * bpp / 8;

            // Set transmission media type
            buff = MediaSubType.Video.H264.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr_h264 = new VideoInfoHeader()
            {
                AvgTimePerFrame = 10000000 / m_framerate,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType ocapType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.Video.H264,
                formatSize = Marshal.SizeOf(hdr_h264),
                fixedSizeSamples = true,
                sampleSize = 0
            };
            ocapType.formatPtr = Marshal.AllocCoTaskMem(ocapType.formatSize);
            Marshal.StructureToPtr(hdr_h264, ocapType.formatPtr, false);

            // Set decoding media type
            buff = MediaSubType.MJPG.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr_mjpg = new VideoInfoHeader()
            {
                AvgTimePerFrame = 333333,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    Planes = 1,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType intCapType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.MJPG,
                formatSize = Marshal.SizeOf<VideoInfoHeader>(hdr_mjpg),
                fixedSizeSamples = true,
                sampleSize = imgsz
            };
            intCapType.formatPtr = Marshal.AllocCoTaskMem(intCapType.formatSize);
            Marshal.StructureToPtr(hdr_mjpg, intCapType.formatPtr, false);

            // Create the capture filter
            GetVideoCaptureFilter(out m_vCapture, out _);
            if (m_vCapture == null)
                return -1;
            m_vAnDec = (IAMAnalogVideoDecoder)m_vCapture;
            m_vGraph.AddFilter(m_vCapture, "Capture");
            // Create the sample grabber
            m_vSample = (IBaseFilter)new SampleGrabber();
            m_vISample = (ISampleGrabber)m_vSample;
            m_vGraph.AddFilter(m_vSample, "Sample");
            // Create the transport stream generator
            m_vTsoutput = (IBaseFilter)new TSOutputFilter();
            m_vGraph.AddFilter(m_vTsoutput, "TSOutput");
            // Create the mpeg2 demultiplexer
            m_vDemux = (IBaseFilter)new MPEG2Demultiplexer();
            IMpeg2Demultiplexer iDemux = (IMpeg2Demultiplexer)m_vDemux;
            m_vGraph.AddFilter(m_vDemux, "Demux");
            AddVideoDecoder();
            AddVideoRenderer();

            var src = DsFindPin.ByDirection(m_vCapture, PinDirection.Output, 1);
            var dest = DsFindPin.ByDirection(m_vSample, PinDirection.Input, 0);
            m_vGraph.Connect(src, dest);

            src = DsFindPin.ByDirection(m_vSample, PinDirection.Output, 0);
            dest = DsFindPin.ByDirection(m_vTsoutput, PinDirection.Input, 0);
            m_vGraph.ConnectDirect(src, dest, intCapType);

            src = DsFindPin.ByDirection(m_vTsoutput, PinDirection.Output, 0);
            dest = DsFindPin.ByDirection(m_vDemux, PinDirection.Input, 0);
            m_vGraph.Connect(src, dest);
            
            iDemux.CreateOutputPin(ocapType, "Video", out IPin demuxOut);                            //Create output pin for stream
            var mpeg2dmuxStrPid = (IMPEG2PIDMap)demuxOut;
            mpeg2dmuxStrPid.MapPID(1,new int[] { 4113 }, MediaSampleContent.ElementaryStream );  //Map the virtual video pid created by the SxrTsTool to the mpeg2 demultiplexer. Virtual video pid is always 4113.

            dest = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
            m_vGraph.ConnectDirect(demuxOut, dest, ocapType);
            ComObjects.Release(demuxOut);

            src = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
            dest = DsFindPin.ByExactName(m_vRenderer, m_preview == Renderer.Evr ? "EVR Input0" : "VMR Input0");
            m_vGraph.Connect(src, dest);
            
            DsUtils.FreeAMMediaType(ocapType);
            DsUtils.FreeAMMediaType(intCapType);

            return 0;
        }
        int BuildDecodedRecordGraph()
        {
            if (m_type != BoardType.S2263)
                return 0;

            // Where we're going we don't need null renderers
            m_vGraph = (IGraphBuilder)new FilterGraph();
            m_vMedia = (IMediaControl)m_vGraph;
            m_vFilt = (IMediaFilter)m_vGraph;

            // Variables to be used to fill media types            
            short bpp = 24;
            byte[] buff;
            int compr;
            int imgsz = m_rWidth * m_rHeight * bpp / 8;

            // Set transmission media type
            buff = MediaSubType.Video.H264.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr_h264 = new VideoInfoHeader()
            {
                AvgTimePerFrame = 10000000 / m_framerate,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType ocapType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.Video.H264,
                formatSize = Marshal.SizeOf(hdr_h264),
                fixedSizeSamples = true,
                sampleSize = 0
            };
            ocapType.formatPtr = Marshal.AllocCoTaskMem(ocapType.formatSize);
            Marshal.StructureToPtr(hdr_h264, ocapType.formatPtr, false);

            // Set decoding media type
            buff = MediaSubType.MJPG.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr_mjpg = new VideoInfoHeader()
            {
                AvgTimePerFrame = 333333,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    Planes = 1,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType intCapType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.MJPG,
                formatSize = Marshal.SizeOf<VideoInfoHeader>(hdr_mjpg),
                fixedSizeSamples = true,
                sampleSize = imgsz
            };
            intCapType.formatPtr = Marshal.AllocCoTaskMem(intCapType.formatSize);
            Marshal.StructureToPtr(hdr_mjpg, intCapType.formatPtr, false);

            // Create the capture filter
            GetVideoCaptureFilter(out m_vCapture, out _);
            if (m_vCapture == null)
                return -1;
            m_vAnDec = (IAMAnalogVideoDecoder)m_vCapture;
            m_vGraph.AddFilter(m_vCapture, "Capture");
            // Create the sample grabber
            m_vSample = (IBaseFilter)new SampleGrabber();
            m_vISample = (ISampleGrabber)m_vSample;
            m_vGraph.AddFilter(m_vSample, "Sample");
            // Create the transport stream generator
            m_vTsoutput = (IBaseFilter)new TSOutputFilter();
            m_vGraph.AddFilter(m_vTsoutput, "TSOutput");
            // Create a tee to have both a preview and recording
            m_vTee = (IBaseFilter)new InfTee();
            m_vGraph.AddFilter(m_vTee, "Tee");
            // Create a dump filter
            m_dump = (IBaseFilter)new DumpFilter();
            m_vGraph.AddFilter(m_dump, "Dump");
            // Create the mpeg2 demultiplexer
            m_vDemux = (IBaseFilter)new MPEG2Demultiplexer();
            IMpeg2Demultiplexer iDemux = (IMpeg2Demultiplexer)m_vDemux;
            m_vGraph.AddFilter(m_vDemux, "Demux");
            AddVideoDecoder();
            AddVideoRenderer();

            // Connect capture filters -> sample grabber -> tee -> dump filter
            IPin src, dest;
            src = DsFindPin.ByDirection(m_vCapture, PinDirection.Output, 1);
            dest = DsFindPin.ByDirection(m_vSample, PinDirection.Input, 0);
            m_vGraph.Connect(src, dest);

            src = DsFindPin.ByDirection(m_vSample, PinDirection.Output, 0);
            dest = DsFindPin.ByDirection(m_vTee, PinDirection.Input, 0);
            m_vGraph.ConnectDirect(src, dest, intCapType);

            src = DsFindPin.ByDirection(m_vTee, PinDirection.Output, 0);
            dest = DsFindPin.ByDirection(m_dump, PinDirection.Input, 0);
            m_vGraph.Connect(src, dest);
            //Connect second output of tee to TS output
            src = DsFindPin.ByDirection(m_vTee, PinDirection.Output, 1);
            dest = DsFindPin.ByDirection(m_vTsoutput, PinDirection.Input, 0);
            m_vGraph.ConnectDirect(src, dest, intCapType);

            src = DsFindPin.ByDirection(m_vTsoutput, PinDirection.Output, 0);
            dest = DsFindPin.ByDirection(m_vDemux, PinDirection.Input, 0);
            m_vGraph.Connect(src, dest);
    
            iDemux.CreateOutputPin(ocapType, "Video", out IPin demuxOut);                            //Create output pin for stream
            var mpeg2dmuxStrPid = (IMPEG2PIDMap)demuxOut;
            mpeg2dmuxStrPid.MapPID(1,new int[] { 4113 }, MediaSampleContent.ElementaryStream );  //Map the virtual video pid created by the SxrTsTool to the mpeg2 demultiplexer. Virtual video pid is always 4113.

            dest = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
            m_vGraph.ConnectDirect(demuxOut, dest, ocapType);
            ComObjects.Release(demuxOut);

            src = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
            dest = DsFindPin.ByExactName(m_vRenderer, m_preview == Renderer.Evr ? "EVR Input0" : "VMR Input0");
            m_vGraph.Connect(src, dest);
            
            DsUtils.FreeAMMediaType(ocapType);
            DsUtils.FreeAMMediaType(intCapType);

            return 0;
        }
        int BuildRecordGraph()
        {
            // Where we're going we don't need null renderers
            m_rGraph = (IGraphBuilder)new FilterGraph();
            m_rMedia = (IMediaControl)m_rGraph;
            m_rFilt = (IMediaFilter)m_rGraph;

            // Variables to be used to fill media types            
            short bpp = 24;
            int compr;
            byte[] buff;
            int imgsz = m_rWidth * m_rHeight * bpp / 8;

            // Set transmission media type
            buff = MediaSubTypeH4ts.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr4ts = new VideoInfoHeader()
            {
                AvgTimePerFrame = 10000000 / m_framerate,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    Planes = 1,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType smpType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubTypeH4ts,
                formatSize = Marshal.SizeOf(hdr4ts),
                fixedSizeSamples = true,
                temporalCompression = true
            };
            smpType.formatPtr = Marshal.AllocCoTaskMem(smpType.formatSize);
            Marshal.StructureToPtr(hdr4ts, smpType.formatPtr, false);

            // Set decoding media type
            buff = MediaSubType.MJPG.ToByteArray();
            compr = buff[0] | buff[1] << 8 | buff[2] << 16 | buff[3] << 24;
            VideoInfoHeader hdr_mjpg = new VideoInfoHeader()
            {
                AvgTimePerFrame = 333333,
                BmiHeader = new BitmapInfoHeader()
                {
                    Size = Marshal.SizeOf(typeof(BitmapInfoHeader)),
                    Width = m_rWidth,
                    Height = m_rHeight,
                    Planes = 1,
                    BitCount = bpp,
                    Compression = compr,
                    ImageSize = imgsz
                }
            };
            AMMediaType rcapType = new AMMediaType
            {
                majorType = MediaType.Video,
                formatType = FormatType.VideoInfo,
                subType = MediaSubType.MJPG,
                formatSize = Marshal.SizeOf(hdr_mjpg),
                fixedSizeSamples = true,
                sampleSize = imgsz
            };
            rcapType.formatPtr = Marshal.AllocCoTaskMem(rcapType.formatSize);
            Marshal.StructureToPtr(hdr_mjpg, rcapType.formatPtr, false);

            // Create the capture filter
            GetVideoCaptureFilter(out m_rCapture, out string devicepath);
            if (m_rCapture == null)
                return -1;
            m_rAnDec = (IAMAnalogVideoDecoder)m_rCapture;
            m_rAnDec.put_TVFormat((int)m_standard);
            m_rGraph.AddFilter(m_rCapture, "Capture");

            // Create needed filters and add them to the graph
            if (m_type == BoardType.S2253)
            {
                //Crossbar is only necessary for 2253
                GetCrossbarCaptureFilter(out m_rCrossbar, devicepath);
                if (m_rCrossbar == null)
                    return -1;
                m_rGraph.AddFilter(m_rCrossbar, "Crossbar");
            }
            m_rSample = (IBaseFilter)new SampleGrabber();
            m_rISample = (ISampleGrabber)m_rSample;
            m_rGraph.AddFilter(m_rSample, "Sample");
            if (string.IsNullOrEmpty(m_file))
            {
                m_rNull = (IBaseFilter)new NullRenderer();
                m_rGraph.AddFilter(m_rNull, "Null");
            }
            else 
            {
                m_dump = (IBaseFilter)new DumpFilter();
                m_rGraph.AddFilter(m_dump, "Dump");
            }
            // Connect capture filters -> null renderer
            if (m_type == BoardType.S2253)
            {
                var cap = DsFindPin.ByDirection(m_rCrossbar, PinDirection.Output, 0);
                var dest = DsFindPin.ByDirection(m_rCapture, PinDirection.Input, 0);
                m_rGraph.Connect(cap, dest);

                cap = DsFindPin.ByDirection(m_rCrossbar, PinDirection.Output, 1);
                dest = DsFindPin.ByDirection(m_rCapture, PinDirection.Input, 1);
                m_rGraph.Connect(cap, dest);
            }
            var src = DsFindPin.ByDirection(m_rCapture, PinDirection.Output, m_type == BoardType.S2263 ? 1 : 0);
            var dst = DsFindPin.ByDirection(m_rSample, PinDirection.Input, 0);
            m_rGraph.ConnectDirect(src, dst, m_type == BoardType.S2253 ? smpType : rcapType);

            src = DsFindPin.ByDirection(m_rSample, PinDirection.Output, 0);
            if (string.IsNullOrEmpty(m_file))
            {
                dst = DsFindPin.ByDirection(m_rNull, PinDirection.Input, 0);
                m_rGraph.ConnectDirect(src, dst, m_type == BoardType.S2253 ? smpType : rcapType);
            }
            else
            {
                dst = DsFindPin.ByDirection(m_dump, PinDirection.Input, 0);
                m_rGraph.ConnectDirect(src, dst, m_type == BoardType.S2253 ? smpType : rcapType);
            }

            DsUtils.FreeAMMediaType(smpType);
            DsUtils.FreeAMMediaType(rcapType);

            return 0;
        }
        #endregion
        //------------------------------------------------------------------------
        #region Settings graph methods
        private void DestroySettingsGraph()
        {
            m_sGraph?.RemoveFilter(m_sCapture);
            if (m_sCapture != null)
                ComObjects.Release(m_sCapture);
            m_sCapture = null;
            m_sProcess = null;
            m_s2253Cfg = null;

            if (m_sGraph != null)
                ComObjects.Release(m_sGraph);
            m_sGraph = null;
            m_sEvent = null;
        }
        private void BuildSettingsGraph()
        {
            // Create the capture filter
            GetVideoCaptureFilter(out m_sCapture, out m_captureUvc, true);
            if (m_sCapture == null)
                return;

            m_sGraph = (IGraphBuilder)new FilterGraph();
            m_sEvent = (IMediaEventEx)m_sGraph;
            if (m_type == BoardType.S2253)
                m_s2253Cfg = (IS2253Cfg)m_sCapture;
            m_sGraph.AddFilter(m_sCapture, "Capture");
        }
        #endregion
        //------------------------------------------------------------------------
        #region S2253 configuration methods
        private int GetS2253Bitrate(out int val)
        {
            val = 0;
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.GetBitrate(out val);
            }
        }
        private int SetS2253Bitrate(int val)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.SetBitrate(val);
            }
        }
        private int SetS2253Clock(ref TimeStamp clock)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                TimeStamp copy = clock;
                return m_s2253Cfg.SetClock(ref copy);
            }
        }
        private int GetS2253Osd(ref S2253Osd osd)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                S2253Osd copy = osd;
                return m_s2253Cfg.GetOsd(ref copy);
            }
        }
        private int SetS2253Osd(ref S2253Osd osd)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                S2253Osd copy = osd;
                return m_s2253Cfg.SetOsd(ref copy);
            }
        }
        private int SetS2253Ovl(ref S2253Ovl ovl, byte[] data)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                S2253Ovl copy = ovl;
                return m_s2253Cfg.SetOverlayImage(ref copy, data);
            }
        }
        private int GetS2253Param(S2253Parameters param, out int val)
        {
            val = 0;
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.GetParam((int)param, out val);
            }
        }
        private int SetS2253Param(S2253Parameters param, int val)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.SetParam((int)param, val);
            }
        }
        private int GetS2253SerialNumber(ref byte[] serial)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.GetSerialNumber(serial);
            }
        }
        private int SetS2253TsAudio(int idx, AudioMode aud)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_s2253Cfg == null)
                return -1;
            lock (m_s2253CfgLock)
            {
                return m_s2253Cfg.SetTsAudio(idx, aud);
            }
        }
        #endregion
        //------------------------------------------------------------------------
        #region Private USB methods
        private bool GetWinusbPath(Guid InterfaceGuid, ref string DevicePath, out string WinusbPath)
        {
            DevicePath = DevicePath.Replace("@device:pnp:", string.Empty);
            WinusbPath = null;
            bool bl = false;
            int RequiredLength = 0;
            WinUSBNative.DEVICE_INTERFACE_DATA dif = new WinUSBNative.DEVICE_INTERFACE_DATA();
            WinUSBNative.DEVICE_INTERFACE_DETAIL_DATA di = new WinUSBNative.DEVICE_INTERFACE_DETAIL_DATA();
            IntPtr Handle = WinUSBNative.SetupDiGetClassDevs(ref InterfaceGuid, null, IntPtr.Zero, WinUSBNative.DEVICE_FLAGS.PRESENT | WinUSBNative.DEVICE_FLAGS.DEVICEINTERFACE);
            if (Handle == IntPtr.Zero)
                return bl;
            int i = 0;
            string DevPath;
            while (true)
            {
                dif.CbSize = Marshal.SizeOf(typeof(WinUSBNative.DEVICE_INTERFACE_DATA));
                bl = WinUSBNative.SetupDiEnumDeviceInterfaces(Handle, IntPtr.Zero, ref InterfaceGuid, i, ref dif);
                if (!bl)
                {
                    WinUSBNative.SetupDiDestroyDeviceInfoList(Handle);
                    return false;
                }
                WinUSBNative.SetupDiGetDeviceInterfaceDetail(Handle, ref dif, IntPtr.Zero, 0, ref RequiredLength, IntPtr.Zero);
                IntPtr ptr = Marshal.AllocHGlobal(RequiredLength);
                try
                {
                    if (IntPtr.Size == 4)
                        Marshal.WriteInt32(ptr, 4 + Marshal.SystemDefaultCharSize);
                    else
                        Marshal.WriteInt32(ptr, 8);
                    di.CbSize = Marshal.SizeOf(typeof(WinUSBNative.DEVICE_INTERFACE_DETAIL_DATA));
                    bl = WinUSBNative.SetupDiGetDeviceInterfaceDetail(Handle, ref dif, ptr, RequiredLength, ref RequiredLength, IntPtr.Zero);
                    IntPtr pDevicePathName = new IntPtr(ptr.ToInt64() + 4);
                    DevPath = Marshal.PtrToStringAuto(pDevicePathName);
                    if (bl)
                    {
                        bool isValid = true;
                        int dp_mi = DevicePath.IndexOf("&mi_00#");
                        int dp_uniqueId = DevicePath.IndexOf("&0000#");
                        if (dp_mi != -1 && dp_uniqueId != -1)
                        {
                            dp_mi += 5;
                            dp_uniqueId += 4;
                            for (int j = 0; j < dp_uniqueId; j++)
                                if (DevPath[j] != DevicePath[j] && j != dp_mi)
                                    isValid = false;
                            if (isValid)
                                break;
                        }
                    }
                }
                finally
                {
                    if (ptr != IntPtr.Zero)
                        Marshal.FreeHGlobal(ptr);
                }
                i++;
            }
            WinusbPath = DevPath;
            return bl;
        }
        private int SendBulkIn(WinUSBHandle handle, byte[] data, uint len)
        {
            try
            {
                if (handle.IsClosed || handle.IsInvalid)
                    if (Open() < 0)
                        return -1;
                uint br = 0;
                bool r = WinUSBNative.WinUsb_ReadPipe(handle, 0x84, data, len, ref br, IntPtr.Zero);
                return r ? 0 : -1;
            }
            catch (Exception)
            {
                return -1;
            }
        }
        private int SendBulkOut(WinUSBHandle handle, byte[] data, uint len)
        {
            try
            {
                if (handle.IsClosed || handle.IsInvalid)
                    if (Open() < 0)
                        return -1;
                uint bw = 0;
                bool r = WinUSBNative.WinUsb_WritePipe(handle, 0x01, data, len, ref bw, IntPtr.Zero);
                return r ? 0 : -1;
            }
            catch (Exception)
            {
                return -1;
            }
        }
        #endregion
        //-----------------------------------------------------------------------
        #region IKS Methods
        private void SetNotify(IntPtr hNotifyApp, int mNotifyMsg)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            IMediaEventEx video = (IMediaEventEx)m_sGraph;
            video.SetNotifyWindow(hNotifyApp, mNotifyMsg, IntPtr.Zero);
        }
        private IS2253Cfg m_s2253Cfg;
        private int ExtensionUnitControl(bool write, int id, ref byte[] value, int size = 10)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_ksControl == null)
            {
                IKsTopologyInfo ti = (IKsTopologyInfo)m_sCapture;
                if (ti == null)
                    return -1;
                int hr = ti.get_NumNodes(out int nodes);
                if (hr < 0)
                    return hr;
                for (int i = 0; i < nodes; i++)
                {
                    ti.get_NodeType(i, out Guid type);
                    if (type == DeviceSpecific)
                    {
                        hr = ti.CreateNodeInstance(i, typeof(IKsControl).GUID, out object obj);
                        if (hr < 0)
                            return hr;
                        m_ksControl = (IKsControl)obj;
                        m_nodeId = i;
                        break;
                    }
                }
            }

            if (m_ksControl != null)
            {
                int rqsz = write ? size : 10;
                int hr = 0;
                KspNode xu = default(KspNode);
                xu.Property.Set = ExtensionUnit2263;
                xu.Property.Id = id;
                // KSPROPERTY_TYPE_SET or KSPROPERTY_TYPE_GET, combined with KSPROPERTY_TYPE_TOPOLOGY
                xu.Property.Flags = (write ? 2 : 1) | 0x10000000;
                xu.Node = m_nodeId;
                xu.Reserved = 0;
                IntPtr buff = IntPtr.Zero;

                try
                {
                    if (!write)
                        m_ksControl.KsProperty(ref xu, Marshal.SizeOf<KspNode>(xu), IntPtr.Zero, 0, ref rqsz);
                    buff = Marshal.AllocHGlobal(rqsz);
                    if (write)
                        Marshal.Copy(value, 0, buff, value.Length);

                    int i = 0;
                    do
                    {
                        hr = m_ksControl.KsProperty(ref xu, Marshal.SizeOf<KspNode>(xu), buff, rqsz, ref rqsz);

                        if (++i > 20)
                            break;
                    }
                    while (hr > 0);

                    if (hr < 0 || i > 20)
                        return hr;
                    if (!write)
                    {
                        Array.Resize(ref value, rqsz);
                        Marshal.Copy(buff, value, 0, rqsz);
                    }
                }
                catch (Exception)
                {
                }
                finally
                {
                    if (buff != IntPtr.Zero)
                        Marshal.FreeHGlobal(buff);
                }
            }

            return 0;
        }
        private int GetExtensionUnitControl(S2263XUControls id, int index, out int value, uint mask = 0xffffffff)
        {
            value = 0;
            byte[] buff = null;
            try
            {
                int hr = ExtensionUnitControl(false, (int)id, ref buff);
                if (hr < 0)
                    return hr;
                for (int i = 0; i < (buff.Length - index > 4 ? 4 : buff.Length - index); i++)
                    value |= (buff[index + i] << (i * 8));
                value &= (int)mask;
                for (int i = 0; ((int)mask & (1 << i)) == 0; i++) value >>= 1;
            }
            catch (Exception)
            {
            }
            return 0;
        }
        private int SetExtensionUnitControl(S2263XUControls id, int index, int value, uint mask = 0xffffffff)
        {
            byte[] buff = null;
            int r = 0;
            try
            {
                r = ExtensionUnitControl(false, (int)id, ref buff);
                if (r < 0)
                    return r;
                for (int i = 0; ((int)mask & (1 << i)) == 0; i++) value <<= 1;
                value &= (int)mask;
                for (int i = 0; i < (buff.Length - index > 4 ? 4 : buff.Length - index); i++)
                {
                    buff[index + i] &= (byte)~((int)mask >> (i * 8) & 0xff);
                    buff[index + i] |= (byte)((value >> (i * 8)) & 0xff);
                }
                r = ExtensionUnitControl(true, (int)id, ref buff);
            }
            catch (Exception)
            {
                return -1;
            }
            return r;
        }
        private int ExtensionUnitSelector(bool write, ref int input)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            IKsTopologyInfo ti = (IKsTopologyInfo)m_sCapture;
            if (ti == null)
                return -1;
            try
            {
                int hr = ti.get_NumNodes(out int nodes);
                if (hr < 0)
                    return hr;
                for (int n = 0; n < nodes; n++)
                {
                    ti.get_NodeType(n, out Guid type);

                    if (type == VideoSelector)
                    {
                        hr = ti.CreateNodeInstance(n, typeof(ISelector).GUID, out object obj);
                        if (hr < 0)
                            return hr;

                        ISelector sel = (ISelector)obj;
                        try
                        {
                            if (write)
                            {
                                hr = sel.get_NumSources(out int sources);
                                if (hr < 0)
                                    return hr;
                                if (sources < input)
                                    return -1;
                                hr = sel.put_SourceNodeId(input);
                                if (hr < 0)
                                    return hr;
                            }
                            else
                            {
                                hr = sel.get_SourceNodeId(out int src);
                                if (hr < 0)
                                    return hr;
                                input = src;
                            }
                        }
                        finally
                        {
                            ComObjects.Release(sel);
                            ComObjects.Release(obj);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return 0;
        }
        private int AMProcAmpProperty(bool write, VideoProcAmpProperty prop, ref int level)
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_sProcess == null)
                m_sProcess = (IAMVideoProcAmp)m_sCapture;

            if (write)
                return m_sProcess.Set(prop, level, VideoProcAmpFlags.Manual);

            return m_sProcess.Get(prop, out level, out VideoProcAmpFlags flags);
        }
        #endregion
        //------------------------------------------------------------------------
        #region Unit specific controls

        #region Board control
        /// <summary>
        /// Place the unit in firmware-update mode.
        /// </summary>
        public int FirmwareUpdateMode()
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, (int)S2263XUCommands.XU_COMMAND_FW_UPLOAD);
            }
            return -1;
        }
        /// <summary>
        /// Initiate a USB re-connect (USB only).
        /// </summary>
        /// <returns></returns>
        public int RebootEncoder()
        {
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_SYSTEM_REBOOT, 1);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, (int)S2263XUCommands.XU_COMMAND_REBOOT);
            }
            return -1;
        }
        /// <summary>
        /// Release USB/Kernel streaming resources.
        /// Caller must release all pins obtained using via DsEnumeratePins before calling the Close method.
        /// </summary>
        public void Close()
        {
            DestroySettingsGraph();
            if (m_type == BoardType.S2253)
                return;

            if (m_winusb != null)
                m_winusb.Dispose();
        }
        /// <summary>
        /// Check unit removal
        /// </summary>
        public bool DeviceRemoval()
        {
            // Check for unplugged cable or sleep mode
            if (m_sGraph == null)
                BuildSettingsGraph();

            int hr = 0;
            while (hr == 0)
            {
                hr = m_sEvent.GetEvent(out EventCode evCode, out IntPtr p1, out IntPtr p2, 20);
                if (hr == 0)
                {
                    hr = m_sEvent.FreeEventParams(evCode, p1, p2);
                    if (evCode == EventCode.Complete) return true;
                    if (evCode == EventCode.ErrorAbort) return true;
                    if (evCode == EventCode.DeviceLost) return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Select the unit for access
        /// </summary>
        public int Open()
        {
            if (m_sGraph == null)
                BuildSettingsGraph();

            if (m_type == BoardType.S2253)
                return 0;

            if (m_captureUvc == null)
                return -1;

            if (!GetWinusbPath(OsrDeviceInterface, ref m_captureUvc, out m_captureUsb))
                return -1;

            m_winusb = new WinUSB(m_captureUsb);
            return 0;
        }
        /// <summary>
        /// Using this method when settings graph is not built
        /// will result in the graph being built.
        /// </summary>
        /// <param name="messageHwnd"></param>
        /// <param name="removeMsg"></param>
        public void SetRemoveMsg(IntPtr messageHwnd, int removeMsg)
        {
            SetNotify(messageHwnd, removeMsg);
        }
        /// <summary>
        /// Send the Windows OS time to the firmware.
        /// We recommend that you do this just before beginning a
        /// record session so that the Unit's internal system clock is
        /// synchronized to the Windows OS clock.
        /// </summary>
        /// <param name="utc">True UTC timestamp, false if UTC time + timezone offset</param>
        public int SetClock(bool utc = false)
        {
            DateTime tp = utc ? DateTime.UtcNow : DateTime.Now;
            TimeSpan diff = tp - new DateTime(1970, 1, 1);
            TimeStamp clock = new TimeStamp
            {
                sec = Convert.ToUInt64(diff.TotalSeconds)
            };

            switch (m_type)
            {
                case BoardType.S2253: return m_s2253Cfg != null ? SetS2253Clock(ref clock) : -1;
                case BoardType.S2263:
                    int sz = Marshal.SizeOf(typeof(TimeStamp));
                    IntPtr buff = Marshal.AllocHGlobal(sz);
                    try
                    {
                        Marshal.StructureToPtr(clock, buff, false);
                        byte[] data = new byte[4 + sz];
                        data[0] = (byte)'T';
                        data[1] = (byte)'I';
                        data[2] = (byte)'M';
                        data[3] = (byte)'E';
                        Marshal.Copy(buff, data, 4, sz);

                        return OverlayData(data, 4 + sz, 0, 0, 0, 0, 0);
                    }
                    finally
                    {
                        if (buff != IntPtr.Zero)
                            Marshal.FreeHGlobal(buff);
                    }
            }

            return -1;
        }
        #endregion

        #region Preview
        /// <summary>
        /// VMR/EVR only: Repaint the preview image
        /// </summary>
        /// <param name="handle">Set new handle if not default</param>
        /// <returns>NotRunning if the preview is not running</returns>
        public int RepaintPreview(IntPtr handle = default)
        {
            if (handle != IntPtr.Zero)
                m_handle = handle;

            if (!m_videoRunning)
                return (int)ErrorType.NotRunning;

            int hr = -1;
            ManagedDC dc = new ManagedDC(m_handle); // Used to avoid "flicker"
            try
            {
                switch (m_preview)
                {
                    case Renderer.Vmr7:
                        hr = m_vV7Ctrl.SetVideoClippingWindow(m_handle);
                        m_vV7Ctrl.RepaintVideo(m_handle, dc.pointer);
                        break;
                    case Renderer.Vmr9:
                        hr = m_vV9Ctrl.SetVideoClippingWindow(m_handle);
                        m_vV9Ctrl.RepaintVideo(m_handle, dc.pointer);
                        break;
                    case Renderer.Evr:
                        hr = m_vMfCtrl.SetVideoWindow(m_handle);
                        m_vMfCtrl.RepaintVideo();
                        break;
                }
            }
            catch (COMException e)
            {
                if (e.ErrorCode != unchecked((int)0x8004020C))
                    throw;
            }
            finally
            {
                dc.Dispose();   // Must dispose or call restored DC
            }

            return hr;
        }
        /// <summary>
        /// VMR renderers: Resize the video within the graph FilterState
        /// </summary>
        /// <param name="rect"> The new rectangle to display the video in </param>
        /// <returns>NotRunning if the preview is not running</returns>
        public int ResizePreview(DsRect rect)
        {
            if (!m_videoRunning)
                return (int)ErrorType.NotRunning;

            switch (m_preview)
            {
                case Renderer.Vmr7: return m_vV7Ctrl.SetVideoPosition(null, rect);
                case Renderer.Vmr9: return m_vV9Ctrl.SetVideoPosition(null, rect);
                case Renderer.Evr: return m_vMfCtrl.SetVideoPosition(null, rect);
            }
            return -1;
        }
        /// <summary>
        ///  EVR/VMR only: Take an snapshot of the preview video
        /// </summary>
        /// <param name="data">Buffer to write to</param>
        /// <param name="size">The amount of bytes written</param>
        public int TakeSnapshot(ref byte[] data, ref int size)
        {
            int hr = 0;
            BitmapInfoHeader bih = new BitmapInfoHeader();
            bih.Size = Marshal.SizeOf(typeof(BitmapInfoHeader));
            IntPtr ptr = IntPtr.Zero;

            switch (m_preview)
            {
                case Renderer.Vmr7:
                    hr = m_vV7Ctrl.GetCurrentImage(out ptr);
                    if (hr < 0)
                        return hr;
                    Marshal.PtrToStructure(ptr, bih);
                    size = bih.Width * bih.Height * (bih.BitCount / 8);
                    Marshal.Copy(new IntPtr(ptr.ToInt64() + bih.Size), data, 0, size);
                    break;

                case Renderer.Vmr9:
                    hr = m_vV9Ctrl.GetCurrentImage(out ptr);
                    if (hr < 0)
                        return hr;
                    Marshal.PtrToStructure(ptr, bih);
                    size = bih.Width * bih.Height * (bih.BitCount / 8);
                    Marshal.Copy(new IntPtr(ptr.ToInt64() + bih.Size), data, 0, size);
                    break;

                case Renderer.Evr:
                    MFVideoNormalizedRect rects = new MFVideoNormalizedRect();
                    DsRect rect = new DsRect();
                    m_vMfCtrl.GetVideoPosition(rects, rect);
                    DsRect nrect = new DsRect();
                    nrect.left = 0;
                    nrect.top = 0;
                    nrect.right = m_previewRunning ? m_vWidth : m_rWidth;
                    nrect.bottom = m_previewRunning ? m_vHeight : m_rHeight;
                    m_vMfCtrl.SetVideoPosition(rects, nrect);
                    hr = m_vMfCtrl.GetCurrentImage(bih, out ptr, out int buffersize, out long timestamp);
                    m_vMfCtrl.SetVideoPosition(rects, rect);
                    if (hr < 0)
                        return hr;
                    Marshal.Copy(ptr, data, 0, buffersize);
                    size = buffersize;
                    break;
            }

            Marshal.FreeCoTaskMem(ptr);
            return hr;
        }
        #endregion
        
        #region GetFilter
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">FirmwareTimestamp&lt;31:27&gt; = day of 
        /// month where 0 indicates firmware built from a working tree 
        /// managed under CVS.
        /// <para>FirmwareTimestamp&lt;26:23&gt; = month of year with ones offset.</para>
        /// <para>FirmwareTimestamp&lt;22:16&gt; = year with epoch offset +2000.</para>
        /// <para>FirmwareTimestamp&lt;15:14&gt; = branch where
        /// "00" indicates development builds,
        /// "01" indicates beta builds,
        /// "11" indicates release builds.</para>
        /// <para>FirmwareTimestamp&lt;13:12&gt; = remainder of this null-terminated string.</para>
        /// <para>FirmwareTimestamp&lt;11:8&gt; = hour of day in a 24 hour clock.</para>
        /// <para>FirmwareTimestamp&lt;7:2&gt; = minutes after the hour +2.</para>
        /// <para>FirmwareTimestamp&lt;1:1&gt; = unused, set to zero.</para>
        /// <para>FirmwareTimestamp&lt;0:0&gt; = SDK flag 
        /// (we append a "!" if we modify the source tree).</para></param>
        public int GetFirmwareTimestamp(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_SERIAL_NUMBER, 4, out value);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value"> FirmwareVersion&lt;16:13&gt; = board revision with a = 0.
        /// FirmwareVersion&lt;11:8&gt; = SDK maintenance. 
        /// FirmwareVersion&lt;7:4&gt; = SDK minor.
        /// FirmwareVersion&lt;3:0&gt; = SDK major.</param>
        public int GetFirmwareVersion(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: int r = GetS2253Param(S2253Parameters.S2253_FIRMWARE_VERSION, out value); m_firmware = value; return r;
                case BoardType.S2263: int hr = GetExtensionUnitControl(S2263XUControls.XU_FIRMWARE_VERSION, 0, out value, 0xffff); value &= 0xffff; m_firmware = value; return hr;
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Serial number of Unit as integer</param>
        public int GetSerialNumber(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    byte[] serial = new byte[256];
                    int r = GetS2253SerialNumber(ref serial);
                    Array.Resize(ref serial, 12);
                    if (!int.TryParse(Encoding.Unicode.GetString(serial), out value))
                        return -1;
                    return r;
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_SERIAL_NUMBER, 0, out value);
            }
            return -1;
        }
        /// <summary>
        /// Return whether or not the preview graph is running
        /// </summary>
        public int GetPreviewStatus(ref bool value)
        {
            value = m_previewRunning || m_decodedRunning;
            return 0;
        }
        /// <summary>
        /// Return whether or not the record graph is running.
        /// </summary>
        public int GetRecordStatus(ref bool value)
        {
            value = m_recordRunning;
            return 0;
        }
        /// <summary>
        /// Return whether or not the audio graph is running.
        /// </summary>
        public int GetAudioStatus(ref bool value)
        {
            // if volume is 0, we should set the value to true since it means that audio is playing at max
            if (m_aBasic != null)
            {
                m_aBasic.get_Volume(out int volume);
                if (volume == 0)
                {
                    value = true;
                }
                else
                {
                    value = false;
                }
                return 0;
            }
            else
            {
                value = false;
                return 0;
            }
        }
        /// <summary>
        /// This command is valid for S2263-1U and S2263-2U AHD units.
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// 
        /// Returns the currently selected input standard.
        /// </summary>
        /// <param name="value">
        /// 0 indicates CVBS standard.
        /// 1 indicates AHD input standard.
        /// 2 indicates TVI input standard.
        /// 3 indicates CVI input standard.</param>
        public int GetAhdStandard(ref AhdStandard value)
        {
            int r = -1;
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263:
                    if (m_firmware <= 0 || m_firmware >= 0xd36)
                    {
                        r = GetExtensionUnitControl(S2263XUControls.XU_VIDEO_LOCK, 0, out int val, 0xff);
                        value = (AhdStandard)((val >> 1) & 3);
                    }
                    break;
            }
            return r;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Returns width (S2253-EC-xxx encoders)</param>
        public int GetVideoWidth(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Param(S2253Parameters.S2253_PREVIEW_WIDTH, out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 4, out value, 0xffff);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Returns height (S2253-EC-xxx encoders)</param>
        public int GetVideoHeight(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Param(S2253Parameters.S2253_PREVIEW_HEIGHT, out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 6, out value, 0xffff);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Returns framerate (S2263-1x-xx-AHD* encoders)</param>
        public int GetVideoFramerate(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 0, out value);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">0 indicates progressive source, 1 indicates interlaced source. 
        /// On HD AHD sources, this will return a value of 0 at 25 fps for HD-1020p and 30 fps for HD-720p sources.
        /// </param>
        public int GetVideoInterlace(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263:
                    int r = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 8, out value, 0xff);
                    value >>= 7;
                    return r;
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        public int GetVideoInfo(ref int width, ref int height, ref int framerate, ref int interlace)
        {
            int r = GetVideoWidth(ref width);
            if (r < 0)
                return r;
            r = GetVideoHeight(ref height);
            if (r < 0)
                return r;
            r = GetVideoFramerate(ref framerate);
            if (r < 0)
                return r;
            r = GetVideoInterlace(ref interlace);
            return r;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Returns true if the input is 
        /// horizontally and vertically locked or false if either is unlocked.</param>
        public int GetVideoLock(ref bool value)
        {
            switch (m_type)
            {
                case BoardType.S2253: int r, val; r = GetS2253Param(S2253Parameters.S2253_INPUT_HVLOCK, out val); value = val > 0; return r;
                case BoardType.S2263: r = GetExtensionUnitControl(S2263XUControls.XU_VIDEO_LOCK, 0, out val, 0xff); value = ((val & 1) == 1); return r;
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Input video standard.
        /// 1=NTSC family.
        /// 16=PAL family.</param>
        public int GetVideoStandard(ref int value)
        {
            int r, val;
            switch (m_type)
            {
                case BoardType.S2253: r = GetS2253Param(S2253Parameters.S2253_INPUT_VIDEO_STANDARD, out val); value = val == 2 ? (int)VideoStandard.Pal : (int)VideoStandard.Ntsc; return r;
                case BoardType.S2263: value = m_framerate == 25 ? (int)VideoStandard.Pal : (int)VideoStandard.Ntsc; return 0;
            }
            return -1;
        }
        #endregion
        #region SetFilter
        /// <summary>
        /// Default width and height will be set to 720x480 for NTSC or
        /// 720x576 for PAL. You can change the decoding resolution with 
        /// the SetPreviewSize method.
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Specify a VideoStandard value of NTSC  (1) or  PAL  (16)</param>
        public int SetVideoStandard(VideoStandard value)
        {
            m_standard = value;
            switch (m_standard)
            {
                case VideoStandard.Pal:
                    if (m_type == BoardType.S2253)
                    {
                        m_vWidth = m_rWidth = 720;
                        m_vHeight = m_rHeight = 576;
                    }
                    m_framerate = 25;
                    break;

                case VideoStandard.Ntsc:
                    if (m_type == BoardType.S2253)
                    {
                        m_vWidth = m_rWidth = 720;
                        m_vHeight = m_rHeight = 480;
                    }
                    m_framerate = 30;
                    break;
            }

            if (m_videoRunning)
                return (int)ErrorType.Running;

            if (m_type == BoardType.S2253)
            {
                SetS2253Param(S2253Parameters.S2253_INPUT_VIDEO_STANDARD, value == VideoStandard.Pal ? 2 : 1);
                SetS2253Param(S2253Parameters.S2253_OUTPUT_VIDEO_STANDARD, value == VideoStandard.Pal ? 2 : 1);
                SetInputCrop(0, 0, m_rWidth, m_rHeight);
            }

            return 0;
        }
        /// <summary>
        /// This command is valid for S2263-2R units.
        /// </summary>
        /// <param name="isPal">Specify an video standard of NTSC (false) or PAL (true)</param>
        public void ApplyRasterConfig(bool isPal)
        {
            if (m_type != BoardType.S2263)
                return;

            byte[,] cfgPipeA_NTSC_4_3_CVBS_720x480p =
            {
                { 0x14, 0x60}, { 0x15, 0x03}, { 0x16, 0xd3}, { 0x17, 0x80},
                { 0x18, 0x29}, { 0x19, 0x38}, { 0x1a, 0x47}, { 0x1c, 0x08},
                { 0x1d, 0x98}, { 0x2d, 0x45}, { 0x2e, 0x50}, { 0x30, 0x29},
                { 0x31, 0x65}, { 0x32, 0x78}, { 0x33, 0x16}, { 0x39, 0x0c}
            };
            byte[,] cfgPipeA_PAL_16_9_BT656_1080p =
            {
                { 0x14, 0x60}, { 0x15, 0x03}, { 0x16, 0xd3}, { 0x17, 0x80},
                { 0x18, 0x29}, { 0x19, 0x38}, { 0x1a, 0x47}, { 0x1c, 0x0a},
                { 0x1d, 0x50}, { 0x2d, 0x45}, { 0x2e, 0x40}, { 0x30, 0x29},
                { 0x31, 0x61}, { 0x32, 0x78}, { 0x33, 0x16}, { 0x39, 0x0c}
            };

            byte[,] cfgPipeA_4_3_CVBS_720x576 = cfgPipeA_PAL_16_9_BT656_1080p;
            byte[,] cfgPipeA = isPal ? cfgPipeA_4_3_CVBS_720x576 : cfgPipeA_NTSC_4_3_CVBS_720x480p;

            lock (m_lockI2C)
            {
                for (int i = 0; i < cfgPipeA.GetLength(0); i++)
                {
                    SetExtensionUnitControl(S2263XUControls.XU_DEBUG_REG_ADDR, 0, cfgPipeA[i, 0]);
                    SetExtensionUnitControl(S2263XUControls.XU_DEBUG_REG_VALUE, 0, cfgPipeA[i, 1]);
                }
            }
        }
        /// <summary>
        /// Checks the state of the video decoder encode lock state. If the video decoder has encode lock, 
        /// it means data is coming in from the input of the board. If there is no data coming from the device input then
        /// it means that the video cable is not plugged in.<para/>
        /// 
        /// The encode lock register (value of 0x10) is available in everything but Broadcom and Intelquicksync decoders.
        /// Therefore, use this when those decoders are selected or when in record mode
        /// </summary>
        public bool CheckEncoderConnected()
        {
            if (m_type != BoardType.S2263)
                return true;

            if (!m_decodedRunning && !m_recordRunning)
                return true;

            int val;
            lock (m_lockI2C)
            {
                SetExtensionUnitControl(S2263XUControls.XU_DEBUG_REG_ADDR, 0, 1);
                GetExtensionUnitControl(S2263XUControls.XU_DEBUG_REG_VALUE, 0, out val);
            }
            return (val & 0x80) != 0x80;
        }
        /// <summary>
        /// This command is valid for S2263-1R and S2253-2R units.
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="active">Enable or disable the color killer</param>
        public int EnableColorkiller(bool active)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, active ? (int)S2263XUCommands.XU_COMMAND_COLORKILLER_ENABLE : (int)S2263XUCommands.XU_COMMAND_COLORKILLER_DISABLE);
            }
            return -1;
        }
        /// <summary>
        /// This command is valid for S2263-1R and S2253-2R units.
        /// Returns: A value of zero indicates success.
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="active">Enable or disable the message drawn when no valid video stream is detected</param>
        public int EnableVideoLockMessage(bool active)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, active ? (int)S2263XUCommands.XU_COMMAND_ENABLE_NO_LOCK_MSG : (int)S2263XUCommands.XU_COMMAND_DISABLE_NO_LOCK_MSG);
            }
            return -1;
        }
        /// <summary>
        /// Pause the encoder feed to prevent frame accumulation
        /// </summary>
        public void PauseEncoderFeed()
        {
            if (m_type != BoardType.S2263)
                return;

            if(m_decodedRunning)
            {
                SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, (int)S2263XUCommands.XU_COMMAND_CAPTURE_PAUSE);
            }
        }
        /// <summary>
        /// Resume the paused encoder feed
        /// </summary>
        public void ResumeEncoderFeed()
        {
            if (m_type != BoardType.S2263)
                return;

            if(m_decodedRunning)
            {
                SetExtensionUnitControl(S2263XUControls.XU_COMMAND, 0, (int)S2263XUCommands.XU_COMMAND_CAPTURE_RESUME);
            }
        }
        /// <summary>
        /// Set the stream type that the device uses to send the data
        /// </summary>
        public int SetStreamType(StreamType value)
        {
            if (m_videoRunning) 
                return (int)ErrorType.Running;
            
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 5, (int)value, 0x0f);
            }
            return -1;
        }
        #endregion

        #region Misc
        /// <summary>
        /// Starts batch preview with the specified vido decoder in "BuildDecodedPreviewGraph"
        /// </summary>
        public int StartDecodedPreview()
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            SetStreamType(StreamType.MPEGTSAudio);
            int hr = BuildDecodedPreviewGraph();
            if (hr != 0)
                return hr;

            // Set settings for the video stream
            if (m_accel == Decoder.Microsoft || m_accel == Decoder.Broadcom)
                m_vFilt.SetSyncSource(null);
            hr = m_vMedia.Run();

            //Check if the stream is running
            if (hr >= 0)
            {
                hr = m_vMedia.GetState(3000, out FilterState state);
                if (hr == 0 && state != FilterState.Running)
                    return -1;
                m_videoRunning = true;
                m_decodedRunning = true;
            }

            return hr;
        }
        /// <summary>
        /// Starts batch preview with the specified vido decoder in "BuildDecodedRecordGraph"
        /// </summary>
        public int StartDecodedRecord()
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            SetStreamType(StreamType.MPEGTSAudio);
            int hr = BuildDecodedRecordGraph();
            if (hr != 0)
                return hr;

            // Set settings for the video stream
            SetFileName(m_file);
            if (m_accel == Decoder.Microsoft || m_accel == Decoder.Broadcom)
                m_vFilt.SetSyncSource(null);
            hr = m_vMedia.Run();

            //Check if the stream is running
            if (hr >= 0)
            {
                hr = m_vMedia.GetState(3000, out FilterState state);
                if (hr == 0 && state != FilterState.Running)
                    return -1;
                m_videoRunning = true;
                m_decodedRunning = true;
                m_recordRunning = true;
            }

            return hr;
        }
        /// <summary>
        /// Starts batch preview.
        /// </summary>
        public int StartPreview()
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;

            int hr = BuildPreviewGraph();
            if (hr != 0)
                return hr;

            // Set settings for the video stream
            m_vFilt.SetSyncSource(null);
            hr = m_vMedia.Run();

            //Check if the stream is running
            if (hr >= 0)
            {
                hr = m_vMedia.GetState(3000, out FilterState state);
                if (hr == 0 && state != FilterState.Running)
                    return -1;
                m_videoRunning = true;
                m_previewRunning = true;
            }

            return hr;
        }
        /// <summary>
        /// Starts batch record using the null render capture method.
        /// </summary>
        public int StartRecord()
        {
            if (m_recordRunning)
                return (int)ErrorType.Running;
            SetStreamType(StreamType.MPEGTSAudio);
            int hr = BuildRecordGraph();
            if (hr != 0)
                return hr;

            // Set settings for the video stream
            if (m_file != "")
                SetFileName(m_file);
            hr = m_rMedia.Run();

            //Check if the stream is running
            if (hr >= 0)
            {
                hr = m_rMedia.GetState(3000, out FilterState state);
                if (hr == 0 && state != FilterState.Running)
                    return -1;
                m_recordRunning = true;
            }

            return hr;
        }
        /// <summary>
        /// Stops the capturing stream
        /// </summary>
        public int StopRecord()
        {
            m_recordRunning = false;
            m_rMedia?.Stop();

            m_rGraph?.RemoveFilter(m_rCrossbar);
            if (m_rCrossbar != null)
                ComObjects.Release(m_rCrossbar);
            m_rCrossbar = null;

            m_rGraph?.RemoveFilter(m_rCapture);
            if (m_rCapture != null)
                ComObjects.Release(m_rCapture);
            m_rCapture = null;
            m_rAnDec = null;

            m_rGraph?.RemoveFilter(m_rSample);
            if (m_rSample != null)
                ComObjects.Release(m_rSample);
            m_rSample = null;
            m_rISample = null;
            m_rGraph?.RemoveFilter(m_dump);
            if (m_dump != null)
                ComObjects.Release(m_dump);
            m_dump = null;
            m_rGraph?.RemoveFilter(m_rNull);
            if (m_rNull != null)
                ComObjects.Release(m_rNull);
            m_rNull = null;
            
            if (m_rGraph != null)
                ComObjects.Release(m_rGraph);
            m_rGraph = null;
            m_rFilt = null;
            m_rMedia = null;

            return 0;
        }
        /// <summary>
        /// Stops the capturing stream
        /// <para> This function should be called externally
        /// if the capturing stream is going to switch from 
        /// normal preview to record session</para>
        /// </summary>
        public int StopStream()
        {
            m_videoRunning = false;
            m_previewRunning = false;
            m_decodedRunning = false;
            m_vMedia?.Stop();

            m_vGraph?.RemoveFilter(m_vCrossbar);
            if (m_vCrossbar != null)
                ComObjects.Release(m_vCrossbar);
            m_vCrossbar = null;

            m_vGraph?.RemoveFilter(m_vCapture);
            if (m_vCapture != null)
                ComObjects.Release(m_vCapture);
            m_vCapture = null;
            m_vAnDec = null;

            m_vGraph?.RemoveFilter(m_vSample);
            if (m_vSample != null)
                ComObjects.Release(m_vSample);
            m_vSample = null;
            m_vISample = null;
            m_vGraph?.RemoveFilter(m_vTee);
            if(m_vTee != null)
                ComObjects.Release(m_vTee);
            m_vTee = null;
            m_vGraph?.RemoveFilter(m_dump);
            if (m_dump != null)
                ComObjects.Release(m_dump);
            m_dump = null;
            
            m_vGraph?.RemoveFilter(m_vTsoutput);
            if (m_vTsoutput != null)
                ComObjects.Release(m_vTsoutput);
            m_vTsoutput = null;
            m_vGraph?.RemoveFilter(m_vDemux);
            if (m_vDemux != null)
                ComObjects.Release(m_vDemux);
            m_vDemux = null;
            
            m_vGraph?.RemoveFilter(m_vDecoder);
            if (m_vDecoder != null)
                ComObjects.Release(m_vDecoder);
            m_vDecoder = null;
            m_vGraph?.RemoveFilter(m_vColorconv);
            if (m_vColorconv != null)
                ComObjects.Release(m_vColorconv);
            m_vColorconv = null;
            
            m_vV7Deint = null;
            m_vV7Ctrl = null;
            m_vV7Filt = null;
            m_vV9Deint = null;
            m_vV9Ctrl = null;
            m_vV9Filt = null;
            m_vMfDeint = null;
            if (m_vOMfDeint != null)
                ComObjects.Release(m_vOMfDeint);
            m_vOMfDeint = null;
            m_vMfCtrl = null;
            if (m_vOMfCtrl != null)
                ComObjects.Release(m_vOMfCtrl);
            m_vOMfCtrl = null;
            m_vMfSvc = null;
            m_vQualProp = null;
            m_vGraph?.RemoveFilter(m_vRenderer);
            if (m_vRenderer != null)
                ComObjects.Release(m_vRenderer);
            m_vRenderer = null;
            
            if (m_vGraph != null)
                ComObjects.Release(m_vGraph);
            m_vGraph = null;
            m_vFilt = null;
            m_vMedia = null;

            return 0;
        }
        /// <summary>
        /// Sets the video sample callback on the record graph while a plain record session runs,
        /// otherwise on the decoded preview graph.
        /// </summary>
        /// <param name="cb">The callback, if not set write NULL</param>
        public int RegisterCallback(SampleGrabberCB.callback cb)
        {
            if (m_rISample == null && m_vISample == null)
                return (int)ErrorType.NotRunning;

            int hr = -1;
            if (cb != null)
            {
                if (m_recordRunning && !m_decodedRunning)
                {
                    m_rCallback = new SampleGrabberCB();
                    m_rCallback.sampleEvent += cb;
                    hr = m_rISample.SetCallback(m_rCallback, 0);
                }
                else
                {
                    m_vCallback = new SampleGrabberCB();
                    m_vCallback.sampleEvent += cb;
                    hr = m_vISample.SetCallback(m_vCallback, 0);
                }
            }
            else
            {
                if (m_recordRunning && !m_decodedRunning)
                {
                    m_rCallback = null;
                    hr = m_rISample.SetCallback(null, 0);
                }
                else
                {
                    m_vCallback = null;
                    hr = m_vISample != null ? m_vISample.SetCallback(null, 0) : 0;
                }
            }
            return hr;
        }
        /// <summary>
        /// This will return the calculated capture-frame-rate at whatever the physical 
        /// resolution is.The capture-frame-rate may not be ascurate untill re-buffering is complete.
        /// </summary>
        public int GetCaptureFramecount(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_H264_PROFILE, 0, out value);
            }
            return -1;
        }
        /// <summary>
        /// Gets the selected video decoder
        /// </summary>
        /// <param name="value">Selected video decoder</param>
        public void GetDecoderType(out Decoder value)
        {
            value = m_accel;
        }
        /// <summary>
        /// Set a video accelerator to use
        /// </summary>
        /// <param name="value">Value of deoder to set (Not recommended for most users)</param>
        public void SetDecoderType(Decoder value)
        {
            if (m_videoRunning)
                return;

            m_accel = value;
        }
        public int SetFileName(string file)
        {
            if (m_recordRunning)
                return (int)ErrorType.Running;

            m_file = file;

            if (m_dump != null)
                ((IFileSinkFilter)m_dump).SetFileName(file, null);

            return 0;
        }
        /// <summary>
        /// Calculates the average frame display rate.
        /// The frame rate returned will be approximately 29.97 at 720x480 input resolution, 
        /// or 24.99 at 720x576 input resolution.
        /// Lower input resolutions will display up to 60 frames/sec.
        /// </summary>
        /// <param name="value">Average frame rate.</param>
        public int GetPreviewFramerate(ref float value)
        {
            if (!m_previewRunning && !m_decodedRunning)
                return (int)ErrorType.NotRunning;

            if (m_vQualProp != null)
            {
                int hr = m_vQualProp.get_AvgFrameRate(out int rate);
                value = rate / 100.0f;
                return hr;
            }

            return -1;
        }
        /// <summary>
        /// Get video resolution
        /// </summary>
        /// <param name="width">Width of the stream</param>
        /// <param name="height">Height of the stream</param>
        public void GetPreviewSize(out int width, out int height)
        {
            width = m_vWidth;
            height = m_vHeight;
        }
        /// <summary>
        /// SetVideoStandard resets the decoder to its default full-scale resolution
        /// Therefore call this function after setting the video standard to change
        /// the decoder resolution. 
        /// This method will set the decoding pixel resolution of the decoder for capture-to-preview.
        /// Reducing the pixels does not reduce the output resolution.
        /// </summary>
        /// <param name="width">Horizontal resolution</param>
        /// <param name="height">Vertical resolution</param>
        public void SetPreviewSize(int width, int height)
        {
            m_vWidth = width;
            m_vHeight = height;
        }
        public void GetRecordSize(out int width, out int height)
        {
            width = m_rWidth;
            height = m_rHeight;
        }
        public void SetRecordSize(int width, int height)
        {
            m_rWidth = width;
            m_rHeight = height;
        }
        public void GetRendererType(out Renderer value)
        {
            value = m_preview;
        }
        public void SetRendererType(Renderer value)
        {
            if (m_videoRunning)
                return;

            m_preview = value;
        }
        /// <summary>
        /// Specify the incoming video input standard.
        /// This command is valid for S2263-1U and S2263-2U AHD units.
        /// </summary>
        /// <param name="standard">Specify the incoming video input standard</param>
        /// <param name="width">Value depends on the selected firmware.</param>
        /// <param name="height">Value depends on the selected firmware.</param>
        /// <param name="framerate">Change the encoder rate.
        /// <para>(S2263-1U-xx-AHD*) Specify a new encode frame-rate in millihertz.</para>
        /// <para>0 = specify the encoder frame-rate to match the input frame rate.</para>
        /// <para>25000 = 25 frames-per-second sample frequency.</para>
        /// <para>30000 = 30 frames-per-second sample frequency.</para>
        /// <para>50000 = 50 frames-per-second sample frequency</para>
        /// <para>60000 = 60 frames-per-second sample frequency</para></param>
        public int SetAhdStandard(AhdStandard standard, int width, int height, int framerate)
        {
            int hr = -1;
            if (m_type != BoardType.S2263 || m_firmware < 0x100a)
                return hr;

            if (width != 0 || height != 0)
            {
                if (standard == AhdStandard.Cvbs)
                    if ((width != 720 || (height != 480 && height != 576)))
                        return hr;

                switch (framerate)
                {
                    case 50000:
                    case 60000:
                        if (width != 1280 && height != 720) return hr;
                        break;

                    case 25000:
                    case 30000:
                        if ((width != 1280 || height != 720) &&
                            (width != 1920 || height != 1080)) return hr;
                        break;
                    default: break;
                }
            }

            hr = SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 0, framerate);
            if (hr != 0)
                return hr;

            hr = SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 4, width, 0xffff);
            if (hr != 0)
                return hr;
            hr = SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 6, height, 0xffff);
            if (hr != 0)
                return hr;
            hr = SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_FRAMERATE, 9, (byte)standard << 1, 0xff);

            return hr;
        }
        public int GetAspectRatio(ref AspectRatio value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: int r = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 8, out int val, 0xc0); value = (AspectRatio)val; return r;
            }
            return -1;
        }
        /// <summary>
        /// Specify a value of zero to pass through the aspect ratio of the input video signal.
        /// Specify a value of 1 to fill the entire overlay window (letterbox or expand, depending on the input video signal).
        /// Specify a value of 2 to force the overlay window to 16:9.
        /// </summary>
        public int SetAspectRatio(AspectRatio value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 8, (int)value, 0xc0);
            }
            return -1;
        }
        public int GetBitrate(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Bitrate(out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 0, out value, 0x7fff);
            }
            return -1;
        }
        public int SetBitrate(ref int value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Bitrate(value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 0, value < 100? 100: value > 20000? 20000: value, 0x7fff);
            }
            return -1;
        }
        public int GetFixedQp(ref int iframeQp, ref int pframeQp)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = GetS2253Param(S2253Parameters.S2253_CAPTURE_INTRAFRAMEQP, out iframeQp);
                    if (r < 0)
                        return r;
                    r = GetS2253Param(S2253Parameters.S2253_CAPTURE_INTERPFRAMEQP, out pframeQp);
                    return r;
                case BoardType.S2263:
                    int s = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 7, out iframeQp, 63);
                    if (s < 0)
                        return s;
                    return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 8, out pframeQp, 63);
            }
            return -1;
        }
        /// <summary>
        /// Sets fixed H264 Quantization Param Intraframes (Values -1 to 42 are valid)
        /// </summary>
        public int SetFixedQp(int iframeQp, int pframeQp)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    if (iframeQp < -1 || iframeQp > 42 || pframeQp < -1 || pframeQp > 45)
                        return -1;

                    SetS2253Param(S2253Parameters.S2253_CAPTURE_INTRAFRAMEQP, iframeQp);
                    SetS2253Param(S2253Parameters.S2253_CAPTURE_INTERPFRAMEQP, pframeQp);
                    return 0;
                case BoardType.S2263:
                    int r = SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 7, iframeQp, 63);
                    if (r < 0)
                        return r;
                    return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 8, pframeQp, 63);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">GOP (Group Of Pictures) size of the stream
        /// Each GOP consists of 1 IDR-frame and several P-frames.</param>
        public int GetGopSize(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Param(S2253Parameters.S2253_CAPTURE_GOPSIZE, out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 2, out value, 0xff);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Specify a number of video frames per IDR-frame. 
        /// The range of IDR-frames must be between 1 and 127 frames. 
        /// Specify 0 to disable this feature, which configures the firmware to encode I-Frames only.</param>
        public int SetGopSize(int value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;

            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_CAPTURE_GOPSIZE, value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 2, value & 0xff, 0xff);
            }
            return -1;
        }
        public int GetH264Level(ref H264Level value)
        {
            switch (m_type)
            {
                case BoardType.S2253: int r = GetS2253Param(S2253Parameters.S2253_CAPTURE_H264_LEVEL, out int v); value = (H264Level)v; return r;
                case BoardType.S2263:
                    int hr = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, out int val, 0xf);
                    switch (val)
                    {
                        case 0: value = H264Level.L1_0; break;
                        case 1: value = H264Level.L1B; break;
                        case 2: value = H264Level.L1_1; break;
                        case 3: value = H264Level.L1_2; break;
                        case 4: value = H264Level.L1_3; break;
                        case 5: value = H264Level.L2_0; break;
                        case 6: value = H264Level.L2_1; break;
                        case 7: value = H264Level.L2_2; break;
                        case 8: value = H264Level.L3_0; break;
                        case 9: value = H264Level.L3_1; break;
                        case 10: value = H264Level.L3_2; break;
                        case 11: value = H264Level.L4_0; break;
                        case 12: value = H264Level.L4_1; break;
                        case 13: value = H264Level.L4_2; break;
                        case 14: value = H264Level.L5_0; break;
                    }
                    return hr;
            }
            return -1;
        }
        public int SetH264Level(H264Level value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_CAPTURE_H264_LEVEL, (int)value);
                case BoardType.S2263:
                    int shift = 0;
                    switch (value)
                    {
                        case H264Level.L1_0: shift = 0; break;
                        case H264Level.L1B: shift = 1; break;
                        case H264Level.L1_1: shift = 2; break;
                        case H264Level.L1_2: shift = 3; break;
                        case H264Level.L1_3: shift = 4; break;
                        case H264Level.L2_0: shift = 5; break;
                        case H264Level.L2_1: shift = 6; break;
                        case H264Level.L2_2: shift = 7; break;
                        case H264Level.L3_0: shift = 8; break;
                        case H264Level.L3_1: shift = 9; break;
                        case H264Level.L3_2: shift = 10; break;
                        case H264Level.L4_0: shift = 11; break;
                        case H264Level.L4_1: shift = 12; break;
                        case H264Level.L4_2: shift = 13; break;
                        case H264Level.L5_0: shift = 14; break;
                    }
                    return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, shift, 0xf);
            }
            return -1;
        }
        public int GetH264Profile(ref H264Profile value)
        {
            switch (m_type)
            {
                case BoardType.S2253: int r = GetS2253Param(S2253Parameters.S2253_CAPTURE_H264_PROFILE, out int val); value = (H264Profile)val; return r;
                case BoardType.S2263:
                    int hr = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, out int v, 0x30);
                    switch (v)
                    {
                        case 1: value = H264Profile.Main; break;
                        case 3: value = H264Profile.High; break;
                        default: value = H264Profile.Baseline; break;
                    }
                    return hr;
            }
            return -1;
        }
        public int SetH264Profile(H264Profile value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_CAPTURE_H264_PROFILE, (int)value);
                case BoardType.S2263:
                    int shift = 0;
                    switch (value)
                    {
                        case H264Profile.Main: shift = 1; break;
                        case H264Profile.High: shift = 3; break;
                    }
                    return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, shift, 0x30);
            }
            return -1;
        }
        /// <summary>
        /// Valid only for S2263-1A or S2263-1R units.
        /// Only supported in firmware versions 1.0.5+ For this command, the input parameter is
        /// a value from 0-2 for ports 0 through 2, corresponding to PIPE-A, PIPE-B and PIPE-R
        /// respectively. The READ command returns the previous selection.
        /// </summary>
        /// <param name="value">Returns the pipeline being selected, where 0=PIPE_A, 1=PIPE_B, 2=PIPE_R.</param>
        public int GetInput(ref int value)
        {
            return ExtensionUnitSelector(false, ref value);
        }
        /// <summary>
        /// Valid only for S2263-1A or S2263-1R units.
        /// Only supported in firmware versions 1.0.5+ For this command, the input parameter is
        /// a value from 0-2 for ports 0 through 2, corresponding to PIPE-A, PIPE-B and PIPE-R
        /// respectively. The READ command returns the previous selection.
        /// </summary>
        public int SetInput(int value)
        {
            return ExtensionUnitSelector(true, ref value);
        }
        /// <summary>
        /// Valid only for S2253 units.
        /// </summary>
        public int GetInputCrop(ref int left, ref int top, ref int width, ref int height)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = GetS2253Param(S2253Parameters.S2253_INPUT_CROP_LEFT, out left);
                    if (r < 0)
                        return r;
                    r = GetS2253Param(S2253Parameters.S2253_INPUT_CROP_TOP, out top);
                    if (r < 0)
                        return r;
                    r = GetS2253Param(S2253Parameters.S2253_INPUT_CROP_WIDTH, out width);
                    if (r < 0)
                        return r;
                    r = GetS2253Param(S2253Parameters.S2253_INPUT_CROP_HEIGHT, out height);
                    return r;
            }
            return -1;
        }
        /// <summary>
        /// <para>Valid only for S2253 units.</para>
        /// <para>Use these parameters to crop input resolution to 
        /// less than the encode resolution (typically 720x480 or 720x576).</para>
        /// <para>The following limitations apply:</para>
        /// <para>Valid Capture InputCrop Left parameters = 320, 352, 368, 400, 432, or 480.</para>
        /// <para>Valid Capture InputCrop Width parameters = 320, 352, 368, 400, 432, or 480.</para>
        /// <para>Valid Capture InputCrop Top value = may be between 32 and 0.</para>
        /// <para>Valid Capture InputCrop Height value = may be between 0 and 32 
        /// less than the value in Capture Height, but must be a multiple of 16. 
        /// Specify zero to disable this feature.</para>
        /// </summary>
        public int SetInputCrop(int left, int top, int width, int height)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = SetS2253Param(S2253Parameters.S2253_INPUT_CROP_LEFT, left);
                    if (r < 0)
                        return r;
                    r = SetS2253Param(S2253Parameters.S2253_INPUT_CROP_TOP, top);
                    if (r < 0)
                        return r;
                    r = SetS2253Param(S2253Parameters.S2253_INPUT_CROP_WIDTH, width);
                    if (r < 0)
                        return r;
                    r = SetS2253Param(S2253Parameters.S2253_INPUT_CROP_HEIGHT, height);
                    return r;
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Value depends on FirmwareVersion. Use this
        /// method to determine how the hardware will remove interlacing artifacts
        /// if the video input is interlaced.</param>
        public int GetInterlaceMode(ref InterlaceMode value)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    GetS2253Param(S2253Parameters.S2253_DEINTERLACE, out int val);
                    value = InterlaceMode.Deinterlace;
                    if (val == 1)
                        return 0;

                    int r = GetS2253Param(S2253Parameters.S2253_INTERPOLATE, out val);
                    value = val == 1 ? InterlaceMode.Interpolate : InterlaceMode.Interlace;
                    return r;
                case BoardType.S2263:
                    int hr = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 5, out int mode, 0xf0);
                    value = (InterlaceMode)mode;
                    return hr;
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="value">Value may be one of the enumerated values.</param>
        public int SetInterlaceMode(InterlaceMode value)
        {
            m_interl = value;
            switch (m_type)
            {
                case BoardType.S2253:
                    SetS2253Param(S2253Parameters.S2253_INTERPOLATE, value == InterlaceMode.Interpolate ? 1 : 0);
                    return SetS2253Param(S2253Parameters.S2253_DEINTERLACE, value == InterlaceMode.Deinterlace ? 1 : 0);
                case BoardType.S2263:
                    if (value == InterlaceMode.Deinterlace)
                        value = InterlaceMode.Interpolate;
                    return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 5, (int)value, 0xf0);
            }
            return -1;
        }
        /// <summary>
        /// Gets the JPEG capture image quality level.
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        public int GetJpegQuality(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Param(S2253Parameters.S2253_CAPTURE_JPEG_QUALITY, out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_FIRMWARE_TIMESTAMP, 9, out value, 0x7f);
            }
            return -1;
        }
        /// <summary>
        /// Specify a value = 0 to 100. Quality can be adjusted on the fly.
        /// </summary>
        public int SetJpegQuality(int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_CAPTURE_JPEG_QUALITY, value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_FIRMWARE_TIMESTAMP, 9, Math.Min(value, 100), 0x7f);
            }
            return -1;
        }
        /// <summary>
        /// Read the current rate-control mode..
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="vbr">constant bit rate (CBR) or variable bit rate (VBR)</param>
        public int GetRateMode(ref bool vbr)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: int r = GetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, out int val, 0xc0); vbr = val > 0; return r;
            }
            return -1;
        }
        /// <summary>
        /// Value = 0 is constant bit rate (CBR), value = 1 is variable bit rate (VBR). 
        /// When switching from CBR to VBR must set bitrate to be as 
        /// less as possible then increase it.
        /// </summary>
        public int SetRateMode(bool vbr)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_VIDDEC_INTERLACED, 4, vbr ? 1 : 0, 0xc0);
            }
            return -1;
        }
        public int GetBrightness(ref int level)
        {
            return AMProcAmpProperty(false, VideoProcAmpProperty.Brightness, ref level);
        }
        public int GetContrast(ref int level)
        {
            return AMProcAmpProperty(false, VideoProcAmpProperty.Contrast, ref level);
        }
        public int GetHue(ref int level)
        {
            return AMProcAmpProperty(false, VideoProcAmpProperty.Hue, ref level);
        }
        public int GetSaturation(ref int level)
        {
            return AMProcAmpProperty(false, VideoProcAmpProperty.Saturation, ref level);
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="level">-128 (darkest) to + 127 (brightest). Sets the video overlay brightness immediately.</param>
        public int SetBrightness(ref int level)
        {
            return AMProcAmpProperty(true, VideoProcAmpProperty.Brightness, ref level);

        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// 
        /// Valid only for S2253 units.
        /// </summary>
        public int SetCombFilter(ref CombFilter value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_VIDREG_WRITE, 0x1A00 | (((int)value & 3) << 2));
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// 
        /// Valid only for S2253 units.
        /// </summary>
        public int SetChromaFilter(ref ChromaFilter value)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = SetS2253Param(S2253Parameters.S2253_VIDREG_WRITE, 0x1B10 | ((int)value & 7));
                    if (r < 0)
                        return r;
                    r = SetS2253Param(S2253Parameters.S2253_VIDREG_WRITE, 0x0E00 | ((int)value & 3));
                    return r;
            }
            return -1;
        }
        public int SetContrast(ref int level)
        {
            return AMProcAmpProperty(true, VideoProcAmpProperty.Contrast, ref level);
        }
        public int SetHue(ref int level)
        {
            return AMProcAmpProperty(true, VideoProcAmpProperty.Hue, ref level);
        }
        public int SetSaturation(ref int level)
        {
            return AMProcAmpProperty(true, VideoProcAmpProperty.Saturation, ref level);
        }
        #endregion
        #region Audio
        /// <summary>
        /// Starts batch audio capture and playback.
        /// </summary>
        public int StartAudio()
        {
            if (m_audioRunning)
                return (int)ErrorType.Running;

            int hr = BuildAudioGraph();
            if (hr != 0)
                return hr;
            // Set settings for the audio stream
            hr = m_aMedia.Run();

            //Check if the stream is running
            if (hr >= 0)
            {
                hr = m_aMedia.GetState(3000, out FilterState state);
                if (hr == 0 && state != FilterState.Running)
                    return -1;
                m_audioRunning = true;
            }

            return hr;
        }
        /// <summary>
        /// Stops the capturing stream
        /// </summary>
        public int StopAudio()
        {
            m_audioRunning = false;
            m_aMedia?.Stop();
            m_aMedia = null;

            m_aGraph?.RemoveFilter(m_aCapture);
            if (m_aCapture != null)
                ComObjects.Release(m_aCapture);
            m_aCapture = null;

            m_aGraph?.RemoveFilter(m_aSample);
            if (m_aSample != null)
                ComObjects.Release(m_aSample);
            m_aSample = null;
            m_aISample = null;

            if (m_aGraph != null)
                ComObjects.Release(m_aGraph);
            m_aGraph = null;
            m_aBasic = null;

            return 0;
        }
        /// <summary>
        /// This method is used to set the ISampleGrabberCB implemented object,
        /// normally set from inside the host application.
        /// This method's primary responsibility is the application to set the 
        /// callack delegate function and instantiate the SampleGrabberCB object.
        /// The SampleGrabberCB callback function will have an input parameter that
        /// consists of a pointer to the frames data.
        /// </summary>
        /// <param name="cb">The callback, if not set write NULL</param>
        public int RegisterAudioCallback(SampleGrabberCB.callback cb)
        {
            if (m_aISample == null)
                return (int)ErrorType.NotRunning;

            if (cb != null)
            {
                m_aCallback = new SampleGrabberCB();
                m_aCallback.sampleEvent += cb;
                return m_aISample.SetCallback(m_aCallback, 0);
            }
            else
            {
                m_aCallback = null;
                return m_aISample.SetCallback(null, 0);
            }
        }
        /// <summary>
        /// <para>Returns: A value of zero indicates success.</para>
        /// <para>A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </para>
        /// <para>Controls the level of volume in the audio playback.</para>
        /// <para>Values vary from -100 dB to 0 dB.</para>
        /// <para>Specify a value of -100 to mute the playback.</para>
        /// <para>Specify 0 for maximum gain.</para>
        /// <para>This method is able to set the value while the audio renderer is running.</para>
        /// </summary>
        public int SetAudioVolume(int dBVal)
        {
            if (m_aBasic != null)
            {
                if (dBVal < -100)
                {
                    dBVal = -100;
                }
                if (dBVal > 0)
                {
                    dBVal = 0;
                }
                return m_aBasic.put_Volume(dBVal * 100);
            }
            return 0;
        }
        /// <summary>
        /// Bitrate value 0 means that the encoder tries to use the multiplexed TS 
        /// stream as is without any transcoding, which means that no valid bitrate values
        /// are available (hence "BITRATE_FOLLOW_SRC").
        /// This value will not be valid until start preview or start record is called
        /// </summary>
        public int GetAudioBitrate(ref AudioBitrate value)
        {
            switch (m_type)
            {
                case BoardType.S2253: int r = GetS2253Param(S2253Parameters.S2253_CAPTURE_ABITRATE, out int val); value = (AudioBitrate)val; return r;
                case BoardType.S2263: int hr = GetExtensionUnitControl(S2263XUControls.XU_AUDIO_BITRATE, 0, out int v, 0xffff); value = (AudioBitrate)v; return hr;
            }
            return -1;
        }
        /// <summary>
        /// Specify a value of 96K, 128K, 192K, 256K, 224K bits-per-second.
        /// <para>Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.</para>
        /// </summary>
        public int SetAudioBitrate(AudioBitrate value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_CAPTURE_ABITRATE, (int)value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_AUDIO_BITRATE, 0, (int)value);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        /// <param name="agc">true if enabled, false if disabled</param>
        /// <param name="gain">Recording audio gain.</param>
        public int GetAudioGain(ref bool agc, ref int gain)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = GetS2253Param(S2253Parameters.S2253_RECORD_AGC, out int val);
                    agc = ((val & 1) == 1);
                    if (r < 0)
                        return r;
                    r = GetS2253Param(S2253Parameters.S2253_RECORD_VOLUME, out val);
                    gain = val & 0x7f;
                    return r;
                case BoardType.S2263:
                    int hr = GetExtensionUnitControl(S2263XUControls.XU_AUDIO_VOLUME, 0, out gain);
                    agc = ((gain >> 7) & 1) == 1; gain = (gain & 0x7f);
                    return hr;
            }
            return -1;
        }
        /// <summary>
        /// Specify a value of true to enable the AGC feature. Specify a value of false to disable AGC.
        /// Specify a value between 0 and 127 for manual gain control when AGC is off.
        /// The gain value changes immediately when AGC = false. This will be saved to Flash as the new default.
        /// This parameter has no effect when AGC = true.
        /// S2263-xx-120i hardware has no audio hardware gain control. This returns an error when writing, however the 
        /// manual gain control data structure is filled in for reading
        /// </summary>
        public int SetAudioGain(bool agc, int gain)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;

            gain &= 0x7f;
            switch (m_type)
            {
                case BoardType.S2253:
                    int r = SetS2253Param(S2253Parameters.S2253_RECORD_AGC, agc ? 3 : 0);
                    if (r < 0)
                        return r;
                    r = SetS2253Param(S2253Parameters.S2253_RECORD_VOLUME, gain | (gain << 8));
                    return r;
                case BoardType.S2263:
                    int val = gain | (agc ? 1 : 0) << 7;
                    val |= val << 8;
                    return SetExtensionUnitControl(S2263XUControls.XU_AUDIO_VOLUME, 0, val);
            }
            return -1;
        }
        /// <summary>
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        public int GetAudioInput(ref int value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return GetS2253Param(S2253Parameters.S2253_RECORD_INPUT, out value);
                case BoardType.S2263: return GetExtensionUnitControl(S2263XUControls.XU_AUDIO_INPUT, 0, out value, 0xff);
            }
            return -1;
        }
        /// <summary>
        /// Specifies an analog audio input for the recorded stream.
        /// Returns: A value of zero indicates success. 
        /// A negative value indicates failure, such as incompatible hardware, 
        /// drivers, firmware versions, unit is busy, etc.
        /// </summary>
        public int SetAudioInput(int value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;

            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_RECORD_INPUT, value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_AUDIO_INPUT, 0, value, 0xff);
            }
            return -1;
        }
        public int GetAudioMode(ref AudioMode value)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    value = m_aMode;
                    return 0;
                case BoardType.S2263:
                    int hr = GetExtensionUnitControl(S2263XUControls.XU_AUDIO_ENCODING, 0, out int val, 0xff); value = (AudioMode)(val & 0xff); return hr;
            }
            return -1;
        }
        /// <summary>
        /// S2253 value = 1 indicates pulse-code modulation (PCM) codec.
        /// S2253 value = 2 indicates advanced audio coding (AAC) codec.
        /// S2263 value = 1 indicates advanced audio coding (AAC) codec.
        /// S2263 value = 2 indicates low complexity audio coding (Mp3) codec.
        /// </summary>
        public int SetAudioMode(AudioMode value)
        {
            m_aMode = value;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253TsAudio(1, value);
                case BoardType.S2263:
                    if (m_videoRunning)
                        return (int)ErrorType.Running;
                    return SetExtensionUnitControl(S2263XUControls.XU_AUDIO_ENCODING, 0, (int)value, 0xff);
            }
            return -1;
        }
        #endregion
        #region Misc

        /// <summary>
        /// Valid only for S2263-1R units.
        /// </summary>
        public int GetOutput(ref Output value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: int hr = GetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 2, out int val, 0xff); value = (Output)val; return hr;
            }
            return -1;
        }
        /// <summary>
        /// This is set to zero for composite analog output. Valid only for S2263-1R units.
        /// </summary>
        /// <param name="value">Output connector type</param>
        public int SetOutput(Output value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 2, (int)value, 0xff);
            }
            return -1;
        }
        public int GetOutputMode(ref OutputMode value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: int r = GetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 0, out int val, 0xff); value = (OutputMode)val; return r;
            }
            return -1;
        }
        /// <summary>
        /// Selects the output mode.
        /// </summary>
        /// <param name="value">New output mode</param>
        public int SetOutputMode(OutputMode value)
        {
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_OUTPUT_MODE, (int)value);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 0, (int)value, 0xff);
            }
            return -1;
        }
        public int GetOutputStandard(ref OutputStandard value)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: int r = GetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 1, out int val, 0xff); value = (OutputStandard)val; return r;
            }
            return -1;
        }
        /// <summary>
        /// This method sets the output resolution
        /// </summary>
        /// <param name="value">Output-resolution to set</param>
        public int SetOutputStandard(OutputStandard value)
        {
            if (m_videoRunning)
                return (int)ErrorType.Running;
            switch (m_type)
            {
                case BoardType.S2253: return SetS2253Param(S2253Parameters.S2253_OUTPUT_VGA, value == OutputStandard.Vga ? 1 : 0);
                case BoardType.S2263: return SetExtensionUnitControl(S2263XUControls.XU_JPEG_QUALITY, 1, (int)value, 0xff);
            }
            return -1;
        }
        /// <summary>
        /// Update the overlay bitmap.
        /// Returns: A value of 0 indicates success.
        /// <para>A negative value indicates failure, such as incompatible hardware,
        /// drivers, firmware versions, unit is busy, etc.</para>
        /// </summary>
        /// <param name="data">Input: data = pointer to a buffer to store the file in.</param>
        /// <param name="length">Input length = length of the file to write.</param>
        /// <param name="stream">Input: 0 = Preview pipe.
        /// 1 = Capture pipe.
        /// 2 = Capture+Preview pipe.
        /// 3 = Transport stream pipe.</param>
        /// <param name="channel">Input: 0 - 15 overlay channel.</param>
        /// <param name="x">Input: Bitmap to overlay horizontal position.</param>
        /// <param name="y">Input: Bitmap to overlay vertical position.</param>
        /// <param name="alpha">Input: Alpha blend value, 0 = opaque, 255 = clear.</param>
        public int OverlayData(byte[] data, int length, int x, int y, int alpha, int stream, int channel)
        {
            if (channel < 0 || channel > 0xf)
                return -1;

            switch (m_type)
            {
                case BoardType.S2253:
                    S2253Ovl ovlData = new S2253Ovl();	// Initialize overlay data structure
                    ovlData.id = (byte)(channel & 0xff);
                    ovlData.transparent = (byte)(alpha & 0xff);	// 255=transparent
                    ovlData.update = 3;	// Move and replace bitmap
                    switch (stream)
                    {
                        case 0: ovlData.channel = 1;	// 1=Preview
                            break;
                        case 1: ovlData.channel = 2;	// 2=Record
                            break;
                        case 2: ovlData.channel = 0;	// 0=Capture+Preview
                            break;
                        case 3: ovlData.channel = 3;	// 3=Transport Stream
                            break;
                    }
                    ovlData.xOffset = x;
                    ovlData.yOffset = y;
                    ovlData.length = length;
                    return SetS2253Ovl(ref ovlData, data);
                case BoardType.S2263:
                    S2263Ovl ovlData1 = new S2263Ovl();
                    ovlData1.length = length;
                    ovlData1.id = (byte)(((stream & 3) << 4) | (channel & 0xf));
                    ovlData1.alpha = (byte)(alpha & 0xff);
                    ovlData1.x = (short)x;
                    ovlData1.y = (short)y;
                    if (length < 4)
                        length = 0;

                    int sz = Marshal.SizeOf(typeof(S2263Ovl));
                    IntPtr buff = Marshal.AllocHGlobal(sz);
                    try
                    {
                        Marshal.StructureToPtr(ovlData1, buff, false);
                        if (m_winusb != null && !m_winusb.m_deviceHandle.IsInvalid)
                        {
                            int sz2 = 2 + sz + length;
                            byte[] buff2 = new byte[sz2];
                            buff2[0] = 2;
                            buff2[1] = 2;
                            Marshal.Copy(buff, buff2, 2, sz);
                            if (data != null)
                                Buffer.BlockCopy(data, 0, buff2, 2 + sz, length);
                            return SendBulkOut(m_winusb.m_winusbHandle, buff2, (uint)sz2);
                        }
                    }
                    finally
                    {
                        if (buff != IntPtr.Zero)
                            Marshal.FreeHGlobal(buff);
                    }
                    return 0;
            }
            return -1;
        }
        /// <summary>
        /// Move an S2263 overlay bitmap on the fly.
        /// Returns: A value of 0 indicates success; otherwise the method returns an error value of -1.
        /// </summary>
        /// <param name="x">Input: Bitmap to overlay horizontal position.</param>
        /// <param name="y">Input: Bitmap to overlay vertical position.</param>
        /// <param name="alpha">Input: Alpha blend value, 0 = opaque, 255 = clear.</param>
        /// <param name="stream">Input: 0 = Preview pipe.
        /// 1 = Capture pipe.
        /// 2 = Capture+Preview pipe.
        /// 3 = Transport stream pipe.</param>
        /// <param name="channel">Input: 0 - 15 overlay channel.</param>
        public int OverlayMove(int x, int y, int alpha, int stream, int channel)
        {
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263: return OverlayData(null, 3, x, y, alpha, stream, channel);
            }
            return -1;
        }
        public int OverlayShow(int visible, int stream, int channel)
        {
            int r = -1;
            switch (m_type)
            {
                case BoardType.S2253: break;
                case BoardType.S2263:
                    if ((r = OverlayData(null, visible & 1, 0, 0, 0, stream, channel)) < 0)
                        return r;
                    if (stream == 2)
                        r = OverlayData(new byte[] { (byte)'u', (byte)'p', (byte)'d', (byte)'t' }, 4, 0, 0, 0, stream, channel);
                    return r;
            }
            return r;
        }
        /// <summary>
        /// Update the OSD text.
        /// Returns: A value of 0 indicates success.
        /// <para>A negative value indicates failure, such as incompatible hardware,
        /// drivers, firmware versions, unit is busy, etc.</para>
        /// </summary>
        /// <param name="text">Input: Text for overlay (may be an empty string)</param>
        /// <param name="mode">Input: Mode bits. Bits include OverlayMode</param>
        /// <param name="x">Input x: horizontal position where overlay is to be placed</param>
        /// <param name="y">Input y: vertical position</param>
        /// <param name="stream">Input stream: Stream to place the overlay text on:
        /// 0 = Preview pipe.
        /// 1 = Capture pipe.
        /// 2 = Bothe capture and preview pipe.
        /// 3 = Transport stream pipe. </param>
        public int OverlayText(string text, int mode, int x, int y, int stream)
        {
            switch (m_type)
            {
                case BoardType.S2253:
                    S2253Osd osdData = new S2253Osd();
                    osdData.osdOn = mode & 3;
                    switch (stream)
                    {
                        case 0: osdData.osdChan = 1;	// 1=Preview
                            break;
                        case 1: osdData.osdChan = 2;	// 2=Record
                            break;
                        case 2: osdData.osdChan = 0;	// 0=Capture+Preview
                            break;
                        case 3: osdData.osdChan = 3;	// 3=Transport Stream
                            break;
                    }
                    osdData.osdBmp = 0;	// Line text or bitmap
                    osdData.transparent = (mode >> 2) & 3;
                    osdData.positionTop = 1;	// Position top left
                    osdData.ddmm = 2;
                    osdData.year2 = ((mode >> 4) & 2);
                    osdData.fraction = ((mode >> 8) & 3) > 0 ? 1 : 0;
                    osdData.xOffset = x;
                    osdData.yOffset = y;
                    osdData.line = text;
                    return SetS2253Osd(ref osdData);
                case BoardType.S2263:
                    int sz = 6 + text.Length;
                    byte[] osdData263 = new byte[sz];
                    osdData263[0] = (byte)'T';
                    osdData263[1] = (byte)'E';
                    osdData263[2] = (byte)'X';
                    osdData263[3] = (byte)'T';
                    osdData263[4] = (byte)(mode & 255);
                    osdData263[5] = (byte)(mode >> 8 & 255);
                    Buffer.BlockCopy(Encoding.ASCII.GetBytes(text), 0, osdData263, 6, text.Length);
                    return OverlayData(osdData263, sz, x, y, 0, stream, 0);
            }
            return -1;
        }
        #endregion
        #region S2253
        [StructLayout(LayoutKind.Sequential)]
        private struct S2253Osd
        {
            internal int osdOn;
            internal int osdChan;
            internal int osdBmp;
            internal int transparent;
            internal int positionTop;
            internal int ddmm;
            internal int year2;
            internal int fraction;
            internal int xOffset;
            internal int yOffset;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 160)]
            internal string line;
        };
        [StructLayout(LayoutKind.Sequential)]
        private struct S2253Ovl    // Bitmap overlay structure
        {
            internal byte id;              // Identification ( 2253 = 1-10, pcie253/253TB = 0 );
            internal byte transparent;     // Overlay transparency, 0=Opaque  255=Invisible.
            internal byte update;          // 0 = Delete overlay bitmap
                                           // 1 = Move only, do not replace bitmap
                                           // Note: Aborts if bmp parameter is not legit
                                           // 2 = Move and replace bitmap
                                           // Note: Aborts opcode if bmp parameter is NULL.
                                           // 3 = Create new ovl or replace existing bmp and reposition
                                           // 4 = Rectangle move only
                                           // 5 = Create new ovl or replace existing bmp and reposition
                                           // to automatic position. The system auto code version will return the selected offsets
                                           // in the xOffset and yOffset fields.
            internal byte channel;         // 0 = Overlay selected video stream
                                           // 1 = Overlay preview video stream
                                           // 2 = Overlay record video stream
                                           // 3 = Overlay transport stream video stream
            internal int xOffset;          // Overlay horizontal offset in pixels where left is zero.
            internal int yOffset;          // Overlay vertical offset in pixels where top is zero.
            internal int length;           // Number of bytes in a bitmap to follow.
                                           // Offsets must be even numbers, or will be rounded
        };
        [StructLayout(LayoutKind.Sequential)]
        private struct S2263Ovl
        {
            internal int length;
            internal byte id;
            internal byte alpha;
            internal short x;
            internal short y;
        }
        [StructLayout(LayoutKind.Sequential)]
        private struct TimeStamp
        {
            internal ulong sec;
            internal uint usec;
        }
        [ComImport]
        [SuppressUnmanagedCodeSecurity]
        [Guid("38EBBC00-0569-4351-90A7-87EC39EE6126")]
        [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        private interface IS2253Cfg
        {
            [PreserveSig]
            int SetBitrate(int bitrate);
            [PreserveSig]
            int GetBitrate(out int bitrate);
            [PreserveSig]
            int SetClock([In] ref TimeStamp clock);
            [PreserveSig]
            int GetClock(ref TimeStamp clock);
            [PreserveSig]
            int SetOsd([In] ref S2253Osd osd);
            [PreserveSig]
            int GetOsd(ref S2253Osd osd);
            [PreserveSig]
            int SetParam(int param, int val);
            [PreserveSig]
            int GetParam(int param, out int val);
            [PreserveSig]
            int GetSerialNumber([Out, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.U2)] byte[] serial);
            [PreserveSig]
            int GetParamExt(int param, int size, out byte[] data);
            [PreserveSig]
            int WaitGpioHigh(int timeout, out int[] res);
            [PreserveSig]
            int WaitGpioLow(int timeout, out int[] res);
            [PreserveSig]
            int WaitGpioChange(int timeout, out int[] res);
            [PreserveSig]
            int SetMp4fParams(int idx, S2253Mp4fType type);
            [PreserveSig]
            int SetOverlayImage([In] ref S2253Ovl ovl, [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.U1)] byte[] data);
            [PreserveSig]
            int SetParamExt(int param, int size, byte[] data);
            [PreserveSig]
            int SetTsAudio(int idx, AudioMode aud);
        }
        #endregion
        #endregion
    }
}
