/*
 * Picks a platform loader for native libraries and gives each the same NativeApi calls: Open,
 * OpenWithFlags, GetSymbol and FreeHandle. Windows uses kernel32 LoadLibrary, GetProcAddress and
 * FreeLibrary, while macOS and Linux use dlopen, dlsym and dlclose bound to libSystem.B.dylib,
 * libdl.so or libdl.so.2. NativeBackendFactory chooses among them on each call from
 * PlatformChecks, and the Unix Open methods all pass dlopen mode 2.
 */
using System.Runtime.InteropServices;
using System;

namespace com.teldevel.cps.Runtime
{
    internal class NativeBackendFactory
    {
        /// <summary>
        /// Order matters: Windows, then macOS, then Linux as the default for any other OS.
        /// Constructing LinuxNativeApi probes libdl.so, and any exception from that probe switches
        /// to the libdl.so.2 loader instead.
        /// </summary>
        public static NativeApi CreateBackend()
        {
            if (PlatformChecks.IsWindows())
            {
                return new WindowsNativeApi();
            }

            if (PlatformChecks.IsMacOS())
            {
                return new MacNativeApi();
            }

            try
            {
                return new LinuxNativeApi();
            }
            catch (Exception)
            {
                return new LinuxFallbackNativeApi();
            }
        }
    }

    internal class WindowsNativeApi : NativeApi
    {
        /// <summary>
        /// Dynamic library loader using <c>LoadLibrary</c>
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary", CallingConvention = CallingConvention.StdCall)]
        internal static extern nint LoadLibrary(string p0);

        [DllImport("kernel32.dll", EntryPoint = "FreeLibrary", CallingConvention = CallingConvention.StdCall)]
        internal static extern bool FreeLibrary(nint p0);

        /// <summary>
        /// Dynamic symbol (export function) loader using
        /// <c>GetProcAddress</c>
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "GetProcAddress", CallingConvention = CallingConvention.StdCall)]
        internal static extern nint GetProcAddress(nint p0, string p1);

        public void FreeHandle(nint hModule)
        {
            FreeLibrary(hModule);
        }

        public nint OpenWithFlags(string filename, int flags)
        {
            // Windows has no dlopen-style mode flags here, so every call to this method throws.
            throw new Exception("Loader flags are only supported on unix...");
        }

        public nint GetSymbol(nint hModule, string entryPoint)
        {
            return GetProcAddress(hModule, entryPoint);
        }

        public nint Open(string name)
        {
            return LoadLibrary(name);
        }
    }

    internal class MacNativeApi : NativeApi
    {
        private const int RtldLazy = 1;

        private const int RtldNow = 2;

        private const int RtldLocal = 4;

        private const int RtldGlobal = 8;

        [DllImport("libSystem.B.dylib", EntryPoint = "dlsym")]
        private static extern nint DlSym(nint p0, string p1);

        [DllImport("libSystem.B.dylib", EntryPoint = "dlopen")]
        private static extern nint DlOpen(string p0, int p1);

        [DllImport("libSystem.B.dylib", EntryPoint = "dlclose")]
        private static extern nint DlClose(nint p0);

        public nint GetSymbol(nint hModule, string entryPoint)
        {
            return DlSym(hModule, entryPoint);
        }

        public nint OpenWithFlags(string filename, int flags)
        {
            return DlOpen(filename, flags);
        }

        /// <summary>
        /// Passes 2, the value of RtldNow, so dlopen resolves all symbols when the library is
        /// opened and an unresolved dependency fails the open.
        /// </summary>
        public nint Open(string name)
        {
            return MacNativeApi.DlOpen(name, 2);
        }

        public void FreeHandle(nint hModule)
        {
            DlClose(hModule);
        }
    }

    internal class LinuxNativeApi : NativeApi
    {
        private const int RtldLazy = 1;

        private const int RtldNow = 2;

        private const int RtldNoLoad = 4;

        private const int RtldDeepBind = 8;

        [DllImport("libdl.so", EntryPoint = "dlsym")]
        private static extern nint DlSym(nint p0, string p1);

        [DllImport("libdl.so", EntryPoint = "dlclose")]
        private static extern nint DlClose(nint p0);

        [DllImport("libdl.so", EntryPoint = "dlopen")]
        private static extern nint DlOpen(string p0, int p1);

        private readonly nint nullHandle = IntPtr.Zero;

        /// <summary>
        /// The runtime binds a DllImport only on its first call, so calling dlsym here is what
        /// makes a missing libdl.so throw during construction; the lookup result itself is
        /// discarded.
        /// </summary>
        public LinuxNativeApi()
        {
            // Fails when libdl.so cannot be loaded
            DlSym(nullHandle, "memcpy");
        }

        public nint GetSymbol(nint hModule, string entryPoint)
        {
            return DlSym(hModule, entryPoint);
        }

        public void FreeHandle(nint hModule)
        {
            DlClose(hModule);
        }

        public nint OpenWithFlags(string filename, int flags)
        {
            return DlOpen(filename, flags);
        }

        public nint Open(string name)
        {
            // Same mode 2 as the macOS loader, resolving symbols at open time.
            return LinuxNativeApi.DlOpen(name, 2);
        }
    }

    /// <summary>
    /// Binds the versioned libdl.so.2 and has no probe, so if that file is also missing the error
    /// surfaces on the first call instead.
    /// </summary>
    internal class LinuxFallbackNativeApi : NativeApi
    {
        private const int RtldLazy = 1;

        private const int RtldNow = 2;

        private const int RtldNoLoad = 4;

        private const int RtldDeepBind = 8;

        [DllImport("libdl.so.2", EntryPoint = "dlsym")]
        private static extern nint DlSym(nint p0, string p1);

        [DllImport("libdl.so.2", EntryPoint = "dlclose")]
        private static extern nint DlClose(nint p0);

        [DllImport("libdl.so.2", EntryPoint = "dlopen")]
        private static extern nint DlOpen(string p0, int p1);

        public nint OpenWithFlags(string filename, int flags)
        {
            return DlOpen(filename, flags);
        }

        public nint Open(string name)
        {
            return DlOpen(name, 2);
        }

        public void FreeHandle(nint hModule)
        {
            DlClose(hModule);
        }

        public nint GetSymbol(nint hModule, string entryPoint)
        {
            return DlSym(hModule, entryPoint);
        }
    }

    /// <summary>
    /// Each check reads the running process and OS when called; nothing is cached.
    /// </summary>
    internal static class PlatformChecks
    {
        public static bool Is64Bit()
        {
            // A pointer size of 8 bytes means a 64-bit process, which holds for both x64 and
            // ARM64.
            return IntPtr.Size == 8;
        }

        public static bool IsMacOS()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.OSX);
        }

        public static bool IsArm64()
        {
            // ProcessArchitecture describes this process, not the machine it runs on.
            return RuntimeInformation.ProcessArchitecture == Architecture.Arm64;
        }

        public static bool IsArm()
        {
            return RuntimeInformation.ProcessArchitecture == Architecture.Arm;
        }

        public static bool IsLinux()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.Linux);
        }

        public static bool IsWindows()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.Windows);
        }
    }
}
