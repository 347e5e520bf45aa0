using System.Runtime.InteropServices;
using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// This class helps to find/load symbols dynamically
    /// </summary>
    internal class NativeLibrary
    {
        /// <summary>
        /// Returns null instead of throwing when the platform loader cannot open the file.
        /// </summary>
        public static LoadedLibrary Open(string szFilename)
        {
            var hModule = NativeBackendFactory.CreateBackend().Open(szFilename);
            if (hModule == IntPtr.Zero)
            {
                return null;
            }

            return new LoadedLibrary(hModule);
        }

        /// <summary>
        /// Utility wrapper class for handling DL objects
        /// </summary>
        public class LoadedLibrary
        {
            /// <summary>
            /// Native dlls module handle we wrap
            /// </summary>
            private readonly nint moduleHandle;

            /// <summary>
            /// Platform loader used for symbols and unloading
            /// </summary>
            private NativeApi api;

            /// <summary>
            /// When set, the module is not freed on finalization
            /// </summary>
            private bool released;

            /// <summary>
            /// Once this is set, the finalizer leaves the module loaded, which is used for
            /// libraries that must stay for the life of the process.
            /// </summary>
            public void MarkReleased()
            {
                released = true;
            }

            /// <summary>
            /// Get a delegate for a symbol defined in the dynamic library.
            /// </summary>
            public T GetDelegate<T>(string szSymbol) where T : Delegate
            {
                // The symbol pointer is not checked; a missing export gives a zero pointer, which
                // is passed to GetDelegateForFunctionPointer.
                var symPtr = api.GetSymbol(moduleHandle, szSymbol);

                if (Marshal.GetDelegateForFunctionPointer(symPtr, typeof(T)) is T del)
                {
                    return del;
                }

                return null;
            }

            public LoadedLibrary(nint hModule)
            {
                moduleHandle = hModule;
                api = NativeBackendFactory.CreateBackend();
            }

            /// <summary>
            /// Unless it was marked released, the module is unloaded when this object is collected,
            /// so delegates obtained from it must not outlive it.
            /// </summary>
            ~LoadedLibrary()
            {
                if (!released)
                {
                    api.FreeHandle(moduleHandle);
                }
            }
        }
    }
}
