using System;
using System.Runtime.InteropServices;

namespace RenvoLor
{
    /// <summary>
    /// The device context of a window, saved while it is held and restored and released on Dispose.
    /// Where the system has no user32 (not Windows), pointer stays zero.
    /// </summary>
    internal sealed class ManagedDC : IDisposable
    {
        [DllImport("user32.dll")]
        private static extern IntPtr GetDC(IntPtr hWnd);

        [DllImport("user32.dll")]
        private static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);

        [DllImport("gdi32.dll")]
        private static extern int SaveDC(IntPtr hdc);

        [DllImport("gdi32.dll")]
        private static extern bool RestoreDC(IntPtr hdc, int nSavedDC);

        private readonly IntPtr m_hwnd;
        private int m_saved;

        public IntPtr pointer { get; private set; }

        public ManagedDC(IntPtr hwnd)
        {
            m_hwnd = hwnd;
            try
            {
                pointer = GetDC(hwnd);
                if (pointer != IntPtr.Zero)
                    m_saved = SaveDC(pointer);
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException)
            {
                pointer = IntPtr.Zero;
            }
        }

        public void Dispose()
        {
            if (pointer == IntPtr.Zero)
                return;
            if (m_saved != 0)
                RestoreDC(pointer, m_saved);
            ReleaseDC(m_hwnd, pointer);
            pointer = IntPtr.Zero;
        }
    }
}
