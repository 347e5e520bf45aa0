using System;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
    internal partial class NativeStructBuffer<T>
    {
        /// <summary>
        /// Frees the block only when this instance owns it; wrapped caller memory is left alone.
        /// </summary>
        public void FreeMemory()
        {
            if (ownsMemory && pointer != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(pointer);
            }
            ownsMemory = false;
            pointer = IntPtr.Zero;
        }
    }
}
