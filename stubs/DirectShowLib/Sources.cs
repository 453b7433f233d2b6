// Stand-in for DirectShow's file source filters and the RTSP source filter. A file source plays a
// file as a stream of 1316-byte chunks (seven transport stream packets), one each 40 ms of stream
// time, so its duration follows from the file's size; at the end it leaves EC_COMPLETE. The RTSP
// source connects only to a camera registered with StandInDevices and sends its frames.
using System;
using System.IO;
using System.Linq;

namespace DirectShowLib
{
    public abstract partial class StandInFileSource : StandInFilter, IFileSourceFilter, ISeekableSource
    {
        internal const int ChunkSize = 7 * TransportStream.PacketSize;
        internal const long ChunkTime = 400000;
        private string m_file;
        private long m_length;
        private long m_chunk;
        private long m_due;
        private bool m_ended;
        private FileStream m_stream;

        public int Load(string pszFileName, AMMediaType pmt)
        {
            Halt();
            m_file = null;
            m_length = m_chunk = 0;
            if (string.IsNullOrEmpty(pszFileName))
                return Hr.Ok;
            if (!File.Exists(pszFileName))
                return Hr.FileNotFound;
            m_file = pszFileName;
            m_length = new FileInfo(pszFileName).Length;
            return Hr.Ok;
        }

        private long Chunks() { return (m_length + ChunkSize - 1) / ChunkSize; }

        public long Duration => Chunks() * ChunkTime;

        public long Position => m_chunk * ChunkTime;

        public void Seek(long position)
        {
            m_chunk = Math.Max(0, Math.Min(Chunks(), position / ChunkTime));
            m_ended = false;
        }

        internal override int Start(long streamTime)
        {
            m_due = streamTime;
            m_ended = false;
            if (m_file != null && m_stream == null)
                m_stream = new FileStream(m_file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            return Hr.Ok;
        }

        internal override void Produce(long streamTime)
        {
            if (m_stream == null)
                return;
            while (m_due <= streamTime && !m_ended)
            {
                if (m_chunk >= Chunks())
                {
                    m_ended = true;
                    Graph?.PostEvent(EventCode.Complete);
                    break;
                }
                m_stream.Position = m_chunk * ChunkSize;
                var chunk = new byte[(int)Math.Min(ChunkSize, m_length - m_stream.Position)];
                int n = m_stream.Read(chunk, 0, chunk.Length);
                Array.Resize(ref chunk, n);
                Output(0)?.Deliver(chunk, m_chunk * ChunkTime);
                m_chunk++;
                m_due += ChunkTime;
            }
        }

        internal override void Halt()
        {
            m_stream?.Dispose();
            m_stream = null;
        }
    }

    /// <summary>The file reader in front of a demultiplexer.</summary>
    public partial class FileSource : StandInFileSource
    {
        public FileSource() { AddPin("Output", PinDirection.Output); }
    }

    /// <summary>Splits a file's stream: what arrives goes out by the "Video" pin.</summary>
    public partial class MP4DemuxFilter : StandInFilter
    {
        public MP4DemuxFilter()
        {
            AddPin("Input", PinDirection.Input);
            AddPin("Video", PinDirection.Output).Offered.Add(MediaFormat.Video(MediaSubType.Video.H264, StandInVideoRenderer.DefaultWidth, StandInVideoRenderer.DefaultHeight, StandInFileSource.ChunkTime));
            AddPin("Audio", PinDirection.Output).Offered.Add(MediaFormat.Audio(0xFF, 48000, 2));
        }
    }

    /// <summary>A transport stream file source with its own "Video" and "Audio" pins.</summary>
    public partial class TSFileSourceFilter : StandInFileSource
    {
        public TSFileSourceFilter()
        {
            AddPin("Video", PinDirection.Output).Offered.Add(MediaFormat.Video(MediaSubType.Video.H264, StandInVideoRenderer.DefaultWidth, StandInVideoRenderer.DefaultHeight, ChunkTime));
            AddPin("Audio", PinDirection.Output).Offered.Add(MediaFormat.Audio(0xFF, 48000, 2));
        }
    }

    /// <summary>Receives a registered camera's H.264 frames and, where it has audio, its audio frames.</summary>
    public partial class RTSPSourceFilter : StandInFilter, IFileSourceFilter
    {
        private StandInCamera m_camera;
        private long m_videoDue, m_audioDue, m_frame;

        public int Load(string pszFileName, AMMediaType pmt)
        {
            if (string.IsNullOrEmpty(pszFileName))
            {
                m_camera = null;
                return Hr.Ok;
            }
            StandInCamera camera = StandInDevices.FindCamera(pszFileName);
            if (camera == null || !camera.Answer())
                return Hr.Fail;
            m_camera = camera;
            if (GetPins().Count == 0)
            {
                AddPin("Video", PinDirection.Output).Offered.Add(MediaFormat.Video(MediaSubType.Video.H264, camera.Width, camera.Height, 10000000 / camera.FramesPerSecond));
                if (camera.AudioFormatTag != 0)
                    AddPin("Audio", PinDirection.Output).Offered.Add(MediaFormat.Audio(camera.AudioFormatTag, camera.SampleRate, 1));
            }
            return Hr.Ok;
        }

        internal override int LossCount() { return m_camera?.LossCount ?? 0; }

        internal override int Start(long streamTime)
        {
            m_videoDue = m_audioDue = streamTime;
            return Hr.Ok;
        }

        internal override void Produce(long streamTime)
        {
            StandInCamera camera = m_camera;
            if (camera == null || !camera.Present)
                return;
            long frameTime = 10000000 / camera.FramesPerSecond;
            for (; m_videoDue <= streamTime; m_videoDue += frameTime)
            {
                byte[] nal = { 0, 0, 0, 1, (byte)(m_frame % camera.FramesPerSecond == 0 ? 0x65 : 0x41), (byte)m_frame, (byte)(m_frame >> 8), (byte)(m_frame >> 16) };
                m_frame++;
                GetPins().FirstOrDefault(p => p.Name == "Video")?.Deliver(nal, m_videoDue);
            }
            StandInPin audio = GetPins().FirstOrDefault(p => p.Name == "Audio");
            long audioTime = 1024L * 10000000 / camera.SampleRate;
            for (; audio != null && m_audioDue <= streamTime; m_audioDue += audioTime)
                audio.Deliver(new byte[camera.SampleRate / 40], m_audioDue);
        }
    }
}
