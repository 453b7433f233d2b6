// Stand-in for DirectShow's filter graph manager: it holds the filters and their connections and,
// while it runs, a streaming thread asks the source filters for the samples that are due by the
// graph's stream time, which runs only while the graph runs. Devices that go away, and sources
// that reach their end, leave events to collect with GetEvent.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;

namespace DirectShowLib
{
    internal interface ISeekableSource
    {
        long Duration { get; }
        long Position { get; }
        void Seek(long position);
    }

    public partial class FilterGraph : IGraphBuilder, IMediaControl, IMediaFilter, IMediaEventEx, IMediaSeeking, IBasicAudio
    {
        private readonly object m_lock = new object();
        private readonly List<StandInFilter> m_filters = new List<StandInFilter>();
        private readonly Dictionary<StandInFilter, int> m_lossSeen = new Dictionary<StandInFilter, int>();
        private readonly Queue<EventCode> m_events = new Queue<EventCode>();
        private readonly Stopwatch m_streamClock = new Stopwatch();
        private FilterState m_state = FilterState.Stopped;
        private Thread m_pump;
        private volatile bool m_pumping;
        private int m_volume;

        public int AddFilter(IBaseFilter pFilter, string pName)
        {
            var f = Sensoray2253Board.Unwrap(pFilter);
            if (f == null)
                return pFilter == null ? Hr.Pointer : Hr.InvalidArg;
            lock (m_lock)
            {
                if (!m_filters.Contains(f))
                {
                    m_filters.Add(f);
                    m_lossSeen[f] = f.LossCount();
                }
                f.Graph = this;
            }
            return Hr.Ok;
        }

        public int RemoveFilter(IBaseFilter pFilter)
        {
            var f = Sensoray2253Board.Unwrap(pFilter);
            if (f == null)
                return Hr.Pointer;
            lock (m_lock)
            {
                if (!m_filters.Remove(f))
                    return Hr.NotInGraph;
                m_lossSeen.Remove(f);
                foreach (var pin in f.GetPins())
                {
                    if (pin.Peer != null)
                    {
                        pin.Peer.Peer = null;
                        pin.Peer.Connection = null;
                    }
                    pin.Peer = null;
                    pin.Connection = null;
                }
                f.Graph = null;
            }
            return Hr.Ok;
        }

        public int Connect(IPin ppinOut, IPin ppinIn) { return Link(ppinOut, ppinIn, null); }

        public int ConnectDirect(IPin ppinOut, IPin ppinIn, AMMediaType pmt) { return Link(ppinOut, ppinIn, MediaFormat.From(pmt)); }

        private int Link(IPin ppinOut, IPin ppinIn, MediaFormat format)
        {
            var o = ppinOut as StandInPin;
            var i = ppinIn as StandInPin;
            if (o == null || i == null)
                return Hr.Pointer;
            if (o.Direction != PinDirection.Output || i.Direction != PinDirection.Input)
                return Hr.InvalidDirection;
            lock (m_lock)
            {
                if (o.Peer != null || i.Peer != null)
                    return Hr.AlreadyConnected;
                MediaFormat f = format ?? o.Owner.OutputFormat(o) ?? new MediaFormat();
                o.Peer = i;
                i.Peer = o;
                o.Connection = i.Connection = f;
            }
            return Hr.Ok;
        }

        /// <summary>Connects an output pin to a renderer of the graph's own.</summary>
        public int Render(IPin ppinOut)
        {
            if (!(ppinOut is StandInPin))
                return Hr.Pointer;
            var renderer = new StandInAudioRenderer();
            AddFilter(renderer, "Default Renderer");
            return Connect(ppinOut, renderer.Input(0));
        }

        public int Run()
        {
            lock (m_lock)
            {
                if (m_state == FilterState.Running)
                    return Hr.Ok;
                if (m_state == FilterState.Stopped)
                {
                    int hr = StartFilters();
                    if (hr < 0)
                        return hr;
                }
                m_state = FilterState.Running;
                m_streamClock.Start();
                StartPump();
            }
            return Hr.Ok;
        }

        public int Pause()
        {
            lock (m_lock)
            {
                if (m_state == FilterState.Stopped)
                {
                    int hr = StartFilters();
                    if (hr < 0)
                        return hr;
                }
                m_state = FilterState.Paused;
                m_streamClock.Stop();
                StartPump();
            }
            return Hr.Ok;
        }

        public int Stop()
        {
            Thread pump;
            lock (m_lock)
            {
                m_state = FilterState.Stopped;
                m_streamClock.Stop();
                m_pumping = false;
                pump = m_pump;
                m_pump = null;
            }
            if (pump != null && pump != Thread.CurrentThread)
                pump.Join();
            lock (m_lock)
            {
                foreach (var f in m_filters.ToList())
                    f.Halt();
            }
            return Hr.Ok;
        }

        public int GetState(int msTimeout, out FilterState pfs)
        {
            lock (m_lock)
                pfs = m_state;
            return Hr.Ok;
        }

        /// <summary>Readies every filter to stream; where one cannot, those readied are halted again.</summary>
        private int StartFilters()
        {
            long now = m_streamClock.Elapsed.Ticks;
            var started = new List<StandInFilter>();
            foreach (var f in m_filters.ToList())
            {
                int hr = f.Start(now);
                if (hr < 0)
                {
                    foreach (var s in started)
                        s.Halt();
                    return hr;
                }
                started.Add(f);
            }
            return Hr.Ok;
        }

        private void StartPump()
        {
            if (m_pump != null)
                return;
            m_pumping = true;
            m_pump = new Thread(Pump) { IsBackground = true, Name = "Stand-in graph stream" };
            m_pump.Start();
        }

        private void Pump()
        {
            while (m_pumping)
            {
                lock (m_lock)
                {
                    if (m_pumping && m_state == FilterState.Running)
                    {
                        long now = m_streamClock.Elapsed.Ticks;
                        foreach (var f in m_filters.ToList())
                        {
                            try
                            {
                                f.Produce(now);
                            }
                            catch (Exception)
                            {
                                m_events.Enqueue(EventCode.ErrorAbort);
                            }
                        }
                    }
                }
                Thread.Sleep(5);
            }
        }

        internal void PostEvent(EventCode code)
        {
            lock (m_lock)
                m_events.Enqueue(code);
        }

        public int SetSyncSource(IReferenceClock pClock) { return Hr.Ok; }

        public int GetEvent(out EventCode lEventCode, out IntPtr lParam1, out IntPtr lParam2, int msTimeout)
        {
            lParam1 = lParam2 = IntPtr.Zero;
            lock (m_lock)
            {
                foreach (var f in m_filters)
                {
                    int lost = f.LossCount();
                    if (lost > m_lossSeen[f])
                    {
                        m_lossSeen[f] = lost;
                        m_events.Enqueue(EventCode.DeviceLost);
                    }
                }
                if (m_events.Count == 0)
                {
                    lEventCode = 0;
                    return Hr.Abort;
                }
                lEventCode = m_events.Dequeue();
            }
            return Hr.Ok;
        }

        public int FreeEventParams(EventCode lEvCode, IntPtr lParam1, IntPtr lParam2) { return Hr.Ok; }

        public int SetNotifyWindow(IntPtr hwnd, int lMsg, IntPtr lInstanceData) { return Hr.Ok; }

        private ISeekableSource Seekable()
        {
            lock (m_lock)
                return m_filters.OfType<ISeekableSource>().FirstOrDefault();
        }

        public int GetDuration(out long pDuration)
        {
            ISeekableSource s = Seekable();
            pDuration = s?.Duration ?? 0;
            return s != null ? Hr.Ok : Hr.NotImpl;
        }

        public int GetCurrentPosition(out long pCurrent)
        {
            ISeekableSource s = Seekable();
            pCurrent = s?.Position ?? 0;
            return s != null ? Hr.Ok : Hr.NotImpl;
        }

        public int SetPositions(DsLong pCurrent, AMSeekingSeekingFlags dwCurrentFlags, DsLong pStop, AMSeekingSeekingFlags dwStopFlags)
        {
            ISeekableSource s = Seekable();
            if (s == null)
                return Hr.NotImpl;
            if ((dwCurrentFlags & AMSeekingSeekingFlags.AbsolutePositioning) != 0)
            {
                if (pCurrent == null)
                    return Hr.Pointer;
                lock (m_lock)
                    s.Seek(pCurrent.ToInt64());
            }
            return Hr.Ok;
        }

        public int get_Volume(out int plVolume)
        {
            plVolume = m_volume;
            return Hr.Ok;
        }

        public int put_Volume(int lVolume)
        {
            if (lVolume < -10000 || lVolume > 0)
                return Hr.InvalidArg;
            m_volume = lVolume;
            return Hr.Ok;
        }
    }
}
