/*
 * Plays an RTSP camera stream through a DirectShow filter graph and exposes preview, snapshot,
 * audio and sample-callback controls over it. SetSource, SetRendererType and SetDecoderType store
 * settings while stopped. StartPreview then builds the graph (source, video sample grabber,
 * decoder, renderer, plus an optional audio branch), runs it and sets the running flag. Most other
 * public methods read that flag or the COM interface fields cast from the graph's filters, and
 * return NotRunning until the graph exists. StopStream stops the graph, releases the filters held
 * in fields and clears them, and Dispose and the finalizer both call it.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices.ComTypes;

using DirectShowLib;

namespace RenvoLor {
    public class Netcam : IDisposable {

        /// <summary>
        /// Local status codes returned as ints beside HRESULTs; 0 is success and each failure is
        /// negative, so callers can test for values below 0 in both cases.
        /// </summary>
        public enum ErrorType {
            Success     = 0,
            Unspecified = -1,
            NotRunning  = -2,
            Running     = -3,
            Timeout     = -4
        }

        /// <summary>
        /// Selects which renderer AddVideoRenderer creates, and therefore which control interface
        /// fields RepaintPreview, ResizePreview and TakeSnapshot use.
        /// </summary>
        public enum Renderer {
            Vmr7,
            Vmr9,
            Evr
        }

        /// <summary>
        /// Microsoft and Broadcom create those decoders directly; every other value creates the LAV
        /// video decoder and maps to one of its hardware acceleration modes.
        /// </summary>
        public enum Decoder {
            Microsoft,
            D3D11,
            DXVA2Native,
            DXVA2Copyback,
            IntelQuickSync,
            Broadcom,
            NoAcceleration
        }


        #region IDisposable Support
        /// <summary>
        /// Set after the first Dispose so StopStream runs once, whether it is reached from Dispose
        /// or from the finalizer.
        /// </summary>
        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// The disposing and finalizer paths both reach StopStream; the disposing branch adds
        /// nothing of its own.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!disposedValue) {
                if (disposing) {
                }

                StopStream();
                disposedValue = true;
            }
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion IDisposable


        /// <summary>
        /// Runs Dispose(false) so the graph is stopped and released even when Dispose was never
        /// called.
        /// </summary>
        ~Netcam() {
            Dispose(false);
        }

        /// <summary>
        /// AddVideoSplitter retries Load on this code; any other Load failure ends the attempts at
        /// once.
        /// </summary>
        private const int SourceLoadFailed = unchecked((int)0x80004005);
        /// <summary>
        /// COM error code that RepaintPreview swallows instead of rethrowing.
        /// </summary>
        private const int IgnoredRepaintError = unchecked((int)0x8004020C);

        /// <summary>
        /// Compared with WaveFormatEx.wFormatTag of the camera's audio pin to pick an audio decoder
        /// in BuildPreviewGraph.
        /// </summary>
        private const int WaveFormatAlaw         = 0x0006;
        private const int WaveFormatMulaw        = 0x0007;
        private const int WaveFormatMpeg         = 0x0050;
        private const int WaveFormatMpegLayer3   = 0x0055;
        private const int WaveFormatRawAac       = 0x00FF;
        private const int WaveFormatMpegAdtsAac  = 0x1600;
        private const int WaveFormatMpegHeAac    = 0x1610;

        /// <summary>
        /// Window the video is drawn into; RepaintPreview sets it only when given a nonzero handle,
        /// so later calls with no argument reuse it.
        /// </summary>
        private IntPtr m_handle;

        /// <summary>
        /// Kept in fields so the managed callback objects stay reachable while the sample grabbers
        /// hold them.
        /// </summary>
        private SampleGrabberCB m_vCallback;
        private SampleGrabberCB m_aCallback;

        /// <summary>
        /// These are either casts of the graph or its filters, or (m_vMfCtrl) obtained by service
        /// lookup; StopStream releases the filter objects, the display control and the graph, and
        /// only nulls the casts.
        /// </summary>
        private IGraphBuilder   m_vGraph;
        private IBaseFilter     m_aSample;
        private IBaseFilter     m_aDecoder;
        private IBaseFilter     m_vCapture;
        private IBaseFilter     m_vSample;
        private IBaseFilter     m_vDecoder;
        private IBaseFilter     m_vRenderer;

        private IFileSourceFilter   m_source;

        private IMediaControl   m_media;
        private IMediaFilter    m_filt;

        private IBasicAudio     m_aBasic;

        private ISampleGrabber  m_vISample;
        private ISampleGrabber  m_aISample; 

        private IVMRFilterConfig    m_vV7Filt;
        private IVMRWindowlessControl   m_vV7Ctrl;

        private IVMRFilterConfig9   m_vV9Filt;
        private IVMRWindowlessControl9  m_vV9Ctrl;

        private IMFGetService   m_vMfSvc;
        private object          m_vOMfCtrl;
        private IMFVideoDisplayControl  m_vMfCtrl;

        private IQualProp       m_vQualProp;

        /// <summary>
        /// Defaults used when StartPreview runs without the setters; both can change only while
        /// stopped.
        /// </summary>
        private Renderer    m_preview = Renderer.Evr;
        private Decoder     m_accel   = Decoder.Microsoft;

        /// <summary>
        /// Camera URI from SetSource; it must be set before StartPreview, since AddVideoSplitter
        /// calls Replace on it.
        /// </summary>
        private string      m_uri = null;
        /// <summary>
        /// True only between a successful StartPreview and StopStream; it guards the setters and
        /// most getters.
        /// </summary>
        private bool        m_previewRunning = false;

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void AddVideoDecoder()
        {
            // Microsoft and Broadcom need no further setup; the else branch configures LAV before
            // it joins the graph.
            if (m_accel == Decoder.Microsoft)
                m_vDecoder = new MicrosoftDTVDVDVideoDecoder() as IBaseFilter;
            else if (m_accel == Decoder.Broadcom)
                m_vDecoder = new BroadcomVideoDecoder() as IBaseFilter;
            else {
                m_vDecoder = new LAVVideoDecoder() as IBaseFilter;

                var lav = m_vDecoder as ILAVVideoSettings;
                // Switches LAV to runtime configuration and hides its tray icon before the
                // acceleration mode is chosen.
                lav.SetRuntimeConfig(true);
                lav.SetTrayIcon(false);

                // Starts at none, so any value the switch does not list gets no hardware
                // acceleration.
                var hwAccel = LAVHWAccel.HWAccel_None;

                switch (m_accel) {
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

                lav.SetHWAccel(hwAccel);
            }

            // Added without connecting; BuildPreviewGraph wires its pins once the source and
            // grabber exist.
            m_vGraph.AddFilter(m_vDecoder, "Video Decoder");

            return;
        }

        /// <summary>
        /// Service GUID passed to IMFGetService.GetService to reach the EVR's display control.
        /// </summary>
        private static readonly Guid MrVideoRenderService = new Guid(0x1092a86c, 0xab1a, 0x459a, 0xa3, 0x36, 0x83, 0x1f, 0xbc, 0x4d, 0x11, 0xff);

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void AddVideoRenderer()
        {
            // Each renderer runs windowless with one input stream and aspect-ratio mode none, so
            // the picture is stretched to whatever destination rectangle ResizePreview sets.
            switch (m_preview) {
                case Renderer.Vmr7:
                    m_vRenderer = new VideoMixingRenderer() as IBaseFilter;

                    m_vV7Filt = m_vRenderer as IVMRFilterConfig;
                    m_vV7Filt.SetRenderingMode(VMRMode.Windowless);
                    m_vV7Filt.SetNumberOfStreams(1);

                    m_vV7Ctrl = m_vRenderer as IVMRWindowlessControl;
                    m_vV7Ctrl.SetAspectRatioMode(VMRAspectRatio.None);

                    break;

                case Renderer.Vmr9:
                    m_vRenderer = new VideoMixingRenderer9() as IBaseFilter;

                    m_vV9Filt = m_vRenderer as IVMRFilterConfig9;
                    m_vV9Filt.SetRenderingMode(VMRMode9.Windowless);
                    m_vV9Filt.SetNumberOfStreams(1);

                    m_vV9Ctrl = m_vRenderer as IVMRWindowlessControl9;
                    m_vV9Ctrl.SetAspectRatioMode(VMRAspectRatio9.None);

                    break;

                case Renderer.Evr:
                    m_vRenderer = new EnhancedVideoRenderer() as IBaseFilter;

                    // The EVR exposes its display control through a service lookup rather than a
                    // cast, so the object is fetched with GetService and held in m_vMfCtrl.
                    m_vMfSvc = m_vRenderer as IMFGetService;
                    object displayControl;
                    Guid service = MrVideoRenderService;
                    Guid iid = typeof(IMFVideoDisplayControl).GUID;
                    m_vMfSvc.GetService(ref service, ref iid, out displayControl);
                    m_vMfCtrl = displayControl as IMFVideoDisplayControl;
                    m_vMfCtrl.SetAspectRatioMode(MFVideoARMode.None);

                    break;
            }

            // May be null if the renderer lacks IQualProp; GetPreviewFramerate checks for that.
            m_vQualProp = m_vRenderer as IQualProp;
            m_vGraph.AddFilter(m_vRenderer, "Video Renderer");

            return;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private bool AddVideoSplitter()
        {
            m_vCapture = new RTSPSourceFilter() as IBaseFilter;
            m_source = m_vCapture as IFileSourceFilter;

            int errc;
            byte retry = 0;
            do {
                errc = m_source.Load(m_uri.Replace("rtsp://", "rtspt://"), null);

                // At most three Load calls, and only SourceLoadFailed triggers another; a success
                // or any other error leaves the loop after one call.
                retry++;
            } while ((errc == SourceLoadFailed) && (retry < 3));

            // Any negative result, including a third SourceLoadFailed, fails the build; the filter
            // is then not added to the graph, though m_vCapture still holds it.
            if (errc < 0) {
                return false;
            }

            m_vGraph.AddFilter(m_vCapture, "Capture");

            return true;
        }

        /// <summary>
        /// Looks up an audio renderer device: with a name, the first whose name contains it;
        /// without one, the device named exactly "Default DirectSound Device". No match leaves
        /// selectedDev null, and that dereference is caught, so any failure yields a null filter.
        /// The device list is disposed in every case.
        /// </summary>
        private void GetAudioOutputFilter(out IBaseFilter filter, string name="") {
            var outputDevs = DsDevice.GetDevicesOfCat(FilterCategory.AudioRendererCategory);
            DsDevice selectedDev = null;
            try {
                if(name != "")
                    selectedDev = outputDevs.ToList().Find(x => x.Name.Contains(name));
                else
                    selectedDev = outputDevs.ToList().Find(x => x.Name == "Default DirectSound Device");

                var src = selectedDev.Mon;
                Guid iid = typeof(IBaseFilter).GUID;
                src.BindToObject(null, null, ref iid, out Object obj);
                filter = obj as IBaseFilter;
            } catch (Exception) {
                filter = null;
            } finally
            {
                foreach (var d in outputDevs) d.Dispose();
            }
        }

        /// <summary>
        /// Returns 0 or ErrorType.Unspecified. Filters are created and added first, then connected
        /// in source order; on any failure the partly built graph stays in the fields until
        /// StopStream.
        /// </summary>
        private int BuildPreviewGraph()
        {
            // The control, filter and audio interfaces are all casts of the one graph object.
            m_vGraph = new FilterGraph() as IGraphBuilder;
            m_media = m_vGraph as IMediaControl;
            m_filt = m_vGraph as IMediaFilter;

            m_aBasic = m_vGraph as IBasicAudio;

            if (AddVideoSplitter() == false)
                return (int)ErrorType.Unspecified;

            // The video grabber sits between the source's Video pin and the decoder, so
            // RegisterCallback receives samples as the source emits them, before decoding.
            m_vSample = new SampleGrabber() as IBaseFilter;
            m_vISample = m_vSample as ISampleGrabber;
            m_vGraph.AddFilter(m_vSample, "Video Sample");

            AddVideoDecoder();
            AddVideoRenderer();

            // The Audio pin is optional; without it no audio grabber is added and the audio branch
            // below is skipped.
            IPin hAudioPin = DsFindPin.ByName(m_vCapture, "Audio");
            if (hAudioPin != null) {
                m_aSample = new SampleGrabber() as IBaseFilter;
                m_aISample = m_aSample as ISampleGrabber;
                m_vGraph.AddFilter(m_aSample, "Audio Sample");
            }

            IPin hVideoPin = DsFindPin.ByName(m_vCapture, "Video");
            if (hVideoPin == null)
                return (int)ErrorType.Unspecified;

            IPin hSampleInput = DsFindPin.ByDirection(m_vSample, PinDirection.Input, 0);
            // Unlike the next two connects, this result is not checked.
            m_vGraph.Connect(hVideoPin, hSampleInput);

            IPin hSampleOutput = DsFindPin.ByDirection(m_vSample, PinDirection.Output, 0);
            IPin hDecoderInput = DsFindPin.ByDirection(m_vDecoder, PinDirection.Input, 0);
            if (m_vGraph.Connect(hSampleOutput, hDecoderInput) < 0)
                return (int)ErrorType.Unspecified;

            IPin hDecoderOutput = DsFindPin.ByDirection(m_vDecoder, PinDirection.Output, 0);
            IPin hRendererInput;

            // The renderer input pin is looked up by name, which differs between the EVR and the
            // two VMR filters.
            m_vRenderer.FindPin((m_preview == Renderer.Evr) ? "EVR Input0" : "VMR Input0", out hRendererInput);
            if (m_vGraph.Connect(hDecoderOutput, hRendererInput) < 0)
                return (int)ErrorType.Unspecified;

            // Picks an audio decoder from the first media type on the Audio pin that carries a
            // WaveFormatEx; types with another format block are freed and skipped. A-law and
            // mu-law go to the ACM wrapper, the listed MPEG and AAC tags to the Microsoft DTV-DVD
            // audio decoder, and any other tag leaves m_aDecoder null.
            if (hAudioPin != null) {
                IEnumMediaTypes hEnum;
                hAudioPin.EnumMediaTypes(out hEnum);

                try {
                    bool acceptable = false;
                    var media = new AMMediaType[1];
                    // Next returns 0 while a type was fetched; S_FALSE or an error ends the loop.
                    while (hEnum.Next(1, media, IntPtr.Zero) == 0) {
                        if (media[0].formatType == FormatType.WaveEx) {
                            WaveFormatEx formEx = (WaveFormatEx)Marshal.PtrToStructure(media[0].formatPtr, typeof(WaveFormatEx));

                            switch (formEx.wFormatTag) {
                                case WaveFormatAlaw:
                                case WaveFormatMulaw:
                                    m_aDecoder = new ACMWrapper() as IBaseFilter;
                                    m_vGraph.AddFilter(m_aDecoder, "Audio Decoder");
                                    break;

                                case WaveFormatMpeg:
                                case WaveFormatMpegLayer3:
                                case WaveFormatRawAac:
                                case WaveFormatMpegAdtsAac:
                                case WaveFormatMpegHeAac:
                                    m_aDecoder = new MicrosoftDTVDVDAudioDecoder() as IBaseFilter;
                                    m_vGraph.AddFilter(m_aDecoder, "Audio Decoder");
                                    break;
                            }

                            acceptable = true;
                        }

                        // Each fetched media type is freed here, including the accepted one, whose
                        // format block has already been read.
                        DsUtils.FreeAMMediaType(media[0]);

                        if (acceptable) {
                            break;
                        }
                    }
                } finally {
                    // Released in finally so the enumerator is freed even if reading a format
                    // throws.
                    ComObjects.Release(hEnum);
                }

                IPin hAudioSampleInput = DsFindPin.ByDirection(m_aSample, PinDirection.Input, 0);

                // With a decoder the path is pin, decoder, grabber; otherwise the pin feeds the
                // grabber directly, so audio callbacks see whatever format reaches the grabber.
                if (m_aDecoder != null) {
                    IPin hAudioDecoderInput = DsFindPin.ByDirection(m_aDecoder, PinDirection.Input, 0);
                    m_vGraph.Connect(hAudioPin, hAudioDecoderInput);

                    IPin hAudioDecoderOutput = DsFindPin.ByDirection(m_aDecoder, PinDirection.Output, 0);
                    m_vGraph.Connect(hAudioDecoderOutput, hAudioSampleInput);
                } else {
                    m_vGraph.Connect(hAudioPin, hAudioSampleInput);
                }

                IPin pAudioSampleOutput = DsFindPin.ByDirection(m_aSample, PinDirection.Output, 0);
                // Render lets the graph builder complete the path from the grabber output to a
                // renderer.
                m_vGraph.Render(pAudioSampleOutput);
            }

            return 0;
        }

        /// <summary>
        /// Drains the graph's event queue, waiting up to 20 ms per GetEvent. Returns true on the
        /// first Complete, ErrorAbort or DeviceLost event, and false when no graph exists or
        /// GetEvent fails, as on timeout with an empty queue. A failed FreeEventParams ends the
        /// loop after that event is checked, and events before a match are consumed.
        /// </summary>
        public bool DeviceLost()
        {
            if (m_vGraph == null)
                return false;

            var evt = m_vGraph as IMediaEventEx;
            int code = 0;
            while (code == 0) {
                EventCode eventType;
                IntPtr arg1, arg2;

                code = evt.GetEvent(out eventType, out arg1, out arg2, 20);
                if (code == 0) {
                    code = evt.FreeEventParams(eventType, arg1, arg2);

                    if (eventType == EventCode.Complete)
                        return true;

                    if (eventType == EventCode.ErrorAbort)
                        return true;

                    if (eventType == EventCode.DeviceLost)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Asks the graph to post mNotifyMsg to hNotifyApp when events queue up, so the window can
        /// call DeviceLost; it does nothing before the graph is built.
        /// </summary>
        public void SetNotify(IntPtr hNotifyApp, int mNotifyMsg)
        {
            if (m_vGraph == null)
                return;

            var evt = m_vGraph as IMediaEventEx;
            evt.SetNotifyWindow(hNotifyApp, mNotifyMsg, IntPtr.Zero);

            return;
        }

        /// <summary>
        /// The default argument equals IntPtr.Zero, which keeps the stored window. Returns
        /// NotRunning when stopped, otherwise the result of attaching the window; the repaint
        /// result is ignored. A COMException with IgnoredRepaintError is swallowed and errc is
        /// returned as far as it got, e.g. -1 if the first call threw.
        /// </summary>
        public int RepaintPreview(IntPtr handle = new IntPtr())
        {
            if (handle != IntPtr.Zero)
                m_handle = handle;

            if (!m_previewRunning)
                return (int)ErrorType.NotRunning;

            int errc = -1;
            // The VMR RepaintVideo calls take this device context; the EVR branch doesn't use it,
            // and it is disposed in finally.
            ManagedDC dc = new ManagedDC(m_handle);
            try
            {
                switch (m_preview)
                {
                    case Renderer.Vmr7:
                        errc = m_vV7Ctrl.SetVideoClippingWindow(m_handle);
                        m_vV7Ctrl.RepaintVideo(m_handle, dc.pointer);
                        break;

                    case Renderer.Vmr9:
                        errc = m_vV9Ctrl.SetVideoClippingWindow(m_handle);
                        m_vV9Ctrl.RepaintVideo(m_handle, dc.pointer);
                        break;

                    case Renderer.Evr:
                        errc = m_vMfCtrl.SetVideoWindow(m_handle);
                        m_vMfCtrl.RepaintVideo();
                        break;
                }
            }
            catch (COMException e)
            {
                if (e.ErrorCode != IgnoredRepaintError)
                    throw;
            }
            finally
            {
                dc.Dispose();
            }
            return errc;
        }

        /// <summary>
        /// Passes null for the source rectangle and rect as the destination. Returns the renderer's
        /// HRESULT, or NotRunning when stopped.
        /// </summary>
        public int ResizePreview(DsRect rect)
        {
            if (!m_previewRunning)
                return (int)ErrorType.NotRunning;

            switch (m_preview) {
                case Renderer.Vmr7:
                    return m_vV7Ctrl.SetVideoPosition(null, rect);

                case Renderer.Vmr9:
                    return m_vV9Ctrl.SetVideoPosition(null, rect);

                case Renderer.Evr:
                    return m_vMfCtrl.SetVideoPosition(null, rect);
            }

            return (int)ErrorType.Unspecified;
        }

        /// <summary>
        /// Copies the current frame's pixels into data and sets size to the byte count; data must
        /// already be large enough, since Marshal.Copy throws otherwise. Returns the renderer's
        /// HRESULT, and a failed grab returns early.
        /// </summary>
        public int TakeSnapshot(ref byte[] data, ref int size) {
            int errc = 0;

            BitmapInfoHeader bmiHeader = new BitmapInfoHeader();
            // Size must be set before the EVR call, which fills in the rest of the header.
            bmiHeader.Size = Marshal.SizeOf(typeof(BitmapInfoHeader));

            IntPtr lpCurrImage = IntPtr.Zero;

            switch (m_preview) {
                case Renderer.Vmr7:
                    errc = m_vV7Ctrl.GetCurrentImage(out lpCurrImage);
                    if (errc < 0)
                        return errc;

                    // The VMR returns one block holding the BITMAPINFOHEADER followed by the
                    // pixels, so the header is read first and the pixels start bmiHeader.Size
                    // bytes in.
                    Marshal.PtrToStructure(lpCurrImage, bmiHeader);

                    // Frame area times bytes per pixel, e.g. 640 x 480 at 32 bits gives 640 * 480
                    // * 4 = 1,228,800.
                    size = bmiHeader.Width * bmiHeader.Height * (bmiHeader.BitCount / 8);
                    Marshal.Copy(new IntPtr(lpCurrImage.ToInt64() + bmiHeader.Size), data, 0, size);
                    break;

                case Renderer.Vmr9:
                    errc = m_vV9Ctrl.GetCurrentImage(out lpCurrImage);
                    if (errc < 0)
                        return errc;

                    Marshal.PtrToStructure(lpCurrImage, bmiHeader);

                    size = bmiHeader.Width * bmiHeader.Height * (bmiHeader.BitCount / 8);
                    Marshal.Copy(new IntPtr(lpCurrImage.ToInt64() + bmiHeader.Size), data, 0, size);
                    break;

                case Renderer.Evr:
                    // Saves the current source and destination rectangles, zeroes the destination
                    // for the grab, then restores the saved pair whether or not GetCurrentImage
                    // succeeds.
                    var nr = new MFVideoNormalizedRect();
                    var dr = new DsRect();
                    m_vMfCtrl.GetVideoPosition(nr, dr);

                    DsRect sr;
                    sr = new DsRect();
                    sr.left = 0; sr.top = 0; sr.right = 0; sr.bottom = 0;
                    m_vMfCtrl.SetVideoPosition(nr, sr);

                    int buffersize;
                    long timestamp;
                    errc = m_vMfCtrl.GetCurrentImage(bmiHeader, out lpCurrImage, out buffersize, out timestamp);
                    m_vMfCtrl.SetVideoPosition(nr, dr);
                    if (errc < 0)
                        return errc;

                    // Here the header went into bmiHeader and the buffer holds only pixels, so
                    // buffersize bytes are copied as they are.
                    Marshal.Copy(lpCurrImage, data, 0, buffersize);
                    size = buffersize;
                    break;
            }

            // Each renderer allocates the image with CoTaskMemAlloc, so one free covers all three
            // branches.
            Marshal.FreeCoTaskMem(lpCurrImage);

            return errc;
        }

        public int GetPreviewStatus(ref bool value) {
            value = m_previewRunning;
            return 0;
        }

        /// <summary>
        /// Reads nSamplesPerSec from the media type negotiated on the audio grabber's output, i.e.
        /// after any audio decoder. Returns NotRunning when stopped or there is no audio branch,
        /// and Unspecified for a non-WaveEx format or any exception; the media type is freed on
        /// every path.
        /// </summary>
        public int GetAudioSamplerate(ref int value) {
            if (!m_previewRunning)
                return (int)ErrorType.NotRunning;

            if (m_aSample == null)
                return (int)ErrorType.NotRunning;

            var media = new AMMediaType();
            try {
                IPin pin = DsFindPin.ByDirection(m_aSample, PinDirection.Output, 0);
                pin.ConnectionMediaType(media);

                if (media.formatType == FormatType.WaveEx) {
                    WaveFormatEx formEx = (WaveFormatEx)Marshal.PtrToStructure(media.formatPtr, typeof(WaveFormatEx));
                    value = formEx.nSamplesPerSec;

                    return 0;
                }

                return (int)ErrorType.Unspecified;
            } catch {
                return (int)ErrorType.Unspecified;
            } finally {
                DsUtils.FreeAMMediaType(media);
            }
        }


        /// <summary>
        /// IBasicAudio volume is attenuation in hundredths of a decibel, with 0 as full volume, so
        /// value is true only at full volume and false at any attenuation or when no graph exists;
        /// the get_Volume result is not checked.
        /// </summary>
        public int GetAudioStatus(ref bool value)
        {
            if (m_aBasic != null)
            {
                int vol = 0;

                m_aBasic.get_Volume(out vol);

                if (vol == 0)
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
        /// Returns Running if already started, the build error, or the Run/GetState result. The
        /// flag is set whenever Run succeeds, unless GetState returns success with a non-running
        /// state, so a nonzero GetState code can be returned with the flag set.
        /// </summary>
        public int StartPreview()
        {
            if (m_previewRunning)
                return (int)ErrorType.Running;

            int errc = BuildPreviewGraph();
            if (errc != 0)
                return errc;

            // For these two decoders the graph gets no reference clock, so samples are rendered as
            // they arrive rather than by their timestamps.
            if(m_accel == Decoder.Microsoft || m_accel == Decoder.Broadcom)
                m_filt.SetSyncSource(null);

            errc = m_media.Run();
            if (errc >= 0) {
                FilterState state;
                // Waits up to 3000 ms for the transition; a state still changing returns a nonzero
                // code and skips the state check.
                errc = m_media.GetState(3000, out state);

                if (errc == 0 && state != FilterState.Running)
                    return (int)ErrorType.Unspecified;

                m_previewRunning = true;
            }
            return errc;
        }

        /// <summary>
        /// Clears the flag first so other calls return NotRunning during teardown. Then it stops
        /// the graph, removes and releases each filter field and nulls the interfaces cast from it.
        /// Graph calls use ?. and releases check for null, so a second call skips both.
        /// </summary>
        public int StopStream() 
        {
            m_previewRunning = false;

            m_media?.Stop();

            m_vGraph?.RemoveFilter(m_vCapture);
            if (m_vCapture != null) ComObjects.Release(m_vCapture);

            m_vCapture = null;
            m_source = null;

            m_vGraph?.RemoveFilter(m_vSample);
            if (m_vSample != null) ComObjects.Release(m_vSample); 
            
            m_vSample = null;
            m_vISample = null;

            m_vGraph?.RemoveFilter(m_vDecoder);
            if (m_vDecoder != null) ComObjects.Release(m_vDecoder);

            m_vDecoder = null;

            // The display control came from GetService as a separate reference from the renderer,
            // so it is released on its own, before the renderer.
            if (m_vMfCtrl != null) ComObjects.Release(m_vMfCtrl);
            m_vMfCtrl = null;


            m_vGraph?.RemoveFilter(m_vRenderer);
            if (m_vRenderer != null) ComObjects.Release(m_vRenderer); 
            
            m_vRenderer = null;

            m_vV7Ctrl = null;
            m_vV7Filt = null;

            m_vV9Ctrl = null;
            m_vV9Filt = null;

            if (m_vOMfCtrl != null) ComObjects.Release(m_vOMfCtrl);
            m_vOMfCtrl = null;

            m_vMfSvc = null;

            m_vQualProp = null;

            m_vGraph?.RemoveFilter(m_aSample);
            if (m_aSample != null) ComObjects.Release(m_aSample);

            m_aSample = null;
            m_aISample = null;

            m_vGraph?.RemoveFilter(m_aDecoder);
            if (m_aDecoder != null) ComObjects.Release(m_aDecoder);

            m_aDecoder = null;

            // The graph is released last, after every filter field has been removed from it.
            if (m_vGraph != null) ComObjects.Release(m_vGraph);
            m_vGraph = null;

            m_filt = null;
            m_media = null;
            m_aBasic = null;
            
            return 0;
        }

        /// <summary>
        /// Registering needs the video grabber from a built graph; a fresh SampleGrabberCB wraps
        /// cb, and mode 0 makes the grabber call its SampleCB. Passing null unregisters, returning
        /// 0 when no grabber exists.
        /// </summary>
        public int RegisterCallback(SampleGrabberCB.callback cb)
        {
            var errc = (int)ErrorType.Unspecified;

            if (cb != null) {
                if (m_vISample == null)
                    return (int)ErrorType.NotRunning;
                m_vCallback = new SampleGrabberCB();
                m_vCallback.sampleEvent += cb;
                errc = m_vISample.SetCallback(m_vCallback, 0);
            } else {
                m_vCallback = null;
                errc = (m_vISample != null) ? m_vISample.SetCallback(null, 0) : 0;
            }

            return errc;
        }

        public void GetDecoderType(out Decoder value)
        {
            value = m_accel;
        }

        /// <summary>
        /// Ignored while running; the value takes effect at the next StartPreview.
        /// </summary>
        public void SetDecoderType(Decoder value)
        {
            if (m_previewRunning)
                return;

            m_accel = value;
        }

        /// <summary>
        /// get_AvgFrameRate reports frames per second times 100, e.g. 2997 becomes 29.97. Error
        /// codes come back as the float return value, and value is written even when errc is
        /// negative.
        /// </summary>
        public float GetPreviewFramerate(ref float value)
        {
            if (!m_previewRunning)
                return (int)ErrorType.NotRunning;

            if (m_vQualProp != null) {
                int rate, errc;
                errc = m_vQualProp.get_AvgFrameRate(out rate);

                value = (float)rate / 100;
                return errc;
            }

            return (int)ErrorType.Unspecified;
        }

        public void GetRendererType(out Renderer value)
        {
            value = m_preview;
        }

        /// <summary>
        /// Ignored while running, like SetDecoderType; the renderer is created at the next
        /// StartPreview.
        /// </summary>
        public void SetRendererType(Renderer value)
        {
            if (m_previewRunning)
                return;

            m_preview = value;
        }

        /// <summary>
        /// Stores the URI for the next StartPreview; it is refused with Running while a preview
        /// runs.
        /// </summary>
        public int SetSource(string src)
        {
            if (m_previewRunning) {
                return (int)ErrorType.Running;
            }

            m_uri = src;

            return 0;
        }


        /// <summary>
        /// Unlike RegisterCallback, unregistering also returns NotRunning when there is no audio
        /// grabber, i.e. when stopped or when the camera has no Audio pin.
        /// </summary>
        public int RegisterAudioCallback(SampleGrabberCB.callback cb)
        {
            if (m_aISample == null) {
                return (int)ErrorType.NotRunning;
            }
            if (cb != null) {
                m_aCallback = new SampleGrabberCB();
                m_aCallback.sampleEvent += cb;
                return m_aISample.SetCallback(m_aCallback, 0);
            } else {
                m_aCallback = null;
                return m_aISample.SetCallback(null, 0);
            }
        }

        /// <summary>
        /// Set the audio volume
        /// </summary>
        /// <param name="dBVal">Volume in decibel</param>
        /// <returns>Error code (&lt; 0 if failed)</returns>
        public int SetAudioVolume(int dBVal)
        {
            // Clamps to -100..0 dB and converts to hundredths of a decibel, e.g. -30 becomes
            // -3000, -250 clamps to -10000 and +5 to 0. Returns 0 without a graph.
            if (m_aBasic != null)
            {
                if (dBVal < -100)
                    dBVal = -100;
                if (dBVal > 0)
                    dBVal = 0;
                return m_aBasic.put_Volume(dBVal*100);
            }
            return 0;
        }
    }
}
