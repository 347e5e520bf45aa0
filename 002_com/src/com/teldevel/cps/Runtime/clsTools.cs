/*
 * Locates and opens the native libraries this runtime depends on. A PlatformDescriptor chosen by
 * GetPlatform turns a base name into a file name from prefix, name, bitness and extension, and
 * GetSearchPaths builds the ordered list of directories to try. LoadFromSearchPaths and
 * LoadFromPlatformPath walk that list through TryLoad and NativeLibrary.Open, returning the first
 * wrapper that opens or null. LoadRuntimeLibrary and LoadWithFallback mark what they load as
 * released so it stays loaded, and LoadCtpLibrary preloads LLVM before opening the CTP library.
 * PinnedMemory stands apart and pins an object for one callback.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
    internal class NativeLibraryLoader
    {
        /// <summary>
        /// Builds the platform file name and tries it in each search directory, e.g. name "abc" on
        /// 64-bit x64 Windows becomes "abc64.dll" and on Linux "libabc.so". Unlike
        /// LoadRuntimeLibrary and LoadWithFallback, this does not mark the result released.
        /// </summary>
        public static NativeLibrary.LoadedLibrary LoadLibraryByName(string libraryName)
        {
            return NativeLibraryLoader.LoadFromSearchPaths(NativeLibraryLoader.GetPlatformFileName(libraryName, NativeLibraryLoader.GetPlatform()));
        }

        /// <summary>
        /// Describes one OS's naming and install layout; GetLibrarySuffix joins bitness and
        /// extension, so an empty bitness leaves just the extension.
        /// </summary>
        private abstract class PlatformDescriptor
        {
            public abstract string GetBitness();

            public abstract List<string> GetInstallDirectories();

            public abstract string GetLibraryPrefix();

            public abstract string GetOsName();

            public abstract string GetExtension();

            public string GetLibrarySuffix()
            {
                return GetBitness() + GetExtension();
            }
        }

        private class WindowsPlatform : NativeLibraryLoader.PlatformDescriptor
        {
            public override string GetLibraryPrefix()
            {
                return "";
            }

            public override string GetOsName()
            {
                return "win";
            }

            public override List<string> GetInstallDirectories()
            {
                // Only directories whose environment variable is set are returned, the SDK
                // variable first and then the Program Files entry, so the list can be empty.
                var additionalPaths = new List<string>();
                var path = System.Environment.GetEnvironmentVariable("AXPROTECTOR_SDK");
                if (path != null)
                {
                    additionalPaths.Add(Path.Combine(path, "bin"));
                }

                var path2 = System.Environment.GetEnvironmentVariable("ProgramFiles");
                if (path2 != null)
                {
                    additionalPaths.Add(Path.Combine(path2, "TELDEVEL-SYSTEMS/AxProtector/Devkit/bin"));
                }

                return additionalPaths;
            }

            public override string GetBitness()
            {
                // Order of tests: a 32-bit process gives "32" even on ARM, and a 64-bit process
                // gives "ARM64" on ARM64 and "64" otherwise.
                if (!PlatformChecks.Is64Bit()) return "32";
                if (!PlatformChecks.IsArm64()) return "64";
                return "ARM64";
            }

            public override string GetExtension()
            {
                return ".dll";
            }
        } 

        private class MacPlatform : NativeLibraryLoader.PlatformDescriptor
        {
            public override string GetExtension()
            {
                return ".dylib";
            }

            public override List<string> GetInstallDirectories()
            {
                return new List<string>()
                {
                    "/Applications/TELDEVEL-SYSTEMS Devkit/AxProtector"
                };
            }

            public override string GetOsName()
            {
                return "macOS";
            }

            public override string GetLibraryPrefix()
            {
                return "lib";
            }

            /// <summary>
            /// No bitness on macOS, so file names differ from Linux only in extension.
            /// </summary>
            public override string GetBitness()
            {
                return "";
            }
        }

        private class LinuxPlatform : NativeLibraryLoader.PlatformDescriptor
        {
            public override string GetExtension()
            {
                return ".so";
            }

            public override string GetOsName()
            {
                return "lin";
            }

            /// <summary>
            /// A single fixed directory; it is consulted only by GetCtpBaseDirectory, not by
            /// GetSearchPaths.
            /// </summary>
            public override List<string> GetInstallDirectories()
            {
                return new List<string>()
                {
                    "/usr/share/AxProtector",
                };
            }

            public override string GetBitness()
            {
                return "";
            }

            public override string GetLibraryPrefix()
            {
                return "lib";
            }
        }

        /// <summary>
        /// Unlike GetPlatformFileName, this name never carries a bitness, e.g. "teldevel_ctp.dll"
        /// on Windows whatever the process architecture.
        /// </summary>
        private static string GetCtpFileName(NativeLibraryLoader.PlatformDescriptor platform)
        {
            return platform.GetLibraryPrefix() + "teldevel_ctp" + platform.GetExtension();
        }

        private static string GetPlatformFileName(string name, NativeLibraryLoader.PlatformDescriptor platform)
        {
            // e.g. "cps_wupi_stub" on 32-bit Windows gives "cps_wupi_stub32.dll", and on macOS
            // "libcps_wupi_stub.dylib".
            return platform.GetLibraryPrefix() + name + platform.GetLibrarySuffix();
        }

        private static string GetLlvmFileName(NativeLibraryLoader.PlatformDescriptor platform)
        {
            // No bitness here: "teldevel_llvm.dll" on Windows, "libteldevel_llvm.so" on Linux.
            return platform.GetLibraryPrefix() + "teldevel_llvm" + platform.GetExtension();
        }

        /// <summary>
        /// The stub and the runtime are loaded first only when TELDEVEL_LIBRARY_PATH is set. Their
        /// results are not checked, so a missing stub or runtime does not stop the main library
        /// from loading.
        /// </summary>
        public static NativeLibrary.LoadedLibrary LoadProtectionLibrary()
        {
            // A null result means the variable is unset; an empty value still splits into one
            // entry and counts as set.
            if (NativeLibraryLoader.GetLibraryPathVariable() != null)
            {
                NativeLibraryLoader.LoadLibraryByName("cps_wupi_stub");
                NativeLibraryLoader.LoadRuntimeLibrary();
            }
            return NativeLibraryLoader.LoadLibraryByName("wibuscriptprotection");
        }

        public static NativeLibrary.LoadedLibrary LoadRuntimeLibrary()
        {
            var platform = NativeLibraryLoader.GetPlatform();
            var restrictedRTPrefix = "cpsrt";
            // Two candidate names: filename1 lacks the prefix and bitness, filename2 has both,
            // e.g. "cpsrt.so" then "libcpsrt.so" on Linux, or "cpsrt.dll" then "cpsrt64.dll" on
            // 64-bit x64 Windows.
            var filename1 = restrictedRTPrefix + platform.GetExtension();
            var filename2 = NativeLibraryLoader.GetPlatformFileName(restrictedRTPrefix, platform);

            var platformPaths = NativeLibraryLoader.GetPlatformPaths();
            var searchPaths = NativeLibraryLoader.GetSearchPaths();

            // Search directories form the outer loop, so every platform subdirectory and name is
            // tried in one directory before moving on; since LoadFromPlatformPath also tries the
            // bare directory, that directory is retried once per platform path.
            for (var k = 0; k < searchPaths.Count; k++)
            {
                var pathPrefix = searchPaths[k];
                for (var i = 0; i < platformPaths.Count; i++)
                {
                    var platformPath = platformPaths[i];

                    var sdk = NativeLibraryLoader.LoadFromPlatformPath(pathPrefix, filename1, platformPath);
                    if (sdk != null)
                    {
                        // Marked released so the finalizer leaves the module loaded after the
                        // wrapper is collected.
                        sdk.MarkReleased();
                        return sdk;
                    }

                    sdk = NativeLibraryLoader.LoadFromPlatformPath(pathPrefix, filename2, platformPath);
                    if (sdk != null)
                    {
                        sdk.MarkReleased();
                        return sdk;
                    }
                }
            }

            return null;
        }

        private static List<string> GetPlatformPaths()
        {
            var platformPaths = new List<string>();

            // Later tests override earlier ones: a 64-bit ARM64 process first gets "x64" and ends
            // as "aarch64", while a 32-bit ARM process goes from "x86" to "armhf".
            var arch = "x86";

            if (PlatformChecks.Is64Bit())
            {
                arch = "x64";
            }

            if (PlatformChecks.IsArm())
            {
                arch = "armhf";
            }

            if (PlatformChecks.IsArm64())
            {
                arch = "aarch64";
            }

            // Any OS that is neither Linux nor macOS is named "win".
            var os = "win";

            if (PlatformChecks.IsLinux())
            {
                os = "lin";
            }
            
            if (PlatformChecks.IsMacOS())
            {
                os = "mac";
            }

            // e.g. 64-bit x64 Linux yields "cpsrt/lin/x64" and then "cpsrt/lin/x64-musl"; other
            // OSes get only the first entry.
            platformPaths.Add(Path.Combine("cpsrt", os, arch));

            if (os == "lin")
            {
                platformPaths.Add(Path.Combine("cpsrt", os, arch + "-musl"));
            }

            return platformPaths;
        }

        private static void AddAssemblyDirectory(List<string> szPaths)
        {
            // Location is empty when the assembly was not loaded from a file, in which case no
            // directory is added.
            var path = System.Reflection.Assembly.GetExecutingAssembly().Location;
            if (string.IsNullOrEmpty(path))
            {
                return;
            }

            var dirname = Path.GetDirectoryName(path);
            if (dirname != null) szPaths.Add(dirname);
        }

        public static NativeLibrary.LoadedLibrary LoadFromSearchPaths(string szPath)
        {
            var searchPaths = NativeLibraryLoader.GetSearchPaths();
            var prefixCount = searchPaths.Count;
            for (var k = 0; k < prefixCount; k++)
            {
                var searchPath = searchPaths[k];
                // Path.Combine returns szPath alone when it is rooted, so an absolute path is
                // tried unchanged for each directory, and the "" entry passes a bare name to the
                // system loader's own search.
                var sdk = NativeLibraryLoader.TryLoad(Path.Combine(searchPath, szPath));
                if (sdk != null)
                {
                    return sdk;
                }
            }

            return null;
        }

        // Returns the first existing directory path if found or otherwise throws an exception
        private static string GetCtpBaseDirectory(NativeLibraryLoader.PlatformDescriptor platform)
        {
            // Directories are tested in order with "ctp" appended; Where and FirstOrDefault stop
            // at the first that exists, so later ones are not probed.
            var szPathCached = platform.GetInstallDirectories()
                .Select(installDir => Path.Combine(installDir, "ctp"))
                .Where(Directory.Exists)
                .FirstOrDefault();
            if (szPathCached == null)
            {
                throw new DirectoryNotFoundException("Could not determine CTP library path.");
            }

            return szPathCached;
        }

        private static NativeLibraryLoader.PlatformDescriptor GetPlatform()
        {
            // Only Windows and Linux are tested explicitly; every other OS gets the macOS layout.
            if (PlatformChecks.IsWindows())
            {
                return new NativeLibraryLoader.WindowsPlatform();
            }
            if (PlatformChecks.IsLinux())
            {
                return new NativeLibraryLoader.LinuxPlatform();
            }
            return new NativeLibraryLoader.MacPlatform();
        }

        private static string[] GetLibraryPathVariable()
        {
            var szVariable = Environment.GetEnvironmentVariable("TELDEVEL_LIBRARY_PATH");
            // Null when the variable is unset. The value is split on ';' on Windows and ':'
            // elsewhere, keeping empty entries, so "a;;b" yields "a", "" and "b", and that "" acts
            // like the system default search entry.
            return szVariable?.Split(new char[] { PlatformChecks.IsWindows() ? ';' : ':' });
        }

        private static NativeLibrary.LoadedLibrary LoadWithFallback(Func<NativeLibraryLoader.PlatformDescriptor, string> primaryPath, Func<NativeLibraryLoader.PlatformDescriptor, string> fallbackPath)
        {
            var platform = NativeLibraryLoader.GetPlatform();

            // The fallback function runs only when the primary name is found nowhere;
            // GetCtpBaseDirectory inside it can then throw DirectoryNotFoundException instead of
            // returning null.
            var sdk = NativeLibraryLoader.LoadFromSearchPaths(primaryPath(platform));
            if (sdk == null)
            {
                sdk = NativeLibraryLoader.LoadFromSearchPaths(fallbackPath(platform));
            }

            // Whichever load succeeded is marked released, so the module stays loaded when the
            // wrapper is finalized.
            sdk?.MarkReleased();

            return sdk;
        }

        private static List<string> GetSearchPaths()
        {
            var szPaths = new List<string>();

            // first the directory of this assembly
            NativeLibraryLoader.AddAssemblyDirectory(szPaths);

            // then all of the user defined entries
            NativeLibraryLoader.AddLibraryPathEntries(szPaths);

            // then the default search path of the system loader
            szPaths.Add("");

            // Install directories are appended only on Windows; macOS then adds /usr/local/lib/,
            // and Linux adds nothing more.
            AddInstallDirectories(szPaths);
            
            if (PlatformChecks.IsMacOS())
            {
                szPaths.Add("/usr/local/lib/");
            }

            return szPaths;
        }

        private static void AddInstallDirectories(List<string> szPaths)
        {
            if (PlatformChecks.IsWindows())
            {
                szPaths.AddRange(new WindowsPlatform().GetInstallDirectories());
            }
        }

        private static string GetLlvmModulePath(NativeLibraryLoader.PlatformDescriptor platform)
        {
            // Get the base folder
            var szPathCached = NativeLibraryLoader.GetCtpBaseDirectory(platform);
            // e.g. on Windows the result is <ctp base>/llvm/bin/teldevel_llvm.dll, and on Linux
            // <ctp base>/llvm/lib/libteldevel_llvm.so.
            var szLLVMModuleFolder = PlatformChecks.IsWindows() ? $"llvm/bin" : $"llvm/lib";
            var szLLVM = GetLlvmFileName(platform);
            return Path.Combine(szPathCached, szLLVMModuleFolder, szLLVM);
        }

        private static void PreloadLlvm()
        {
            // Tries the bare file name through the search paths first, then the full path under
            // the CTP install directory; the returned wrapper is dropped, but since it is marked
            // released its module stays loaded.
            var sdk = NativeLibraryLoader.LoadWithFallback(NativeLibraryLoader.GetLlvmFileName, NativeLibraryLoader.GetLlvmModulePath);
            if (sdk == null)
            {
                throw new DllNotFoundException("Could not preload teldevel_llvm library");
            }
        }

        public static NativeLibrary.LoadedLibrary LoadCtpLibrary()
        {
            // Throws DllNotFoundException before any CTP lookup when the LLVM library cannot be
            // loaded, so the CTP library is opened only once LLVM is in the process.
            PreloadLlvm();
            return NativeLibraryLoader.LoadWithFallback(NativeLibraryLoader.GetCtpFileName, NativeLibraryLoader.GetCtpPassPath);
        }

        private static NativeLibrary.LoadedLibrary LoadFromPlatformPath(string pathPrefix, string szFilename, string szPlatformPath)
        {
            // e.g. prefix "" with platform path "cpsrt/lin/x64" tries "cpsrt/lin/x64/libcpsrt.so"
            // first, then just "libcpsrt.so".
            var sdk = NativeLibraryLoader.TryLoad(Path.Combine(pathPrefix, szPlatformPath, szFilename));
            if (sdk != null)
            {
                return sdk;
            }

            sdk = NativeLibraryLoader.TryLoad(Path.Combine(pathPrefix, szFilename));
            return sdk;
        }

        private static void AddLibraryPathEntries(List<string> szPaths)
        {
            // Entries are added exactly as split, empty ones included.
            var libEnv = NativeLibraryLoader.GetLibraryPathVariable();
            if (libEnv != null)
            {
                szPaths.AddRange(libEnv);
            }
        }

        private static string GetCtpPassPath(NativeLibraryLoader.PlatformDescriptor platform)
        {
            var szPathCached = NativeLibraryLoader.GetCtpBaseDirectory(platform);

            var szCpsrtFile = NativeLibraryLoader.GetCtpFileName(platform);
            // Yields <ctp base>/pass/<CTP file name>, e.g. a path ending in
            // "pass/libteldevel_ctp.so" on Linux.
            return Path.Combine(szPathCached, "pass", szCpsrtFile);
        }

        private static NativeLibrary.LoadedLibrary TryLoad(string szFullPath)
        {
            // Only paths starting with "/" are checked on disk first; relative names and Windows
            // paths such as "C:\…" go straight to NativeLibrary.Open, which returns null when the
            // loader gives a zero handle.
            if (szFullPath.StartsWith("/") && !File.Exists(szFullPath))
            {
                return null;
            }

            return NativeLibrary.Open(szFullPath);
        }
    }

    /// <summary>
    /// Pins an object only for the duration of one callback and frees the GCHandle in finally, so
    /// the object is unpinned even when the callback throws; the pointer must not be kept after the
    /// callback returns.
    /// </summary>
    internal class PinnedMemory
    {
        /// <summary>
        /// Immediately invokes a function with a given object pinned, passing a pointer to the pinned object.
        /// </summary>
        /// <param name="obj">The object to pin.</param>
        /// <param name="action">The function to invoke with the pinned object's pointer.</param>
        public static void WithPinned(object obj, Action<IntPtr> action)
        {
            // GCHandle.Alloc with Pinned throws ArgumentException for objects that contain
            // references, before anything is pinned.
            var handle = GCHandle.Alloc(obj, GCHandleType.Pinned);
            var pinnedPointer = handle.AddrOfPinnedObject();
            try
            {
                action(pinnedPointer);
            }
            finally
            {
                handle.Free();
            }
        }

        /// <summary>
        /// Immediately invokes a function with a given object pinned, passing a pointer to the pinned object.
        /// </summary>
        /// <param name="obj">The object to pin.</param>
        /// <param name="action">The function to invoke with the pinned object's pointer.</param>
        public static T WithPinnedResult<T>(object obj, Func<IntPtr, T> action)
        {
            var handle = GCHandle.Alloc(obj, GCHandleType.Pinned);
            var pinnedPointer = handle.AddrOfPinnedObject();
            try
            {
                // The callback's result reaches the caller only after finally has released the
                // pin.
                return action(pinnedPointer);
            }
            finally
            {
                handle.Free();
            }
        }
    }
}
