using System.Runtime.InteropServices;

namespace RenvoLor
{
    /// <summary>Releases an object of the graph where it is a COM object; a managed one is left to the GC.</summary>
    internal static class ComObjects
    {
        internal static void Release(object o)
        {
            if (Marshal.IsComObject(o))
                Marshal.ReleaseComObject(o);
        }
    }
}
