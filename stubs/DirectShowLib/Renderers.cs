// Stand-in for DirectShow's video renderers (VMR-7, VMR-9, EVR) and MPEG-2 transport stream
// filters. A renderer draws nothing: it counts the frames it gets, keeps the last one and the
// rectangle it was given, and makes a 32-bit image of the connected frame size from
// the last frame's bytes when a snapshot is asked for.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;

namespace DirectShowLib
{
    public abstract partial class StandInVideoRenderer : StandInFilter, IQualProp
    {
        internal const int DefaultWidth = 720, DefaultHeight = 576;
        private readonly Stopwatch m_clock = new Stopwatch();
        private int m_frames;
        private byte[] m_last;
        private long m_lastTime;
        internal DsRect Destination = new DsRect();

        protected StandInVideoRenderer(string pinName) { AddPin(pinName, PinDirection.Input); }

        internal override int Start(long streamTime)
        {
            m_frames = 0;
            m_clock.Restart();
            return Hr.Ok;
        }

        internal override void Halt() { m_clock.Stop(); }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            m_last = data;
            m_lastTime = time;
            m_frames++;
        }

        public int get_AvgFrameRate(out int piAvgFrameRate)
        {
            double seconds = m_clock.Elapsed.TotalSeconds;
            piAvgFrameRate = seconds > 0 ? (int)(m_frames * 100 / seconds) : 0;
            return Hr.Ok;
        }

        internal void FrameSize(out int width, out int height)
        {
            MediaFormat f = Input(0).Connection;
            if (f == null || !f.TryGetFrameSize(out width, out height))
            {
                width = DefaultWidth;
                height = DefaultHeight;
            }
        }

        /// <summary>The current image as 32-bit pixels, or null before the first frame.</summary>
        internal byte[] CurrentImage(out int width, out int height, out long time)
        {
            FrameSize(out width, out height);
            time = m_lastTime;
            byte[] last = m_last;
            if (last == null || last.Length == 0)
                return null;
            var image = new byte[width * height * 4];
            for (int i = 0, j = 0; i < image.Length; i += 4, j++)
            {
                byte v = last[j % last.Length];
                image[i] = image[i + 1] = image[i + 2] = v;
                image[i + 3] = 255;
            }
            return image;
        }

        /// <summary>VMR GetCurrentImage: one CoTaskMem block, BITMAPINFOHEADER then the pixels.</summary>
        internal int DibWithHeader(out IntPtr lpDib)
        {
            lpDib = IntPtr.Zero;
            byte[] image = CurrentImage(out int width, out int height, out _);
            if (image == null)
                return Hr.Fail;
            var bih = new BitmapInfoHeader { Size = Marshal.SizeOf(typeof(BitmapInfoHeader)), Width = width, Height = height, Planes = 1, BitCount = 32, ImageSize = image.Length };
            lpDib = Marshal.AllocCoTaskMem(bih.Size + image.Length);
            Marshal.StructureToPtr(bih, lpDib, false);
            Marshal.Copy(image, 0, new IntPtr(lpDib.ToInt64() + bih.Size), image.Length);
            return Hr.Ok;
        }

        internal int Position(DsRect dst)
        {
            if (dst != null)
                Destination = new DsRect(dst.left, dst.top, dst.right, dst.bottom);
            return Hr.Ok;
        }
    }

    public partial class VideoMixingRenderer : StandInVideoRenderer, IVMRFilterConfig, IVMRWindowlessControl, IVMRDeinterlaceControl
    {
        public VideoMixingRenderer() : base("VMR Input0") { }

        public int SetRenderingMode(VMRMode Mode) { return Hr.Ok; }

        public int SetNumberOfStreams(int dwMaxStreams) { return Hr.Ok; }

        public int SetAspectRatioMode(VMRAspectRatio AspectRatioMode) { return Hr.Ok; }

        public int SetVideoClippingWindow(IntPtr hwnd) { return Hr.Ok; }

        public int RepaintVideo(IntPtr hwnd, IntPtr hdc) { return Hr.Ok; }

        public int SetVideoPosition(DsRect lpSRCRect, DsRect lpDSTRect) { return Position(lpDSTRect); }

        public int GetCurrentImage(out IntPtr lpDib) { return DibWithHeader(out lpDib); }

        public int SetDeinterlacePrefs(VMRDeinterlacePrefs dwDeinterlacePrefs) { return Hr.Ok; }
    }

    public partial class VideoMixingRenderer9 : StandInVideoRenderer, IVMRFilterConfig9, IVMRWindowlessControl9, IVMRDeinterlaceControl9
    {
        public VideoMixingRenderer9() : base("VMR Input0") { }

        public int SetRenderingMode(VMRMode9 Mode) { return Hr.Ok; }

        public int SetNumberOfStreams(int dwMaxStreams) { return Hr.Ok; }

        public int SetAspectRatioMode(VMRAspectRatio9 AspectRatioMode) { return Hr.Ok; }

        public int SetVideoClippingWindow(IntPtr hwnd) { return Hr.Ok; }

        public int RepaintVideo(IntPtr hwnd, IntPtr hdc) { return Hr.Ok; }

        public int SetVideoPosition(DsRect lpSRCRect, DsRect lpDSTRect) { return Position(lpDSTRect); }

        public int GetCurrentImage(out IntPtr lpDib) { return DibWithHeader(out lpDib); }

        public int SetDeinterlacePrefs(VMR9DeinterlacePrefs dwDeinterlacePrefs) { return Hr.Ok; }
    }

    /// <summary>The EVR; its render and mixer services are the filter itself.</summary>
    public partial class EnhancedVideoRenderer : StandInVideoRenderer, IMFGetService, IMFVideoDisplayControl, IMFVideoMixerControl2
    {
        internal static readonly Guid RenderService = new Guid("1092a86c-ab1a-459a-a336-831fbc4d11ff");
        internal static readonly Guid MixerService = new Guid("073cd2fc-6cf4-40b7-8859-e89552c841f8");

        public EnhancedVideoRenderer() : base("EVR Input0") { }

        public int GetService(ref Guid guidService, ref Guid riid, out object ppvObject)
        {
            ppvObject = guidService == RenderService || guidService == MixerService ? this : null;
            return ppvObject != null ? Hr.Ok : unchecked((int)0xC00D36BA);
        }

        public int SetVideoPosition(MFVideoNormalizedRect pnrcSource, DsRect prcDest) { return Position(prcDest); }

        public int GetVideoPosition(MFVideoNormalizedRect pnrcSource, DsRect prcDest)
        {
            if (prcDest == null)
                return Hr.Pointer;
            prcDest.left = Destination.left;
            prcDest.top = Destination.top;
            prcDest.right = Destination.right;
            prcDest.bottom = Destination.bottom;
            return Hr.Ok;
        }

        public int GetCurrentImage(BitmapInfoHeader pBih, out IntPtr pDib, out int pcbDib, out long pTimeStamp)
        {
            pDib = IntPtr.Zero;
            pcbDib = 0;
            byte[] image = CurrentImage(out int width, out int height, out pTimeStamp);
            if (image == null)
                return Hr.Fail;
            if (pBih != null)
            {
                pBih.Width = width;
                pBih.Height = height;
                pBih.Planes = 1;
                pBih.BitCount = 32;
                pBih.ImageSize = image.Length;
            }
            pDib = Marshal.AllocCoTaskMem(image.Length);
            Marshal.Copy(image, 0, pDib, image.Length);
            pcbDib = image.Length;
            return Hr.Ok;
        }

        public int SetVideoWindow(IntPtr hwndVideo) { return Hr.Ok; }

        public int RepaintVideo() { return Hr.Ok; }

        public int SetAspectRatioMode(MFVideoARMode dwAspectRatioMode) { return Hr.Ok; }

        public int SetMixingPrefs(MFVideoMixPrefs dwMixFlags) { return Hr.Ok; }
    }

    /// <summary>MPEG-2 transport stream packets of 188 bytes.</summary>
    internal static class TransportStream
    {
        internal const int PacketSize = 188;

        internal static byte[] Packetize(byte[] payload, int pid, ref int continuity)
        {
            int packets = Math.Max(1, (payload.Length + PacketSize - 5) / (PacketSize - 4));
            var ts = new byte[packets * PacketSize];
            for (int i = 0; i < packets; i++)
            {
                int o = i * PacketSize;
                ts[o] = 0x47;
                ts[o + 1] = (byte)((i == 0 ? 0x40 : 0) | ((pid >> 8) & 0x1F));
                ts[o + 2] = (byte)(pid & 0xFF);
                ts[o + 3] = (byte)(0x10 | (continuity++ & 0x0F));
                int from = i * (PacketSize - 4);
                int n = Math.Min(PacketSize - 4, payload.Length - from);
                if (n > 0)
                    Buffer.BlockCopy(payload, from, ts, o + 4, n);
                for (int k = Math.Max(n, 0); k < PacketSize - 4; k++)
                    ts[o + 4 + k] = 0xFF;
            }
            return ts;
        }

        /// <summary>The payloads of the packets of one PID in a buffer of whole packets.</summary>
        internal static byte[] Payload(byte[] ts, int pid)
        {
            var payload = new List<byte>();
            for (int o = 0; o + PacketSize <= ts.Length; o += PacketSize)
            {
                if (ts[o] != 0x47 || (((ts[o + 1] & 0x1F) << 8) | ts[o + 2]) != pid)
                    continue;
                for (int k = o + 4; k < o + PacketSize; k++)
                    payload.Add(ts[k]);
            }
            return payload.ToArray();
        }
    }

    /// <summary>Wraps what it gets into transport stream packets on the video PID 4113.</summary>
    public partial class TSOutputFilter : StandInTransform
    {
        internal const int VideoPid = 4113;
        private int m_continuity;

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            Output(0)?.Deliver(TransportStream.Packetize(data, VideoPid, ref m_continuity), time);
        }
    }

    /// <summary>Hands each output pin the payload of the PIDs mapped to it.</summary>
    public partial class MPEG2Demultiplexer : StandInFilter, IMpeg2Demultiplexer
    {
        public MPEG2Demultiplexer() { AddPin("MPEG-2 Stream", PinDirection.Input); }

        public int CreateOutputPin(AMMediaType pMediaType, string pszPinName, out IPin ppIPin)
        {
            var pin = new DemuxPin(this, pszPinName);
            MediaFormat f = MediaFormat.From(pMediaType);
            if (f != null)
                pin.Offered.Add(f);
            GetPins().Add(pin);
            ppIPin = pin;
            return Hr.Ok;
        }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            foreach (var pin in GetPins().OfType<DemuxPin>())
                foreach (int pid in pin.Pids)
                {
                    byte[] payload = TransportStream.Payload(data, pid);
                    if (payload.Length > 0)
                        pin.Deliver(payload, time);
                }
        }
    }

    public partial class DemuxPin : StandInPin, IMPEG2PIDMap
    {
        internal readonly List<int> Pids = new List<int>();

        internal DemuxPin(StandInFilter owner, string name) : base(owner, name, PinDirection.Output) { }

        public int MapPID(int culPID, int[] pulPID, MediaSampleContent MediaSampleContent)
        {
            if (pulPID == null || culPID > pulPID.Length)
                return Hr.InvalidArg;
            Pids.AddRange(pulPID.Take(culPID));
            return Hr.Ok;
        }
    }
}
