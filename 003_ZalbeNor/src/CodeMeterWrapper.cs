using CodeMeter;

namespace ZalbeNor
{
    public class CodeMeterWrapper
    {
        private JsonCmContainerType? _chosenCmContainerType;
        private readonly string? _chosenCmContainerSerial;

        /// <summary>
        /// Returns the CodeMeter container serial number, if detected.
        /// </summary>
        public string? CmContainerSerial => _chosenCmContainerSerial;

        private readonly Api _cmApi = new Api();

        /// <summary>
        /// <para>Will use the first CmContainer found it can access.</para>
        /// <para>When using CmAccess* or CmBuffer there is no way to specify a (dongle) container type for access,
        /// so it's more of an arbitrary method to get some access.</para>
        /// </summary>
        public CodeMeterWrapper()
        {
            _chosenCmContainerType = null;
            _chosenCmContainerSerial = null;
        }

        /// <summary>
        /// Will choose a CmContainer and use it.
        /// </summary>
        /// <param name="cmContainerType">CmContainerType with FirmCode and CmActId (1000 for CmDongle)</param>
        public CodeMeterWrapper(JsonCmContainerType cmContainerType)
        {
            _chosenCmContainerType = cmContainerType;
            _chosenCmContainerSerial = null;
        }

        /// <summary>
        /// <para>Use a specific containerSerial to access the CmContainer.</para>
        /// <para>The containerSerial has to be of format "boxMask-serialNumber" of your database.
        /// A CmActLicense can have up to 16 serial number entries.</para>
        /// </summary>
        /// <param name="cmContainerSerial"></param>
        public CodeMeterWrapper(string cmContainerSerial)
        {
            _chosenCmContainerSerial = cmContainerSerial;
            // GetContainerType reads _chosenCmContainerSerial, so the serial has to be assigned
            // first. It returns null when the box can't be opened.
            _chosenCmContainerType = GetContainerType();
        }

        /// <summary>
        /// Will read the serial number from the CmActLicense Firm Code and Product Code.
        /// </summary>
        /// <param name="firmCode"></param>
        /// <param name="productCode"></param>
        public CodeMeterWrapper(uint firmCode, uint productCode)
        {
            // ReadSerialFromLicense returns an empty string when no box info is found. The
            // container type lookup then works on an empty serial.
            _chosenCmContainerSerial = ReadSerialFromLicense(firmCode, productCode);
            // This runs after the serial is set, for the same ordering reason as in the serial
            // constructor.
            _chosenCmContainerType = GetContainerType();
        }
        
        /// <summary>
        /// Will return 'true' if serial or 'null' can't be accessed.
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool CheckIfContainerIsInvalid(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            // Null and empty serials fall back to the serial chosen at construction. If that is
            // also empty, CheckCmContainerStatusFlag reports true.
            return CheckCmContainerStatusFlag(containerSerial, CmBoxStatus.Flags.asBoxEmpty);
        }

        /// <summary>
        /// Will return 'true' if serial or 'null' can't be accessed.
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool CheckIfContainerIsDisconnected(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            return CheckCmContainerStatusFlag(containerSerial, CmBoxStatus.Flags.asDisconnected);
        }

        /// <summary>
        /// Will return 'true' if serial or 'null' can't be accessed.
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool CheckIfContainerIsBroken(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            return CheckCmContainerStatusFlag(containerSerial, CmBoxStatus.Flags.asBroken);
        }

        /// <summary>
        /// Will return false if 'null' or container can't be found.
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool CheckIfContainerExists(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            if (string.IsNullOrEmpty(containerSerial))
            {
                return false;
            }

            // This checks the unfiltered-by-cleanup list for the current chosen type, so it opens
            // and queries every box each time it runs.
            return GetCmContainerList().Contains(containerSerial);
        }
        
        /// <summary>
        /// <para>CmSerial of all available CmContainers matching the CmContainerType chosen,
        /// only CmActLicenses and CmDongles.</para>
        /// <para>Serial list includes cloud containers either if no CmContainerType was chosen or the
        /// CmAct identifier of the cloud containers used license are the same as the chosen one.</para>
        /// <para>If CmContainerType is set to CmDongle also all CmDongles of supported types are listed.</para>
        /// <para>Invalid and broken serials are removed if requested by the cleanup flags.</para>
        /// </summary>
        /// <returns>Returns string array with container serial numbers of type "boxMask-serialNumber".</returns>
        public string[] GetCmContainerList(CMWCleanup cleanupFlags = CMWCleanup.None)
        {
            // Get all CmBoxInfo of all allowed types
            var cmSysEntry = AccessSubsystem();
            // The subsystem handle is only needed to enumerate boxes and is released right away.
            // Each box is then opened on its own handle.
            var cmBoxInfoList = _cmApi.CmGetBoxes(cmSysEntry, CmGetBoxesOption.AllPorts);
            _cmApi.CmRelease(cmSysEntry);

            // Sort
            var containerSerialList = new SortedList<string, string>();

            // Compare CmBox type to CmContainer type
            foreach (var cmBoxInfo in cmBoxInfoList)
            {
                // Serials are built as "BoxMask-SerialNumber", the same "mask-serial" form that
                // CmSerial splits on '-' when a box is opened again through AccessBox.
                var cmContainerSerial = $"{cmBoxInfo.BoxMask}-{cmBoxInfo.SerialNumber}";

                // Get details
                var sysEntry = AccessBox(cmContainerSerial);
                // A box holds either CmActLicense info, cloud license info, or neither. The
                // branches below check them in that order, so neither means a dongle.
                var cmActLicenseInfo =
                    (CmActLicenseInfo2)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CmActLicenseInfo);
                var cmCloudLicenseInfo = (CmCloudLicenseInfo)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CloudLicense);
                _cmApi.CmRelease(sysEntry);

                // check status
                if (cmActLicenseInfo != null)
                {
                    // remove invalid and broken serials if needed
                    if (CheckAndRemoveCmContainer(cmContainerSerial, cleanupFlags, cmActLicenseInfo.Status))
                    {
                        continue;
                    }

                    // add CmActLicense serial
                    var cmActId = cmActLicenseInfo.CmActId;
                    // A non-zero TelephoneId is appended as "CmActId-TelephoneId", so such a
                    // license only matches a chosen type whose CmActId holds that combined text.
                    if (cmActLicenseInfo.TelephoneId != 0)
                    {
                        cmActId = cmActLicenseInfo.CmActId + "-" + cmActLicenseInfo.TelephoneId;
                    }
                    // With no chosen type, every CmActLicense is listed. Otherwise CmActId and
                    // FirmCode must both match.
                    if (null == _chosenCmContainerType
                        || (cmActId == _chosenCmContainerType.CmActId && cmActLicenseInfo.FirmCode == _chosenCmContainerType.FirmCode))
                    {
                        // SortedList.Add throws on a duplicate key, so two boxes yielding the same
                        // serial text would abort the whole listing.
                        containerSerialList.Add(cmContainerSerial, "");
                    }
                }
                else if (cmCloudLicenseInfo != null)
                {
                    // remove invalid and broken serials if needed
                    if (CheckAndRemoveCmContainer(cmContainerSerial, cleanupFlags, cmCloudLicenseInfo.Status))
                    {
                        continue;
                    }

                    // add CmCloudContainer serial
                    if (null == _chosenCmContainerType
                        || (cmCloudLicenseInfo.CmActId == _chosenCmContainerType.CmActId
                            && cmCloudLicenseInfo.FirmCode == _chosenCmContainerType.FirmCode))
                    {
                        // Cloud containers get a third "-ExtendedSerial" part, so callers
                        // comparing this list with a plain "mask-serial" string will not match
                        // cloud entries. CmSerial still parses the first two parts when the value
                        // is passed back in.
                        containerSerialList.Add($"{cmContainerSerial}-{cmBoxInfo.ExtendedSerial}", "");
                    }
                }
                else
                {
                    // add CmDongle serial
                    if (null == _chosenCmContainerType
                        || _chosenCmContainerType.GetCmContainerType() == JsonCmContainerType.CmContainerType.CmDongle)
                    {
                        // No need to check status for dongles
                        containerSerialList.Add(cmContainerSerial, "");
                    }
                }
            }

            // Get serials as string array
            var serialList = new string[containerSerialList.Count];
            for (var c = 0; c < containerSerialList.Count; c++)
            {
                serialList[c] = containerSerialList.Keys[c];
            }
            return serialList;
        }

        public JsonCmContainerType? GetContainerType()
        {
            var newContainerType = new JsonCmContainerType();

            // Access by container serial
            var sysEntry = AccessBox(_chosenCmContainerSerial);
            // A failed CmAccess2 leaves the previously chosen type in place and returns null.
            if (null == sysEntry)
                return null;

            try
            {
                // CmActLicense & CmCloudContainer
                var cmActLicenseInfo = (CmActLicenseInfo2)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CmActLicenseInfo);
                var cmCloudLicenseInfo = (CmCloudLicenseInfo)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CloudLicense);
                if (null != cmActLicenseInfo)
                {
                    newContainerType.Name = "CmActLicense";
                    newContainerType.FirmCode = cmActLicenseInfo.FirmCode;
                    newContainerType.CmActId = cmActLicenseInfo.CmActId;
                }
                else if (null != cmCloudLicenseInfo)
                {
                    newContainerType.Name = "CmCloudContainer";
                    newContainerType.FirmCode = cmCloudLicenseInfo.FirmCode;
                    newContainerType.CmActId = cmCloudLicenseInfo.CmActId;
                }
                else
                {
                    // FirmCode stays at its default of 0 here. GetCmContainerType throws on
                    // FirmCode below 6000000, so IsDongle on this result throws rather than
                    // returning true.
                    newContainerType.Name = "CmDongle";
                    // need to have a value, no way to look this up
                    newContainerType.CmActId = "1000";
                }

                // Calling this also overwrites the chosen type that filters GetCmContainerList.
                _chosenCmContainerType = newContainerType;
                return _chosenCmContainerType;
            }
            finally
            {
                _cmApi.CmRelease(sysEntry);
            }
        }

        /// <summary>
        /// Get the remote context of a CmCloudContainer for the chosen container type. The context will be
        /// returned as base64 encoded string.
        /// </summary>
        /// <param name="context"></param>
        /// <returns>False on failure, user shall print '_cmApi.CmGetLastError()'.</returns>
        public bool GetRemoteContext(string serial, out string context)
        {
            context = "";

            var sysEntry = AccessBox(serial);
            if (null == sysEntry)
                return false;

            try
            {
                return _cmApi.CmGetRemoteContextBuffer(sysEntry, CmGetContextFileOption.Default,
                    new[] { _chosenCmContainerType!.FirmCode }, out context);
            }
            finally
            {
                _cmApi.CmRelease(sysEntry);
            }
        }

        /// <summary>
        /// Register a CmActLicense remote update locally for the active CmDongle.
        /// </summary>
        /// <param name="update"></param>
        /// <param name="newSerial"></param>
        /// <returns></returns>
        public bool RegisterCmActLicense(string update, out string? newSerial)
        {
            return ImportUpdate(update, out newSerial);
        }

        /// <summary>
        /// Apply remote update to local container.
        /// </summary>
        /// <param name="update">Update string from gateway response.</param>
        /// <returns>False on failure, user shall print '_cmApi.CmGetLastError()'.</returns>
        public bool SetRemoteUpdate(string update, out string? newSerial)
        {
            return ImportUpdate(update, out newSerial);
        }

        private bool ImportUpdate(string update, out string? newSerial)
        {
            newSerial = null;

            var cmSysEntry = AccessSubsystem();
            if (null == cmSysEntry)
                return false;

            try
            {
                // FormatException from invalid base64 is not caught here. The finally block still
                // releases the subsystem handle.
                var buffer = Convert.FromBase64String(update);
                var success = _cmApi.CmExecuteRemoteUpdate(cmSysEntry, CmExecuteRemoteUpdateOption.CmActLicense, buffer,
                    null, out var containers);
                if (success)
                {
                    // Only the first container reported by the update is used. This relies on a
                    // successful update returning at least one entry.
                    newSerial = $"{containers[0].Mask}-{containers[0].Serial}";
                }

                return success;
            }
            finally
            {
                _cmApi.CmRelease(cmSysEntry);
            }
        }

        /// <summary>
        /// <para>Remove a CmContainer / CmCloudLicense from the CodeMeter License Server.</para>
        /// <para>If no containerSerial is specified it will use the containerSerial which was given while creating
        /// the object.</para>
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool RemoveCmCloudContainer(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            return RemoveCmContainer(containerSerial);
        }

        /// <summary>
        /// <para>Remove a CmActLicense from the CodeMeter License Server.</para>
        /// <para>If no containerSerial is specified it will use the containerSerial which was given while creating
        /// the object.</para>
        /// </summary>
        /// <param name="containerSerial"></param>
        /// <returns></returns>
        public bool RemoveCmActContainer(string? containerSerial = null)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                containerSerial = _chosenCmContainerSerial;
            }
            return RemoveCmContainer(containerSerial);
        }

        private string ReadSerialFromLicense(uint firmCode, uint productCode)
        {
            // Check if CmActLicense with firmCode/productCode is available in system
            var sysEntry = AccessLicense(firmCode, productCode);
            try
            {
                // Get details about license, looking for serial number
                var cmBoxInfo = (CmBoxInfo)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.BoxInfo);
                if (null == cmBoxInfo)
                    return string.Empty;

                return $"{cmBoxInfo.BoxMask}-{cmBoxInfo.SerialNumber}";
            }
            finally
            {
                _cmApi.CmRelease(sysEntry);
            }
        }

        private HCMSysEntry AccessLicense(uint firmCode, uint productCode)
        {
            var ca2 = new CmAccess2
            {
                FirmCode = firmCode,
                ProductCode = productCode
            };
            // Force and Convenient are OR-ed onto Ctrl, keeping whatever default bits the
            // constructor set.
            ca2.Ctrl |= CmAccess.Option.Force;
            ca2.Ctrl |= CmAccess.Option.Convenient;
            return _cmApi.CmAccess2(CodeMeter.CmAccessOption.Default, ca2);
        }

        private HCMSysEntry AccessBox(string? serial)
        {
            // An unparsable or null-like serial turns into mask 0 and serial 0 in CmSerial instead
            // of throwing. The access then targets that pair.
            var cmSerial = new CmSerial(serial!);
            var ca2 = new CmAccess2
            {
                BoxMask = cmSerial.Mask,
                SerialNumber = cmSerial.Serial,
            };
            ca2.Ctrl |= CmAccess.Option.Force;
            ca2.Ctrl |= CmAccess.Option.Convenient;
            return _cmApi.CmAccess2(CodeMeter.CmAccessOption.Default, ca2);
        }

        private HCMSysEntry AccessSubsystem()
        {
            var ca2 = new CmAccess2();
            // Opening the subsystem rather than a box is what CmGetBoxes and CmExecuteRemoteUpdate
            // are given here.
            ca2.Ctrl |= CmAccess.Option.Subsystem;
            return _cmApi.CmAccess2(CodeMeter.CmAccessOption.Default, ca2);
        }

        private bool CheckAndRemoveCmContainer(string containerSerial, CMWCleanup cleanupFlags, CmBoxStatus.Flags statusFlags)
        {
            var remove = false;
            // check flags
            if ((cleanupFlags & CMWCleanup.Invalid) == CMWCleanup.Invalid)
            {
                // Invalid maps to the asBoxEmpty status flag.
                remove |= (statusFlags & CmBoxStatus.Flags.asBoxEmpty) == CmBoxStatus.Flags.asBoxEmpty;
            }
            if ((cleanupFlags & CMWCleanup.Broken) == CMWCleanup.Broken)
            {
                remove |= (statusFlags & CmBoxStatus.Flags.asBroken) == CmBoxStatus.Flags.asBroken;
            }
            // invalid or broken -> remove container
            if (remove)
            {
                // The erase result is ignored. The container is reported as removed even if
                // erasing fails.
                RemoveCmContainer(containerSerial);
            }
            return remove;
        }

        private bool CheckCmContainerStatusFlag(string? containerSerial, CmBoxStatus.Flags statusFlag)
        {
            if (string.IsNullOrEmpty(containerSerial))
            {
                // An empty serial counts as "flag set". With this, the Check* methods report
                // invalid, disconnected or broken rather than false.
                return true;
            }

            var sysEntry = AccessBox(containerSerial);
            if (null == sysEntry)
            {
                // If we can't access it something is wrong
                return true;
            }

            try
            {
                var cmActLicenseInfo =
                    (CmActLicenseInfo2)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CmActLicenseInfo);
                if (null != cmActLicenseInfo)
                {
                    return (cmActLicenseInfo.Status & statusFlag) == statusFlag;
                }

                var cmCloudLicenseInfo = (CmCloudLicenseInfo)_cmApi.CmGetInfo(sysEntry, CmGetInfoOption.CloudLicense);
                if (null != cmCloudLicenseInfo)
                {
                    return (cmCloudLicenseInfo.Status & statusFlag) == statusFlag;
                }
                // A dongle has neither info block, so it reports false for every flag, even if it
                // is disconnected.
                return false;
            }
            finally
            {
                _cmApi.CmRelease(sysEntry);
            }
        }

        private bool RemoveCmContainer(string? containerSerial)
        {
            var sysEntry = AccessBox(containerSerial);
            if (null == sysEntry)
            {
                // Can't access => no container
                return false;
            }

            try
            {
                // This erases the license through CmActLicenseControl. It returns false when the
                // box can't be opened.
                return _cmApi.CmActLicenseControl(sysEntry, CmActLicenseControlOption.EraseLicense, 1);
            }
            finally
            {
                _cmApi.CmRelease(sysEntry);
            }
        }

        private class CmSerial
        {
            public ushort Mask;
            public uint Serial;
            public uint Extended;

            /// <summary>
            /// Any split with fewer than two parts, or any parse error (overflow, non-digits),
            /// yields all zeros. Extended is parsed only when there are exactly three parts.
            /// </summary>
            public CmSerial(string serial) {
                var split = serial.Split('-');
                if (split.Length < 2)
                {
                    Mask = 0;
                    Serial = 0;
                    Extended = 0;
                }
                else
                {
                    try
                    {
                        Mask = ushort.Parse(split[0]);
                        Serial = uint.Parse(split[1]);
                        Extended = split.Length == 3 ? uint.Parse(split[2]) : 0;
                    }
                    catch (Exception)
                    {
                        Mask = 0;
                        Serial = 0;
                        Extended = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Flag values are meant to be combined. All sets every low 16 bits, covering both Invalid
        /// and Broken.
        /// </summary>
        public enum CMWCleanup
        {
            None = 0,
            Invalid = 1 << 0,
            Broken = 1 << 1,
            All = 0xFFFF,
        }
    }
}
