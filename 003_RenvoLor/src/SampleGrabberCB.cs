using DirectShowLib;
using System;
using System.Runtime.InteropServices;

namespace RenvoLor
{
    /// <summary>
    /// Receives the samples of a sample grabber and hands each one, copied into a byte array,
    /// to the registered callback.
    /// </summary>
    public class SampleGrabberCB : ISampleGrabberCB
    {
        public delegate int callback(byte[] frame, int size);

        public event callback sampleEvent;

        public int SampleCB(double SampleTime, IMediaSample pSample)
        {
            if (pSample == null)
                return 0;
            pSample.GetPointer(out IntPtr buffer);
            return BufferCB(SampleTime, buffer, pSample.GetActualDataLength());
        }

        public int BufferCB(double SampleTime, IntPtr pBuffer, int BufferLen)
        {
            callback cb = sampleEvent;
            if (cb == null || pBuffer == IntPtr.Zero || BufferLen <= 0)
                return 0;
            byte[] frame = new byte[BufferLen];
            Marshal.Copy(pBuffer, frame, 0, BufferLen);
            return cb(frame, BufferLen);
        }
    }
}
