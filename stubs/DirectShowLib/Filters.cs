// Stand-in for DirectShow's filters: the base every stand-in filter and pin shares, the stream of
// samples that a running graph pushes from its sources through its connections, and the
// transform, grabber, file and renderer filters that RenvoLor creates by class name.
// Decoders do not decode: they hand on what they get. Renderers keep the last frame, so that a
// snapshot fills the caller's buffer with an image of the size the stream was connected with.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace DirectShowLib
{
    internal static class Hr
    {
        internal const int Ok = 0;
        internal const int False = 1;
        internal const int Fail = unchecked((int)0x80004005);
        internal const int Pointer = unchecked((int)0x80004003);
        internal const int Abort = unchecked((int)0x80004004);
        internal const int NotImpl = unchecked((int)0x80004001);
        internal const int InvalidArg = unchecked((int)0x80070057);
        internal const int FileNotFound = unchecked((int)0x80070002);
        internal const int NotFound = unchecked((int)0x80040216);
        internal const int AlreadyConnected = unchecked((int)0x80040204);
        internal const int NotConnected = unchecked((int)0x80040209);
        internal const int InvalidDirection = unchecked((int)0x80040208);
        internal const int NotInGraph = unchecked((int)0x8004025F);
    }

    /// <summary>A media type with its own copy of the format block.</summary>
    internal sealed class MediaFormat
    {
        internal Guid Major, Sub, FormatType;
        internal bool FixedSize, Temporal;
        internal int SampleSize;
        internal byte[] Format = new byte[0];

        internal static MediaFormat From(AMMediaType mt)
        {
            if (mt == null)
                return null;
            var f = new MediaFormat { Major = mt.majorType, Sub = mt.subType, FormatType = mt.formatType, FixedSize = mt.fixedSizeSamples, Temporal = mt.temporalCompression, SampleSize = mt.sampleSize };
            if (mt.formatPtr != IntPtr.Zero && mt.formatSize > 0)
            {
                f.Format = new byte[mt.formatSize];
                Marshal.Copy(mt.formatPtr, f.Format, 0, mt.formatSize);
            }
            return f;
        }

        internal static MediaFormat Video(Guid sub, int width, int height, long timePerFrame)
        {
            var vih = new VideoInfoHeader { AvgTimePerFrame = timePerFrame };
            vih.BmiHeader.Size = Marshal.SizeOf(typeof(BitmapInfoHeader));
            vih.BmiHeader.Width = width;
            vih.BmiHeader.Height = height;
            vih.BmiHeader.Planes = 1;
            vih.BmiHeader.BitCount = 24;
            return new MediaFormat { Major = MediaType.Video, Sub = sub, FormatType = DirectShowLib.FormatType.VideoInfo, Format = ToBytes(vih) };
        }

        internal static MediaFormat Audio(short tag, int rate, short channels)
        {
            var wf = new WaveFormatEx { wFormatTag = tag, nChannels = channels, nSamplesPerSec = rate, wBitsPerSample = 16, nBlockAlign = (short)(2 * channels), nAvgBytesPerSec = rate * 2 * channels };
            return new MediaFormat { Major = MediaType.Audio, Sub = Guid.Empty, FormatType = DirectShowLib.FormatType.WaveEx, Format = ToBytes(wf) };
        }

        private static byte[] ToBytes(object structure)
        {
            int size = Marshal.SizeOf(structure);
            IntPtr p = Marshal.AllocCoTaskMem(size);
            try
            {
                Marshal.StructureToPtr(structure, p, false);
                var b = new byte[size];
                Marshal.Copy(p, b, 0, size);
                return b;
            }
            finally
            {
                Marshal.FreeCoTaskMem(p);
            }
        }

        /// <summary>Frame size from a VIDEOINFOHEADER format block (BITMAPINFOHEADER at offset 48).</summary>
        internal bool TryGetFrameSize(out int width, out int height)
        {
            width = height = 0;
            if (FormatType != DirectShowLib.FormatType.VideoInfo || Format.Length < 48 + 12)
                return false;
            width = BitConverter.ToInt32(Format, 52);
            height = Math.Abs(BitConverter.ToInt32(Format, 56));
            return width > 0 && height > 0;
        }

        internal long TimePerFrame()
        {
            return FormatType == DirectShowLib.FormatType.VideoInfo && Format.Length >= 48 ? BitConverter.ToInt64(Format, 40) : 0;
        }

        /// <summary>Fills a caller's AMMediaType; the format block is CoTaskMem that DsUtils.FreeAMMediaType frees.</summary>
        internal void CopyTo(AMMediaType mt)
        {
            mt.majorType = Major;
            mt.subType = Sub;
            mt.formatType = FormatType;
            mt.fixedSizeSamples = FixedSize;
            mt.temporalCompression = Temporal;
            mt.sampleSize = SampleSize;
            mt.formatSize = Format.Length;
            mt.formatPtr = Format.Length > 0 ? Marshal.AllocCoTaskMem(Format.Length) : IntPtr.Zero;
            if (Format.Length > 0)
                Marshal.Copy(Format, 0, mt.formatPtr, Format.Length);
        }
    }

    /// <summary>A pin of a stand-in filter.</summary>
    public partial class StandInPin : MarshalByRefObject, IPin
    {
        internal readonly StandInFilter Owner;
        internal readonly string Name;
        internal readonly PinDirection Direction;
        internal readonly List<MediaFormat> Offered = new List<MediaFormat>();
        internal StandInPin Peer;
        internal MediaFormat Connection;

        internal StandInPin(StandInFilter owner, string name, PinDirection direction)
        {
            Owner = owner;
            Name = name;
            Direction = direction;
        }

        public int EnumMediaTypes(out IEnumMediaTypes ppEnum)
        {
            ppEnum = new MediaTypeEnumerator(Offered.Count > 0 || Direction == PinDirection.Input ? Offered : new List<MediaFormat> { Owner.OutputFormat(this) });
            return Hr.Ok;
        }

        public int ConnectionMediaType(AMMediaType pmt)
        {
            if (pmt == null)
                return Hr.Pointer;
            if (Peer == null || Connection == null)
                return Hr.NotConnected;
            Connection.CopyTo(pmt);
            return Hr.Ok;
        }

        /// <summary>Hands a sample to the connected input pin's filter.</summary>
        internal void Deliver(byte[] data, long time)
        {
            StandInPin peer = Peer;
            if (peer != null)
                peer.Owner.Receive(peer, data, time);
        }
    }

    internal sealed class MediaTypeEnumerator : IEnumMediaTypes
    {
        private readonly List<MediaFormat> m_formats;
        private int m_next;

        internal MediaTypeEnumerator(List<MediaFormat> formats) { m_formats = formats.Where(f => f != null).ToList(); }

        public int Next(int cMediaTypes, AMMediaType[] ppMediaTypes, IntPtr pcFetched)
        {
            int n = 0;
            while (n < cMediaTypes && m_next < m_formats.Count)
            {
                var mt = new AMMediaType();
                m_formats[m_next++].CopyTo(mt);
                ppMediaTypes[n++] = mt;
            }
            if (pcFetched != IntPtr.Zero)
                Marshal.WriteInt32(pcFetched, n);
            return n == cMediaTypes ? Hr.Ok : Hr.False;
        }
    }

    /// <summary>A sample handed to ISampleGrabberCB.SampleCB; its buffer lives while the callback runs.</summary>
    internal sealed class MediaSample : IMediaSample, IDisposable
    {
        private IntPtr m_buffer;
        private readonly int m_length;

        internal MediaSample(byte[] data)
        {
            m_length = data.Length;
            m_buffer = Marshal.AllocHGlobal(Math.Max(1, m_length));
            Marshal.Copy(data, 0, m_buffer, m_length);
        }

        public int GetPointer(out IntPtr ppBuffer)
        {
            ppBuffer = m_buffer;
            return Hr.Ok;
        }

        public int GetActualDataLength() { return m_length; }

        public void Dispose()
        {
            if (m_buffer != IntPtr.Zero)
                Marshal.FreeHGlobal(m_buffer);
            m_buffer = IntPtr.Zero;
        }
    }

    /// <summary>
    /// What every stand-in filter shares: named pins, the graph it was added to, and the path of
    /// samples. By default a filter hands what reaches an input pin on to its first output pin.
    /// </summary>
    public abstract partial class StandInFilter : MarshalByRefObject, IBaseFilter
    {
        private readonly List<StandInPin> m_pins = new List<StandInPin>();

        internal FilterGraph Graph;

        internal IList<StandInPin> GetPins() { return m_pins; }

        internal StandInPin AddPin(string name, PinDirection direction)
        {
            var pin = new StandInPin(this, name, direction);
            m_pins.Add(pin);
            return pin;
        }

        internal StandInPin Output(int index)
        {
            return m_pins.Where(p => p.Direction == PinDirection.Output).ElementAtOrDefault(index);
        }

        internal StandInPin Input(int index)
        {
            return m_pins.Where(p => p.Direction == PinDirection.Input).ElementAtOrDefault(index);
        }

        public int FindPin(string Id, out IPin ppPin)
        {
            ppPin = m_pins.Find(p => p.Name == Id);
            return ppPin != null ? Hr.Ok : Hr.NotFound;
        }

        /// <summary>The type an output pin connects with: what it offers, else what its filter receives.</summary>
        internal virtual MediaFormat OutputFormat(StandInPin output)
        {
            if (output.Offered.Count > 0)
                return output.Offered[0];
            StandInPin input = Input(0);
            return input?.Connection;
        }

        internal virtual void Receive(StandInPin input, byte[] data, long time)
        {
            Output(0)?.Deliver(data, time);
        }

        /// <summary>Sources produce the samples that are due by the graph's stream time.</summary>
        internal virtual void Produce(long streamTime) { }

        internal virtual int Start(long streamTime) { return Hr.Ok; }

        internal virtual void Halt() { }

        /// <summary>How often the device this filter stands for has gone away (0 for filters that are no device).</summary>
        internal virtual int LossCount() { return 0; }
    }

    /// <summary>A filter with one input pin and one output pin that hands samples on.</summary>
    public abstract partial class StandInTransform : StandInFilter
    {
        protected StandInTransform()
        {
            AddPin("In", PinDirection.Input);
            AddPin("Out", PinDirection.Output);
        }
    }

    public partial class InfTee : StandInFilter
    {
        public InfTee()
        {
            AddPin("Input", PinDirection.Input);
            AddPin("Output1", PinDirection.Output);
            AddPin("Output2", PinDirection.Output);
        }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            foreach (var pin in GetPins().Where(p => p.Direction == PinDirection.Output))
                pin.Deliver(data, time);
        }
    }

    public partial class SampleGrabber : StandInTransform, ISampleGrabber
    {
        private ISampleGrabberCB m_callback;

        /// <summary>Only SampleCB (0) is served: RenvoLor asks for no other.</summary>
        public int SetCallback(ISampleGrabberCB pCallback, int WhichMethodToCallback)
        {
            if (WhichMethodToCallback != 0)
                return Hr.NotImpl;
            m_callback = pCallback;
            return Hr.Ok;
        }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            ISampleGrabberCB cb = m_callback;
            if (cb != null)
            {
                using (var sample = new MediaSample(data))
                    cb.SampleCB(time / 10000000.0, sample);
            }
            base.Receive(input, data, time);
        }
    }

    public partial class NullRenderer : StandInFilter
    {
        public NullRenderer() { AddPin("In", PinDirection.Input); }

        internal override void Receive(StandInPin input, byte[] data, long time) { }
    }

    /// <summary>Writes every sample that reaches it to its file while the graph runs.</summary>
    public partial class DumpFilter : StandInFilter, IFileSinkFilter
    {
        private string m_file;
        private FileStream m_stream;

        public DumpFilter() { AddPin("Input", PinDirection.Input); }

        public int SetFileName(string pszFileName, AMMediaType pmt)
        {
            if (string.IsNullOrEmpty(pszFileName))
                return Hr.InvalidArg;
            m_file = pszFileName;
            return Hr.Ok;
        }

        /// <summary>A dump filter without a file name cannot run.</summary>
        internal override int Start(long streamTime)
        {
            if (m_file == null)
                return Hr.Fail;
            if (m_stream == null)
                m_stream = new FileStream(m_file, FileMode.Create, FileAccess.Write, FileShare.Read);
            return Hr.Ok;
        }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            m_stream?.Write(data, 0, data.Length);
            m_stream?.Flush();
        }

        internal override void Halt()
        {
            m_stream?.Dispose();
            m_stream = null;
        }
    }

    public partial class ACMWrapper : StandInAudioDecoder { }

    public partial class MicrosoftDTVDVDAudioDecoder : StandInAudioDecoder { }

    /// <summary>Audio decoders turn each compressed frame into PCM of the frame's length (silence).</summary>
    public abstract partial class StandInAudioDecoder : StandInTransform
    {
        internal override MediaFormat OutputFormat(StandInPin output)
        {
            MediaFormat input = Input(0).Connection;
            if (input == null || input.Format.Length < 8)
                return MediaFormat.Audio(1, 48000, 2);
            return MediaFormat.Audio(1, BitConverter.ToInt32(input.Format, 4), BitConverter.ToInt16(input.Format, 2));
        }

        internal override void Receive(StandInPin input, byte[] data, long time)
        {
            MediaFormat pcm = OutputFormat(Output(0));
            short channels = BitConverter.ToInt16(pcm.Format, 2);
            // one compressed audio frame carries 1024 samples a channel
            Output(0).Deliver(new byte[1024 * 2 * channels], time);
        }
    }

    public partial class MJPEGDecompressor : StandInTransform { }

    public partial class AVIDecompressor : StandInTransform { }

    public partial class ColorSpaceConverter : StandInTransform { }

    public partial class MicrosoftDTVDVDVideoDecoder : StandInTransform { }

    public partial class BroadcomVideoDecoder : StandInTransform { }

    public partial class LAVVideoDecoder : StandInTransform, ILAVVideoSettings
    {
        public int SetRuntimeConfig(bool bRuntimeConfig) { return Hr.Ok; }

        public int SetTrayIcon(bool bEnabled) { return Hr.Ok; }

        public int SetHWAccel(LAVHWAccel hwAccel) { return Hr.Ok; }
    }
}
