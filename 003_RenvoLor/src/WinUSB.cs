using Microsoft.Win32.SafeHandles;
using System;
using System.Runtime.InteropServices;

namespace RenvoLor
{
    /// <summary>
    /// A WinUSB session on a device interface path: the file handle of the device and the WinUSB
    /// interface handle over it, both released on Dispose.
    /// </summary>
    internal sealed class WinUSB : IDisposable
    {
        internal SafeFileHandle m_deviceHandle;
        internal WinUSBHandle m_winusbHandle;

        public WinUSB(string path)
        {
            m_deviceHandle = WinUSBNative.CreateFile(path, WinUSBNative.GENERIC_READ | WinUSBNative.GENERIC_WRITE,
                WinUSBNative.FILE_SHARE_READ | WinUSBNative.FILE_SHARE_WRITE, IntPtr.Zero, WinUSBNative.OPEN_EXISTING,
                WinUSBNative.FILE_ATTRIBUTE_NORMAL | WinUSBNative.FILE_FLAG_OVERLAPPED, IntPtr.Zero);
            if (m_deviceHandle.IsInvalid || !WinUSBNative.WinUsb_Initialize(m_deviceHandle, out m_winusbHandle))
                m_winusbHandle = new WinUSBHandle();
        }

        public void Dispose()
        {
            m_winusbHandle?.Dispose();
            m_deviceHandle?.Dispose();
        }
    }

    /// <summary>A WinUSB interface handle, freed with WinUsb_Free.</summary>
    internal sealed class WinUSBHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
        public WinUSBHandle() : base(true) { }

        protected override bool ReleaseHandle()
        {
            return WinUSBNative.WinUsb_Free(handle);
        }
    }

    /// <summary>The setupapi, kernel32 and winusb functions used to find and talk to the 2263's WinUSB interface.</summary>
    internal static class WinUSBNative
    {
        internal const uint GENERIC_READ = 0x80000000;
        internal const uint GENERIC_WRITE = 0x40000000;
        internal const uint FILE_SHARE_READ = 0x00000001;
        internal const uint FILE_SHARE_WRITE = 0x00000002;
        internal const uint OPEN_EXISTING = 3;
        internal const uint FILE_ATTRIBUTE_NORMAL = 0x00000080;
        internal const uint FILE_FLAG_OVERLAPPED = 0x40000000;

        [Flags]
        internal enum DEVICE_FLAGS : int
        {
            PRESENT = 0x02,
            DEVICEINTERFACE = 0x10
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct DEVICE_INTERFACE_DATA
        {
            internal int CbSize;
            internal Guid InterfaceClassGuid;
            internal int Flags;
            internal IntPtr Reserved;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        internal struct DEVICE_INTERFACE_DETAIL_DATA
        {
            internal int CbSize;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            internal string DevicePath;
        }

        [DllImport("setupapi.dll", CharSet = CharSet.Auto, SetLastError = true)]
        internal static extern IntPtr SetupDiGetClassDevs(ref Guid ClassGuid, string Enumerator, IntPtr hwndParent, DEVICE_FLAGS Flags);

        [DllImport("setupapi.dll", SetLastError = true)]
        internal static extern bool SetupDiEnumDeviceInterfaces(IntPtr DeviceInfoSet, IntPtr DeviceInfoData, ref Guid InterfaceClassGuid, int MemberIndex, ref DEVICE_INTERFACE_DATA DeviceInterfaceData);

        [DllImport("setupapi.dll", CharSet = CharSet.Auto, SetLastError = true)]
        internal static extern bool SetupDiGetDeviceInterfaceDetail(IntPtr DeviceInfoSet, ref DEVICE_INTERFACE_DATA DeviceInterfaceData, IntPtr DeviceInterfaceDetailData, int DeviceInterfaceDetailDataSize, ref int RequiredSize, IntPtr DeviceInfoData);

        [DllImport("setupapi.dll", SetLastError = true)]
        internal static extern bool SetupDiDestroyDeviceInfoList(IntPtr DeviceInfoSet);

        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        internal static extern SafeFileHandle CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, IntPtr lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, IntPtr hTemplateFile);

        [DllImport("winusb.dll", SetLastError = true)]
        internal static extern bool WinUsb_Initialize(SafeFileHandle DeviceHandle, out WinUSBHandle InterfaceHandle);

        [DllImport("winusb.dll", SetLastError = true)]
        internal static extern bool WinUsb_Free(IntPtr InterfaceHandle);

        [DllImport("winusb.dll", SetLastError = true)]
        internal static extern bool WinUsb_ReadPipe(WinUSBHandle InterfaceHandle, byte PipeID, byte[] Buffer, uint BufferLength, ref uint LengthTransferred, IntPtr Overlapped);

        [DllImport("winusb.dll", SetLastError = true)]
        internal static extern bool WinUsb_WritePipe(WinUSBHandle InterfaceHandle, byte PipeID, byte[] Buffer, uint BufferLength, ref uint LengthTransferred, IntPtr Overlapped);
    }
}
