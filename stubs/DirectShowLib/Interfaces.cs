// Stand-in for the DirectShowLib interop assembly: the DirectShow interfaces that RenvoLor and
// VideoLibrary call, with RenvoLor's names and signatures, as plain managed interfaces (no COM).
// Every method returns an HRESULT as an int: 0 for success, negative for failure.
using System;

namespace DirectShowLib
{
    public partial interface IPin
    {
        int EnumMediaTypes(out IEnumMediaTypes ppEnum);
        int ConnectionMediaType(AMMediaType pmt);
    }

    public partial interface IEnumMediaTypes
    {
        int Next(int cMediaTypes, AMMediaType[] ppMediaTypes, IntPtr pcFetched);
    }

    public partial interface IBaseFilter
    {
        int FindPin(string Id, out IPin ppPin);
    }

    public partial interface IGraphBuilder
    {
        int AddFilter(IBaseFilter pFilter, string pName);
        int RemoveFilter(IBaseFilter pFilter);
        int Connect(IPin ppinOut, IPin ppinIn);
        int ConnectDirect(IPin ppinOut, IPin ppinIn, AMMediaType pmt);
        int Render(IPin ppinOut);
    }

    public partial interface IMediaControl
    {
        int Run();
        int Pause();
        int Stop();
        int GetState(int msTimeout, out FilterState pfs);
    }

    public partial interface IReferenceClock
    {
    }

    public partial interface IMediaFilter
    {
        int SetSyncSource(IReferenceClock pClock);
    }

    public partial interface IMediaEventEx
    {
        int GetEvent(out EventCode lEventCode, out IntPtr lParam1, out IntPtr lParam2, int msTimeout);
        int FreeEventParams(EventCode lEvCode, IntPtr lParam1, IntPtr lParam2);
        int SetNotifyWindow(IntPtr hwnd, int lMsg, IntPtr lInstanceData);
    }

    public partial interface IMediaSeeking
    {
        int GetDuration(out long pDuration);
        int GetCurrentPosition(out long pCurrent);
        int SetPositions(DsLong pCurrent, AMSeekingSeekingFlags dwCurrentFlags, DsLong pStop, AMSeekingSeekingFlags dwStopFlags);
    }

    public partial interface IBasicAudio
    {
        int get_Volume(out int plVolume);
        int put_Volume(int lVolume);
    }

    public partial interface IFileSourceFilter
    {
        int Load(string pszFileName, AMMediaType pmt);
    }

    public partial interface IFileSinkFilter
    {
        int SetFileName(string pszFileName, AMMediaType pmt);
    }

    public partial interface IMediaSample
    {
        int GetPointer(out IntPtr ppBuffer);
        int GetActualDataLength();
    }

    public partial interface ISampleGrabberCB
    {
        int SampleCB(double SampleTime, IMediaSample pSample);
        int BufferCB(double SampleTime, IntPtr pBuffer, int BufferLen);
    }

    public partial interface ISampleGrabber
    {
        int SetCallback(ISampleGrabberCB pCallback, int WhichMethodToCallback);
    }

    public partial interface IQualProp
    {
        int get_AvgFrameRate(out int piAvgFrameRate);
    }

    public partial interface IMpeg2Demultiplexer
    {
        int CreateOutputPin(AMMediaType pMediaType, string pszPinName, out IPin ppIPin);
    }

    public partial interface IMPEG2PIDMap
    {
        int MapPID(int culPID, int[] pulPID, MediaSampleContent MediaSampleContent);
    }

    public partial interface IAMAnalogVideoDecoder
    {
        int put_TVFormat(int lAnalogVideoStandard);
    }

    public partial interface IAMVideoProcAmp
    {
        int Get(VideoProcAmpProperty Property, out int lValue, out VideoProcAmpFlags Flags);
        int Set(VideoProcAmpProperty Property, int lValue, VideoProcAmpFlags Flags);
    }

    public partial interface IKsTopologyInfo
    {
        int get_NumNodes(out int pdwNumNodes);
        int get_NodeType(int dwNodeId, out Guid pNodeType);
        int CreateNodeInstance(int dwNodeId, Guid iid, out object ppvObject);
    }

    public partial interface IKsControl
    {
        int KsProperty(ref KspNode Property, int PropertyLength, IntPtr PropertyData, int DataLength, ref int BytesReturned);
    }

    public partial interface ISelector
    {
        int get_NumSources(out int pdwNumSources);
        int get_SourceNodeId(out int pdwPinId);
        int put_SourceNodeId(int dwPinId);
    }

    public partial interface IVMRFilterConfig
    {
        int SetRenderingMode(VMRMode Mode);
        int SetNumberOfStreams(int dwMaxStreams);
    }

    public partial interface IVMRFilterConfig9
    {
        int SetRenderingMode(VMRMode9 Mode);
        int SetNumberOfStreams(int dwMaxStreams);
    }

    public partial interface IVMRWindowlessControl
    {
        int SetAspectRatioMode(VMRAspectRatio AspectRatioMode);
        int SetVideoClippingWindow(IntPtr hwnd);
        int RepaintVideo(IntPtr hwnd, IntPtr hdc);
        int SetVideoPosition(DsRect lpSRCRect, DsRect lpDSTRect);
        int GetCurrentImage(out IntPtr lpDib);
    }

    public partial interface IVMRWindowlessControl9
    {
        int SetAspectRatioMode(VMRAspectRatio9 AspectRatioMode);
        int SetVideoClippingWindow(IntPtr hwnd);
        int RepaintVideo(IntPtr hwnd, IntPtr hdc);
        int SetVideoPosition(DsRect lpSRCRect, DsRect lpDSTRect);
        int GetCurrentImage(out IntPtr lpDib);
    }

    public partial interface IVMRDeinterlaceControl
    {
        int SetDeinterlacePrefs(VMRDeinterlacePrefs dwDeinterlacePrefs);
    }

    public partial interface IVMRDeinterlaceControl9
    {
        int SetDeinterlacePrefs(VMR9DeinterlacePrefs dwDeinterlacePrefs);
    }

    public partial interface IMFGetService
    {
        int GetService(ref Guid guidService, ref Guid riid, out object ppvObject);
    }

    public partial interface IMFVideoDisplayControl
    {
        int SetVideoPosition(MFVideoNormalizedRect pnrcSource, DsRect prcDest);
        int GetVideoPosition(MFVideoNormalizedRect pnrcSource, DsRect prcDest);
        int GetCurrentImage(BitmapInfoHeader pBih, out IntPtr pDib, out int pcbDib, out long pTimeStamp);
        int SetVideoWindow(IntPtr hwndVideo);
        int RepaintVideo();
        int SetAspectRatioMode(MFVideoARMode dwAspectRatioMode);
    }

    public partial interface IMFVideoMixerControl2
    {
        int SetMixingPrefs(MFVideoMixPrefs dwMixFlags);
    }

    public partial interface ILAVVideoSettings
    {
        int SetRuntimeConfig(bool bRuntimeConfig);
        int SetTrayIcon(bool bEnabled);
        int SetHWAccel(LAVHWAccel hwAccel);
    }

    public partial interface IMoniker
    {
        void BindToObject(object pbc, IMoniker pmkToLeft, ref Guid riidResult, out object ppvResult);
    }
}
