// Stand-in for the DirectShowLib interop assembly: the enumerations, data structures and GUID
// holders that RenvoLor calls, with RenvoLor's names. Values follow the public Windows SDK headers.
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace DirectShowLib
{
    public enum PinDirection { Input = 0, Output = 1 }

    public enum FilterState { Stopped = 0, Paused = 1, Running = 2 }

    public enum EventCode { Complete = 0x01, ErrorAbort = 0x03, DeviceLost = 0x1F }

    [Flags]
    public enum AMSeekingSeekingFlags { NoPositioning = 0x00, AbsolutePositioning = 0x01, SeekToKeyFrame = 0x04 }

    public enum VideoProcAmpProperty { Brightness = 0, Contrast = 1, Hue = 2, Saturation = 3 }

    [Flags]
    public enum VideoProcAmpFlags { Manual = 0x02 }

    public enum MediaSampleContent { ElementaryStream = 1 }

    public enum VMRMode { Windowless = 0x02 }

    public enum VMRMode9 { Windowless = 0x02 }

    public enum VMRAspectRatio { None = 0, Letterbox = 1 }

    public enum VMRAspectRatio9 { None = 0, Letterbox = 1 }

    [Flags]
    public enum VMRDeinterlacePrefs { NextBest = 0x01 }

    [Flags]
    public enum VMR9DeinterlacePrefs { NextBest = 0x01 }

    public enum MFVideoARMode { None = 0, PreservePicture = 1 }

    [Flags]
    public enum MFVideoMixPrefs { DoDeinterlace = 0x01 }

    public enum LAVHWAccel { HWAccel_None = 0, HWAccel_QuickSync = 2, HWAccel_DXVA2 = 3, HWAccel_DXVA2Native = 4, HWAccel_D3D11 = 5 }

    public partial class AMMediaType
    {
        public Guid majorType;
        public Guid subType;
        public bool fixedSizeSamples;
        public bool temporalCompression;
        public int sampleSize;
        public Guid formatType;
        public int formatSize;
        public IntPtr formatPtr;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public partial class BitmapInfoHeader
    {
        public int Size;
        public int Width;
        public int Height;
        public short Planes;
        public short BitCount;
        public int Compression;
        public int ImageSize;
        public int XPelsPerMeter;
        public int YPelsPerMeter;
        public int ClrUsed;
        public int ClrImportant;
    }

    [StructLayout(LayoutKind.Sequential)]
    public partial class VideoInfoHeader
    {
        public DsRect SrcRect = new DsRect();
        public DsRect TargetRect = new DsRect();
        public int BitRate;
        public int BitErrorRate;
        public long AvgTimePerFrame;
        public BitmapInfoHeader BmiHeader = new BitmapInfoHeader();
    }

    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public partial class WaveFormatEx
    {
        public short wFormatTag;
        public short nChannels;
        public int nSamplesPerSec;
        public int nAvgBytesPerSec;
        public short nBlockAlign;
        public short wBitsPerSample;
        public short cbSize;
    }

    /// <summary>A Win32 RECT; a System.Drawing.Rectangle converts to it.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public partial class DsRect
    {
        public int left;
        public int top;
        public int right;
        public int bottom;

        public DsRect() { }

        public DsRect(int left, int top, int right, int bottom)
        {
            this.left = left;
            this.top = top;
            this.right = right;
            this.bottom = bottom;
        }

        public static implicit operator DsRect(Rectangle r)
        {
            return new DsRect(r.Left, r.Top, r.Right, r.Bottom);
        }
    }

    /// <summary>A 64-bit reference time (100 ns units), passed by reference where null means none.</summary>
    public partial class DsLong
    {
        private readonly long m_value;

        public DsLong(long value) { m_value = value; }

        public static implicit operator DsLong(long value) { return new DsLong(value); }

        public long ToInt64() { return m_value; }
    }

    [StructLayout(LayoutKind.Sequential)]
    public partial class MFVideoNormalizedRect
    {
        public float left;
        public float top;
        public float right = 1;
        public float bottom = 1;
    }

    [StructLayout(LayoutKind.Sequential)]
    public partial struct KsProperty
    {
        public Guid Set;
        public int Id;
        public int Flags;
    }

    [StructLayout(LayoutKind.Sequential)]
    public partial struct KspNode
    {
        public KsProperty Property;
        public int Node;
        public int Reserved;
    }

    public static partial class MediaType
    {
        public static readonly Guid Video = new Guid("73646976-0000-0010-8000-00AA00389B71");
        public static readonly Guid Audio = new Guid("73647561-0000-0010-8000-00AA00389B71");
    }

    public static partial class MediaSubType
    {
        public static readonly Guid MJPG = new Guid("47504A4D-0000-0010-8000-00AA00389B71");
        public static readonly Guid UYVY = new Guid("59565955-0000-0010-8000-00AA00389B71");

        public static partial class Video
        {
            public static readonly Guid H264 = new Guid("34363248-0000-0010-8000-00AA00389B71");
        }
    }

    public static partial class FormatType
    {
        public static readonly Guid VideoInfo = new Guid("05589F80-C356-11CE-BF01-00AA0055595A");
        public static readonly Guid WaveEx = new Guid("05589F81-C356-11CE-BF01-00AA0055595A");
    }

    public static partial class FilterCategory
    {
        public static readonly Guid VideoInputDevice = new Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86");
        public static readonly Guid AudioRendererCategory = new Guid("E0F158E1-CB04-11D0-BD4E-00A0C911CE86");
        public static readonly Guid AMKSAudio = new Guid("6994AD04-93EF-11D0-A3CC-00A0C9223196");
        public static readonly Guid AMKSCrossbar = new Guid("A799A801-A46D-11D0-A18C-00A02401DCD4");
        public static readonly Guid AMKSCapture = new Guid("65E8773D-8F56-11D0-A3B9-00A0C9223196");
    }
}
