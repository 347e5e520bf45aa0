namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// The platform loader behind NativeLibrary: opens a library, finds its symbols and frees it.
    /// </summary>
    internal interface NativeApi
    {
        nint Open(string name);

        nint OpenWithFlags(string filename, int flags);

        nint GetSymbol(nint hModule, string entryPoint);

        void FreeHandle(nint hModule);
    }
}
