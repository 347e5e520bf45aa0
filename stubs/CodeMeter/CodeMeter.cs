// Stand-in for the local licence runtime's .NET API (namespace CodeMeter) that 003's
// CodeMeterWrapper calls. It holds only the types, members and values the wrapper uses. The
// runtime is a licence server, so this stand-in always refuses: no access is granted, no box is
// listed, no info, context or update is given and no licence is erased.

namespace CodeMeter
{
    /// <summary>
    /// The calls into the runtime. Each one refuses.
    /// </summary>
    public class Api
    {
        /// <summary>
        /// No access is granted: the handle is always null.
        /// </summary>
        public HCMSysEntry? CmAccess2(CmAccessOption option, CmAccess2 access) => null;

        /// <summary>
        /// Nothing was granted, so nothing is released.
        /// </summary>
        public bool CmRelease(HCMSysEntry? entry) => false;

        /// <summary>
        /// No box is listed.
        /// </summary>
        public CmBoxInfo[] CmGetBoxes(HCMSysEntry? entry, CmGetBoxesOption option) => [];

        /// <summary>
        /// No info is given.
        /// </summary>
        public object? CmGetInfo(HCMSysEntry? entry, CmGetInfoOption option) => null;

        /// <summary>
        /// No remote context is given.
        /// </summary>
        public bool CmGetRemoteContextBuffer(HCMSysEntry? entry, CmGetContextFileOption option, uint[] firmCodes, out string context)
        {
            context = "";
            return false;
        }

        /// <summary>
        /// No update is applied and no container is handed out.
        /// </summary>
        public bool CmExecuteRemoteUpdate(HCMSysEntry? entry, CmExecuteRemoteUpdateOption option, byte[] buffer, object? extra, out CmUpdatedContainer[] containers)
        {
            containers = [];
            return false;
        }

        /// <summary>
        /// No licence is erased.
        /// </summary>
        public bool CmActLicenseControl(HCMSysEntry? entry, CmActLicenseControlOption option, uint value) => false;
    }

    /// <summary>
    /// Handle of an opened subsystem, licence or box.
    /// </summary>
    public class HCMSysEntry
    {
    }

    /// <summary>
    /// What CmAccess2 is asked to open.
    /// </summary>
    public class CmAccess2
    {
        public uint FirmCode { get; set; }
        public uint ProductCode { get; set; }
        public ushort BoxMask { get; set; }
        public uint SerialNumber { get; set; }
        public CmAccess.Option Ctrl { get; set; }
    }

    public class CmAccess
    {
        [System.Flags]
        public enum Option
        {
            Force = 1 << 0,
            Convenient = 1 << 1,
            Subsystem = 1 << 2,
        }
    }

    public enum CmAccessOption
    {
        Default = 0,
    }

    public class CmBoxInfo
    {
        public ushort BoxMask { get; set; }
        public uint SerialNumber { get; set; }
        public uint ExtendedSerial { get; set; }
    }

    public class CmActLicenseInfo2
    {
        public uint FirmCode { get; set; }
        public string? CmActId { get; set; }
        public uint TelephoneId { get; set; }
        public CmBoxStatus.Flags Status { get; set; }
    }

    public class CmCloudLicenseInfo
    {
        public uint FirmCode { get; set; }
        public string? CmActId { get; set; }
        public CmBoxStatus.Flags Status { get; set; }
    }

    public class CmBoxStatus
    {
        [System.Flags]
        public enum Flags
        {
            asBoxEmpty = 1 << 0,
            asDisconnected = 1 << 1,
            asBroken = 1 << 2,
        }
    }

    /// <summary>
    /// A container that a remote update was applied to.
    /// </summary>
    public class CmUpdatedContainer
    {
        public ushort Mask { get; set; }
        public uint Serial { get; set; }
    }

    public enum CmGetBoxesOption
    {
        AllPorts = 0,
    }

    public enum CmGetInfoOption
    {
        BoxInfo = 0,
        CmActLicenseInfo = 1,
        CloudLicense = 2,
    }

    public enum CmGetContextFileOption
    {
        Default = 0,
    }

    public enum CmExecuteRemoteUpdateOption
    {
        CmActLicense = 0,
    }

    public enum CmActLicenseControlOption
    {
        EraseLicense = 0,
    }
}
