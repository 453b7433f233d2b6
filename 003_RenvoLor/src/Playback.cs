/*
 * Plays MP4-family and MPEG-TS files through a DirectShow filter graph and draws the video into a
 * window the caller supplies. StartPreview picks a container from the file extension, and
 * BuildDecodeGraph assembles the pieces: a source filter, an optional demuxer, a video decoder
 * chosen by m_accel, a video renderer chosen by m_preview and, when the source exposes an Audio
 * pin, an audio path. Resume runs the graph and sets m_running, which many other public methods
 * check before touching the renderer interfaces. The usual call order is StartPreview, then
 * Resume, then RepaintPreview and ResizePreview once a window exists. StopStream stops the graph
 * and releases its filters and the graph itself, so StartPreview must be called again before
 * another Resume. Methods return DirectShow HRESULTs, or -2 when the player is not running, -3
 * when it already is, and -1 for several other refusals.
 */
using DirectShowLib;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace RenvoLor
{
    /// <summary>
    /// Owns one filter graph at a time. BuildDecodeGraph fills the graph fields below and
    /// StopStream clears them. m_accel is read only while building, while m_preview is read while
    /// building and again by each preview method to pick the live renderer interfaces.
    /// </summary>
    public class Playback : IDisposable
    {
        #region Declarations

        /// <summary>
        /// Service identifier handed to IMFGetService.GetService on the EVR to obtain its
        /// IMFVideoDisplayControl. It is copied into a local before use because GetService takes it
        /// by ref.
        /// </summary>
        private static readonly Guid MrVideoRenderService = new Guid("1092a86c-ab1a-459a-a336-831fbc4d11ff");

        /// <summary>
        /// WAVEFORMATEX wFormatTag values matched against the audio pin's media types. The first
        /// two select ACMWrapper and the other five select the DTV-DVD audio decoder; any other tag
        /// leaves the choice to the graph's own Render.
        /// </summary>
        private const int WaveFormatAlaw = 0x0006;
        private const int WaveFormatMulaw = 0x0007;
        private const int WaveFormatMpeg = 0x0050;
        private const int WaveFormatMpegLayer3 = 0x0055;
        private const int WaveFormatAac = 0x00FF;
        private const int WaveFormatMpegAdtsAac = 0x1600;
        private const int WaveFormatMpegHeAac = 0x1610;

        private bool disposedValue = false;
        /// <summary>
        /// Window handle for drawing, kept between calls so RepaintPreview can be called with no
        /// argument once an earlier call has supplied one.
        /// </summary>
        private IntPtr m_handle = IntPtr.Zero;
        private string m_file = null;
        private Decoder m_accel = Decoder.Microsoft;
        private Renderer m_preview = Renderer.Evr;
        /// <summary>
        /// Set only by Resume and cleared only by StopStream, so building a graph with StartPreview
        /// leaves it false.
        /// </summary>
        private bool m_running = false;

        private IGraphBuilder m_graph = null;
        private IBaseFilter m_capture = null;
        private IBaseFilter m_demux = null;
        private IBaseFilter m_aDecoder = null;
        private IBaseFilter m_vDecoder = null;
        private IBaseFilter m_vRenderer = null;
        private IFileSourceFilter m_source = null;
        private IMediaControl m_media = null;
        private IMediaSeeking m_seek = null;
        private IBasicAudio m_audio = null;
        /// <summary>
        /// Of the VMR7, VMR9 and EVR interface pairs below, only the pair matching m_preview at
        /// build time is filled and the others stay null. That is why every preview method switches
        /// on m_preview before using them.
        /// </summary>
        private IVMRFilterConfig m_vV7Filt = null;
        private IVMRWindowlessControl m_vV7Ctrl = null;
        private IVMRFilterConfig9 m_vV9Filt = null;
        private IVMRWindowlessControl9 m_vV9Ctrl = null;
        private IMFGetService m_vMfSvc = null;
        /// <summary>
        /// Raw object returned by GetService. It is kept apart from the renderer filter so
        /// StopStream can release it on its own.
        /// </summary>
        private Object m_vOMfCtrl = null;
        private IMFVideoDisplayControl m_vMfCtrl = null;
        private IQualProp m_vQualProp = null;
        #endregion

        #region Enumerations
        /// <summary>
        /// Selects the source layout in BuildDecodeGraph. MP4 uses a file source plus a separate
        /// demuxer, while MPEGTS uses a source filter that exposes the Video and Audio pins itself.
        /// </summary>
        public enum Container : int
        {
            MP4 = 0,
            MPEGTS = 1
        }
        /// <summary>
        /// Microsoft and Broadcom each select their own decoder filter. Every other value selects
        /// LAVVideoDecoder with a matching acceleration mode, and NoAcceleration maps to
        /// HWAccel_None.
        /// </summary>
        public enum Decoder : int
        {
            Microsoft = 0,
            D3D11 = 1,
            DXVA2Native = 2,
            DXVA2Copyback = 3,
            IntelQuickSync = 4,
            Broadcom = 5,
            NoAcceleration = 6
        }
        /// <summary>
        /// Chooses the video renderer, which in turn decides the input pin name BuildDecodeGraph
        /// connects to and the interface set the preview methods use.
        /// </summary>
        public enum Renderer : int
        {
            Evr = 0,
            Vmr9 = 1,
            Vmr7 = 2
        }
        #endregion

        #region Construction/Destruction
        public Playback() { }

        protected virtual void Dispose(bool disposing)
        {
            // Guards against a second Dispose call, or against the finalizer running after
            // Dispose.
            if (!disposedValue)
            {
                if (disposing)
                {
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            // Dispose(true) has already run, so the finalizer is skipped.
            GC.SuppressFinalize(this);
        }

        ~Playback()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: false);
        }
        #endregion

        #region Internal graph construction
        /// <summary>
        /// Creates the decoder for m_accel and adds it to m_graph, so m_graph must already exist.
        /// Connecting its pins is left to BuildDecodeGraph.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void AddVideoDecoder()
        {
            if (m_accel == Decoder.Microsoft)
            {
                //
                // use Microsoft's stock mpeg2 video decoder. all other decoders are typically paid codecs
                //
                m_vDecoder = new MicrosoftDTVDVDVideoDecoder() as IBaseFilter;
            }
            else if (m_accel == Decoder.Broadcom)
            {
                //
                // use Broadcom's video decoder
                //
                m_vDecoder = new BroadcomVideoDecoder() as IBaseFilter;
            }
            else
            {
                //
                // use LAVfilter's video decoder. it'll provide hardware decoding that's compatiable with all renderers
                //
                m_vDecoder = new LAVVideoDecoder() as IBaseFilter;
                // The LAV settings are applied here, before AddFilter and before any pin
                // connection.
                ILAVVideoSettings lavConfig = m_vDecoder as ILAVVideoSettings;
                lavConfig.SetRuntimeConfig(true);
                lavConfig.SetTrayIcon(false);
                LAVHWAccel hwAccel = LAVHWAccel.HWAccel_None;
                // Only the LAV-backed values reach this switch. hwAccel starts at HWAccel_None, so
                // an unlisted value also ends up as HWAccel_None.
                switch (m_accel)
                {
                    case Decoder.D3D11:
                        hwAccel = LAVHWAccel.HWAccel_D3D11;
                        break;
                    case Decoder.DXVA2Native:
                        hwAccel = LAVHWAccel.HWAccel_DXVA2Native;
                        break;
                    case Decoder.DXVA2Copyback:
                        hwAccel = LAVHWAccel.HWAccel_DXVA2;
                        break;
                    case Decoder.IntelQuickSync:
                        hwAccel = LAVHWAccel.HWAccel_QuickSync;
                        break;
                    case Decoder.NoAcceleration:
                        hwAccel = LAVHWAccel.HWAccel_None;
                        break;
                }
                lavConfig.SetHWAccel(hwAccel);
            }
            m_graph.AddFilter(m_vDecoder, "Video Decoder");
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void AddVideoRenderer()
        {
            switch (m_preview)
            {
                case Renderer.Vmr7:
                    m_vRenderer = new VideoMixingRenderer() as IBaseFilter;
                    m_vV7Filt = m_vRenderer as IVMRFilterConfig;
                    // Windowless mode with one stream is set before the VMR joins the graph. In
                    // this mode it draws into the window later given by RepaintPreview through
                    // SetVideoClippingWindow.
                    m_vV7Filt.SetRenderingMode(VMRMode.Windowless);
                    m_vV7Filt.SetNumberOfStreams(1);
                    m_vV7Ctrl = m_vRenderer as IVMRWindowlessControl;
                    m_vV7Ctrl.SetAspectRatioMode(VMRAspectRatio.Letterbox);
                    break;
                case Renderer.Vmr9:
                    m_vRenderer = new VideoMixingRenderer9() as IBaseFilter;
                    m_vV9Filt = m_vRenderer as IVMRFilterConfig9;
                    m_vV9Filt.SetRenderingMode(VMRMode9.Windowless);
                    m_vV9Filt.SetNumberOfStreams(1);
                    m_vV9Ctrl = m_vRenderer as IVMRWindowlessControl9;
                    m_vV9Ctrl.SetAspectRatioMode(VMRAspectRatio9.Letterbox);
                    break;
                case Renderer.Evr:
                    // The EVR's display control is reached through IMFGetService rather than a
                    // cast. The service and interface GUIDs are passed by ref, so they are copied
                    // into locals first.
                    m_vRenderer = new EnhancedVideoRenderer() as IBaseFilter;
                    m_vMfSvc = (IMFGetService)m_vRenderer;
                    Guid service = MrVideoRenderService;
                    Guid riid = typeof(IMFVideoDisplayControl).GUID;
                    m_vMfSvc.GetService(ref service, ref riid, out m_vOMfCtrl);
                    m_vMfCtrl = (IMFVideoDisplayControl)m_vOMfCtrl;
                    m_vMfCtrl.SetAspectRatioMode(MFVideoARMode.PreservePicture);
                    break;
            }
            // IQualProp is taken from whichever renderer was made and feeds GetPreviewFramerate.
            // It stays null if the renderer does not implement it.
            m_vQualProp = m_vRenderer as IQualProp;
            m_graph.AddFilter(m_vRenderer, "Video Renderer");
        }

        /// <summary>
        /// Returns the first failing HRESULT from Load (any non-zero value) or from a video pin
        /// connection (any negative value). On success it returns the result of the
        /// decoder-to-renderer connection, because audio connection results are not checked. On an
        /// early return the filters made so far stay in the fields until StopStream releases them.
        /// </summary>
        public int BuildDecodeGraph(Container container)
        {
            int hr = 0;
            // The control, seeking and audio interfaces are all casts of the one graph object, so
            // they share its lifetime and StopStream only nulls them.
            m_graph = new FilterGraph() as IGraphBuilder;
            m_media = m_graph as IMediaControl;
            m_seek = m_graph as IMediaSeeking;
            m_audio = m_graph as IBasicAudio;
            //
            // when we're using a mp4, we'll utilize the stock one included with Windows 10. adding a 
            // demux filter is necessary due to packed PCMS.
            //
            switch (container)
            {
                case Container.MP4:
                    m_capture = new FileSource() as IBaseFilter;
                    m_demux = new MP4DemuxFilter() as IBaseFilter;
                    m_source = m_capture as IFileSourceFilter;
                    // The file is loaded before the filter joins the graph, and a failed load
                    // returns before either filter is added.
                    hr = m_source.Load(m_file, null);
                    if (hr != 0) return hr;
                    m_graph.AddFilter(m_capture, "Capture");
                    m_graph.AddFilter(m_demux, "Demux");
                    break;
                //
                // when we're using a MPEG-TS, we'll use needed to be aware of discontinuities in the data. this is to
                // properly handle any errors that may happen during any splicing of packets
                //
                case Container.MPEGTS:
                    m_capture = new TSFileSourceFilter() as IBaseFilter;
                    m_source = m_capture as IFileSourceFilter;
                    hr = m_source.Load(m_file, null);
                    if (hr != 0) return hr;
                    m_graph.AddFilter(m_capture, "Capture");
                    break;
            }
            AddVideoDecoder();
            AddVideoRenderer();
            // Only the MP4 path has a separate demuxer, and its input is fed from the source's
            // first output pin.
            if (container != Container.MPEGTS)
            {
                IPin cOut = DsFindPin.ByDirection(m_capture, PinDirection.Output, 0);
                IPin dIn = DsFindPin.ByDirection(m_demux, PinDirection.Input, 0);
                hr = m_graph.Connect(cOut, dIn);
                if (hr < 0) return hr;
            }
            IBaseFilter demuxer;
            // For MPEGTS the source filter itself carries the stream pins, so the pin lookups
            // below go to m_capture.
            if (container == Container.MPEGTS)
                demuxer = m_capture;
            else
                demuxer = m_demux;
            // Pins are found by name, so this depends on the demuxing filter naming its pins Video
            // and Audio.
            IPin videoStream = DsFindPin.ByName(demuxer, "Video");
            IPin vdIn = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
            hr = m_graph.Connect(videoStream, vdIn);
            if (hr < 0) return hr;
            IPin vdOut = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
            // The EVR and the VMRs name their input pin differently, so the name follows
            // m_preview.
            IPin vRender = DsFindPin.ByExactName(m_vRenderer, m_preview == Renderer.Evr ? "EVR Input0" : "VMR Input0");
            hr = m_graph.Connect(vdOut, vRender);
            if (hr < 0) return hr;
            // Audio is optional. A source with no Audio pin still plays video, and the method
            // returns the video connection result.
            IPin audioStream = DsFindPin.ByName(demuxer, "Audio");
            if (audioStream != null)
            {
                //
                // detect the audio type. we can convert any audio codec to PCMS3 utilizing the Audio Codec Manager (ACM), which is succinctly deprecated, but
                // somehow is maintained in Windows 11, so we will just adequately utilize it. dolby and Microsoft audio decoders are natively supported, 
                // so they do not use any decoders
                //
                IEnumMediaTypes enumMT;
                audioStream.EnumMediaTypes(out enumMT);
                try
                {
                    bool found = false;
                    // Media types are pulled one at a time into a one-element array. Next returns
                    // 0 only while it delivered the one type requested.
                    AMMediaType[] mediaTypes = new AMMediaType[1];
                    while (enumMT.Next(1, mediaTypes, IntPtr.Zero) == 0)
                    {
                        // Only WaveFormatEx types are inspected, and found is set for any such
                        // type. The loop therefore stops at the first one, even when its tag
                        // matches no case and no decoder is added.
                        if (mediaTypes[0].formatType == FormatType.WaveEx)
                        {
                            // For example, a first WaveEx type tagged WaveFormatMulaw adds
                            // ACMWrapper. A tag outside the list leaves m_aDecoder null and falls
                            // through to Render on the raw pin.
                            WaveFormatEx format = (WaveFormatEx)Marshal.PtrToStructure(mediaTypes[0].formatPtr, typeof(WaveFormatEx));
                            switch (format.wFormatTag)
                            {
                                case WaveFormatAlaw:
                                case WaveFormatMulaw:
                                    m_graph.AddFilter(m_aDecoder = new ACMWrapper() as IBaseFilter, "Audio Decoder");
                                    break;
                                case WaveFormatMpeg:
                                case WaveFormatMpegLayer3:
                                case WaveFormatAac:
                                case WaveFormatMpegAdtsAac:
                                case WaveFormatMpegHeAac:
                                    m_graph.AddFilter(m_aDecoder = new MicrosoftDTVDVDAudioDecoder() as IBaseFilter, "Audio Decoder");
                                    break;
                            }
                            found = true;
                        }
                        // Each enumerated type is freed before found is checked, so the type that
                        // ended the search is freed too.
                        DsUtils.FreeAMMediaType(mediaTypes[0]);
                        if (found)
                        {
                            break;
                        }
                    }
                }
                finally
                {
                    // The enumerator is released even if reading a format throws.
                    ComObjects.Release(enumMT);
                }
                // With a decoder chosen, the audio pin is wired to it by hand and Render completes
                // the path from its output. Otherwise Render on the raw audio pin lets the graph
                // pick the filters. Neither result is checked.
                if (m_aDecoder != null)
                {
                    IPin adIn = DsFindPin.ByDirection(m_aDecoder, PinDirection.Input, 0);
                    m_graph.Connect(audioStream, adIn);
                    IPin adOut = DsFindPin.ByDirection(m_aDecoder, PinDirection.Output, 0);
                    m_graph.Render(adOut);
                }
                else
                    m_graph.Render(audioStream);
            }
            return hr;
        }
        #endregion

        #region Public interface

        /// <summary>
        /// Repaint the video window. Must be called if the player is paused to update the window, else it will appear black. This
        /// should basically always be called after the window loses focus (due to minimize, an app on top, etc.)
        /// </summary>
        /// <param name="handle">Window to which we should draw the video</param>
        public int RepaintPreview(IntPtr handle = default(IntPtr))
        {
            // A zero handle keeps the window stored by an earlier call, so later repaints can omit
            // it.
            if (handle != IntPtr.Zero)
                m_handle = handle;
            if (!m_running)
                return -2;
            int hr = -1;
            // The device context is used only by the VMR RepaintVideo calls. It is disposed in
            // finally whichever branch runs.
            ManagedDC dc = new ManagedDC(m_handle);
            try
            {
                // The returned hr is the result of setting the window; the RepaintVideo results
                // are not kept.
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
                // Only this one COM error code is swallowed, and hr is returned as it stood, still
                // -1 if the first call threw. Any other COMException propagates after the DC is
                // disposed.
                if (e.ErrorCode != unchecked((int)0x8004020c))
                    throw;
            }
            finally
            {
                dc.Dispose();
            }
            return hr;
        }

        /// <summary>
        /// Resizes the region of the window used to display the current video. Used to adapt to window resize, etc.
        /// </summary>
        /// <param name="rect">Area to which we should draw the video</param>
        public int ResizePreview(DsRect rect)
        {
            if (!m_running)
                return -2;
            // Only the destination rectangle, in client coordinates of the window set by
            // RepaintPreview, is passed; the source rectangle goes to the renderer as null.
            switch (m_preview)
            {
                case Renderer.Vmr7:
                    return m_vV7Ctrl.SetVideoPosition(null, rect);
                case Renderer.Vmr9:
                    return m_vV9Ctrl.SetVideoPosition(null, rect);
                case Renderer.Evr:
                    return m_vMfCtrl.SetVideoPosition(null, rect);
            }
            // Reached only when m_preview holds a value outside the three renderers.
            return -1;
        }

        /// <summary>
        /// Takes a snapshot (as in the high-fidelity one) of the current samples being played. This will in principle
        /// always give you what's currently being played. Even if the video is paused, and the window is hidden.
        /// </summary>
        public int TakeSnapshot(ref byte[] data, ref int size)
        {
            // Copies the current frame into data, which the caller must size large enough, and
            // reports the byte count in size. It does not check m_running, so it needs only a
            // built graph.
            int hr = 0;
            BitmapInfoHeader bmpHdr = new BitmapInfoHeader();
            bmpHdr.Size = Marshal.SizeOf(typeof(BitmapInfoHeader));
            IntPtr ptr = IntPtr.Zero;
            switch (m_preview)
            {
                case Renderer.Vmr7:
                    // The VMRs return one CoTaskMem block holding a BITMAPINFOHEADER followed by
                    // the pixels.
                    hr = m_vV7Ctrl.GetCurrentImage(out ptr);
                    if (hr < 0)
                        return hr;
                    Marshal.PtrToStructure(ptr, bmpHdr);
                    // For example, a 640x480 frame at 32 bits per pixel gives 640*480*4 =
                    // 1,228,800 bytes, copied from just past the header.
                    size = bmpHdr.Width * bmpHdr.Height * (bmpHdr.BitCount / 8);
                    Marshal.Copy(new IntPtr(ptr.ToInt64() + bmpHdr.Size), data, 0, size);
                    break;
                case Renderer.Vmr9:
                    hr = m_vV9Ctrl.GetCurrentImage(out ptr);
                    if (hr < 0)
                        return hr;
                    Marshal.PtrToStructure(ptr, bmpHdr);
                    size = bmpHdr.Width * bmpHdr.Height * (bmpHdr.BitCount / 8);
                    Marshal.Copy(new IntPtr(ptr.ToInt64() + bmpHdr.Size), data, 0, size);
                    break;
                case Renderer.Evr:
                    MFVideoNormalizedRect normRect = new MFVideoNormalizedRect();
                    DsRect originalRect = new DsRect();
                    // The EVR path saves the current positions and sets an all-zero destination
                    // rectangle for the grab. It restores the originals before checking hr, so a
                    // failed grab still leaves the window layout as it was.
                    m_vMfCtrl.GetVideoPosition(normRect, originalRect);
                    DsRect rectTmp = new DsRect();
                    rectTmp.left = 0;
                    rectTmp.top = 0;
                    rectTmp.right = 0;
                    rectTmp.bottom = 0;
                    m_vMfCtrl.SetVideoPosition(normRect, rectTmp);
                    int img_buf_sz;
                    long timestamp;
                    // Here the header is filled separately, and img_buf_sz gives the pixel byte
                    // count directly.
                    hr = m_vMfCtrl.GetCurrentImage(bmpHdr, out ptr, out img_buf_sz, out timestamp);
                    m_vMfCtrl.SetVideoPosition(normRect, originalRect);
                    if (hr < 0)
                        return hr;
                    Marshal.Copy(ptr, data, 0, img_buf_sz);
                    size = img_buf_sz;
                    break;
            }
            // The image block from either GetCurrentImage call is released here after its bytes
            // have been copied out.
            Marshal.FreeCoTaskMem(ptr);
            return hr;
        }

        /// <summary>
        /// Gets the current state of the player interface.
        /// </summary>
        /// <param name="value">True if the player is started, False if not</param>
        public int GetStatus(ref bool value)
        {
            value = m_running;
            return 0;
        }

        /// <summary>
        /// Sets value true only when the graph reports a volume of exactly 0, the top of
        /// DirectShow's hundredths-of-decibel scale. Any lower level, or no graph, gives false, and
        /// the method always returns 0.
        /// </summary>
        public int GetAudioStatus(ref bool value)
        {
            if (m_audio != null)
            {
                int outVol;
                m_audio.get_Volume(out outVol);
                if (outVol == 0)
                {
                    value = true;
                }
                else
                {
                    value = false;
                }
                return 0;
            }
            value = false;
            return 0;
        }

        /// <summary>
        /// Begin playing the test stream and/or media file
        /// </summary>
        /// 
        /// <param name="file">Media file to use for playback</param>
        public int StartPreview(string file)
        {
            // Returns -3 when already running. An extension matching neither list leaves hr at -1
            // and builds nothing. The graph is built but not run, so Resume starts it.
            if (m_running)
                return -3;
            m_file = file;
            int hr = -1;
            // Extensions are compared case-insensitively, so a file ending in .MP4 also takes the
            // MP4 path.
            if (m_file.EndsWith(".mp4", StringComparison.OrdinalIgnoreCase) || m_file.EndsWith(".mov", StringComparison.OrdinalIgnoreCase) || m_file.EndsWith(".m4v", StringComparison.OrdinalIgnoreCase)) hr = BuildDecodeGraph(Container.MP4);
            else if (m_file.EndsWith(".ts", StringComparison.OrdinalIgnoreCase) || m_file.EndsWith(".mts", StringComparison.OrdinalIgnoreCase) || m_file.EndsWith(".m2ts", StringComparison.OrdinalIgnoreCase)) hr = BuildDecodeGraph(Container.MPEGTS);
            return hr;
        }

        public int Pause()
        {
            if (!m_running)
                return -2;
            int hr = 0;
            FilterState state;
            // Waits up to 3000 ms for the state to settle. Any non-zero result, including a
            // transition still in progress, or any state other than Running returns -1 without
            // pausing.
            hr = m_media.GetState(3000, out state);
            if (hr != 0 || state != FilterState.Running)
                return -1;
            // m_running stays true while paused, so the preview methods keep working;
            // RepaintPreview is what refreshes a paused window.
            return m_media.Pause();
        }

        public int Resume()
        {
            // m_running is set before Run and regardless of its result; this is the only place it
            // becomes true.
            m_running = true;
            return m_media.Run();
        }

        /// <summary>
        /// Stops playback and tears down the graph. Must call StartPreview to play a file again.
        /// </summary>
        public int StopStream()
        {
            // Teardown runs in order: stop the graph, then remove and release each filter, the EVR
            // display-control object and the renderer, and finally the graph.
            m_running = false;
            m_media?.Stop();
            m_source?.Load("", null);
            m_graph?.RemoveFilter(m_capture);
            if (m_capture != null) ComObjects.Release(m_capture);
            m_capture = null;
            m_source = null;

            m_graph?.RemoveFilter(m_demux);
            if (m_demux != null) ComObjects.Release(m_demux);
            m_demux = null;

            m_graph?.RemoveFilter(m_vDecoder);
            if (m_vDecoder != null) ComObjects.Release(m_vDecoder);
            m_vDecoder = null;

            m_graph?.RemoveFilter(m_aDecoder);
            if (m_aDecoder != null) ComObjects.Release(m_aDecoder);
            m_aDecoder = null;

            // These VMR and EVR interfaces are views of m_vRenderer, so they are only nulled and
            // the renderer release below covers them.
            m_vV7Ctrl = null;
            m_vV7Filt = null;
            m_vV9Ctrl = null;
            m_vV9Filt = null;

            // The object from GetService was obtained separately, so it gets its own release
            // before the renderer is released.
            if (m_vOMfCtrl != null) ComObjects.Release(m_vOMfCtrl);
            m_vOMfCtrl = null;
            m_vMfSvc = null;
            m_vQualProp = null;

            m_graph?.RemoveFilter(m_vRenderer);
            if (m_vRenderer != null) ComObjects.Release(m_vRenderer);
            m_vRenderer = null;

            // The graph goes last, after every filter has been removed from it. m_media, m_seek
            // and m_audio are casts of it and are only nulled.
            if (m_graph != null) ComObjects.Release(m_graph);
            m_graph = null;
            m_media = null;
            m_seek = null;
            m_audio = null;
            return 0;
        }

        public void GetDecoderType(out Decoder value)
        {
            value = m_accel;
        }

        /// <summary>
        /// Sets the decoder type. Ignored while the player is running.
        /// </summary>
        /// <param name="value">value</param>
        public void SetDecoderType(Decoder value)
        {
            //
            // changing the decoder while the graph is running currently has issues, disable for now
            //
            if (m_running)
                return;
            // Stored only while stopped, and read at the next BuildDecodeGraph.
            m_accel = value;
        }

        /// <summary>
        /// Get the length (in dshow units) of the current playback graph
        /// </summary>
        /// <returns>Time (in 100 nanoseconds) of current playback</returns>
        public void GetLength(out long value)
        {
            // Units are 100 ns, so 10,000,000 is one second. value stays 0 when no graph exists,
            // and unlike GetPosition this works on a built graph that is not running.
            value = 0;
            if (m_seek == null)
                return;
            m_seek.GetDuration(out value);
        }

        /// <summary>
        /// Get the current playback position (in dshow units) of the current playback graph
        /// </summary>
        /// <returns>Time (in 100 nanoseconds) of current playback</returns>
        public void GetPosition(out long value)
        {
            value = 0;
            if (m_running == false || m_seek == null)
                return;
            m_seek.GetCurrentPosition(out value);
        }

        /// <summary>
        /// Set the seek position in the media graph
        /// </summary>
        public int SetPosition(long value)
        {
            // The position is absolute and snaps to a key frame, so 50,000,000 (five seconds) may
            // land on the nearest key frame instead. NoPositioning leaves the stop position
            // unchanged.
            if (!m_running) return -2; else if (m_seek == null) return -1; else

            return m_seek.SetPositions(value, AMSeekingSeekingFlags.AbsolutePositioning | AMSeekingSeekingFlags.SeekToKeyFrame, null,
                AMSeekingSeekingFlags.NoPositioning);
        }


        /// <summary>
        /// Gets the average frame rate achieved by the video renderer
        /// </summary>
        /// <param name="value">Frames per second</param>
        public float GetPreviewFramerate(ref float value)
        {
            // The renderer reports frames per second times 100, so 2997 becomes 29.97. The -2 and
            // -1 return codes come back as floats.
            if (m_running == false) return -2; else if (m_vQualProp != null)
            {
                int hr, returnVal;
                hr = m_vQualProp.get_AvgFrameRate(out returnVal);
                value = returnVal / 100f;
                return hr;
            }
            return -1;
        }

        public void GetRendererType(out Renderer value)
        {
            value = m_preview;
        }

        public void SetRendererType(Renderer value)
        {
            if (m_running)
                return;
            // Takes effect at the next BuildDecodeGraph; while running, the request is dropped
            // silently.
            m_preview = value;
        }

        /// <summary>
        /// Clamps the input to -100..0 dB and scales it to hundredths of a decibel, so -20 becomes
        /// -2000 and -150 becomes -10000. With no graph it returns 0 and stores nothing.
        /// </summary>
        public int SetAudioVolume (int dBVal)
        {
            if (m_audio != null)
            {
                if (dBVal < -100)
                {
                    dBVal = -100;
                }
                if (dBVal > 0)
                {
                    dBVal = 0;
                }
                return m_audio.put_Volume(dBVal * 100);
            }
            else
                return 0;
        }
        #endregion
    }
}
