// Stand-in for the system device enumerator and the devices behind it: the Sensoray 2253 and 2263
// capture boards, the sound output and the RTSP camera. No device is listed unless a test or the
// example registers it with StandInDevices. A board's capture filters send frames while their
// graph runs and the board is plugged in; its settings live in the board, as registers.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace DirectShowLib
{
    /// <summary>Registers the stand-in devices (a stand-in-only member; no device is listed otherwise).</summary>
    public static partial class StandInDevices
    {
        private static readonly object s_lock = new object();
        private static readonly List<DeviceEntry> s_devices = new List<DeviceEntry>();
        private static readonly List<StandInCamera> s_cameras = new List<StandInCamera>();
        private static int s_boards;

        internal sealed class DeviceEntry
        {
            internal Guid Category;
            internal string Name;
            internal string Path;
            internal Func<object> Bind;
        }

        private static void Add(Guid category, string name, string path, Func<object> bind)
        {
            s_devices.Add(new DeviceEntry { Category = category, Name = name, Path = path, Bind = bind });
        }

        private static string UsbPath(string pid, int board, int function)
        {
            return $@"@device:pnp:\\?\usb#vid_1943&pid_{pid}&mi_0{function}#7&{board:x}a1b2&0&0000";
        }

        /// <summary>A 2253: capture A (preview and settings), capture B (record), its audio and two crossbars.</summary>
        public static Sensoray2253Board AddSensoray2253(int serial = 225301)
        {
            lock (s_lock)
            {
                var board = new Sensoray2253Board(serial);
                string usb = UsbPath("2253", ++s_boards, 0);
                string capture = "#{65e8773d-8f56-11d0-a3b9-00a0c9223196}";
                Add(FilterCategory.AMKSCapture, "Sensoray 2253 Capture A", usb + capture + @"\capturea", () => Sensoray2253Board.Configurable(new StandInCaptureFilter(board, StandInCaptureFilter.Kind.Capture2253A)));
                Add(FilterCategory.AMKSCapture, "Sensoray 2253 Capture B", usb + capture + @"\captureb", () => Sensoray2253Board.Configurable(new StandInCaptureFilter(board, StandInCaptureFilter.Kind.Capture2253B)));
                Add(FilterCategory.VideoInputDevice, "Sensoray 2253 Capture B", usb + capture + @"\captureb", () => Sensoray2253Board.Configurable(new StandInCaptureFilter(board, StandInCaptureFilter.Kind.Capture2253B)));
                Add(FilterCategory.AMKSCrossbar, "Sensoray 2253 Crossbar A", usb + "#{a799a801-a46d-11d0-a18c-00a02401dcd4}\\crossbara", () => new StandInCrossbar());
                Add(FilterCategory.AMKSCrossbar, "Sensoray 2253 Crossbar B", usb + "#{a799a801-a46d-11d0-a18c-00a02401dcd4}\\crossbarb", () => new StandInCrossbar());
                Add(FilterCategory.AMKSAudio, "Sensoray 2253 Audio", UsbPath("2253", s_boards, 1) + "#{6994ad04-93ef-11d0-a3cc-00a0c9223196}\\audio", () => new StandInAudioCapture(board));
                return board;
            }
        }

        /// <summary>A 2263: one video capture filter with preview and capture pins, and its audio.</summary>
        public static Sensoray2263Board AddSensoray2263(int firmware = 0x100a, int serial = 226301)
        {
            lock (s_lock)
            {
                var board = new Sensoray2263Board(firmware, serial);
                string usb = UsbPath("2263", ++s_boards, 0);
                string path = usb + "#{65e8773d-8f56-11d0-a3b9-00a0c9223196}\\global";
                Add(FilterCategory.AMKSCapture, "Sensoray Model 2263 Video", path, () => new StandInCaptureFilter(board, StandInCaptureFilter.Kind.Capture2263));
                Add(FilterCategory.VideoInputDevice, "Sensoray Model 2263 Video", path, () => new StandInCaptureFilter(board, StandInCaptureFilter.Kind.Capture2263));
                Add(FilterCategory.AMKSAudio, "Sensoray Model 2263 Audio", UsbPath("2263", s_boards, 2) + "#{6994ad04-93ef-11d0-a3cc-00a0c9223196}\\global", () => new StandInAudioCapture(board));
                return board;
            }
        }

        /// <summary>A sound output (the default one unless named otherwise).</summary>
        public static void AddAudioOutput(string name = "Default DirectSound Device")
        {
            lock (s_lock)
                Add(FilterCategory.AudioRendererCategory, name, "@device:cm:{E0F158E1-CB04-11D0-BD4E-00A0C911CE86}\\" + name, () => new StandInAudioRenderer());
        }

        /// <summary>An RTSP camera that answers at the given URI.</summary>
        public static StandInCamera AddNetcam(string uri)
        {
            lock (s_lock)
            {
                var camera = new StandInCamera(uri);
                s_cameras.Add(camera);
                return camera;
            }
        }

        /// <summary>Removes every registered device.</summary>
        public static void Clear()
        {
            lock (s_lock)
            {
                s_devices.Clear();
                s_cameras.Clear();
                s_boards = 0;
            }
        }

        internal static DsDevice[] Devices(Guid category)
        {
            lock (s_lock)
                return s_devices.Where(d => d.Category == category).Select(d => new DsDevice(d.Name, d.Path, new StandInMoniker(d.Bind))).ToArray();
        }

        /// <summary>The camera for an rtsp:// URI (RenvoLor asks for RTSP over TCP as rtspt://).</summary>
        internal static StandInCamera FindCamera(string uri)
        {
            string key = Normalize(uri);
            lock (s_lock)
                return s_cameras.FirstOrDefault(c => Normalize(c.Uri) == key);
        }

        private static string Normalize(string uri)
        {
            return uri.StartsWith("rtspt://", StringComparison.OrdinalIgnoreCase) ? "rtsp://" + uri.Substring(8) : uri;
        }
    }

    public partial class DsDevice : IDisposable
    {
        internal DsDevice(string name, string path, IMoniker moniker)
        {
            Name = name;
            DevicePath = path;
            Mon = moniker;
        }

        public string Name { get; }

        public string DevicePath { get; }

        public IMoniker Mon { get; private set; }

        public static DsDevice[] GetDevicesOfCat(Guid FilterCategory)
        {
            return StandInDevices.Devices(FilterCategory);
        }

        public void Dispose()
        {
            Mon = null;
        }
    }

    internal sealed class StandInMoniker : IMoniker
    {
        private readonly Func<object> m_bind;

        internal StandInMoniker(Func<object> bind) { m_bind = bind; }

        public void BindToObject(object pbc, IMoniker pmkToLeft, ref Guid riidResult, out object ppvResult)
        {
            ppvResult = m_bind();
        }
    }

    public static partial class DsFindPin
    {
        public static IPin ByDirection(IBaseFilter vSource, PinDirection vDir, int iIndex)
        {
            return Sensoray2253Board.Unwrap(vSource)?.GetPins().Where(p => p.Direction == vDir).ElementAtOrDefault(iIndex);
        }

        /// <summary>The first pin whose name starts with the given name.</summary>
        public static IPin ByName(IBaseFilter vSource, string vPinName)
        {
            return Sensoray2253Board.Unwrap(vSource)?.GetPins().FirstOrDefault(p => p.Name.StartsWith(vPinName, StringComparison.Ordinal));
        }

        public static IPin ByExactName(IBaseFilter vSource, string vPinName)
        {
            return Sensoray2253Board.Unwrap(vSource)?.GetPins().FirstOrDefault(p => p.Name == vPinName);
        }
    }

    public static partial class DsUtils
    {
        public static void FreeAMMediaType(AMMediaType mt)
        {
            if (mt == null)
                return;
            if (mt.formatPtr != IntPtr.Zero)
                Marshal.FreeCoTaskMem(mt.formatPtr);
            mt.formatPtr = IntPtr.Zero;
            mt.formatSize = 0;
        }
    }

    /// <summary>What a board shares with its filters: whether it is plugged in, and how often it went away.</summary>
    public abstract partial class StandInBoard
    {
        private readonly Dictionary<VideoProcAmpProperty, int> m_procAmp = new Dictionary<VideoProcAmpProperty, int>();
        private int m_lost;
        private volatile bool m_present = true;

        protected StandInBoard(int serial) { Serial = serial; }

        public int Serial { get; }

        public bool Present => m_present;

        internal int LossCount => m_lost;

        /// <summary>Pulls the USB cable: the board's graphs report EC_DEVICE_LOST and its frames stop.</summary>
        public void Unplug()
        {
            m_present = false;
            System.Threading.Interlocked.Increment(ref m_lost);
        }

        /// <summary>A reboot re-connects the board to USB: its graphs see it go.</summary>
        internal void Reboot() { System.Threading.Interlocked.Increment(ref m_lost); }

        internal int GetProcAmp(VideoProcAmpProperty p)
        {
            lock (m_procAmp)
                return m_procAmp.TryGetValue(p, out int v) ? v : 0;
        }

        internal void SetProcAmp(VideoProcAmpProperty p, int value)
        {
            lock (m_procAmp)
                m_procAmp[p] = value;
        }

        /// <summary>The nodes of the board's kernel-streaming topology.</summary>
        internal virtual Guid[] Nodes() { return new Guid[0]; }

        internal virtual object CreateNode(int node, Guid iid) { return null; }

        /// <summary>Extra transport stream packets the board adds to each recorded frame.</summary>
        internal virtual byte[] TsExtra(ref int continuity) { return new byte[0]; }
    }

    /// <summary>A sound output: takes what it gets.</summary>
    public partial class StandInAudioRenderer : StandInFilter
    {
        public StandInAudioRenderer() { AddPin("Audio Input pin (rendered)", PinDirection.Input); }

        internal override void Receive(StandInPin input, byte[] data, long time) { }
    }

    /// <summary>A board's crossbar: two outputs (video, audio) into the capture filter.</summary>
    public partial class StandInCrossbar : StandInFilter
    {
        public StandInCrossbar()
        {
            AddPin("Video Decoder Out", PinDirection.Output);
            AddPin("Audio Decoder Out", PinDirection.Output);
        }
    }

    /// <summary>A board's audio capture: 48 kHz 16-bit stereo PCM, a 1 kHz tone in 10 ms blocks.</summary>
    public partial class StandInAudioCapture : StandInFilter
    {
        private const int Rate = 48000, BlockTime = 100000;
        private readonly StandInBoard m_board;
        private long m_due, m_sample;

        public StandInAudioCapture(StandInBoard board)
        {
            m_board = board;
            AddPin("Capture", PinDirection.Output).Offered.Add(MediaFormat.Audio(1, Rate, 2));
        }

        internal override int LossCount() { return m_board.LossCount; }

        internal override int Start(long streamTime)
        {
            m_due = streamTime;
            return Hr.Ok;
        }

        internal override void Produce(long streamTime)
        {
            for (; m_due <= streamTime; m_due += BlockTime)
            {
                if (!m_board.Present)
                    continue;
                var block = new byte[Rate / 100 * 4];
                for (int i = 0; i < block.Length; i += 4, m_sample++)
                {
                    short v = (short)(8000 * Math.Sin(2 * Math.PI * 1000 * m_sample / Rate));
                    block[i] = block[i + 2] = (byte)v;
                    block[i + 1] = block[i + 3] = (byte)(v >> 8);
                }
                Output(0).Deliver(block, m_due);
            }
        }
    }

    /// <summary>
    /// A board's video capture filter. 2253 capture A: crossbar in, preview out; 2253 capture B:
    /// crossbar video and audio in, transport stream out; 2263: preview and capture pins out.
    /// Each connected output sends a frame per frame time: transport stream packets on PID 4113
    /// where it was connected as H4TS, otherwise a compressed frame of the connected kind.
    /// </summary>
    public partial class StandInCaptureFilter : StandInFilter, IAMAnalogVideoDecoder, IAMVideoProcAmp, IKsTopologyInfo
    {
        internal enum Kind { Capture2253A, Capture2253B, Capture2263 }

        internal static readonly Guid H4ts = new Guid("53543448-0000-0010-8000-00AA00389B71");
        internal readonly StandInBoard Board;
        private readonly Dictionary<StandInPin, long> m_due = new Dictionary<StandInPin, long>();
        private int m_tvFormat = 16;
        private long m_frame;
        private int m_continuity;

        internal StandInCaptureFilter(StandInBoard board, Kind kind)
        {
            Board = board;
            switch (kind)
            {
                case Kind.Capture2253A:
                    AddPin("Analog Video In", PinDirection.Input);
                    AddPin("Capture", PinDirection.Output);
                    break;
                case Kind.Capture2253B:
                    AddPin("Analog Video In", PinDirection.Input);
                    AddPin("Analog Audio In", PinDirection.Input);
                    AddPin("Capture", PinDirection.Output);
                    break;
                case Kind.Capture2263:
                    AddPin("Preview", PinDirection.Output);
                    AddPin("Capture", PinDirection.Output);
                    break;
            }
        }

        internal override int LossCount() { return Board.LossCount; }

        public int put_TVFormat(int lAnalogVideoStandard)
        {
            m_tvFormat = lAnalogVideoStandard;
            return Hr.Ok;
        }

        public int Get(VideoProcAmpProperty Property, out int lValue, out VideoProcAmpFlags Flags)
        {
            lValue = Board.GetProcAmp(Property);
            Flags = VideoProcAmpFlags.Manual;
            return Hr.Ok;
        }

        public int Set(VideoProcAmpProperty Property, int lValue, VideoProcAmpFlags Flags)
        {
            Board.SetProcAmp(Property, lValue);
            return Hr.Ok;
        }

        public int get_NumNodes(out int pdwNumNodes)
        {
            pdwNumNodes = Board.Nodes().Length;
            return Hr.Ok;
        }

        public int get_NodeType(int dwNodeId, out Guid pNodeType)
        {
            Guid[] nodes = Board.Nodes();
            pNodeType = dwNodeId >= 0 && dwNodeId < nodes.Length ? nodes[dwNodeId] : Guid.Empty;
            return pNodeType != Guid.Empty ? Hr.Ok : Hr.InvalidArg;
        }

        public int CreateNodeInstance(int dwNodeId, Guid iid, out object ppvObject)
        {
            ppvObject = Board.CreateNode(dwNodeId, iid);
            return ppvObject != null ? Hr.Ok : unchecked((int)0x80004002);
        }

        internal override int Start(long streamTime)
        {
            m_due.Clear();
            foreach (var pin in GetPins().Where(p => p.Direction == PinDirection.Output))
                m_due[pin] = streamTime;
            return Hr.Ok;
        }

        internal override void Produce(long streamTime)
        {
            foreach (var pin in m_due.Keys.ToList())
            {
                long frameTime = pin.Connection?.TimePerFrame() ?? 0;
                if (frameTime <= 0)
                    frameTime = m_tvFormat == 16 ? 400000 : 333333;
                for (long due = m_due[pin]; due <= streamTime; due += frameTime)
                {
                    m_due[pin] = due + frameTime;
                    if (Board.Present && pin.Peer != null)
                        pin.Deliver(Frame(pin.Connection), due);
                }
            }
        }

        private byte[] Frame(MediaFormat format)
        {
            long n = m_frame++;
            Guid sub = format?.Sub ?? Guid.Empty;
            if (sub == H4ts)
            {
                var es = new byte[1100];
                es[3] = 1;
                es[4] = 0x65;
                BitConverter.GetBytes(n).CopyTo(es, 5);
                byte[] video = TransportStream.Packetize(es, TSOutputFilter.VideoPid, ref m_continuity);
                return video.Concat(Board.TsExtra(ref m_continuity)).ToArray();
            }
            if (sub == MediaSubType.MJPG)
                return new byte[] { 0xFF, 0xD8, 0xFF, 0xE0, (byte)n, (byte)(n >> 8), (byte)(n >> 16), 0xFF, 0xD9 };
            return new byte[] { 0, 0, 0, 1, (byte)(n % 25 == 0 ? 0x65 : 0x41), (byte)n, (byte)(n >> 8), (byte)(n >> 16) };
        }
    }

    /// <summary>An RTSP camera: H.264 video and, unless AudioFormatTag is 0, audio frames.</summary>
    public partial class StandInCamera
    {
        private int m_lost;
        private int m_refusals;

        internal StandInCamera(string uri) { Uri = uri; }

        public string Uri { get; }

        public int Width { get; } = 1280;

        public int Height { get; } = 720;

        public int FramesPerSecond { get; } = 25;

        /// <summary>The WAVE format tag of its audio (0xFF AAC by default; 0 for none).</summary>
        public short AudioFormatTag { get; set; } = 0xFF;

        public int SampleRate { get; set; } = 16000;

        public bool Present { get; private set; } = true;

        internal int LossCount => m_lost;

        /// <summary>The camera refuses this many connections before it answers (as while it starts up).</summary>
        public void RefuseConnections(int count) { m_refusals = count; }

        internal bool Answer()
        {
            if (!Present)
                return false;
            if (m_refusals > 0)
            {
                m_refusals--;
                return false;
            }
            return true;
        }

        public void Unplug()
        {
            Present = false;
            System.Threading.Interlocked.Increment(ref m_lost);
        }
    }
}
